// Stands in for ZylSoft.Serial, a commercial serial-port library that cannot be had here. It holds only
// the members SolleNia.Communications.Port.UniversalPort calls and does the real work over
// System.IO.Ports. COM number n opens the device path named by the environment variable
// ZYLSOFT_SERIAL_COMn (e.g. one end of a socat pty pair), else "COMn" on Windows and /dev/ttySn-1
// elsewhere. Mono's SerialPort cannot open a pseudo-terminal ("Inappropriate ioctl for device"), so
// when it refuses the path the device is read and written as a plain file.
using System;
using System.IO;
using System.IO.Ports;
using System.Text;
using System.Threading;

namespace ZylSoft.Serial
{
    public enum SerialBaudRate { Baud300 = 300, Baud1200 = 1200, Baud2400 = 2400, Baud4800 = 4800, Baud9600 = 9600 }

    public enum SerialParityBits { No, Odd, Even }

    public enum SerialDataWidth { Bits5 = 5, Bits6 = 6, Bits7 = 7, Bits8 = 8 }

    /// <summary>COM port number, cast from the number; None (0) means no port.</summary>
    public enum SerialCommPort { None = 0 }

    public class ConnectionEventArgs : EventArgs { }

    public class DataEventArgs : EventArgs
    {
        public DataEventArgs(byte[] buffer) { Buffer = buffer; }
        public byte[] Buffer { get; }
    }

    public class SerialPort : IDisposable
    {
        private System.IO.Ports.SerialPort? serial;
        private Stream? stream;

        public event EventHandler<ConnectionEventArgs>? Connected;
        public event EventHandler<ConnectionEventArgs>? Disconnected;
        public event EventHandler<DataEventArgs>? Received;
        public event EventHandler<DataEventArgs>? Sent;

        public SerialBaudRate BaudRate { get; set; } = SerialBaudRate.Baud9600;
        public SerialParityBits ParityBits { get; set; } = SerialParityBits.No;
        public SerialDataWidth DataWidth { get; set; } = SerialDataWidth.Bits8;
        public SerialCommPort Port { get; set; }

        public static string DevicePath(SerialCommPort port)
        {
            int n = (int)port;
            string? path = Environment.GetEnvironmentVariable("ZYLSOFT_SERIAL_COM" + n);
            if (!string.IsNullOrEmpty(path)) return path!;
            return Environment.OSVersion.Platform == PlatformID.Win32NT ? "COM" + n : "/dev/ttyS" + (n - 1);
        }

        public void Open()
        {
            Close();
            string path = DevicePath(Port);
            Parity parity = ParityBits == SerialParityBits.Odd ? Parity.Odd : ParityBits == SerialParityBits.Even ? Parity.Even : Parity.None;
            var port = new System.IO.Ports.SerialPort(path, (int)BaudRate, parity, (int)DataWidth, StopBits.One);
            try
            {
                port.Open();
                serial = port;
                stream = port.BaseStream;
            }
            catch (IOException)
            {
                stream = new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1);
            }
            Stream s = stream;
            new Thread(() => ReadLoop(s)) { IsBackground = true, Name = path }.Start();
            Connected?.Invoke(this, new ConnectionEventArgs());
        }

        /// <summary>Raises Received for each chunk read until the stream is closed or replaced.</summary>
        private void ReadLoop(Stream s)
        {
            var buffer = new byte[256];
            try
            {
                int n;
                while ((n = s.Read(buffer, 0, buffer.Length)) > 0 && s == stream)
                {
                    var data = new byte[n];
                    Array.Copy(buffer, data, n);
                    Received?.Invoke(this, new DataEventArgs(data));
                }
            }
            catch (Exception) { }
        }

        public void Close()
        {
            Stream? s = stream;
            if (s == null) return;
            stream = null;
            try
            {
                if (serial != null) serial.Close();
                else s.Dispose();
            }
            finally
            {
                serial = null;
                Disconnected?.Invoke(this, new ConnectionEventArgs());
            }
        }

        public void SendAsciiString(string text)
        {
            Stream s = stream ?? throw new InvalidOperationException("Serial port is not open");
            byte[] data = Encoding.ASCII.GetBytes(text);
            s.Write(data, 0, data.Length);
            s.Flush();
            Sent?.Invoke(this, new DataEventArgs(data));
        }

        public void Dispose()
        {
            Close();
        }
    }
}
