/*
 * Runs AES over whole byte arrays in memory, using the platform's default mode and padding and a
 * caller-supplied key. Both methods build the same 16-byte IV, which is what lets DecryptBytes
 * reverse EncryptBytes for the same key.
 */
using System.IO;
using System.Security.Cryptography;

namespace BeldaTo
{
    internal class AesOperation
    {
        internal static byte[] EncryptBytes(byte[] keybytes, byte[] valbytes)
        {
            byte[] ivbytes = new byte[16];
            using (Aes aes = Aes.Create())
            {
                // The key must be 16, 24 or 32 bytes or this assignment throws; the SHA-256 keys
                // from ABFunctions are 32.
                aes.Key = keybytes;
                aes.IV = ivbytes;

                ICryptoTransform encryptor = aes.CreateEncryptor(aes.Key, aes.IV);
                using (MemoryStream msEncrypt = new MemoryStream())
                {
                    using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write))
                    {
                        csEncrypt.Write(valbytes, 0, valbytes.Length);
                        // Writes the padded final block; reading the MemoryStream before this
                        // would miss the last block.
                        csEncrypt.FlushFinalBlock();
                        // ToArray runs inside the using blocks, after the flush, so the returned
                        // bytes are complete before the streams are disposed.
                        return msEncrypt.ToArray();
                    }
                }
            }
        }
        internal static byte[] DecryptBytes(byte[] keybytes, byte[] valbytes)
        {
            byte[] ivbytes = new byte[16];
            using (Aes aes = Aes.Create())
            {
                aes.Key = keybytes;
                aes.IV = ivbytes;

                ICryptoTransform decryptor = aes.CreateDecryptor(aes.Key, aes.IV);
                using (MemoryStream msDecrypt = new MemoryStream())
                {
                    using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Write))
                    {
                        csDecrypt.Write(valbytes, 0, valbytes.Length);
                        // Removes the padding here, and can throw a CryptographicException when
                        // the padding does not check out, for example with a wrong key or
                        // truncated input.
                        csDecrypt.FlushFinalBlock();
                        return msDecrypt.ToArray();
                    }
                }
            }
        }
    }
}
