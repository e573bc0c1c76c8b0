using System;
using System.Collections.Generic;
using LannoRex.Api;

// The channel that hands an update over to the updater process (UpdateController.runUpdaterProcess*).
// It holds what the controller gives it; opening the channel is not written yet.
internal sealed class UpdaterChannel
{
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

    public void AddUpdate(string downloadedFilePath, string installerName, string installerLocation, Version version, string summary, string customData)
    {
        updates.Add(new object[] { downloadedFilePath, installerName, installerLocation, version, summary, customData });
    }

    public IDisposable Open(string portName, out int serverReady)
    {
        throw new NotSupportedException("The updater channel is not written yet.");
    }
}
