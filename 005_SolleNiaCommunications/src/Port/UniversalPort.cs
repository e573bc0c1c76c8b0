/*
 * UniversalPort puts a TCP client, a TCP listening server and a serial port behind one object, and
 * PortType (TCP by default) picks which of the client or serial port Open, Active and SendData
 * use. Data arriving on the TCP client or the serial port is split into single characters, and
 * each is raised in order through CharacterReceived. Data from clients of the listening server is
 * raised through ServerCharacterReceived instead. The settings properties must be set before Open,
 * which calls Close first, starts the server if asked, and then either connects over TCP with a
 * busy-wait or configures and opens the serial port. Failures are written to Trace and kept in
 * LastError rather than thrown, and a completed Open clears LastError.
 */
using SolleNia.Communications.TCP;
using System;
using System.Diagnostics;
using System.Net.Sockets;
using ZylSoft.Serial;

namespace SolleNia.Communications.Port
{
    /// <summary>
    /// Any value other than TCP sends Open, Active and SendData down the serial path.
    /// </summary>
    public enum UniversalPortType
    {
        COM,TCP
    }

    /// <summary>
    /// Open maps these onto the serial parity setting, and any unlisted value becomes no parity.
    /// </summary>
    public enum UniversalParity
    {
        None,
        Odd,
        Even
    }
    /// <summary>
    /// Shared by both character events; e.c carries exactly one received character.
    /// </summary>
    public delegate void CharacterReceivedEventHandler(object sender, CharacterReceivedEventArgs e);
    public class UniversalPort
    {
        #region communications
        /// <summary>
        /// Milliseconds, default 2000. It is passed to the TCP client before connecting and bounds
        /// the disconnect wait in Close.
        /// </summary>
        int _ConnectionTimeOut = 2000;
        TcpPort TCPPort;
        TcpServer ServerPort;
        SerialPort COMPort;
        /// <summary>
        /// Serial state is read from this field. TCP reads TCPPort.Active instead, although the TCP
        /// connect and disconnect handlers also update it.
        /// </summary>
        bool _Active;
        #endregion
        #region properties
        public string InputBuffer { get; set; }
        /// <summary>
        /// COMPort_Sent empties this each time the serial port reports data sent.
        /// </summary>
        public string OutputBuffer { get; set; }
        public UniversalPortType PortType { get; set;  }
        public int Baud { get; set; }
        public int ConnectionTimeOut
        {
            get { return _ConnectionTimeOut; }
            set { _ConnectionTimeOut = value; }
        }
        /// <summary>
        /// True while a TCP connect is pending, and Open returns at once while it is set. It is
        /// cleared by the connect handler, the connect timeout or an exception in Open.
        /// </summary>
        public bool Connecting { get; set; }
        public int DataBits { get; set; }
        public UniversalParity Parity { get; set; }
        /// <summary>
        /// For TCP this is the remote port number; for serial, Open casts it to SerialCommPort.
        /// </summary>
        public int Port { get; set; }
        public string Host { get; set; }
        public string PortName { get; set; }
        public int PortId { get; set; }
        /// <summary>
        /// The server is only started by Open when this is true and ListenPort is above zero.
        /// </summary>
        public bool Listen { get; set; }
        public int ListenPort { get; set; }
        public string LastError { get; protected set; } 
        #endregion

        #region events 
        /// <summary>
        /// Raised once per character from the TCP client or serial port, and only if a handler is
        /// attached.
        /// </summary>
        public event CharacterReceivedEventHandler CharacterReceived;
        /// <summary>
        /// Raised once per character received from clients of the listening server.
        /// </summary>
        public event CharacterReceivedEventHandler ServerCharacterReceived;
        #endregion

