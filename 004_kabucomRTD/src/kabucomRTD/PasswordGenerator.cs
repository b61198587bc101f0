using System;
using System.Linq;
using System.Security.Cryptography;

namespace kabucomRTD
{
    /// <summary>
    /// Random strings for the PKCE verifier and state: aLength characters drawn from letters,
    /// digits and punctuation, with at least aNonAlphanumeric punctuation characters.
    /// </summary>
    public static class PasswordGenerator
    {
        private const string Alphanumeric = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789";
        private const string Punctuation = "!@#$%^&*()_-+=[{]};:<>|./?";

        public static string GeneratePassword(int aLength, int aNonAlphanumeric)
        {
            var bytes = new byte[aLength * 4];
            using (var rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(bytes);
            }
            string all = Alphanumeric + Punctuation;
            var chars = Enumerable.Range(0, aLength)
                .Select(i => BitConverter.ToUInt32(bytes, i * 4))
                .Select((r, i) => i < aNonAlphanumeric ? Punctuation[(int)(r % Punctuation.Length)] : all[(int)(r % all.Length)])
                .ToArray();
            // The forced punctuation sits at the front until it is mixed in.
            for (int i = aLength - 1; i > 0; i--)
            {
                int j = (int)(BitConverter.ToUInt32(bytes, (aLength - 1 - i) * 4) >> 8) % (i + 1);
                (chars[i], chars[j]) = (chars[j], chars[i]);
            }
            return new string(chars);
        }
    }
}
