/*
 * Holds a mutable snapshot of download progress, made up of bytes downloaded, total bytes and
 * percentage. Its backing fields are hidden from the debugger, so only the properties appear
 * there.
 */
using System.Diagnostics;
using System.Runtime.ExceptionServices;

namespace LannoRex.Api;

public class DownloadUpdateTaskAsyncProgress
{
	[DebuggerBrowsable(DebuggerBrowsableState.Never)]
	private long downloadedBytes;
	[DebuggerBrowsable(DebuggerBrowsableState.Never)]
	private int progressPercentage;
	[DebuggerBrowsable(DebuggerBrowsableState.Never)]
	private long totalBytes;

	public long DownloadedBytes { get => downloadedBytes; set => downloadedBytes = value; }
	public int ProgressPercentage { get => progressPercentage; set => progressPercentage = value; }
	public long TotalBytes { get => totalBytes; set => totalBytes = value; }
}
