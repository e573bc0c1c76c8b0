/*
 * Carries an accepted socket to connection-attempt handlers, which may clear Accept to reject it.
 */
using System;
using System.Net.Sockets;

namespace SolleNia.Communications.TCP
{
    public class TcpConnectionEventArgs : EventArgs
    {
        public bool Accept { get; set; }
        public Socket? Client { get; set; }
    }
}
