/*
 * Defines the connection states and the callback interface HLCom reports through, with two
 * handlers. EmptyHLEvents ignores every event and only remembers the last state. TextHLEvents
 * turns each event into lines of text passed to delPrintText, printing a state only when it
 * changes.
 */
using System;
using System.Collections.Generic;
using UDP.Data;

namespace UDP.Networking
{
    public enum HLState
    {
        Disconnected,
        Connecting,
        Connected,
        WaitingForName,
    }

    public interface HLEvents
    {
        void MessageReceived(String clientName, Client Client,DataChunk Data);
        void StateChanged(HLState NewState);
        void ClientListReceived(ClientList List);
        void NameRequestResponse(string name, bool IsAvailable);

        HLState LastState { get; }
    }


    /// <summary>
    /// As a struct held in HLCom's interface-typed field, it is boxed once, so StateChanged updates
    /// the same boxed copy that LastState later reads.
    /// </summary>
    public struct EmptyHLEvents : HLEvents
    {
        private HLState lastState;

        public void MessageReceived(String clientName, Client Client, DataChunk Data)
        {
        }

        public void StateChanged(HLState NewState)
        {
            lastState = NewState;
        }

        public void ClientListReceived(ClientList List)
        {
        }

        public void NameRequestResponse(string name, bool IsAvailable)
        {
        }

        public HLState LastState
        {
            get { return lastState; }
        }
    }

    public class TextHLEvents : HLEvents
    {

        /// <summary>
        /// Receives each output line; while it is null, output is discarded.
        /// </summary>
        public Action<string> delPrintText;
        private HLState lastState;

        private void PrintText(string Text)
        {
            if (delPrintText != null) delPrintText(Text);
        }

        public void MessageReceived(String clientName, Client Client, DataChunk Data)
        {
            switch (Data.Command)
            {
                case DataCommand.Chat:
                    // Reads the sender's name, then the text, the same order SendChat writes them;
                    // the chunk arrives by value, so these reads move only this copy's cursor.
                    var dest = Data.ReadString();
                    var text = Data.ReadString();

                    PrintText(dest + " - " + text);

                    break;
                default:
                    String client;
                    // With no name, the peer is shown as address:port, with the address rebuilt
                    // from the stored long.
                    if (clientName == "") client = new System.Net.IPAddress(Client.IPAddress).ToString() + ":" + Client.Port;
                    else client = clientName;
                    PrintText(client + " - [" + Data.Command + "]");
                    break;
            }
        }

        public void StateChanged(HLState NewState)
        {
            // Repeated reports of the same state, such as Connected after each name reply, print
            // only once.
            if (NewState != lastState)
            {
                PrintText("State: " + NewState);
                lastState = NewState;
            }
        }

        public void ClientListReceived(ClientList List)
        {
            PrintText("Client list update: ");
            var Items = List.GetNameList();
            foreach (var Item in Items)
            {
                PrintText("     " + Item);
            }
        }

        public void NameRequestResponse(string name, bool IsAvailable)
        {
            PrintText(name + (IsAvailable?" is OK":" isn't available"));
        }

        public HLState LastState
        {
            get { return lastState; }
        }
    }


}
