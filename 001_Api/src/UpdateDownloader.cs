/*
 * Supplies the file-system side of UpdateDownloader2: a cache check by File.Exists, copying update
 * files into a stream, and treating a missing file as fatal. CopyContent packs its arguments into
 * a FileCopyState and runs CopyToOutput. It runs directly, or under a token that
 * ImpersonationContext obtains through LogonUser when a user name is set. CopyToOutput resumes at
 * the requested offset, honours the owner's cancellation flag and reports progress to the owner in
 * 64 KiB steps.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Net;
using System.Security.Principal;
using System.Runtime.InteropServices;

partial class UpdateDownloader : UpdateDownloader2
{
    internal UpdateDownloader(string userName, string password, string domain, ScaleMode mode, Guid? applicationId, string publicKey, string sourceLocation, IList<LannoRex.Api.UpdateInformation> updates) : base(userName, password, domain, mode, applicationId, publicKey, sourceLocation, updates)
    {
    }

    protected override bool IsFileCached(string file)
    {
        return File.Exists(file);
    }

    /// <summary>
    /// processed is the byte offset to resume from; the return value is the number of bytes copied
    /// by this call, not the new offset.
    /// </summary>
    protected override long CopyContent(string file, Stream stream, long processed)
    {
        FileCopyState sState = new FileCopyState();

        sState.FilePath = file;
        sState.StartOffset = processed;
        sState.Owner = this;
        sState.Output = stream;
        sState.BytesWritten = 0;

        // Without a user name the copy runs under the current process identity.
        if (string.IsNullOrEmpty(UserName))
        {
            sState.CopyToOutput();
            return sState.BytesWritten;
        }

        // Logon happens in the constructor, so bad credentials throw Win32Exception here before
        // any byte is copied.
        using (ImpersonationContext sUser = new ImpersonationContext(UserName,
                                                                     Domain,
                                                                     Password,
                                                                     sState.FilePath))
        {
            // RunImpersonated runs CopyToOutput synchronously under the logged-on token, so
            // BytesWritten is final when it returns.
            WindowsIdentity.RunImpersonated(sUser.Identity.AccessToken, new Action(sState.CopyToOutput));
        }

        return sState.BytesWritten;
    }

    protected override bool IsFatalException(Exception ex)
    {
        // A missing file ends the download at once; every other exception is left to the base
        // class.
        if (ex is FileNotFoundException)
        {
            return true;
        }

        return base.IsFatalException(ex);
    }

    private partial class ImpersonationContext : IDisposable
    {
        IntPtr Token;

        [DllImport("advapi32.dll", EntryPoint = "LogonUser", SetLastError = true)]
        static extern bool LogonUser(string user, string domain, string password, int logon, int provider, ref IntPtr token);

        [DllImport("kernel32.dll", EntryPoint = "CloseHandle", CharSet = CharSet.Auto)]
        static extern bool CloseHandle(IntPtr token);

        public WindowsIdentity Identity = null;

        public ImpersonationContext()
        {
            Identity = WindowsIdentity.GetCurrent();
        }

        public ImpersonationContext(string user, string domain, string password, string target)
        {
            Logon(user, domain, password, target);
        }

        public void Logon(string user, string domain, string password, string target)
        {
            // Any previous identity is disposed first, so Logon can be called again on the same
            // context.
            if (Identity != null)
            {
                Identity.Dispose();

                Identity = null;
            }

            try
            {
                Token = new IntPtr(0);

                ReleaseToken();

                Token = IntPtr.Zero;

                // An empty user means the current Windows identity, with no LogonUser call.
                if (string.IsNullOrEmpty(user) == true)
                {
                    Identity = WindowsIdentity.GetCurrent(false);
                }
                else
                {
                    bool bResult;

                    // Logon type 2 is LOGON32_LOGON_INTERACTIVE and is used for a local target.
                    // Type 9 is LOGON32_LOGON_NEW_CREDENTIALS, which keeps the local identity and
                    // applies the given credentials only to outgoing network access.
                    if (IsServerLocal(target) == true)
                    {
                        bResult = LogonUser(user, domain, password, 2, 0, ref Token);
                    }
                    else
                    {
                        bResult = LogonUser(user, domain, password, 9, 0, ref Token);
                    }

                    // The Win32 error code is read right after the failed call, which SetLastError
                    // on the import makes possible.
                    if (bResult != true)
                    {
                        int iError = Marshal.GetLastWin32Error();

                        throw new System.ComponentModel.Win32Exception(iError);
                    }

                    Identity = new WindowsIdentity(Token);
                }
            }
            catch
            {
                throw;
            }
        }

        void IDisposable.Dispose()
        {
            ReleaseToken();
        }

        /// <summary>
        /// A target is local when any address its host resolves to is loopback or equals an address
        /// of this machine's host name. Any parse or DNS failure yields false, so the remote logon
        /// type is chosen.
        /// </summary>
        static bool IsServerLocal(string target)
        {
            bool bLocal = false;

            try
            {
                Uri uTarget = new Uri(target);

                System.Net.IPAddress[] ipTarget = System.Net.Dns.GetHostAddresses(uTarget.Host);
                System.Net.IPAddress[] ipLocal = System.Net.Dns.GetHostAddresses(System.Net.Dns.GetHostName());

                foreach (System.Net.IPAddress ipRemote in ipTarget)
                {
                    // Loopback is checked first so localhost matches without relying on the local
                    // host's address list.
                    if (System.Net.IPAddress.IsLoopback(ipRemote) == true)
                    {
                        bLocal = true;

                        break;
                    }

                    foreach (System.Net.IPAddress ipCurrent in ipLocal)
                    {
                        if (ipRemote.Equals(ipCurrent) == true)
                        {
                            bLocal = true;

                            break;
                        }
                    }

                    if (bLocal == true)
                    {
                        break;
                    }
                }
            }
            catch (System.Exception)
            {
            }

            return bLocal;
        }
    }

    /// <summary>
    /// Holds the arguments and result of one copy so that a parameterless Action can run it under
    /// impersonation.
    /// </summary>
    private sealed class FileCopyState
    {
        public string FilePath;
        public long StartOffset;
        public UpdateDownloader Owner;
        public Stream Output;
        /// <summary>
        /// Counts bytes not yet reported while copying, then is replaced with the total bytes
        /// copied.
        /// </summary>
        public long BytesWritten;

        public FileCopyState()
        {
        }

        internal void CopyToOutput()
        {
            using (FileStream fsLocal = new FileStream(FilePath, FileMode.Open, FileAccess.Read))
            {
                long lFileSize = fsLocal.Length;

                const int BufferSize = 4096;
                const int ProgressInterval = 65536;

                byte[] bBuffer = new byte[BufferSize];

                long lPosition = StartOffset;

                // Seeking to StartOffset resumes a partly copied file. An offset at or past the
                // end reads nothing, reports no progress and returns 0.
                fsLocal.Seek(StartOffset, SeekOrigin.Begin);

                int iRead;

                while ((iRead = fsLocal.Read(bBuffer, 0, BufferSize)) > 0)
                {
                    // Cancellation is checked after each read, so the chunk just read is dropped
                    // and not counted.
                    if (Owner.IsCancelled == true)
                    {
                        break;
                    }

                    Output.Write(bBuffer, 0, iRead);

                    BytesWritten += iRead;

                    // Progress is raised once per full 64 KiB. For example, from offset 0, sixteen
                    // 4096-byte reads reach exactly 65536 and report nothing. The seventeenth
                    // makes 69632, reports position 65536 and leaves 4096 pending.
                    while (BytesWritten > ProgressInterval)
                    {
                        lPosition += ProgressInterval;
                        BytesWritten -= ProgressInterval;

                        Owner.RaiseProgress(lPosition, lFileSize);
                    }
                }

                // The remainder is reported at the end, so a 10000-byte file copied from 0 gets a
                // single report of 10000 out of 10000.
                if (BytesWritten > 0)
                {
                    lPosition += BytesWritten;

                    Owner.RaiseProgress(lPosition, lFileSize);
                }

                // lPosition now equals StartOffset plus everything written, so this gives the
                // total copied by this call.
                BytesWritten = lPosition - StartOffset;
            }
        }
    }
}
