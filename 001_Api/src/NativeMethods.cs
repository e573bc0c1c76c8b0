// NativeMethods: the Win32 calls the library makes (advapi32, kernel32, user32, shell32) are not to be had
// under Mono on Linux. Each member below keeps the signature its callers use but does the same work through
// managed .NET APIs: Microsoft.Win32.Registry for the registry, WaitHandle for waits, Environment.OSVersion
// for the version check, DriveInfo for volumes, NamedPipeClientStream for pipes, Screen for the task bar.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.IO;
using System.IO.Pipes;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Microsoft.Win32.SafeHandles;

internal static class NativeMethods
{
    /// <summary>
    /// These are the Win32 status values the registry members return, so callers can test results
    /// as they would with the native calls.
    /// </summary>
    private const int ERROR_SUCCESS = 0;
    private const int ERROR_FILE_NOT_FOUND = 2;
    private const int ERROR_MORE_DATA = 234;
    private const int ERROR_NO_MORE_ITEMS = 259;

    /// <summary>
    /// KeyOf maps this predefined handle to Registry.LocalMachine. That key is never put in
    /// openKeys, so RegCloseKey never closes it.
    /// </summary>
    internal static readonly IntPtr HKEY_LOCAL_MACHINE = new IntPtr(unchecked((int)0x80000002));

    // registry handles handed out by RegOpenKeyEx, mapped to the managed keys behind them
    private static readonly Dictionary<IntPtr, RegistryKey> openKeys = new Dictionary<IntPtr, RegistryKey>();
    /// <summary>
    /// Handle values start at 0x1000 and each RegOpenKeyEx takes the next one, so a value is never
    /// reused while the process runs.
    /// </summary>
    private static int nextKey = 0x1000;

    /// <summary>
    /// Unknown handles, including ones already closed, give null. Callers turn that into 6, or into
    /// ERROR_FILE_NOT_FOUND in RegOpenKeyEx.
    /// </summary>
    private static RegistryKey KeyOf(SafeHandle hkey)
    {
        IntPtr h = hkey.DangerousGetHandle();
        if (h == HKEY_LOCAL_MACHINE)
            return Registry.LocalMachine;
        lock (openKeys)
            return openKeys.TryGetValue(h, out RegistryKey key) ? key : null;
    }

