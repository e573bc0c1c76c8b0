using SolleNia.Communications.Port;
using System;
using System.Diagnostics;

namespace SolleNia.Communications.Devices
{
    /// <summary>
    /// Base for devices on a UniversalPort: it collects incoming characters into InputBuffer and
    /// hands full lines to ProcessInputBuffer.
    /// </summary>
    public class BaseDevice
    {
        bool _Started;
        UniversalPort _port;
        
        #region device comms
        public string InputBuffer;
        #endregion

        public bool Started { get { return _Started; } }
        public string LastError { get; protected set; }
        #region constructors 
        public BaseDevice()
        {
            _port = null;
            _Started = false;
        }
        /// <summary>
        /// Unsubscribes from the port but leaves the port itself open and undisposed, since the
        /// port is assigned from outside.
        /// </summary>
        public virtual void Dispose()
        {
            try
            {
                Stop();
                DisconnectFromPort();
                _port = null;
            }
            catch (Exception ex)
            {
                ShowError(ex.Message);
            }
        }
        #endregion 

        #region Logging 
        protected virtual void AddInfoMsg(string Msg)
        {
            Trace.TraceInformation(Msg);
        }
        protected  virtual void AddErrorMsg(string Msg)
        {
            LastError = Msg;
            Trace.TraceError(Msg);
        }

        protected virtual void AddWarningMsg(string Msg)
        {
            Trace.TraceWarning(Msg);
        }
    
        #endregion

        #region device control 

        /// <summary>
        /// False when no port is assigned.
        /// </summary>
        public bool Connected
        {
            get
            {
                if (Port == null)
                    return false;
                return Port.Active;
            }
        }
        public virtual void Start()
        { 
            _Started = true; 
        }
        public virtual  void Stop() 
        {
            _Started = false;
        }

        /// <summary>
        /// Send a string to any clients connected to the port's listening server.
        /// </summary>
        protected virtual void SendToClients(string Data)
        {
            try
            {
                if ((Port != null) && Port.Listen)
                {
                    Port.SendToClients(Data);
                }
            }
            catch { }
        }

        protected virtual void ShowError(string Msg)
        {
            AddErrorMsg(Msg);
            Trace.WriteLine(string.Format("Device Error: {0}", Msg));
        }

        /// <summary>
        /// Reassigning the same port does nothing; a different one first drops the old
        /// subscription, so a device never listens to two ports or subscribes twice.
        /// </summary>
        public UniversalPort Port
        {
            get { return _port; }
            set
            {
                if (_port != value)
                {
                    DisconnectFromPort();
                    _port = value;
                    ConnectToPort(value);
                }
            }
        }
        /// <summary>
        /// Called when assigning a port. Subscribes to character data being received.
        /// </summary>
        private void ConnectToPort(UniversalPort DataPort)
        {
            // Subscribes through _port, which the setter has already set to DataPort.
            if (DataPort != null)
            {                
                _port.CharacterReceived += _port_CharacterReceived;
            }
        }
        /// <summary>
        /// Called before assigning a new port. Unsubscribes from the current port.
        /// </summary>
        private void DisconnectFromPort()
        {
            if (_port != null)
            { 
                _port.CharacterReceived -= _port_CharacterReceived;
            }
        }

        private void _port_CharacterReceived(object sender, CharacterReceivedEventArgs e)
        {
            CharacterReceived(e.c);
        }

        /// <summary>
        /// Called whenever a character is received from the port. Override to add additional response to port data input.
        /// STX clears the input buffer, carriage return or '#' processes it, and any other character
        /// except new line is appended to it.
        /// </summary>
        protected virtual void CharacterReceived(char c)
        {
            // STX starts a new message, throwing away any partial data.
            if (c == (char)0x2)
            {
                InputBuffer = "";
                return;
            }
             // Both carriage return and '#' end a message; the terminator is not added to the
             // buffer.
             if ((c == '\r') || (c == '#'))
            {
                ProcessInputBuffer();
                return;
            }
            // New line is dropped so CR LF endings produce a single processed message.
            if (c != '\n')
            {
             
                InputBuffer += c;
            }
        }
        /// <summary>
        /// Processes the received data. Override to handle the input buffer; the base clears it.
        /// </summary>
        protected virtual void ProcessInputBuffer()
        { 
            InputBuffer = "";
        }

        public virtual void SendData(string Data)
        { 
            if (_port != null)
                _port.SendData(Data);
        }
        #endregion 
    }
}
