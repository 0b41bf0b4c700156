/*
 * Wraps a UdpClient that exchanges fixed 128-byte DataChunk packets on port 1000. InitServer binds
 * to that port on all interfaces, while InitClient connects to the given server address, so a
 * client sends only there. Both start an asynchronous receive loop. Each completion parses the
 * datagram, hands it to MessageReceived on the callback's thread, and starts the next receive
 * until Disconnect sets the state to Disconnected.
 */
using System;
using System.Net;
using System.Net.Sockets;
using UDP.Data;

namespace UDP.Networking
{    
    public delegate void MessageReceivedDelegate(IPEndPoint Sender, DataChunk Data);

    public enum NetManagerState
    {
        Disconnected,
        Connecting,
        Connected
    }

    public class NetManager
    {
        /// <summary>
        /// Serves both as the server's bind port and as the destination port for every send.
        /// </summary>
        const int Port = 1000;

        public UdpClient Socket;
        public NetManagerState State = NetManagerState.Disconnected;
        private bool _IsServer;
        public IPEndPoint ServerIP;
        public bool IsServer
        {
            get
            {
                return _IsServer;
            }
        }

        public MessageReceivedDelegate MessageReceived;

        public void Disconnect()
        {
            if (Socket != null && State != NetManagerState.Disconnected)
            {
                // State changes before Close, so the pending receive callback, failing on the
                // closed socket, sees Disconnected and stops.
                State = NetManagerState.Disconnected;
                Socket.Close();
            }
            State = NetManagerState.Disconnected;
        }

        public void InitServer()
        {
            Disconnect();
            Socket = new UdpClient(new IPEndPoint(IPAddress.Any, Port));

            State = NetManagerState.Connected;
            ReceiveData();
            _IsServer = true;
        }

        public void InitClient(String ServerIP)
        {
            Disconnect();
            this.ServerIP = new IPEndPoint(IPAddress.Parse(ServerIP), Port);
            Socket = new UdpClient();
            Socket.Connect(this.ServerIP);
            State = NetManagerState.Connected;
            ReceiveData();
            _IsServer = false;
        }

        public unsafe void SendData(DataChunk Data,long EndPoint)
        {
            SendData(Data, new IPEndPoint(new IPAddress(EndPoint), Port));
        }

        public unsafe void SendData(DataChunk Data,IPEndPoint EndPoint)
        { 
            var tPack = new byte[DataChunk.DataChunkSize];
            
            Data.GetArray(tPack);
            if (IsServer) Socket.BeginSend(tPack, tPack.Length, EndPoint, OnSendCallback, null);
            else
            {
                // A connected UdpClient sends only to its connected peer, so the address is
                // checked and the endpoint-less BeginSend is used.
                if(!EndPoint.Address.Equals(ServerIP.Address)) throw new ApplicationException("Client can only send data to servers");
                Socket.BeginSend(tPack, tPack.Length, OnSendCallback, null);
            }
        }

        private void OnSendCallback(System.IAsyncResult Result)
        {
            Socket.EndSend(Result);
        }

        private void ReceiveData()
        {
            Socket.BeginReceive(OnReceiveCallback, null);
        }

        private void OnReceiveCallback(System.IAsyncResult Result)
        {
            if (Socket.Client != null)
            {
                // Placeholder only; EndReceive replaces it with the datagram's sender.
                IPEndPoint EndPoint = new IPEndPoint(IPAddress.Any, Port);
                byte[] tData;
                // Disconnect closes the socket under a pending receive, which then fails here
                // (Mono may call back before it clears Socket.Client). A "port unreachable" answer
                // to a send fails the receive too: nothing came, and receiving goes on.
                try { tData = Socket.EndReceive(Result, ref EndPoint); }
                catch (Exception) when (State == NetManagerState.Disconnected) { return; }
                catch (SocketException) { ReceiveData(); return; }
                if (MessageReceived != null)
                {
                    // A chunk whose reads run past the payload throws IndexOutOfRangeException;
                    // that packet is dropped and receiving continues.
                    try
                    {
                        var Data = new DataChunk(tData);
                        // The constructor restored the sender's write position. Resetting it to 0
                        // makes reads start at the first payload byte; otherwise a chat chunk sent
                        // with Tail 15 would be read from byte 15.
                        Data.Tail = 0;
                        MessageReceived(EndPoint, Data);
                    }
                    catch (IndexOutOfRangeException)
                    {
                    }
                }
                // Re-arms the loop only while still connected, so a Disconnect during handling
                // ends it.
                if(State != NetManagerState.Disconnected)ReceiveData();
            }
        }
    }
}