    internal static int RegOpenKeyEx(SafeOwnedHandle hkey, string subKey, int options, int samDesired, out SafeOwnedHandle result)
    {
        result = new SafeOwnedHandle();
        RegistryKey parent = KeyOf(hkey);
        RegistryKey key;
        try {
            // The subkey opens writable only when samDesired has every bit of 0x20006 set. A null
            // parent yields no key.
            key = parent?.OpenSubKey(subKey, (samDesired & 0x20006) == 0x20006);
        } catch (System.Security.SecurityException) {
            // A SecurityException from the open is reported as 5 instead of being thrown on.
            return 5;
        }
        if (key == null)
            return ERROR_FILE_NOT_FOUND;
        IntPtr h;
        lock (openKeys) {
            // The handle number is taken and registered under the lock, so two concurrent opens
            // never get the same value.
            h = new IntPtr(nextKey++);
            openKeys[h] = key;
        }
        // SetHandle is not public on SafeHandle, so reflection places the handle number into the
        // caller's handle object.
        typeof(SafeHandle).GetMethod("SetHandle", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
            .Invoke(result, new object[] { h });
        return ERROR_SUCCESS;
    }

    // Releases a key opened by RegOpenKeyEx (SafeOwnedHandle releases its handle through here).
    internal static int RegCloseKey(IntPtr handle)
    {
        RegistryKey key;
        lock (openKeys) {
            // An unknown or already removed handle is ignored and still reports 0.
            if (!openKeys.TryGetValue(handle, out key))
                return 0;
            openKeys.Remove(handle);
        }
        // The managed key is closed after its entry is gone, so no later lookup can return a
        // closed key.
        key.Close();
        return 0;
    }

    private static int QueryValue(SafeOwnedHandle hkey, string name, out uint type, out object value)
    {
        type = 0;
        value = null;
        RegistryKey key = KeyOf(hkey);
        if (key == null)
            return 6;
        // DoNotExpandEnvironmentNames returns expandable strings as stored. A missing value comes
        // back null and gives ERROR_FILE_NOT_FOUND.
        value = key.GetValue(name, null, RegistryValueOptions.DoNotExpandEnvironmentNames);
        if (value == null)
            return ERROR_FILE_NOT_FOUND;
        type = (uint)key.GetValueKind(name);
        return ERROR_SUCCESS;
    }

    private static byte[] ValueBytes(uint type, object value)
    {
        // Values are laid out as byte buffers: integers in machine byte order, and strings as
        // UTF-16 with one terminating null. Multi-strings are joined by nulls and end with two, so
        // {"a","b"} becomes "a\0b\0\0", which is 10 bytes.
        switch ((RegistryValueKind)type) {
            case RegistryValueKind.DWord: return BitConverter.GetBytes(Convert.ToInt32(value));
            case RegistryValueKind.QWord: return BitConverter.GetBytes(Convert.ToInt64(value));
            case RegistryValueKind.Binary: return (byte[])value;
            case RegistryValueKind.MultiString: return Encoding.Unicode.GetBytes(string.Join("\0", (string[])value) + "\0\0");
            default: return Encoding.Unicode.GetBytes(Convert.ToString(value) + "\0");
        }
    }

    internal static int RegQueryValueEx(SafeOwnedHandle hkey, string name, IntPtr reserved, out uint type, IntPtr data, ref uint dataSize)
    {
        int r = QueryValue(hkey, name, out type, out object value);
        // This overload only measures: dataSize becomes the number of bytes the value needs, and
        // nothing is written to data.
        if (r == ERROR_SUCCESS)
            dataSize = (uint)ValueBytes(type, value).Length;
        return r;
    }

    internal static int RegQueryValueEx(SafeOwnedHandle hkey, string name, IntPtr reserved, out uint type, ref int data, ref uint dataSize)
    {
        // The value passes through a 4-byte buffer, so a DWord of 7 gives data 7. A value longer
        // than 4 bytes, or a dataSize below 4, gives ERROR_MORE_DATA and data 0 from the untouched
        // buffer.
        byte[] bytes = new byte[4];
        int r = RegQueryValueEx(hkey, name, reserved, out type, bytes, ref dataSize);
        data = BitConverter.ToInt32(bytes, 0);
        return r;
    }

    internal static int RegQueryValueEx(SafeOwnedHandle hkey, string name, IntPtr reserved, out uint type, ref long data, ref uint dataSize)
    {
        // This works like the 4-byte overload with an 8-byte buffer, which fits a QWord.
        byte[] bytes = new byte[8];
        int r = RegQueryValueEx(hkey, name, reserved, out type, bytes, ref dataSize);
        data = BitConverter.ToInt64(bytes, 0);
        return r;
    }

    internal static int RegQueryValueEx(SafeOwnedHandle hkey, string name, IntPtr reserved, out uint type, char[] data, ref uint dataSize)
    {
        // The array receives the value's UTF-16 units. A string "ab" needs 6 bytes with its
        // terminator, so data must hold at least 3 chars.
        byte[] bytes = new byte[data.Length * 2];
        int r = RegQueryValueEx(hkey, name, reserved, out type, bytes, ref dataSize);
        Buffer.BlockCopy(bytes, 0, data, 0, bytes.Length);
        return r;
    }

    internal static int RegQueryValueEx(SafeOwnedHandle hkey, string name, IntPtr reserved, out uint type, byte[] data, ref uint dataSize)
    {
        int r = QueryValue(hkey, name, out type, out object value);
        if (r != ERROR_SUCCESS)
            return r;
        byte[] bytes = ValueBytes(type, value);
        // room is the capacity the caller states, and both it and the array's real length must fit
        // the value. dataSize reports the needed size in either case, so after ERROR_MORE_DATA a
        // caller can retry with that size; data is left untouched.
        uint room = dataSize;
        dataSize = (uint)bytes.Length;
        if (data == null || room < bytes.Length || data.Length < bytes.Length)
            return ERROR_MORE_DATA;
        Buffer.BlockCopy(bytes, 0, data, 0, bytes.Length);
        return ERROR_SUCCESS;
    }

    internal static int RegQueryInfoKey(SafeOwnedHandle hkey, StringBuilder className, ref uint classLength, IntPtr reserved,
        out uint subKeys, out uint maxSubKeyLength, out uint maxClassLength, out uint values, out uint maxValueNameLength,
        out uint maxValueLength, IntPtr securityDescriptor, IntPtr lastWriteTime)
    {
        // Only the subkey count, the longest subkey name length and the value count are filled.
        // The class and the other maximum lengths stay 0, and className is never written.
        subKeys = maxSubKeyLength = maxClassLength = values = maxValueNameLength = maxValueLength = 0;
        RegistryKey key = KeyOf(hkey);
        if (key == null)
            return 6;
        foreach (string sub in key.GetSubKeyNames()) {
            subKeys++;
            maxSubKeyLength = Math.Max(maxSubKeyLength, (uint)sub.Length);
        }
        values = (uint)key.ValueCount;
        return ERROR_SUCCESS;
    }

    internal static int RegEnumKeyEx(SafeOwnedHandle hkey, uint index, StringBuilder name, ref uint nameLength,
        IntPtr reserved, StringBuilder className, IntPtr classLength, IntPtr lastWriteTime)
    {
        RegistryKey key = KeyOf(hkey);
        if (key == null)
            return 6;
        // The names are read again on each call, and stepping index up from 0 ends with
        // ERROR_NO_MORE_ITEMS.
        string[] names = key.GetSubKeyNames();
        if (index >= names.Length)
            return ERROR_NO_MORE_ITEMS;
        // The name must be shorter than nameLength, leaving room for a terminator, so "abc" needs
        // nameLength 4 or more. On success nameLength becomes the length without the terminator,
        // here 3.
        if (names[index].Length >= nameLength)
            return ERROR_MORE_DATA;
        name.Length = 0;
        name.Append(names[index]);
        nameLength = (uint)names[index].Length;
        return ERROR_SUCCESS;
    }

    // Waits on the given handles (a process handle, an event handle) and returns the index of the one signalled.
    internal static uint WaitForMultipleObjects(uint count, IntPtr[] handles, bool waitAll, uint milliseconds)
    {
        var waits = new WaitHandle[count];
        for (int i = 0; i < count; i++)
            waits[i] = new ManualResetEvent(false) { SafeWaitHandle = new SafeWaitHandle(handles[i], false) };
        // uint.MaxValue means wait forever; any other value is passed on as milliseconds.
        int timeout = milliseconds == uint.MaxValue ? Timeout.Infinite : (int)milliseconds;
        if (waitAll)
            return WaitHandle.WaitAll(waits, timeout) ? 0u : 258u;
        int index = WaitHandle.WaitAny(waits, timeout);
        return index == WaitHandle.WaitTimeout ? 258u : (uint)index;
    }

    internal static bool CloseHandle(IntPtr handle)
    {
        return true;
    }

    internal static bool FreeHandle(IntPtr handle)
    {
        return true;
    }

    // Opens a file, or tells whether the named pipe "\\.\pipe\NAME" has a server; the handle is invalid when not.
    internal static SafeFileHandle CreateFile(string fileName, uint desiredAccess, uint shareMode, IntPtr securityAttributes,
        uint creationDisposition, uint flagsAndAttributes, IntPtr templateFile)
    {
        const string pipePrefix = "\\\\.\\pipe\\";
        if (fileName.StartsWith(pipePrefix, StringComparison.Ordinal)) {
            try {
                using (var pipe = new NamedPipeClientStream(".", fileName.Substring(pipePrefix.Length), PipeDirection.InOut)) {
                    // Connect(0) does not wait, so the pipe counts as served only if a server
                    // instance is free at once, and the test connection is closed right away. The
                    // returned value 1 is only a marker and is not owned; -1 marks failure.
                    pipe.Connect(0);
                    return new SafeFileHandle(new IntPtr(1), false);
                }
            } catch (Exception ex) when (ex is IOException || ex is TimeoutException || ex is UnauthorizedAccessException) {
                return new SafeFileHandle(new IntPtr(-1), false);
            }
        }
        try {
            // creationDisposition and shareMode are cast straight to FileMode and FileShare.
            // Access is ReadWrite whatever desiredAccess holds, and a failed open gives the -1
            // handle.
            return File.Open(fileName, (FileMode)creationDisposition, FileAccess.ReadWrite, (FileShare)shareMode).SafeFileHandle;
        } catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is ArgumentException) {
            return new SafeFileHandle(new IntPtr(-1), false);
        }
    }

