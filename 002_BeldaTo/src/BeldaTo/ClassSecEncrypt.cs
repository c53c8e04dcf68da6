using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace BeldaTo
{
    /// <summary>
    /// Encrypts a password for the service: TripleDES with the key from the SHA1 hash of the phrase
    /// and the IV from the SHA1 hash of "", the result as Base64. The same phrase always gives the
    /// same text for the same password.
    /// </summary>
    internal sealed class ClassSecEncrypt
    {
        private TripleDES TripleDes = TripleDES.Create();

        internal ClassSecEncrypt(string key)
        {
            // Initialize the crypto provider.
            TripleDes.Key = TruncateHash(key, TripleDes.KeySize / 8);
            TripleDes.IV = TruncateHash("", TripleDes.BlockSize / 8);
        }

        private byte[] TruncateHash(string key, int length)
        {
            using (SHA1 sha1 = SHA1.Create())
            {
                // Hash the key.
                byte[] keyBytes = Encoding.Unicode.GetBytes(key);
                byte[] hash = sha1.ComputeHash(keyBytes);

                // Truncate or pad the hash.
                Array.Resize(ref hash, length);
                return hash;
            }
        }

        // The text to encrypt.
        internal string EncryptData(string plaintext)
        {
            // Convert the plaintext string to a byte array.
            byte[] plaintextBytes = Encoding.Unicode.GetBytes(plaintext);

            // Create the stream.
            MemoryStream ms = new MemoryStream();
            // Create the encoder to write to the stream.
            CryptoStream encStream = new CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write);

            // Use the crypto stream to write the byte array to the stream.
            encStream.Write(plaintextBytes, 0, plaintextBytes.Length);
            encStream.FlushFinalBlock();

            // Convert the encrypted stream to a printable string.
            return Convert.ToBase64String(ms.ToArray());
        }

        // The encrypted text back to the plain text.
        internal string DecryptData(string encryptedtext)
        {
            // Convert the encrypted text string to a byte array.
            byte[] encryptedBytes = Convert.FromBase64String(encryptedtext);

            // Create the stream.
            MemoryStream ms = new MemoryStream();
            // Create the decoder to write to the stream.
            CryptoStream decStream = new CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write);

            // Use the crypto stream to write the byte array to the stream.
            decStream.Write(encryptedBytes, 0, encryptedBytes.Length);
            decStream.FlushFinalBlock();

            // Convert the plaintext stream to a string.
            return Encoding.Unicode.GetString(ms.ToArray());
        }
    }
}
