/*
 * Builds a machine identifier by reading MachineGuid from the 64-bit view of the local-machine
 * registry, prefixing it, hashing it with MD5 and writing the digest as uppercase hex in
 * dash-separated groups. The result is kept in a static field after the first call. Any exception
 * along the way yields the fixed text Unknown instead. Because that text is not empty, it is also
 * kept and never retried.
 */
using Microsoft.Win32;

using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Text;

internal class MachineIdentity
{
    public static string GetMachineId()
    {
        try
        {
            // Once the field holds either the hash or Unknown, it is never recomputed for the life
            // of the process.
            if (String.IsNullOrEmpty(MachineIdentity.sMachineString))
                sMachineString = GetHash("BP_" + GetMachineGuid());
        }
        catch (Exception)
        {
            // Not available
            sMachineString = "Unknown";
        }
        return sMachineString;
    }

    private static string GetMachineGuid()
    {
        string guidProvider = "SOFTWARE\\Microsoft\\Cryptography";
        string guidValue = "MachineGuid";
        // The 64-bit view is opened so that a 32-bit process reads the same key rather than the
        // redirected one.
        using (RegistryKey reg64View = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64))
        {
            using (RegistryKey key = reg64View.OpenSubKey(guidProvider))
            {
                // A missing key or value throws here, and GetMachineId turns that into Unknown.
                if (key == null)
                    throw new KeyNotFoundException(String.Format("Key '{0}' is not found.", guidProvider));
                Object id = key.GetValue(guidValue);
                if (id == null)
                    throw new IndexOutOfRangeException(String.Format("Index '{0}' is not found.", guidValue));
                return id.ToString();
            }
        }
    }

    private static string GetHash(string s)
    {
        //Creates an instance of the MD5 hashing object and uses its ComputeHash method to calculate the hash value.
        System.Security.Cryptography.MD5 secProvider = new System.Security.Cryptography.MD5CryptoServiceProvider();
        // ASCII encoding turns any non-ASCII character into '?' before hashing.
        ASCIIEncoding enc = new ASCIIEncoding();
        byte[] mlBytes = enc.GetBytes(s);
        return ToHex(secProvider.ComputeHash(mlBytes));
    }

    // The following function converts an array of bytes into a string formatted as hexidecimal numbers:
    private static string ToHex(byte[] bytes)
    {
        string sReturn = string.Empty;
        for (
            int mnCounter = 0; mnCounter < bytes.Length; mnCounter++)
        {
            byte mlByte = bytes[mnCounter];
            // Each byte becomes two hex digits, high nibble first; for example, 0x3F gives '3' and
            // then 'F' (15 - 10 + 'A').
            int mnHigh = (mlByte >> 4) & 0xf;
            int mnLow = mlByte & 0xf;
            if (mnHigh > 9) sReturn += ((char)(mnHigh - 10 + (int)'A')).ToString();
            else sReturn += mnHigh.ToString();
            if (mnLow > 9) sReturn += ((char)(mnLow - 10 + (int)'A')).ToString();
            else sReturn += mnLow.ToString();
            // A dash follows every second byte except the last, so a 16-byte MD5 digest gives
            // eight groups of four digits joined by seven dashes.
            if (mnCounter + 1 != bytes.Length && (mnCounter + 1) % 2 == 0) sReturn += "-";
        }
        return sReturn;
    }

    /// <summary>
    /// Cached identifier; empty means it has not been computed yet.
    /// </summary>
    private static string sMachineString = string.Empty;
}