    private static DriveInfo DriveOf(string rootPath)
    {
        try {
            return new DriveInfo(rootPath);
        } catch (ArgumentException) {
            // A path DriveInfo rejects falls back to the root of the system directory, or to "/"
            // when that name is empty.
            return new DriveInfo(Path.GetPathRoot(Environment.SystemDirectory.Length > 0 ? Environment.SystemDirectory : "/"));
        }
    }

    // There is no volume serial number in .NET: it is made from the volume's label, format and size.
    internal static bool GetVolumeInformation(string rootPath, StringBuilder volumeName, int volumeNameSize, out int serialNumber,
        out uint maxComponentLength, out uint fileSystemFlags, StringBuilder fileSystemName, int fileSystemNameSize)
    {
        serialNumber = 0;
        // The component length of 255 and the flags of 0 are fixed. Both builders are appended to
        // rather than cleared, and their size arguments are not checked.
        maxComponentLength = 255;
        fileSystemFlags = 0;
        try {
            DriveInfo drive = DriveOf(rootPath);
            volumeName.Append(drive.VolumeLabel);
            fileSystemName.Append(drive.DriveFormat);
            // The hash runs over "name|format|size" in wrapping int arithmetic, starting at 17:
            // the text "ab" would give 17*31+97 = 624, then 624*31+98 = 19442. A volume keeps the
            // same number only while its label-free name, format and total size stay the same.
            serialNumber = (drive.Name + "|" + drive.DriveFormat + "|" + drive.TotalSize).Aggregate(17, (h, c) => h * 31 + c);
            return true;
        } catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is ArgumentException) {
            return false;
        }
    }

    internal static bool GetDiskFreeSpaceEx(string directoryName, out ulong freeBytesAvailable, out ulong totalBytes, out ulong totalFreeBytes)
    {
        // On any caught error all three outputs stay 0 and the result is false.
        freeBytesAvailable = totalBytes = totalFreeBytes = 0;
        try {
            DriveInfo drive = DriveOf(directoryName);
            freeBytesAvailable = (ulong)drive.AvailableFreeSpace;
            totalBytes = (ulong)drive.TotalSize;
            totalFreeBytes = (ulong)drive.TotalFreeSpace;
            return true;
        } catch (Exception ex) when (ex is IOException || ex is UnauthorizedAccessException || ex is ArgumentException) {
            return false;
        }
    }

    [Flags]
    internal enum VersionTypeMask : uint
    {
        MinorVersion = 0x1,
        MajorVersion = 0x2,
    }

    internal enum VersionCondition : byte
    {
        Equal = 1,
        Greater = 2,
        GreaterEqual = 3,
    }

    [StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
    internal struct OSVERSIONINFOEX
    {
        public int dwOSVersionInfoSize;
        public int dwMajorVersion;
        public int dwMinorVersion;
        public int dwBuildNumber;
        public int dwPlatformId;
        [MarshalAs(UnmanagedType.ByValTStr, SizeConst = 128)]
        public string szCSDVersion;
        public short wServicePackMajor;
        public short wServicePackMinor;
        public short wSuiteMask;
        public byte wProductType;
        public byte wReserved;
    }

    // Each type gets 3 bits of the mask holding its condition, as in Win32.
    internal static ulong VerSetConditionMask(ulong conditionMask, VersionTypeMask typeMask, VersionCondition condition)
    {
        // Example: MajorVersion (bit 1) with GreaterEqual (3) gives 3 << 3 = 0x18. Adding
        // MinorVersion puts another 3 in bits 0–2, giving 0x1B.
        for (int bit = 0; bit < 8; bit++)
            if (((uint)typeMask & (1u << bit)) != 0)
                conditionMask |= (ulong)condition << (bit * 3);
        return conditionMask;
    }

    internal static bool VerifyVersionInfo(ref OSVERSIONINFOEX versionInfo, VersionTypeMask typeMask, ulong conditionMask)
    {
        Version os = Environment.OSVersion.Version;
        var wanted = new Version(versionInfo.dwMajorVersion, versionInfo.dwMinorVersion);
        // Minor numbers count only when MinorVersion is in the mask; otherwise both sides use
        // minor 0. For example, wanting 6.1 with both bits on an OS reporting 10.0 compares 10.0
        // with 6.1.
        var have = new Version(os.Major, (typeMask & VersionTypeMask.MinorVersion) != 0 ? os.Minor : 0);
        if ((typeMask & VersionTypeMask.MinorVersion) == 0)
            wanted = new Version(wanted.Major, 0);
        // The condition is read from the MajorVersion slot (bits 3–5) and applied to the whole
        // major.minor pair. Any value other than Equal or Greater acts as GreaterEqual.
        var condition = (VersionCondition)((conditionMask >> 3) & 7);
        switch (condition) {
            case VersionCondition.Equal: return have == wanted;
            case VersionCondition.Greater: return have > wanted;
            default: return have >= wanted;
        }
    }

    internal enum ShowWindowCommand : uint
    {
        Hide = 0,
        ShowNormal = 1,
        ShowMinimized = 2,
        ShowMaximized = 3,
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct WINDOWPLACEMENT
    {
        public ushort length;
        public uint flags;
        public ShowWindowCommand showCmd;
        public Point ptMinPosition;
        public Point ptMaxPosition;
        public Rectangle rcNormalPosition;
    }

    internal static bool GetWindowPlacement(IntPtr hWnd, ref WINDOWPLACEMENT placement)
    {
        // Only handles of WinForms forms are answered. showCmd and rcNormalPosition are the only
        // fields written, and RestoreBounds gives the normal bounds even while the form is
        // minimized or maximized.
        if (!(Control.FromHandle(hWnd) is Form form))
            return false;
        placement.showCmd = form.WindowState == FormWindowState.Minimized ? ShowWindowCommand.ShowMinimized
            : form.WindowState == FormWindowState.Maximized ? ShowWindowCommand.ShowMaximized : ShowWindowCommand.ShowNormal;
        placement.rcNormalPosition = form.RestoreBounds;
        return true;
    }

    internal enum AppBarMessage : uint
    {
        GetState = 4,
        GetTaskbarPos = 5,
    }

    internal enum TaskbarEdge : uint
    {
        Left = 0,
        Top = 1,
        Right = 2,
        Bottom = 3,
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct RECT
    {
        public int left, top, right, bottom;

        public Rectangle ToRectangle() => Rectangle.FromLTRB(left, top, right, bottom);
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct AppBarData
    {
        public int cbSize;
        public IntPtr hWnd;
        public uint uCallbackMessage;
        public TaskbarEdge uEdge;
        public RECT rc;
        public IntPtr lParam;
    }

    // The task bar is taken as the strip of the primary screen its working area leaves out; it is never auto-hidden.
    internal static IntPtr SHAppBarMessage(AppBarMessage message, ref AppBarData data)
    {
        // Only GetTaskbarPos is answered; every other message returns zero and leaves data as it
        // was.
        if (message != AppBarMessage.GetTaskbarPos)
            return IntPtr.Zero;
        Rectangle b = Screen.PrimaryScreen.Bounds, w = Screen.PrimaryScreen.WorkingArea;
        Rectangle bar;
        // Edges are tried in the order top, left, right, then bottom. With bounds 1920×1080 and a
        // working area of 0,0–1920,1040, the bar is 0,1040–1920,1080 at the bottom. A working area
        // equal to the bounds also ends at Bottom, with a zero-height strip.
        if (w.Top > b.Top) { bar = Rectangle.FromLTRB(b.Left, b.Top, b.Right, w.Top); data.uEdge = TaskbarEdge.Top; }
        else if (w.Left > b.Left) { bar = Rectangle.FromLTRB(b.Left, b.Top, w.Left, b.Bottom); data.uEdge = TaskbarEdge.Left; }
        else if (w.Right < b.Right) { bar = Rectangle.FromLTRB(w.Right, b.Top, b.Right, b.Bottom); data.uEdge = TaskbarEdge.Right; }
        else { bar = Rectangle.FromLTRB(b.Left, w.Bottom, b.Right, b.Bottom); data.uEdge = TaskbarEdge.Bottom; }
        // rc receives the strip in screen coordinates, and 1 is returned as a nonzero success.
        data.rc = new RECT { left = bar.Left, top = bar.Top, right = bar.Right, bottom = bar.Bottom };
        return new IntPtr(1);
    }

    internal enum HookType
    {
        WH_MOUSE = 7,
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct MouseHookStruct
    {
        public Point Pt;
        public IntPtr Hwnd;
        public uint HitTestCode;
        public IntPtr ExtraInfo;
    }

    // There are no hooks here (PopupHookManager uses a message filter): nothing comes after.
    internal static IntPtr CallNextHookEx(IntPtr hook, int code, IntPtr wParam, IntPtr lParam)
    {
        return IntPtr.Zero;
    }
}
