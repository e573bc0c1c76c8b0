/*
 * Passes a nonzero Token to CloseHandle and then zeroes it, so a repeated release skips the call.
 */
using System;

partial class UpdateDownloader
{
    private partial class ImpersonationContext
    {
        private void ReleaseToken()
        {
            if (Token != IntPtr.Zero)
            {
                CloseHandle(Token);
                Token = IntPtr.Zero;
            }
        }
    }
}
