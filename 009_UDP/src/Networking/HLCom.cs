/*
 * Runs a small chat protocol on top of NetManager, acting as either server or client. Every
 * received packet enters through PreReceiveData. The server registers the sender, answers LogIn
 * with the name list and NameRequest with an availability verdict, while the client loads the list
 * or takes the verdict. Chat is reported in both roles, and the server relays it to everyone else.
 * A client session runs InitClient, which sends LogIn, then SetName, which waits for the server's
 * NameRequest reply. Progress reaches EventDriver.
 */
using System;
using System.Net;
using UDP.Data;

namespace UDP.Networking
{    
    public class HLCom
    {

        public NetManager Net = new NetManager();
        private ClientList Names = new ClientList();
        /// <summary>
        /// The default handler only records the last state; replace it to observe events.
        /// </summary>
        public HLEvents EventDriver = new EmptyHLEvents();
        private String ClientName = "";

        public HLCom()
        {
            // Registered here so every packet NetManager receives is routed by role through
            // PreReceiveData.
            Net.MessageReceived = PreReceiveData;
        }

        public String MyName
        {
            get
            {
                if (Net.IsServer) return Names.ServerName;
                return ClientName;
            }
        }

        public void Disconect()
        {
            Net.Disconnect();
            EventDriver.StateChanged(HLState.Disconnected);
        }


        public void InitServer(String name)
        {
            Net.InitServer();
            Names.ServerName = name;
            Names.IsServer = true;
            EventDriver.StateChanged(HLState.Connected);
        }

        public void InitClient(String ServerIP)
        {
            Net.InitClient(ServerIP);
            Names.IsServer = false;
            EventDriver.StateChanged(HLState.Connecting);
            SendLogIn();
        }

        private void SendLogIn()
        {
            if (Net.IsServer) throw new ApplicationException("Only clients can send a log in message");
            var Data = new DataChunk(DataCommand.LogIn);
            // The server answers LogIn without reading this text; only the command matters.
            Data.Write("Hi there!");

            Net.SendData(Data,Net.ServerIP);
        }

        private void SendNameList(System.Net.IPEndPoint EndPoint)
        {
            if(!Net.IsServer) throw new ApplicationException("Only servers can send name lists");
            var Data = new DataChunk(DataCommand.NameList);
            var Names = this.Names.GetNameList();
            // The whole list must fit the 123-byte payload: one count byte plus 1 + length per
            // name. For example, "Server" and "Ann" take 1 + 7 + 4 = 12 bytes; a longer list
            // throws from DataChunk's bounds check.
            Data.Write((byte)Names.Count);
            foreach (var C in Names)
            {
                Data.Write(C);
            }
            Net.SendData(Data,EndPoint);
        }

        private void PreReceiveData(System.Net.IPEndPoint Sender, DataChunk Data)
        {
            if (Net.IsServer)
            {
                // Any packet, not just LogIn, enrols the sender with an empty name, which also
                // makes it a recipient of relayed chat.
                Names.AddClient(Sender);
                switch (Data.Command)
                {
                    case DataCommand.LogIn:
                        SendNameList(Sender);
                        break;
                    case DataCommand.NameRequest:
                        var Name = Data.ReadString();
                        var Available = this.Names.IsNameAvailable(Name);
                        if (Available) this.Names.SetClientName(new Client(Sender), Name);
                        var Resp = new DataChunk(DataCommand.NameRequest);
                        // The reply echoes the requested name after the verdict, so the client
                        // learns which name the answer is about without keeping a record.
                        Resp.Write(Available);
                        Resp.Write(Name);
                        Net.SendData(Resp, Sender);
                        break;
                }       
            }
            else
            {
                switch (Data.Command)
                {
                    case DataCommand.NameList:
                        Names.LoadNameList(Data);
                        // Arrival of the name list ends the Connecting state entered in
                        // InitClient.
                        EventDriver.StateChanged(HLState.Connected);
                        EventDriver.ClientListReceived(Names);
                        break;
                    case DataCommand.NameRequest:
                        var Avail = Data.ReadBool();
                        var Name = Data.ReadString();
                        // Either verdict returns the client from WaitingForName to Connected; only
                        // a granted name replaces ClientName.
                        EventDriver.StateChanged(HLState.Connected);
                        if(Avail){ClientName = Name;}
                        EventDriver.NameRequestResponse(Name, Avail);
                        break;
                }
            }

            // Chat is handled in both roles. Because DataChunk is a struct, the handler reads from
            // its own copy, so Data still holds Tail 0 when the server relays it to every client
            // except the sender.
            switch (Data.Command)
            {
                case DataCommand.Chat:
                    EventDriver.MessageReceived("Name",new Client(Sender),Data);
                    if (Net.IsServer) lock (Names.Items)
                        foreach (var C in Names.Items.Keys)
                            if (!C.Equals(new Client(Sender))) Net.SendData(Data, C.EndPoint);
                    break;
            }
        }

        private void Broadcast(DataChunk Data)
        {
            // The server sends to every known client; a client can only reach the server.
            if (Net.IsServer)
            {
                lock (Names.Items) foreach (var I in Names.Items)
                {
                    var C= I.Key;
                    Net.SendData(Data, C.EndPoint);
                }
            }
            else
            {
                Net.SendData(Data,Net.ServerIP);
            }
        }


        public void SendChat(String Message)
        {
            var Data = new DataChunk(DataCommand.Chat);
            // Payload is the sender's name, then the message, both length-prefixed, so together
            // they must fit in 123 - 2 = 121 characters.
            Data.Write(MyName);
            Data.Write(Message);
            Broadcast(Data);
        }

        public void SetName(String Name)
        {
            if(Net.IsServer) throw new ApplicationException("Only clients can set their name");
            var Data = new DataChunk(DataCommand.NameRequest);
            Data.Write(Name);
            EventDriver.StateChanged(HLState.WaitingForName);
            Broadcast(Data);
        }

    }
}
