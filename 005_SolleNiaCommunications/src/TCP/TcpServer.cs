/*
 * Multi-client TCP listener. Start launches a thread that accepts sockets on all interfaces at
 * ListenPort and offers each one to OnConnectionAttempt. Each accepted socket is added to Clients
 * and gets its own thread, which forwards received ASCII text through OnDataReceived until the
 * peer closes or the server stops. SendData writes to every client, or to one chosen by socket
 * handle, and drops clients whose send fails. Stop clears Active and stops the listener, which
 * ends both the accept loop and the reader loops.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace SolleNia.Communications.TCP
{
    public class TcpServer : System.ComponentModel.Component
    {
        public delegate void DataReceivedHandler(object? Sender, Socket? Client, string? Data);
        private delegate void ConnectionAttemptCallback(TcpConnectionEventArgs args);
        private delegate void DataReceivedCallback(Socket? Client, string Data);

        private TcpListener? listener;
        private Thread? worker;
        
        /// <summary>
        /// Set by Start and cleared by Stop or by a failed listener start; every worker loop runs
        /// while it is true.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public bool Active { get; protected set; }

        /// <summary>
        /// Shared by the accept thread, the reader threads and SendData; each reader removes its
        /// own socket on exit.
        /// </summary>
        [System.ComponentModel.Browsable(false)]
        public List<Socket> Clients { get; }

        public int ListenPort { get; set; }

        public event EventHandler? OnConnectionAttempt;
        public event DataReceivedHandler? OnDataReceived;       

        public TcpServer()
        {
            Clients = new List<Socket>();
        }

        public void SendData(string Data)
        {
            if (string.IsNullOrEmpty(Data)) return;

            byte[] vBuffer = Encoding.ASCII.GetBytes(Data);
            // Walks backwards so that removing a failed client inside the loop does not skip the
            // next one.
            for (int i = Clients.Count - 1; i >= 0; i--)
            {
                Socket client = Clients[i];              

                int vSize = 0;
                int vSent = 0;

                try
                {               
                    vSize = 0;
                    vSent = 0;
                    // vSize counts bytes already sent and vSent holds the last Send result, so
                    // partial sends repeat. For 10 bytes with a first Send of 6, vSize becomes 6
                    // and the next Send covers the remaining 4, ending the loop at 4 + 6 = 10.
                    while (vSent + vSize < vBuffer.Length)
                    {
                        vSent = client.Send(vBuffer, vSize, vBuffer.Length - vSize, SocketFlags.None);
                        if ((vSent + vSize) < vBuffer.Length)
                        {
                            vSize = vSize + vSent; vSent = 0;
                        }
                    }
                }
                catch(Exception e)
                {
                    Trace.WriteLine(e.ToString());
                    // A failed client is removed from the list; its socket is not closed here.
                    Clients.Remove(client);                  
                }
            }
        }

        public void SendData(nint ClientId, string Data)
        {
            if (string.IsNullOrEmpty(Data)) return;

            byte[] vBuffer = Encoding.ASCII.GetBytes(Data);
            for (int i = Clients.Count - 1; i >= 0; i--)
            {
                Socket client = Clients[i];
                             
                int vSize = 0;
                int vSent = 0;

                try
                {
                    // Matches by native socket handle, so ClientId must come from Socket.Handle of
                    // an entry in Clients; the scan still covers every client after a match.
                    if (client.Handle == ClientId)
                    {
                        vSize = 0;
                        vSent = 0;
                        while (vSent + vSize < vBuffer.Length)
                        {
                            vSent = client.Send(vBuffer, vSize, vBuffer.Length - vSize, SocketFlags.None);
                            if ((vSent + vSize) < vBuffer.Length)
                            {
                                vSize = vSize + vSent; vSent = 0;
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    Trace.WriteLine(e.ToString());
                    Clients.Remove(client);
                }
            }
        }
        

        public virtual void Start()
        {
            // A ListenPort of zero or less throws before Active is set.
            if (ListenPort <= 0) throw new Exception("Please specify the listen port");
            Active = true;
            worker = new Thread(DoWork);
            worker.Start();
        }

        public virtual void Stop()
        {
            if (Active)
            {
                Active = false;
                // Stopping the listener makes the blocked AcceptSocket throw, and the catch in
                // DoWork logs it.
                this.listener?.Stop();
            }
        }

        private void DoConnectionAttempt(TcpConnectionEventArgs args)
        {
            // Handler exceptions are logged rather than ending the accept loop.
            try { OnConnectionAttempt?.Invoke(this, args); }
            catch (Exception e) { Trace.WriteLine(e.ToString()); }
        }
        
        private void DoWork()
        {
            // One args object is reused for every connection; Client and Accept are overwritten
            // before each event.
            TcpConnectionEventArgs vArgs = new();

            try
            {               
                listener = new TcpListener(IPAddress.Any, ListenPort);

                // If binding fails, Active is cleared and the rethrow lands in the outer catch,
                // which logs it and ends the thread.
                try { listener.Start(); } catch { Active = false; throw; }
                while (Active)
                {                    
                    Socket vHandler = listener.AcceptSocket();
                    vArgs.Client = vHandler;
                    vArgs.Accept = true;
                    // Handlers set Accept to false to reject a connection; a rejected socket is
                    // not added to Clients and gets no reader thread.
                    DoConnectionAttempt(vArgs);

                    if (vArgs.Accept)
                    {
                        Clients.Add(vHandler);
                        // Each accepted client gets its own thread, which captures vHandler.
                        var t = new Thread(() =>
                        {
                            byte[]? buffer;
                            int vLength = 0;
                            while (Active)
                            {
                                // Reads whatever is buffered; a receive error is logged and the
                                // loop carries on.
                                if(vHandler.Available > 0)
                                {
                                    buffer = new byte[vHandler.Available];
                                    SocketError vError;
                                    vLength = vHandler.Receive(buffer, 0, buffer.Length, SocketFlags.None, out vError);
                                    if(vError == SocketError.Success)
                                    {
                                        if (vLength > 0) { DoDataReceived(vHandler, Encoding.ASCII.GetString(buffer, 0, vLength)); }
                                    }
                                    else
                                    {
                                        Trace.WriteLine(vError);
                                    }
                                }
                                else if (vHandler.Poll(0, SelectMode.SelectRead) && vHandler.Available == 0)
                                {
                                    // A readable socket with no data available means the peer
                                    // closed the connection.
                                    break;
                                }
                            }
                            // Runs when the peer closes or Active goes false; the socket leaves
                            // Clients before it is closed.
                            Clients.Remove(vHandler);
                            vHandler.Close();
                        });
                        t.Start();
                    }
                }
                listener.Stop();
                Trace.WriteLine("Done");
            }
            catch (Exception e) { Trace.WriteLine(e.ToString()); }           
        }

        protected virtual void DoDataReceived(Socket? Client, string Data)
        {
            // Empty chunks are ignored; handlers run on the client's reader thread.
            if (string.IsNullOrEmpty(Data)) return;
            OnDataReceived?.Invoke(this, Client, Data);
        }
    }
}
