/*
 * Maps known RSA public keys to a product GUID and a process name, and checks a key given as RSA
 * XML against that table. The static constructor fills the table once. ValidateKey parses the XML,
 * joins the exponent and modulus into one PublicKeyToken and looks it up. PublicKeyToken gives
 * byte-by-byte equality and a hash built from its first four bytes, so it can serve as a
 * Dictionary key. ProductInfo holds the GUID and process name paired with each key. A null,
 * malformed or unlisted key returns false.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;

internal static class ProductKeyValidator
{
    // The key is the public key, the value contains the product guid and the process name
    private static Dictionary<PublicKeyToken, ProductInfo> keysToFramework = new Dictionary<PublicKeyToken, ProductInfo>();

    static ProductKeyValidator()
    {
        // Entries use the single-array constructor, so each byte array must already be the
        // exponent and modulus joined together. Adding a token that is already in the table makes
        // Dictionary.Add throw, which fails the type initializer.
        keysToFramework.Add(new PublicKeyToken(
                         new byte[] {}),
            new ProductInfo(new Guid(ResourceStrings.GetString(";b<:$4:;3/<08763", 59227)), ResourceStrings.GetString("6:0271378<", 57691)));
        keysToFramework.Add(new PublicKeyToken(
                         new byte[] { })
                        , new ProductInfo(new Guid(ResourceStrings.GetString(":469760773:5425374", 61838)), ResourceStrings.GetString(";2:9:3/00561", 62195)));

        keysToFramework.Add(new PublicKeyToken(
                         new byte[] { })
                        , new ProductInfo(new Guid(ResourceStrings.GetString("<74;953;3=2793>", 60314)), ResourceStrings.GetString("90:.;9;;;79", 58771)));

        keysToFramework.Add(new PublicKeyToken(
                         new byte[] { })
                        , new ProductInfo(new Guid(ResourceStrings.GetString(";6:9772,8>9,,3;2", 58418)), ResourceStrings.GetString("=35@@6<@3:3:3", 58528)));

        keysToFramework.Add(new PublicKeyToken(
                         new byte[] { })
                        , new ProductInfo(new Guid(ResourceStrings.GetString("", 61133)), ResourceStrings.GetString("", 61335)));
    }

    internal static bool ValidateKey (string publicKeyToken, Guid frameworkType)  
    {
        using (RSACryptoServiceProvider rsaCryptoServiceProvider = new RSACryptoServiceProvider())
        {
            try
            {
                // FromXmlString throws on null or malformed XML. Both cases are mapped to false
                // rather than passed on to the caller.
                rsaCryptoServiceProvider.FromXmlString(publicKeyToken);
            }
            catch (ArgumentNullException) 
            {
                return false;
            }
            catch (System.Security.Cryptography.CryptographicException)
            {
                return false;
            }
            // Passing false exports only the public parts, which are the exponent and the modulus.
            RSAParameters parameters = rsaCryptoServiceProvider.ExportParameters(false);

            // For example, a 3-byte exponent and a 128-byte modulus give a 131-byte token, with
            // the exponent first.
            PublicKeyToken publicKey = new PublicKeyToken(parameters.Exponent, parameters.Modulus);
            ProductInfo item;
            if (keysToFramework.TryGetValue(publicKey, out item))
            {
                // For a key found in the table, a framework GUID that differs from the stored
                // ProductId returns true at once, without checking the process name.
                if (frameworkType != item.ProductId)
                {
                    return true;
                }

                // The current process name is compared, ignoring case, with the stored name and
                // with the stored name plus a string from ResourceStrings. The method returns true
                // only if it matches neither.
                if (String.Compare(System.Diagnostics.Process.GetCurrentProcess().ProcessName, item.ProcessName, StringComparison.OrdinalIgnoreCase) != 0 &&
                    String.Compare(System.Diagnostics.Process.GetCurrentProcess().ProcessName, item.ProcessName + ResourceStrings.GetString("907", 63172), StringComparison.OrdinalIgnoreCase) != 0)
                {
                    return true;
                }

            }
            // Reached when the key is not in the table, or when the GUID matches and the process
            // name matches one of the two forms.
            return false;
        }
    }

    private class ProductInfo
    {
        public Guid ProductId;
        public string ProcessName;

        public ProductInfo(Guid g, string s)
        {
            this.ProductId = g;
            this.ProcessName = s;
        }
    }

    /// <summary>
    /// Struct key for the table. Equality compares contents, not array references, so two
    /// separately built arrays with the same bytes find the same entry.
    /// </summary>
    private struct PublicKeyToken : IEquatable<PublicKeyToken>
    {
        private byte[] arr;

        public PublicKeyToken(byte[] exp) 
        {
            this.arr = exp;
        }

        /// <summary>
        /// Copies the exponent and then the modulus into one new array. A null argument throws when
        /// its Length is read.
        /// </summary>
        public PublicKeyToken(byte[] exp, byte[] mod)
        {
            this.arr = new byte[exp.Length + mod.Length];
            Array.Copy(exp, this.arr, exp.Length);
            Array.Copy(mod, 0, this.arr, exp.Length, mod.Length);
        }


        public override int GetHashCode() 
        {
            //since we could be constructed directly off of the byte array we have to handle the mal-formed
            //byte array, though it should never really happen
            if (arr == null || arr.Length < 4)
                return 0;

            // Byte.GetHashCode returns the byte value, so the first four bytes pack into an int.
            // For example, bytes 01 00 01 00 give 0x01000100.
            return arr[0].GetHashCode() << 24 |
               arr[1].GetHashCode() << 16 |
               arr[2].GetHashCode() << 8 |
               arr[3].GetHashCode();
        }

        public override bool Equals(object o)
        {
            if (o is PublicKeyToken)
            {
                return Equals( (PublicKeyToken) o );
            }
            else
            {
                return false;
            }
        }

        public bool Equals(PublicKeyToken o)
        {
            // Two tokens are equal when both arrays are null, or both have the same length and the
            // same bytes. If only one array is null, they are not equal.
            if (this.arr != null && o.arr != null)
            {
                if (this.arr.Length == o.arr.Length)
                {
                    for (int i = 0; i < this.arr.Length; i++)
                    {
                        if (this.arr[i] != o.arr[i])
                            return false;
                    }
                    return true;
                }
            }
            else if (this.arr == null && o.arr == null)
            {
                    return true;
            }
        
            return false;
        }


        public static bool operator ==(PublicKeyToken x, PublicKeyToken y)
        {
            return x.Equals(y);
        }

        public static bool operator !=(PublicKeyToken x, PublicKeyToken y)
        {
            return (!(x.Equals(y)));
        }
    }

}