        #region constructor 
        /// <summary>
        /// All three transports are built and wired here whatever PortType later holds, so their
        /// handlers stay subscribed for the object's whole life.
        /// </summary>
        public UniversalPort()
        {
            PortType = UniversalPortType.TCP;
            TCPPort = new TcpPort();
            TCPPort.OnConnected += TCPPort_OnConnected;
            TCPPort.OnConnectionLost += TCPPort_OnConnectionLost;
            TCPPort.OnDataReceived += TCPPort_OnDataReceived;
            TCPPort.OnDisconnected += TCPPort_OnDisconnected;

            ServerPort = new TcpServer();
            ServerPort.OnDataReceived += ServerPort_OnDataReceived;
            
            COMPort = new SerialPort();
            COMPort.Connected += COMPort_Connected;
            COMPort.Disconnected += COMPort_Disconnected;
            COMPort.Received += COMPort_Received;
            COMPort.Sent += COMPort_Sent;
        }
        #endregion 

        #region response events 
        /// <summary>
        /// The sending socket is not passed on. With no handler attached the invocation throws, and
        /// the empty catch ends the loop, as it does for any handler exception, dropping the rest
        /// of that chunk.
        /// </summary>
        private void ServerPort_OnDataReceived(object Sender, Socket Client, string Data)
        {
            try
            {
                for (int i = 0; i < Data.Length; i++)
                {
                    CharacterReceivedEventArgs a = new CharacterReceivedEventArgs();
                    var c = Data[i];
                    a.c = c;
                    ServerCharacterReceived(this, a);
                }
            }
            catch
            { }
        }

        /// <summary>
        /// Only the field changes; for TCP, Active still reports TCPPort.Active.
        /// </summary>
        private void TCPPort_OnDisconnected(object Sender)
        {
            _Active = false;
            Trace.TraceInformation(string.Format("{0}: TCP Port Disconnected", PortName));
        }

        /// <summary>
        /// Characters are forwarded in order, so a chunk "OK\r" raises three events: 'O', 'K',
        /// '\r'.
        /// </summary>
        private void TCPPort_OnDataReceived(object Sender, string Data)
        {
            for (int i = 0; i < Data.Length; i++)
            {
                char c = Data[i];
                OnCharacterReceived(c);
            }
        }

        /// <summary>
        /// Only traced; neither _Active nor Connecting is changed here.
        /// </summary>
        private void TCPPort_OnConnectionLost(object Sender)
        {
            Trace.TraceInformation("Connection lost");
        }

        /// <summary>
        /// Clearing Connecting lets a later Open proceed.
        /// </summary>
        private void TCPPort_OnConnected(object Sender)
        {
            Connecting = false;
            _Active = true;
            Trace.TraceInformation(string.Format("{0}: TCP Port Connected", PortName));            
        }

        private void COMPort_Connected(object sender, ConnectionEventArgs e)
        {
            _Active = true;        
        }

        private void COMPort_Disconnected(object sender, ConnectionEventArgs e)
        {
            _Active = false;    
        }
        /// <summary>
        /// Each buffer element is taken as a code point and its first char is raised, so 13 becomes
        /// '\r'.
        /// </summary>
        private void COMPort_Received(object sender, DataEventArgs e)
        {
            for (int i = 0; i < e.Buffer.Length; i++)
            {
                var c = Char.ConvertFromUtf32(e.Buffer[i]);
                OnCharacterReceived(c[0]);
            }
        }

        private void COMPort_Sent(object sender, DataEventArgs e)
        {
            OutputBuffer = "";
        }
        #endregion 

        #region port communications 
        /// <summary>
        /// Forwards to the server without checking Listen; BaseDevice.SendToClients makes that
        /// check before calling.
        /// </summary>
        public void SendToClients(string Data)
        {
            ServerPort.SendData(Data);
        }
        
        /// <summary>
        /// Close runs first so the server, serial port and TCP link are shut down before the
        /// transports are disposed; an exception is traced, not rethrown.
        /// </summary>
        public void Dispose()
        {
            try
            {            
                Close();
                COMPort.Dispose();
                TCPPort.Dispose();
            }
            catch (Exception ex)
            {
                Trace.TraceError(string.Format("{0}: {1}",PortName, ex.Message));
            }
        }

        /// <summary>
        /// A new event-args object is made for each character.
        /// </summary>
        protected void OnCharacterReceived(char c)
        {
            if (CharacterReceived != null)
            {
                CharacterReceivedEventArgs a = new CharacterReceivedEventArgs();
                a.c = c;
                CharacterReceived(this, a);
            }
        }

