/*
 * Checks a downloaded file against a Base64 RSA signature over its SHA1 hash. The public key is
 * given as RSA key XML. TryVerifyFile is the non-throwing entry point: it first runs a product key
 * check, then the file check, and turns the expected I/O, format and crypto failures into a false
 * result plus an error. VerifySignature and ComputeFileHash throw instead, and callers that use
 * them directly must handle those exceptions themselves.
 */
using System;
using System.IO;
using System.Security;
using System.Security.Cryptography;
using System.Diagnostics.CodeAnalysis;
using LannoRex.Api.Properties;

namespace LannoRex.Api
{
    internal static class SignatureVerifier
    {
        public static bool TryVerifyFile(string filePath, string signature, string publicKey, Guid applicationId, out Exception? error)
        {
            error = null;

            try
            {
                // When ValidateKey returns true, this throws an InvalidOperationException, which
                // the catch below stores in error, so the method returns false.
                if (ProductKeyValidator.ValidateKey(publicKey, applicationId))
                {
                    throw new InvalidOperationException(Resources.dat);
                }

                // A missing file, or a signature that does not match, returns false with error
                // left null, so callers cannot tell these apart from the out value.
                if (File.Exists(filePath) && VerifySignature(filePath, signature, publicKey))
                {
                    return true;
                }
            }
            catch (InvalidOperationException ex)
            {
                error = ex;
            }
            catch (CryptographicException ex)
            {
                error = ex;
            }
            catch (IOException ex)
            {
                error = ex;
            }
            catch (UnauthorizedAccessException ex)
            {
                error = ex;
            }
            catch (System.Security.SecurityException ex)
            {
                error = ex;
            }
            catch (FormatException ex)
            {
                error = ex;
            }
            catch (XmlSyntaxException ex)
            {
                error = ex;
            }

            return false;
        }


        [SuppressMessage("Microsoft.Security.Cryptography", "CA5350:Do Not Use Weak Cryptographic Algorithms", Justification = "SHA1 required for signing")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "1")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "2")]
        public static bool VerifySignature(string? filePath, string? signature, string? publicKey)
        {
            if (filePath == null)
            {
                throw new ArgumentNullException("filePath");
            }
            if (signature == null)
            {
                throw new ArgumentNullException("signature");
            }
            if (publicKey == null)
            {
                throw new ArgumentNullException("publicKey");
            }           

            try
            {
                using (var rsa = new RSACryptoServiceProvider())
                {
                    rsa.FromXmlString(publicKey);

                    var signatureBytes = Convert.FromBase64String(signature);

                    byte[] hash = ComputeFileHash(filePath);
                    // The signature is checked against the SHA1 hash of the whole file, identified
                    // by its OID, so the signer must have hashed the same bytes with SHA1.
                    return rsa.VerifyHash(hash, CryptoConfig.MapNameToOID("SHA1"), signatureBytes);
                }
            }
            catch (FileLoadException)
            {
                return false;
            }
        }


        internal static byte[] ComputeFileHash(string filePath)
        {
            // FileShare.Read lets other readers open the file during hashing but blocks writers,
            // so the bytes hashed cannot change mid-read.
            using (var stream = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.Read))
            {
                using (var sha1 = new SHA1CryptoServiceProvider())
                {
                    return sha1.ComputeHash(stream);
                }
            }
        }
    }
}
