/*
 * Keeps the set of participants in one of two roles, chosen by IsServer. On the server, Items maps
 * each Client to its chosen name, holding an empty string until a name is granted, and the
 * server-only methods throw when called elsewhere. On a client, only the list received in a
 * NameList packet is kept, filled through LoadNameList. GetNameList answers in both roles, so
 * callers can print names without knowing which side they are on.
 */
using System;
using System.Collections.Generic;
using System.Net;
using UDP.Data;

namespace UDP.Networking
{
    public class ClientList
    {
        public string ServerName;
        public Dictionary<Client,string> Items = new Dictionary<Client, string>();
        public bool IsServer;


        private List<string> CNames = new List<string>(); 

        public void AddClient(IPEndPoint Client)
        {
            AddClient(new Client(Client));
        }
        public void AddClient(Client C)
        {
            if(!IsServer) throw new ApplicationException("Only servers can add clients");
            // A repeat packet from a known client leaves its name unchanged; the lock matches the
            // locks HLCom takes while iterating Items.
            lock (Items) if(!this.Items.ContainsKey(C)) Items.Add(C,"");
        }

        public void LoadNameList(DataChunk Data)
        {
            if(IsServer) throw new ApplicationException("Only clients can load name lists");
            CNames.Clear();
            // Payload is a count byte followed by that many length-prefixed strings, the layout
            // HLCom.SendNameList writes.
            var Count = Data.ReadByte();
            for(byte I = 0; I< Count; I++)
            {
                var C = Data.ReadString();
                CNames.Add(C);
            }
        }

        public void SetClientName(Client C, string name)
        {
            if(!IsServer) throw new ApplicationException("Only servers can set client names");
            if(name == "") throw new ArgumentException("Name can't be empty");
            lock (Items) Items[C] = name;
        }

        public List<string> GetNameList()
        {
            // A client gets its internal list back, not a copy.
            if(!IsServer) return CNames;
            var Ret = new List<string>();
            Ret.Add(this.ServerName);
            foreach (var Kv in Items)
            {
                // The server's name comes first; clients not yet granted a name are left out.
                if(Kv.Value != "") Ret.Add(Kv.Value);
            }
            return Ret;
        }

        /// <summary>
        /// Checks if name is available. Can only be called from the server
        /// </summary>
        public bool IsNameAvailable(string name)
        {
            if(!IsServer) throw new ApplicationException("Only servers can check if a name is available, clients must send a name request and wait for a response");

            // Comparisons go through ToUpper, so names that differ only in case count as taken,
            // the server's own name included.
            if (name.ToUpper() == ServerName.ToUpper()) return false;
            foreach (var NameV in Items.Values)
            {
                if(NameV.ToUpper() == name.ToUpper()) return false;
            }
            return true;
        }
    }
}
