using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace SbrConnectLib
{
    // Keeps the AAG token encrypted at rest (AES, random IV before the cipher text, Base64) and
    // hashes the secret id sent to AAG (SHA-256, lower-case hex).
    internal static class AagCrypt
    {
        static readonly byte[] Key = SHA256.HashData(Encoding.UTF8.GetBytes(typeof(AagCrypt).FullName));

        public static string EncryptAndBase64(string plainText)
        {
            using var aes = Aes.Create();
            aes.Key = Key;
            return Convert.ToBase64String(aes.IV.Concat(aes.EncryptCbc(Encoding.UTF8.GetBytes(plainText), aes.IV)).ToArray());
        }

        public static string Base64AndDecrypt(string cipherText)
        {
            if (string.IsNullOrEmpty(cipherText))
                return "";
            var data = Convert.FromBase64String(cipherText);
            using var aes = Aes.Create();
            aes.Key = Key;
            return Encoding.UTF8.GetString(aes.DecryptCbc(data.AsSpan(16), data.AsSpan(0, 16)));
        }

        public static string HashAndHex(string value) => Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(value ?? ""))).ToLowerInvariant();
    }
}
