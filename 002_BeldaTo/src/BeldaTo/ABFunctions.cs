/*
 * Derives a 32-byte key by SHA-256 hashing two strings joined with "_|_", then passes it to
 * AesOperation to encrypt or decrypt configuration bytes. ConfigPack and ConfigUnPack must get the
 * same B and InstanceID to round-trip. A null or empty argument is replaced by the same fallback
 * string in both methods, so packing and unpacking still agree.
 */
using System.Security.Cryptography;
using System.Text;

namespace BeldaTo
{
    internal class ABFunctions
    {
        internal static byte[] ComputeAB(string A, string B)
        {
            using (SHA256 hashFunction = SHA256.Create())
            {
                // Strings are encoded as UTF-16 before hashing, so A="x", B="y" hashes the bytes
                // of "x_|_y"; the 32-byte digest has the length of an AES-256 key.
                return hashFunction.ComputeHash(Encoding.Unicode.GetBytes(A + "_|_" + B));
            }
        }
        internal static string ComputeABAsString(string A, string B)
        {
            // Decodes the 32 hash bytes as UTF-16, which yields a 16-character string.
            return Encoding.Unicode.GetString(ComputeAB(A, B));
        }
        internal static byte[] ConfigPack(string B, string InstanceID, byte[] dataBytes)
        {
            if (string.IsNullOrEmpty(B))
            {
                B = ComputeABAsString("", "");
            }
            if (string.IsNullOrEmpty(InstanceID))
            {
                InstanceID = ComputeABAsString("", "");
            }
            return AesOperation.EncryptBytes(ComputeAB(B, InstanceID), dataBytes);
        }
        internal static byte[] ConfigUnPack(string B, string InstanceID, byte[] dataBytes)
        {
            if (string.IsNullOrEmpty(B))
            {
                B = ComputeABAsString("", "");
            }
            if (string.IsNullOrEmpty(InstanceID))
            {
                InstanceID = ComputeABAsString("", "");
            }
            return AesOperation.DecryptBytes(ComputeAB(B, InstanceID), dataBytes);
        }
    }
}
