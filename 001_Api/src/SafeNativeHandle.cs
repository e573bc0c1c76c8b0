/*
 * Owned handle wrapper released through NativeMethods.FreeHandle; its private constructor leaves
 * creation to interop marshalling.
 */
using Microsoft.Win32.SafeHandles;

class SafeNativeHandle : SafeHandleZeroOrMinusOneIsInvalid
{
    private SafeNativeHandle() : base(true)
    {
    }

    protected override bool ReleaseHandle()
    {
        return NativeMethods.FreeHandle(handle);
    }
}
