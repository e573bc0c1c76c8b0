/*
 * Client-side TCP connection that raises events on connect, incoming ASCII text, connection loss
 * and disconnect. Connect resolves Host, waits up to ConnectionTimeOut milliseconds for the
 * socket, and then starts a worker thread. That thread polls the socket and forwards each received
 * chunk through OnDataReceived. Active is derived from the socket, so Disconnect, which clears
 * Client, also ends the worker loop.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SolleNia.Communications.TCP
{
    public class TcpPort : IDisposable
    {
        public string Host { get; set; }
        public bool Active
        {
            get
            {
                // True only while a socket exists and reports Connected; the worker loop runs on
                // this.
                return (Client != null && Client.Connected);
            }
        }

        /// <summary>
        /// Milliseconds that Connect waits for the handshake before throwing a time-out.
        /// </summary>
        private int _ConnectionTimeOut = 2000;
        public int ConnectionTimeOut
        {
            get { return _ConnectionTimeOut; }
            set { _ConnectionTimeOut = value; }
        }

        public int Port { get; set; }

        public delegate void ConnectionHandler(object Sender);
        public delegate void DataHandler(object Sender, string Data);
        private Thread? worker;
        protected Socket? Client;
        public event ConnectionHandler? OnConnected;
        public event ConnectionHandler? OnConnectionLost;
        public event DataHandler? OnDataReceived;
        public event ConnectionHandler? OnDisconnected;

        public void Connect()
        {
            // Calling Connect while already connected does nothing.
            if (Active) return;
            if (String.IsNullOrEmpty(Host)) { throw new Exception("Please specify the remote host name or IP address"); }
            if ((Port < 1) || (Port > IPEndPoint.MaxPort)) { throw new Exception("Please specify a valid port number"); }
            IPAddress? vIPAddress = null;
            // A DNS name resolves to its first IPv4 address; anything else is parsed as a literal
            // IP, which throws on malformed text.
            if (Uri.CheckHostName(Host) == UriHostNameType.Dns)
            {
                vIPAddress = Dns.GetHostEntry(Host).AddressList.FirstOrDefault(a => a.AddressFamily == AddressFamily.InterNetwork);
            }
            else
            {
                vIPAddress = IPAddress.Parse(Host);
            }

            IPEndPoint vEndPoint = new IPEndPoint(vIPAddress, Port);
            Client = new Socket(vIPAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);
            try
            {                
                // Connects by Host name and waits on the async handle, bounding the wait by
                // ConnectionTimeOut; on time-out the exception propagates after the finally block
                // runs.
                var result = Client.BeginConnect(Host, Port, null, null);
                var success = result.AsyncWaitHandle.WaitOne(ConnectionTimeOut, true);                
                if (success)
                {
                    Client.EndConnect(result);
                    // ** we have connected
                    if (OnConnected != null) OnConnected(this);
                }
                else
                {
                    throw new Exception(String.Format("Time Out Connecting to {0}:{1}", Host, Port));
                }
            }
            finally
            {
                // ** start worker thread **    
                worker = new Thread(DoWork);
                // Starts even when the connection failed; the loop then sees Active as false and
                // exits at once.
                worker.Start();
            }
        }

        protected virtual void DoDataReceived(string Data)
        {
            if (OnDataReceived != null) OnDataReceived(this, Data);
        }

        protected virtual void DoConnectionLost()
        {
            if (OnConnectionLost != null) OnConnectionLost(this);
        }

        private void DoWork()
        {
            string data = String.Empty;
            while (this.Active)
            {
                try
                {
                    if (Client != null)
                    {
                        // Poll waits up to 1000 microseconds. A readable socket with nothing
                        // available means the peer closed, so the loss is reported and Disconnect
                        // clears Client, which ends the loop.
                        if (Client.Poll(1000, SelectMode.SelectRead) && (Client.Available == 0))
                        {
                            DoConnectionLost(); Disconnect();
                        }
                        else if (Client.Available > 0)
                        {
                            // Reads exactly what is buffered; TCP can split or merge messages
                            // across chunks, so OnDataReceived handlers must reassemble them.
                            byte[] vBuffer = new byte[Client.Available];
                            int vSize = Client.Receive(vBuffer, 0, vBuffer.Length, SocketFlags.None);
                            if (vSize > 0)
                            {
                                data = Encoding.ASCII.GetString(vBuffer, 0, vSize);
                                // Handlers run on the worker thread.
                                DoDataReceived(data);
                            }
                        }
                    }
                    // Pauses 100 ms between polls.
                    Thread.Sleep(100);
                }
                catch (Exception e) { Trace.WriteLine(e.ToString()); }
            }
        }

        public void Connect(string Host, int Port)
        { this.Host = Host; this.Port = Port; Connect(); }

        public void Disconnect()
        {
            if (Client != null)
            {
                if (Client.Connected)
                {
                    Client.Shutdown(SocketShutdown.Both);
                    Client.Close();
                }
                // Client is cleared even if an OnDisconnected handler throws, so a later Connect
                // starts fresh.
                try { if (OnDisconnected != null) OnDisconnected(this); }
                finally { Client = null; }
            }
        }

        public void Send(string Data)
        {
            if (Client != null)
            {
                // ASCII encoding sends non-ASCII characters as '?'; nothing is sent while Client
                // is null.
                Client.Send(Encoding.ASCII.GetBytes(Data));
            }
        }




        #region IDisposable Members

        public void Dispose()
        {
            Disconnect();
        }

        #endregion
    }
}
