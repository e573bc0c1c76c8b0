/*
 * Wraps a registry key handle that is closed with RegCloseKey. The parameterless constructor owns
 * its handle, while Attach wraps an existing handle without ownership, so disposing that wrapper
 * never closes the key.
 */
using System;

using Microsoft.Win32.SafeHandles;

class SafeOwnedHandle : SafeHandleZeroOrMinusOneIsInvalid
{
    internal static SafeOwnedHandle Attach(IntPtr handle)
    {
        return new SafeOwnedHandle(handle);
    }

    internal SafeOwnedHandle() : base(true)
    {
    }

    private SafeOwnedHandle(IntPtr handle) : base(false)
    {
        SetHandle(handle);
    }

    protected override bool ReleaseHandle()
    {
        // Release counts as successful only when RegCloseKey returns 0, ERROR_SUCCESS.
        return (NativeMethods.RegCloseKey(handle) == 0);
    }
}
