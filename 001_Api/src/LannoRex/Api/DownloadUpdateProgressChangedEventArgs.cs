/*
 * Progress arguments for an update download that add the counts of bytes received and expected to
 * the standard percentage and user state.
 */
using System.ComponentModel;

namespace LannoRex.Api;

public class DownloadUpdateProgressChangedEventArgs : ProgressChangedEventArgs
{
	private long downloadedBytes, totalBytes;

	internal DownloadUpdateProgressChangedEventArgs(int progressPercentage, long downloadedBytes, long totalBytes, object userState) : base(progressPercentage, userState)
	{
		this.downloadedBytes = downloadedBytes;
		this.totalBytes = totalBytes;
	}

	public long DownloadedBytes => downloadedBytes;

	public long TotalBytes => totalBytes;
}
