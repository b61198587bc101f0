/*
 * Encrypts and decrypts text with AES, deriving the key on each call as a SHA-256 hash of fixed
 * text plus the user and machine names, so another user or machine derives another key. Encrypt
 * writes a random IV before the cipher text, and Decrypt reads that IV back from the front.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace kabucomRTD
{
    /// <summary>
    /// Encrypts the tokens ACGAccessToken keeps in the registry. The key is derived from the user
    /// and machine names, and each value carries its own random IV in front of the cipher text.
    /// </summary>
    public static class AesEncrypter
    {
        private static byte[] GetKey()
        {
            using (var sha = SHA256.Create())
            {
                // SHA-256 gives 32 bytes, so the key is AES-256.
                return sha.ComputeHash(Encoding.UTF8.GetBytes("KabucomRTDServer\\" + Environment.UserName + "@" + Environment.MachineName));
            }
        }

        public static byte[] Encrypt(string aPlain)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = GetKey();
                aes.GenerateIV();
                using (var ms = new MemoryStream())
                {
                    ms.Write(aes.IV, 0, aes.IV.Length);
                    using (var cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        byte[] data = Encoding.UTF8.GetBytes(aPlain);
                        cs.Write(data, 0, data.Length);
                    }
                    return ms.ToArray();
                }
            }
        }

        public static string Decrypt(byte[] aEncrypted)
        {
            using (var aes = Aes.Create())
            {
                aes.Key = GetKey();
                // BlockSize is in bits, so 128 / 8 gives the 16-byte IV that Encrypt wrote first;
                // the rest of the array is the cipher text.
                byte[] iv = new byte[aes.BlockSize / 8];
                Array.Copy(aEncrypted, iv, iv.Length);
                aes.IV = iv;
                using (var ms = new MemoryStream(aEncrypted, iv.Length, aEncrypted.Length - iv.Length))
                using (var cs = new CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read))
                using (var sr = new StreamReader(cs, Encoding.UTF8))
                {
                    return sr.ReadToEnd();
                }
            }
        }
    }
}
