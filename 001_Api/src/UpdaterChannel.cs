/*
 * Collects the settings given to the constructor and the updates added through AddUpdate, then
 * serves them once over TCP. Open starts a background thread that accepts connections until one
 * presents the expected port id, writes the whole payload, and stops after a single reply byte.
 * The payload is built only when that connection arrives, so every AddUpdate call must come before
 * the updater connects, and the list has no lock. Disposing the object Open returns stops the
 * listener, which ends a waiting Serve.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using LannoRex.Api;

// The controller's half of the channel that hands an update over to the updater process (UpdateController.runUpdaterProcess*).
// Open listens on a loopback port (returned through port); the updater started with "{portId}" "{port}" connects,
// sends the port id, reads the update data and answers with one byte once it is ready, which sets the
// "LannoRex_UpdaterServiceReady_{portId}" event the controller waits on.
internal sealed class UpdaterChannel
{
    /// <summary>
    /// Each entry holds the six AddUpdate arguments in call order, and Write sends them as strings.
    /// </summary>
    private readonly List<object[]> updates = new List<object[]>();

    public UpdaterChannel(LayoutMode mode, int? waitForProcessId, ApplyUpdateOptions options, Version customerVersion,
        string exeImagePath, string commandLine, string culture, string uiCulture, Guid applicationId, byte[] encryptedSerData)
    {
        Mode = mode;
        WaitForProcessId = waitForProcessId;
        Options = options;
        CustomerVersion = customerVersion;
        ExeImagePath = exeImagePath;
        CommandLine = commandLine;
        Culture = culture;
        UICulture = uiCulture;
        ApplicationId = applicationId;
        EncryptedSerData = encryptedSerData;
    }

    public LayoutMode Mode { get; }
    public int? WaitForProcessId { get; }
    public ApplyUpdateOptions Options { get; }
    public Version CustomerVersion { get; }
    public string ExeImagePath { get; }
    public string CommandLine { get; }
    public string Culture { get; }
    public string UICulture { get; }
    public Guid ApplicationId { get; }
    public byte[] EncryptedSerData { get; }

    public void AddUpdate(string downloadedFilePath, string signature, string installerLocation, Version version, string summary, string customData)
    {
        updates.Add(new object[] { downloadedFilePath, signature, installerLocation, version, summary, customData });
    }

    public IDisposable Open(string portName, out int port)
    {
        // The id is the text after the first '.', so "LannoRex.42" gives "42". A name without '.'
        // is used whole, because IndexOf returns -1.
        string portId = portName.Substring(portName.IndexOf('.') + 1);
        var ready = new EventWaitHandle(false, EventResetMode.AutoReset,
            string.Format(CultureInfo.InvariantCulture, @"LannoRex_UpdaterServiceReady_{0}", portId));
        // Port 0 lets the system pick a free loopback port, which is read back after Start.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        port = ((IPEndPoint)listener.LocalEndpoint).Port;
        // A background thread does not keep the process alive if the updater never connects.
        var serving = new Thread(() => Serve(listener, portId, ready)) { IsBackground = true };
        serving.Start();
        return new Port(listener, ready);
    }

    private void Serve(TcpListener listener, string portId, EventWaitHandle ready)
    {
        try {
            while (true) {
                using (TcpClient client = listener.AcceptTcpClient())
                using (NetworkStream stream = client.GetStream()) {
                    var reader = new BinaryReader(stream);
                    // A client sending another id is dropped and the loop waits for the next one;
                    // only the first matching client is served.
                    if (reader.ReadString() != portId)
                        continue;
                    var writer = new BinaryWriter(stream);
                    Write(writer);
                    writer.Flush();
                    // Only a reply byte of 1 sets the event. Any other byte ends serving without
                    // it, and a connection that closes early throws and lands in the catch.
                    if (reader.ReadByte() == 1)
                        ready.Set();
                    return;
                }
            }
        } catch (Exception ex) when (ex is IOException || ex is SocketException || ex is ObjectDisposedException) {
            // the channel was closed or the updater went away: the controller sees the updater process end
        }
    }

    private void Write(BinaryWriter writer)
    {
        // The order of these writes is the wire format the updater must read back. BinaryWriter
        // writes ints as 4 bytes and strings with a length prefix. A null WaitForProcessId goes as
        // 0 and null strings go as empty ones.
        writer.Write((int)Mode);
        writer.Write(WaitForProcessId ?? 0);
        writer.Write((int)Options);
        writer.Write(CustomerVersion?.ToString() ?? string.Empty);
        writer.Write(ExeImagePath ?? string.Empty);
        writer.Write(CommandLine ?? string.Empty);
        writer.Write(Culture ?? string.Empty);
        writer.Write(UICulture ?? string.Empty);
        writer.Write(ApplicationId.ToString("D"));
        // The byte count comes before the raw bytes so the reader knows how many to take. Null
        // data is sent as count 0 with no bytes.
        writer.Write(EncryptedSerData?.Length ?? 0);
        writer.Write(EncryptedSerData ?? new byte[0]);
        // the updater unpacks the packages with this library's own archive reader
        writer.Write(typeof(UpdaterChannel).Assembly.Location);
        // The update count is followed by six strings per update, so 2 updates send 2 and then 12
        // strings; a Version goes in its dotted text form.
        writer.Write(updates.Count);
        foreach (object[] update in updates)
            foreach (object field in update)
                writer.Write(Convert.ToString(field, CultureInfo.InvariantCulture) ?? string.Empty);
    }

    private sealed class Port : IDisposable
    {
        private readonly TcpListener listener;
        private readonly EventWaitHandle ready;

        public Port(TcpListener listener, EventWaitHandle ready)
        {
            this.listener = listener;
            this.ready = ready;
        }

        public void Dispose()
        {
            // Stopping the listener makes a pending AcceptTcpClient throw, and Serve's catch
            // absorbs that.
            listener.Stop();
            ready.Dispose();
        }
    }
}
