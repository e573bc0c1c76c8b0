/*
 * Owned handle wrapper released through NativeMethods.CloseHandle; zero and minus one count as
 * invalid and are never released.
 */
using Microsoft.Win32.SafeHandles;

class SafeCloseHandle : SafeHandleZeroOrMinusOneIsInvalid
{
    public SafeCloseHandle() : base(true)
    {
    }

    protected override bool ReleaseHandle()
    {
        return NativeMethods.CloseHandle(handle);
    }
}
