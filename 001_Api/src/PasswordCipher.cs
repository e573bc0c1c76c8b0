/*
 * Derives a key and IV from a password and uses them to encrypt and decrypt byte arrays and UTF-8
 * strings with RijndaelManaged. The constructor hashes the password once. Every Encrypt and
 * Decrypt call then builds a fresh transform from the stored Key and IV, so ciphertext from one
 * instance decrypts with any other instance built from the same password. Temporary plaintext
 * buffers are zeroed before the methods return, and Dispose zeroes the key material.
 */
using System;
using System.IO;
using System.Text;

using System.Security.Cryptography;

sealed class PasswordCipher : IDisposable
{
    /// <summary>
    /// Key and IV stay allocated for the object's lifetime; after Dispose they hold zeros rather
    /// than being set to null.
    /// </summary>
    byte[] Key;
    byte[] IV;

    public PasswordCipher(string password)
    {
        if (password == null)
        {
            throw new ArgumentNullException("password");
        }

        InitializeEncryption(password);
    }

    public void Dispose()
    {
        Dispose(true);
    }

    void Dispose(bool bDisposing)
    {
        // Overwrites the arrays in place instead of releasing them, so calling Dispose twice just
        // zeroes them again.
        if (bDisposing == true)
        {
            for (int iIndex = 0; iIndex < Key.Length; iIndex++)
            {
                Key[iIndex] = 0;
            }

            for (int iIndex = 0; iIndex < IV.Length; iIndex++)
            {
                IV[iIndex] = 0;
            }
        }
    }

    private void InitializeEncryption(string password)
    {
        SHA384Managed sManaged = new SHA384Managed();

        // SHA-384 yields 48 bytes. Bytes 0 to 31 become the 256-bit key and bytes 32 to 47 the
        // 128-bit IV, and then the hash is zeroed.
        byte[] bHash = sManaged.ComputeHash(new ASCIIEncoding().GetBytes(password));

        Key = new byte[32];
        IV = new byte[16];

        Array.Copy(bHash, 0, Key, 0, 32);
        Array.Copy(bHash, 32, IV, 0, 16);

        for (int iIndex = 0; iIndex < bHash.Length; iIndex++)
        {
            bHash[iIndex] = 0;
        }
    }

    public byte[] EncryptString(string text)
    {
        if (text == null)
        {
            text = string.Empty;
        }

        // Declared outside the try so the finally block can zero the UTF-8 bytes even when
        // encryption throws.
        byte[] bText = null;

        try
        {
            bText = Encoding.UTF8.GetBytes(text);

            return EncryptBytes(bText);
        }
        finally
        {
            if (bText != null)
            {
                for (int iIndex = 0; iIndex < bText.Length; iIndex++)
                {
                    bText[iIndex] = 0;
                }
            }
        }
    }

    /// <summary>
    /// With the RijndaelManaged defaults of CBC mode, PKCS7 padding and 128-bit blocks, the output
    /// length is the input length rounded up past the next multiple of 16. Empty input still gives
    /// 16 bytes, and 16 bytes of input give 32.
    /// </summary>
    public byte[] EncryptBytes(byte[] data)
    {
        using (RijndaelManaged rmManaged = new RijndaelManaged())
        {
            using (ICryptoTransform ctTransform = rmManaged.CreateEncryptor(Key, IV))
            {
                using (MemoryStream msStream = new MemoryStream())
                {
                    using (CryptoStream csStream = new CryptoStream(msStream, ctTransform, CryptoStreamMode.Write))
                    {
                        csStream.Write(data, 0, data.Length);
                        
                        // FlushFinalBlock writes the padded last block into msStream before
                        // ToArray reads it.
                        csStream.FlushFinalBlock();
                    }

                    return msStream.ToArray();
                }
            }
        }
    }

    public string DecryptToString(byte[] data)
    {
        byte[] bData = null;

        try
        {
            int iLength;

            bData = DecryptBytes(data, out iLength);

            // Only the first iLength bytes are decoded; the rest of the buffer is spare capacity.
            return Encoding.UTF8.GetString(bData, 0, iLength);
        }
        finally
        {
            if (bData != null)
            {
                for (int iIndex = 0; iIndex < bData.Length; iIndex++)
                {
                    bData[iIndex] = 0;
                }
            }
        }
    }

    /// <summary>
    /// Null input returns null with length 0 instead of throwing.
    /// </summary>
    public byte[] DecryptBytes(byte[] data, out int length)
    {
        if (data == null)
        {
            length = 0;

            return null;
        }

        using (MemoryStream msStream = new MemoryStream(data))
        {
            return DecryptStream(msStream, out length);
        }
    }

    public byte[] DecryptStream(Stream source, out int length)
    {
        if (source == null)
        {
            length = 0;

            return null;
        }

        using (RijndaelManaged rmManaged = new RijndaelManaged())
        {
            using (ICryptoTransform ctTransform = rmManaged.CreateDecryptor(Key, IV))
            {
                using (CryptoStream csStream = new CryptoStream(source, ctTransform, CryptoStreamMode.Read))
                {
                    // Plaintext is never longer than the ciphertext, so source.Length bytes hold
                    // all of it; this needs a stream that supports Length.
                    byte[] bBuffer = new byte[source.Length];

                    int iLength = 0;
                    int iRead;

                    // CryptoStream may return fewer bytes than requested, so reading continues
                    // until it returns 0. The length output reports the true plaintext size, which
                    // is smaller than bBuffer.Length by the padding.
                    while ((iRead = csStream.Read(bBuffer, iLength, bBuffer.Length - iLength)) > 0)
                    {
                        iLength += iRead;
                    }

                    length = iLength;

                    return bBuffer;
                }
            }
        }
    }
}
