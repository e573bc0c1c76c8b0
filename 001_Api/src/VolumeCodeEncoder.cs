/*
 * Produces a short machine code from the system drive's volume serial number and total size. The
 * two numbers are joined as text and MD5-hashed, and the hex digest is re-encoded five bits at a
 * time into characters from A–Z and 0–9. GetVolumeCode keeps six characters of that encoding and
 * appends two more from encoding those six. It then inserts a resource-supplied separator after
 * every four characters.
 */
using System;
using System.Globalization;
using System.Security.Cryptography;
using System.Text;

internal class VolumeCodeEncoder
{
    private readonly char[] mAlphabet;

    public VolumeCodeEncoder()
    {
        // Indices 0–25 hold A–Z and 26–35 hold 0–9. Five-bit chunks reach only 0–31, so the digits
        // 6–9 never appear.
        this.mAlphabet = new char[36];
        for (int index = 0; index < 26; index++)
            this.mAlphabet[index] = Convert.ToChar(index + Convert.ToInt16('A'));
        for (int index = 0; index < 10; index++)
            this.mAlphabet[index + 26] = Convert.ToChar(index + Convert.ToInt16('0'));
    }

    internal string GetVolumeCode()
    {
        int serialNumber = GetVolumeSerialNumber(Environment.SystemDirectory.Substring(0, 1));
        string code = this.EncodeText(serialNumber.ToString() + GetTotalDiskSize().ToString(CultureInfo.InvariantCulture)).Substring(2, 6);
        code += this.EncodeText(code).Substring(5, 2);
        code = InsertSeparators(code, 4, ResourceStrings.GetString("", 61479));
        return code;
    }

    internal string EncodeText(string text)
    {
        return this.EncodeBits(GetHashString(text));
    }

    private string EncodeBits(string hash)
    {
        // Removes newline characters, then writes each remaining character as 7 bits, enough for
        // hex digits; 'A' (65) becomes 1000001.
        string text = hash.Replace(Convert.ToChar(10).ToString(), string.Empty);
        string bits = string.Empty;
        for (int index = 0; index < text.Length; index++)
            bits = bits + ToBinaryString(Convert.ToByte(text[index]), 7);

        string result = string.Empty;
        // Consumes the bits five at a time and zero-pads the last chunk. A 32-digit hash gives 224
        // bits and so 45 characters.
        while (bits.Length > 0)
        {
            string chunk = SafeSubstring(bits, 0, 5);
            chunk = chunk.PadRight(5, '0');
            result += this.GetAlphabetChar(chunk).ToString();
            bits = SafeSubstring(bits, 5, 0);
        }
        return result;
    }

    private char GetAlphabetChar(string bits)
    {
        int index = Convert.ToInt16(bits, 2);
        return this.mAlphabet[index];
    }

    /// <summary>
    /// Fixed-width binary, most significant bit first; bits at or above length are dropped.
    /// </summary>
    private static string ToBinaryString(int value, int length)
    {
        char[] chars = new char[length];
        int position = length - 1;
        for (int bit = 0; bit < length; bit++)
        {
            if ((value & 1 << bit) != 0)
                chars[position] = '1';
            else
                chars[position] = '0';
            position--;
        }
        return new string(chars);
    }

    private static string SafeSubstring(string text, int start, int length)
    {
        if (length == 0)
            length = text.Length - start;
        if (length < 0)
            length = 0;
        if (start > text.Length)
            return string.Empty;
        if (start < 0)
            start = 0;
        if (start + length > text.Length)
            return text.Substring(start);
        return text.Substring(start, length);
    }

    /// <summary>
    /// The separator goes before every groupLength-th character after the first, so eight
    /// characters with groups of 4 become four, separator, four.
    /// </summary>
    private static string InsertSeparators(string text, int groupLength, string separator)
    {
        string result = string.Empty;
        int count = 0;
        for (int index = 0; index < text.Length; index++)
        {
            if (count != 0 && count % groupLength == 0)
                result += separator;
            result += text[index].ToString();
            count++;
        }
        return result;
    }

    private static string GetHashString(string text)
    {
        if (string.IsNullOrEmpty(text))
            return ResourceStrings.GetString("", 62537);

        string hash = string.Empty;
        using (MD5 md5 = new MD5CryptoServiceProvider())
        {
            byte[] bytes = Encoding.Default.GetBytes(text);
            byte[] hashBytes = md5.ComputeHash(bytes);
            // BitConverter.ToString gives uppercase hex pairs joined by dashes, before the
            // resource-supplied separator string is removed.
            hash = BitConverter.ToString(hashBytes);
            hash = hash.Replace(ResourceStrings.GetString("", 59219), string.Empty);
            hash = hash.ToUpperInvariant();
        }
        return hash;
    }

    private static int GetVolumeSerialNumber(string drive)
    {
        StringBuilder volumeName = new StringBuilder(300);
        int serialNumber;
        uint maxComponentLength;
        uint fileSystemFlags;
        StringBuilder fileSystemName = new StringBuilder(300);
        // The drive letter is formatted with a resource string before the call, and only the
        // serial number is returned.
        NativeMethods.GetVolumeInformation(string.Format(CultureInfo.InvariantCulture, ResourceStrings.GetString("", 59267), drive), volumeName, volumeName.Capacity, out serialNumber, out maxComponentLength, out fileSystemFlags, fileSystemName, fileSystemName.Capacity);
        return serialNumber;
    }

    private static ulong GetTotalDiskSize()
    {
        ulong freeBytesAvailable;
        ulong totalBytes;
        ulong totalFreeBytes;
        // Total size is used rather than free space, so the value changes only when the volume's
        // size changes.
        NativeMethods.GetDiskFreeSpaceEx(string.Format(CultureInfo.InvariantCulture, ResourceStrings.GetString("", 61526), Environment.SystemDirectory.Substring(0, 1)), out freeBytesAvailable, out totalBytes, out totalFreeBytes);
        return totalBytes;
    }
}