        public bool Listening
        {
            get
            {
                return ServerPort.Active;
            }
        }
        /// <summary>
        /// The setter compares with the _Active field, not the getter's value, and acts only on a
        /// change: true calls Open and false calls Close. Because _Active is set before Open, a
        /// serial port still passes that Open's Close spin loop as active, so the loop can run its
        /// full 1000 counts unless the disconnect handler clears it first.
        /// </summary>
        public bool Active
        {
            get
            {
                if (this.PortType == UniversalPortType.TCP)
                    return TCPPort.Active; 
                return _Active;
            }
            set
            {
                if (_Active != value)
                { 
                    _Active = value;
                    if (value)
                        Open();
                    else
                        Close();
                }
            }
        }
        /// <summary>
        /// Always false for a serial port, even when it is open.
        /// </summary>
        public bool Connected
        {
            get
            {
                return ((PortType == UniversalPortType.TCP) && TCPPort.Active);
            }
        }

        /// <summary>
        /// Opens the port with the current settings.
        /// </summary>
        public void Open()
        {                      
            // Reopening starts from a shut state: server stopped, serial closed, TCP disconnected.
            Close();
            try
            {               
                // The server starts whatever PortType is set to. A failure is only written with
                // Trace.WriteLine, leaving LastError alone, and does not stop the main connection.
                if (this.Listen && ListenPort > 0)
                {
                    ServerPort.ListenPort = ListenPort;
                    ServerPort.Start();
                }
            }
            catch (Exception exs)
            {
                Trace.WriteLine(exs.Message);
            }

            try
            {
                if (PortType == UniversalPortType.TCP)
                {
                    // A second Open during a pending connect returns silently, without setting
                    // LastError.
                    if (Connecting)
                        return;
                    // Rejects a null or empty host; null == "" is false, so the non-short-circuit
                    // | is harmless here.
                    if (Host == null | Host == "")
                    {
                        ShowError("Host not set");
                        return;
                    }
                    // Zero and negative port numbers are rejected before any connect is attempted.
                    if (Port < 1)
                    {
                        ShowError("Invalid port number");
                        return;
                    }

                    Trace.TraceInformation(string.Format("{0}: Connecting to port {1} of {2}", PortName, Port, Host));
                    Connecting = true;
                    TCPPort.ConnectionTimeOut = ConnectionTimeOut;
                    TCPPort.Connect(Host, Port);
                    // Busy-waits for the connect; ts.Seconds is the seconds component, so the loop
                    // gives up after about 3 s, clears Connecting and records an error if the
                    // connection never came up.
                    var start = DateTime.Now;
                    while (!TCPPort.Active)
                    {
                        var ts = DateTime.Now.Subtract(start);
                        if (ts.Seconds > 2)
                        {
                            Connecting = false;
                            ShowError("Connection timed out");
                            return;
                        }
                    }
                }
                else
                { 
                    // Only 300, 1200, 2400, 4800 and 9600 are recognised; any other value, such as
                    // 19200 or 0, configures 9600.
                    switch (Baud)
                    {
                        case 300:
                            COMPort.BaudRate = SerialBaudRate.Baud300;
                            break;
                        case 1200:
                            COMPort.BaudRate = SerialBaudRate.Baud1200;
                            break;
                        case 2400:
                            COMPort.BaudRate = SerialBaudRate.Baud2400;
                            break;
                        case 4800:
                            COMPort.BaudRate = SerialBaudRate.Baud4800;
                            break;
                        case 9600:
                        default:
                            COMPort.BaudRate = SerialBaudRate.Baud9600;
                            break;
                    }

                    switch (Parity)
                    {
                        case UniversalParity.Odd:
                            COMPort.ParityBits = SerialParityBits.Odd;
                            break;
                        case  UniversalParity.Even:
                            COMPort.ParityBits = SerialParityBits.Even;
                            break;
                        default:
                            COMPort.ParityBits = SerialParityBits.No;
                            break;
                    }

                    // 5, 6 and 7 are mapped directly; every other value, including 0, gives 8 data
                    // bits.
                    switch (DataBits)
                    {
                        case 5:
                            COMPort.DataWidth = SerialDataWidth.Bits5;
                            break;
                        case 6:
                            COMPort.DataWidth = SerialDataWidth.Bits6;
                            break;
                        case 7:
                            COMPort.DataWidth = SerialDataWidth.Bits7;
                            break;
                        default:
                            COMPort.DataWidth = SerialDataWidth.Bits8;
                            break;
                    }

                    // The integer is cast straight to the library's enum. When the result is None
                    // the port is not opened and _Active is cleared.
                    COMPort.Port= (SerialCommPort)Port;
                    if (COMPort.Port!=SerialCommPort.None)
                        COMPort.Open();
                    else
                        _Active = false;
                }
                // Reached after a TCP connect succeeds, or after serial setup, even when
                // SerialCommPort.None left the port closed, and clears LastError.
                ShowError(string.Empty);
            }
            catch (Exception exp)
            {
                // Both flags are cleared so a later Open is not blocked by a stale Connecting.
                _Active = false;
                Connecting = false;
                ShowError(string.Format("Error opening port: '{0}'", exp.Message));
            }
        }

