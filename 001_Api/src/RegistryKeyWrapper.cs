/*
 * Wraps a native registry key handle and reads values and subkey names through direct Win32
 * registry calls. It demands RegistryPermission before each read or open. LocalMachine is the root
 * wrapper. OpenSubKey opens children that carry the parent path in keyName and own their handle,
 * while the root does not own its handle. GetValue reads a value in two calls: the first gets the
 * type and size, the second reads into a buffer of the matching type. Every public method except
 * Close first checks that the handle is still open.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Text;
using Microsoft.Win32;

internal class RegistryKeyWrapper : IDisposable
{
    /// <summary>
    /// Root wrapper with checkMode true and remoteKey false, so Close never releases the attached
    /// HKEY_LOCAL_MACHINE handle.
    /// </summary>
    internal static readonly RegistryKeyWrapper LocalMachine = new RegistryKeyWrapper(SafeOwnedHandle.Attach(NativeMethods.HKEY_LOCAL_MACHINE), ResourceStrings.GetString("", 63298), true, false);

    private const int KEY_READ = 0x20019;
    private const int KEY_WRITE = 0x20006;
    private const int KEY_WOW64_64KEY = 0x0200;
    private const int ERROR_FILE_NOT_FOUND = 2;
    private const int ERROR_NO_MORE_ITEMS = 259;

    //
    // Class variables
    //
    private string keyName;
    private SafeOwnedHandle hkey = null;
    /// <summary>
    /// When true, Close releases hkey. Only wrappers returned by OpenSubKey set it.
    /// </summary>
    private bool remoteKey = false;
    /// <summary>
    /// Passed down to every child key. When it is true in a 64-bit process, OpenSubKey adds
    /// KEY_WOW64_64KEY to the requested rights.
    /// </summary>
    private bool checkMode;

    private RegistryKeyWrapper(SafeOwnedHandle hkey, string keyName, bool checkMode, bool remoteKey)
    {
        this.hkey = hkey;
        this.keyName = keyName;
        this.checkMode = checkMode;
        this.remoteKey = remoteKey;
    }

    private void CheckState() {
        if (hkey.IsClosed)
            throw new ObjectDisposedException(GetType().FullName);
    }

    public Object GetValue(string name) {
        return GetValue(name, null, RegistryValueOptions.None);
    }

    public Object GetValue(string name, Object defaultValue, RegistryValueOptions options) {
        CheckState();
        // The permission path is keyName, then a string from ResourceStrings, then the value name.
        new RegistryPermission(RegistryPermissionAccess.Read, keyName + ResourceStrings.GetString("", 61046) + name).Demand();

        uint datasize = 0;
        uint type = 0;

        // First call passes no buffer, so it only reports the value's type and byte size. Any
        // error, including a missing value, returns defaultValue.
        int r = NativeMethods.RegQueryValueEx(hkey, name, IntPtr.Zero, out type, IntPtr.Zero, ref datasize);

        if (r != 0)
            return defaultValue;

        // Types outside RegistryValueKind, or Unknown, are not read and return defaultValue.
        if (type == (int)RegistryValueKind.Unknown || !Enum.IsDefined(typeof(RegistryValueKind), (int)type))
            return defaultValue;

        switch ((RegistryValueKind)type) {
            case RegistryValueKind.DWord:
                int ival = 0;
                datasize = (uint)Marshal.SizeOf(ival);
                r = NativeMethods.RegQueryValueEx(hkey, name, IntPtr.Zero, out type, ref ival, ref datasize);
                // Each typed read checks the type again, because the value may have changed since
                // the size query. On failure or a type change it falls through to defaultValue.
                if (r == 0 && type == (uint)RegistryValueKind.DWord)
                    return ival;
                break;
            case RegistryValueKind.QWord:
                long lval = 0L;
                datasize = (uint)Marshal.SizeOf(lval);
                r = NativeMethods.RegQueryValueEx(hkey, name, IntPtr.Zero, out type, ref lval, ref datasize);
                if (r == 0 && type == (uint)RegistryValueKind.QWord)
                    return lval;
                break;
            case RegistryValueKind.Binary:
                byte[] blob = new byte[datasize];
                r = NativeMethods.RegQueryValueEx(hkey, name, IntPtr.Zero, out type, blob, ref datasize);
                if (r == 0 && type == (uint)RegistryValueKind.Binary)
                    return blob;
                break;
            case RegistryValueKind.String:
                // datasize is in bytes, and each UTF-16 char takes two.
                char[] chars = new char[datasize / 2];
                r = NativeMethods.RegQueryValueEx(hkey, name, IntPtr.Zero, out type, chars, ref datasize);
                if (r == 0 && type == (uint)RegistryValueKind.String) {
                    if (datasize == 0)
                        return String.Empty;
                    else {
                        // Drops one trailing null terminator if present. For example, "abc" stored
                        // with its terminator gives datasize 8, which is 4 chars; the last char is
                        // 0, so cch is 3.
                        int cch = (chars[(int)(datasize / 2 - 1)] == (char)0) ? (int)(datasize / 2 - 1) : (int)datasize / 2;
                        return new string(chars, 0, cch);
                    }
                }
                break;
            case RegistryValueKind.ExpandString:
                chars = new char[datasize / 2];
                r = NativeMethods.RegQueryValueEx(hkey, name, IntPtr.Zero, out type, chars, ref datasize);
                if (r == 0 && type == (uint)RegistryValueKind.ExpandString) {
                    if (datasize == 0)
                        return String.Empty;
                    else {
                        int cch = (chars[(int)(datasize / 2 - 1)] == (char)0) ? (int)(datasize / 2 - 1) : (int)datasize / 2;
                        string value = new string(chars, 0, cch);                            
                        // Environment variables are expanded unless the caller passes
                        // DoNotExpandEnvironmentNames.
                        bool dontExpand = ((options & RegistryValueOptions.DoNotExpandEnvironmentNames)
                                                == RegistryValueOptions.DoNotExpandEnvironmentNames);
                        if (!dontExpand)
                            return Environment.ExpandEnvironmentVariables(value);
                        else
                            return value;
                    }
                }
                break;
            case RegistryValueKind.MultiString:
                chars = new char[datasize / 2];
                r = NativeMethods.RegQueryValueEx(hkey, name, IntPtr.Zero, out type, chars, ref datasize);
                if (r == 0 && type == (uint)RegistryValueKind.MultiString) {
                    if (datasize == 0)
                        return new String[0];
                    else {
                        // make sure the string is null terminated before processing
                        if (datasize > 2) {
                            // find non-zero end of char array.
                            int nonZeroEnd;
                            // nonZeroEnd counts the terminating nulls still needed to end in two
                            // nulls. The last char non-null needs 2, the second-to-last non-null
                            // needs 1, and two trailing nulls need none.
                            if (chars[chars.Length-1] != '\0')
                                nonZeroEnd = 2;
                            else if (chars[chars.Length-2] != '\0')
                                nonZeroEnd = 1;
                            else
                                nonZeroEnd = 0;

                            if (nonZeroEnd > 0) {
                                // double-null terminate the string
                                char[] extended = new char[chars.Length + nonZeroEnd];
                                chars.CopyTo(extended, 0);
                                chars = extended;
                            }

                            // get the null terminated strings...
                            List<string> strings = new List<string>();
                            int start = 0;
                            for (int i = 0; i < chars.Length; i++) {
                                if (chars[i] == '\0') {
                                    int len = i - start;
                                    // A zero-length piece ends the list only at the last char.
                                    // Empty strings in the middle are kept. For example,
                                    // "a\0b\0\0" yields ["a", "b"], and "a\0\0b\0\0" yields ["a",
                                    // "", "b"].
                                    if (len > 0 || i < chars.Length - 1) {
                                        strings.Add(new string(chars, start, len));
                                        start = i + 1;
                                    } else
                                        break;
                                }
                            }
                            return strings.ToArray();

                        } else if (chars[0] == '\0')
                            return new string[0];
                        else 
                            return new string[] { new string(chars, 0, 1) };
                    }
                }
                break;
        }

        return defaultValue;
    }

    public string[] GetSubKeyNames() {
        CheckState();
        new RegistryPermission(RegistryPermissionAccess.Read, keyName + ResourceStrings.GetString("", 58112)).Demand();

        uint unused = 0, numSubKeys, maxSubKeyLen;
        int r;
        // RegQueryInfoKey gives the subkey count and the longest subkey name in chars, not
        // counting the terminator. Any error throws Win32Exception.
        if ((r = NativeMethods.RegQueryInfoKey(hkey, null, ref unused, IntPtr.Zero, out numSubKeys, out maxSubKeyLen, out unused, out unused, out unused, out unused, IntPtr.Zero, IntPtr.Zero)) != 0)
            throw new Win32Exception(r);
        
        List<string> names = new List<string>((int)numSubKeys);
        // One extra char leaves room for the null terminator.
        uint size = maxSubKeyLen + 1;
        StringBuilder name = new StringBuilder((int)maxSubKeyLen + 1);
        // Enumerates subkeys by index until ERROR_NO_MORE_ITEMS. Any other nonzero result throws.
        for (uint i = 0; (r = NativeMethods.RegEnumKeyEx(hkey, i, name, ref size, IntPtr.Zero, null, IntPtr.Zero, IntPtr.Zero)) != ERROR_NO_MORE_ITEMS; i++) {
            if (r != 0)
                throw new Win32Exception(r);
            
            names.Add(name.ToString());
            // RegEnumKeyEx overwrites size with the length it wrote, so size is reset to the full
            // buffer before the next index.
            size = maxSubKeyLen + 1;
        }
        return names.ToArray();
    }

    public RegistryKeyWrapper OpenSubKey(string name, bool writable) {
        CheckState();
        // A null or empty name returns this same instance, not a new wrapper. Disposing the result
        // then closes this key if it owns its handle.
        if (string.IsNullOrEmpty(name))
            return this;

        if (writable)
            new RegistryPermission(RegistryPermissionAccess.Read | RegistryPermissionAccess.Write, keyName + ResourceStrings.GetString("", 63605) + name).Demand();
        else
            new RegistryPermission(RegistryPermissionAccess.Read, keyName + ResourceStrings.GetString("", 63605) + name).Demand();

        int rights;
        if (writable)
            rights = KEY_READ | KEY_WRITE;
        else
            rights = KEY_READ;
        if (checkMode && IntPtr.Size == 8)
            rights |= KEY_WOW64_64KEY;
        SafeOwnedHandle result;
        int r = NativeMethods.RegOpenKeyEx(hkey, name, 0, rights, out result);
        // A missing subkey returns null rather than throwing. Other errors, or an invalid handle,
        // throw Win32Exception.
        if (r == ERROR_FILE_NOT_FOUND)
            return null;
        if (r != 0 || result.IsInvalid)
            throw new Win32Exception(r);

        // The child owns its new handle (remoteKey true) and inherits checkMode. Its path is the
        // parent path joined to name.
        return new RegistryKeyWrapper(result, keyName + ResourceStrings.GetString("", 63605) + name, checkMode, true);                    
    }

    public void Close() {
        // Wrappers that do not own their handle, such as LocalMachine, stay usable after Close.
        if (remoteKey)
            hkey.Close();
    }

    /// <summary>
    /// Explicit implementation, so Dispose is reachable only through IDisposable, for example in a
    /// using block. It behaves the same as Close.
    /// </summary>
    void IDisposable.Dispose() {
        Close();
    }
}
