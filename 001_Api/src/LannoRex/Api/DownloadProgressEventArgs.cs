/*
 * Carries event data for download progress: the bytes received so far and the expected total, both
 * settable after construction.
 */
using System;


namespace LannoRex.Api
{
    internal class DownloadProgressEventArgs : EventArgs
    {
        private long bytesDownloaded;

        private long totalBytes;

        public long BytesDownloaded
        {
            get { return bytesDownloaded; }
            set { bytesDownloaded = value; }
        }

        public long TotalBytes
        {
            get { return totalBytes; }
            set { totalBytes = value; }
        }


        /// <summary>
        /// Both values are stored as given, with no range check, so a total of -1 passes through
        /// unchanged.
        /// </summary>
        public DownloadProgressEventArgs(long bytesReceived, long bytesTotal)
        {
            BytesDownloaded = bytesReceived;
            TotalBytes = bytesTotal;
        }
    }


}
