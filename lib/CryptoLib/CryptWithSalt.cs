/*
 * Encrypts and decrypts strings with one AES key, derived once in the constructor from a password
 * and a salt. Text encrypted by one instance decrypts correctly only with an instance built from
 * the same password and salt.
 */
using System;
using System.Security;
using System.Security.Cryptography;
using System.Text;

namespace CryptoLib
{
    public interface ICrypt
    {
        string Encrypt(string plainText);
        string Decrypt(string cipherText);
    }

    /// <summary>
    /// AES-256-CBC with a key derived (PBKDF2, SHA-256) from a password and a salt.
    /// Output: Base64 of a random 16-byte IV followed by the cipher text.
    /// </summary>
    public class CryptWithSalt : ICrypt
    {
        private const int Iterations = 10000;
        private readonly byte[] _key;

        public CryptWithSalt(SecureString password, SecureString salt)
        {
            var pw = Encoding.UTF8.GetBytes(SecureStrings.ConvertToUnsecureString(password) ?? string.Empty);
            var saltBytes = Encoding.UTF8.GetBytes(SecureStrings.ConvertToUnsecureString(salt) ?? string.Empty);
            // A salt under 8 bytes is replaced by its 32-byte SHA-256 hash; for example, a 5-byte
            // salt becomes 32 bytes, while a salt of 8 bytes or more is used as is.
            if (saltBytes.Length < 8) saltBytes = SHA256.HashData(saltBytes);
            _key = Rfc2898DeriveBytes.Pbkdf2(pw, saltBytes, Iterations, HashAlgorithmName.SHA256, 32);
        }

        public string Encrypt(string plainText)
        {
            if (plainText == null) return null;
            using var aes = Aes.Create();
            aes.Key = _key;
            aes.GenerateIV();
            // EncryptCbc pads with PKCS7: a 5-byte text gives 16 cipher bytes, so 32 bytes in all
            // with the IV, and 44 Base64 characters.
            var cipher = aes.EncryptCbc(Encoding.UTF8.GetBytes(plainText), aes.IV);
            var result = new byte[aes.IV.Length + cipher.Length];
            aes.IV.CopyTo(result, 0);
            cipher.CopyTo(result, aes.IV.Length);
            return Convert.ToBase64String(result);
        }

        public string Decrypt(string cipherText)
        {
            if (cipherText == null) return null;
            var data = Convert.FromBase64String(cipherText);
            using var aes = Aes.Create();
            aes.Key = _key;
            // The first 16 bytes are the IV that Encrypt wrote; data shorter than 16 bytes makes
            // AsSpan throw ArgumentOutOfRangeException, and text that is not Base64 has already
            // thrown FormatException.
            var iv = data.AsSpan(0, 16).ToArray();
            var plain = aes.DecryptCbc(data.AsSpan(16), iv);
            return Encoding.UTF8.GetString(plain);
        }
    }
}