        /// <summary>
        /// Closes the listening server, the serial port and the TCP connection, each only if in use.
        /// </summary>
        public void Close()
        {
            try
            {
                // The server is stopped only when its own Active reports it running.
                if (Listening)
                {
                    ServerPort.Stop();
                }
            }
            catch (Exception exs)
            {
                ShowError(String.Format("Closing connections: {0}", exs.Message));
            }

            try
            {
                // The serial port is closed whatever PortType is. The loop then spins at most 1000
                // times while Active is true, which for TCP reflects the TCP link rather than the
                // serial port.
                COMPort.Close();
                int count = 0; 
                while (Active && count<1000)
                {
                    count++;
                };
            }
            catch (Exception exp)
            {
                ShowError(String.Format("Serial port error '{0}'", exp.Message));
            }

            try
            {
                // The wait polls for up to ConnectionTimeOut ms (2000 by default). The result is
                // only traced and does not reach LastError.
                if (TCPPort.Active)
                {
                    Trace.TraceInformation(string.Format("{0}: Closing TCP Port", PortName));
                    var count = 0;
                    TCPPort.Disconnect();
                    var start = DateTime.Now;
                    while (TCPPort.Active && DateTime.Now.Subtract(start).TotalMilliseconds < ConnectionTimeOut)
                    {
                        count++;
                    }
                    if (TCPPort.Active)
                        Trace.TraceError(string.Format("{0}: Port did not close", PortName));
                    else
                        Trace.TraceInformation(string.Format("{0}: Port closed", PortName));
                }
            }
            catch (Exception ex)
            {
                ShowError(string.Format("{0}: {1}", PortName, ex.Message));
            }
        }
        /// <summary>
        /// A null or empty message clears LastError without tracing. Otherwise PortName is
        /// prefixed, so PortName "Scale1" with "Invalid port number" gives "Scale1: Invalid port
        /// number".
        /// </summary>
        protected void ShowError(string errorMsg)
        {
            if (string.IsNullOrEmpty(errorMsg))
            {
                LastError = string.Empty;
                return;
            }
            LastError = string.Format("{0}: {1}", PortName, errorMsg);
            Trace.TraceError(LastError);
        }

        /// <summary>
        /// Nothing is sent, and no error is recorded, while Active is false; for TCP the client's
        /// own Active is checked again before Send.
        /// </summary>
        public void SendData(String Data)
        {
            if (Active)
            {
                Trace.TraceInformation(string.Format("{0}: Sending '{1}'",PortName, Data));
                if (PortType == UniversalPortType.TCP)
                {
                    if (TCPPort.Active)
                        TCPPort.Send(Data);
                }
                else
                {
                    COMPort.SendAsciiString(Data);
                }
            }

        }

        #endregion
    }

}
