/*
 * Identifies a remote peer by address and port, so it can serve as a dictionary key and can be
 * turned back into an IPEndPoint for sending.
 */
using System;
using System.Net;

namespace UDP.Networking
{
    public struct Client : IEquatable<Client>
    {
        public readonly long IPAddress;
        public readonly int Port;

        public Client(IPEndPoint EndPoint)
        {
            this.IPAddress = EndPoint.Address.Address;
            this.Port = EndPoint.Port;
        }

        public IPEndPoint EndPoint
        {
            get
            {
                return new IPEndPoint(new IPAddress(IPAddress),Port);
            }
        }

        public bool Equals(Client other)
        {
            return this.IPAddress == other.IPAddress && this.Port == other.Port;
        }

        public override int GetHashCode()
        {
            // Hashes by XORing the address hash with the port; equal clients share both fields and
            // so get the same hash.
            return (IPAddress.GetHashCode() ^ this.Port);
        }
    }
}
