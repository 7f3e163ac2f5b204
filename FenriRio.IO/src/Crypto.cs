/*
 * Encrypts and decrypts text with AES in CBC mode and carries the cipher text as Base64. Encrypt
 * and Decrypt each build a fresh cipher through CreateCipher from the same six settings.
 * Decryption therefore gives back the text only when pass phrase, salt, hash name, iteration
 * count, init vector and key size all match the ones used to encrypt.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace FenriRio.Security
{
    /// <summary>
    /// Symmetric encryption of text: the key is derived from the pass phrase and salt, the result is Base64.
    /// </summary>
    public static class Crypto
    {
        public static string Encrypt(string plainText, string passPhrase, string saltValue, string hashAlgorithm, int passwordIterations, string initVector, int keySize)
        {
            using (ICryptoTransform encryptor = CreateCipher(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize).CreateEncryptor())
            {
                byte[] plainBytes = Encoding.UTF8.GetBytes(plainText);
                // With the default PKCS7 padding, the cipher text is the UTF-8 length rounded up
                // to the next multiple of 16, with a full extra block when the length is already a
                // multiple: 5 bytes give 16, and 16 give 32.
                return Convert.ToBase64String(encryptor.TransformFinalBlock(plainBytes, 0, plainBytes.Length));
            }
        }

        public static string Decrypt(string cipherText, string passPhrase, string saltValue, string hashAlgorithm, int passwordIterations, string initVector, int keySize)
        {
            using (ICryptoTransform decryptor = CreateCipher(passPhrase, saltValue, hashAlgorithm, passwordIterations, initVector, keySize).CreateDecryptor())
            {
                byte[] cipherBytes = Convert.FromBase64String(cipherText);
                return Encoding.UTF8.GetString(decryptor.TransformFinalBlock(cipherBytes, 0, cipherBytes.Length));
            }
        }

        private static SymmetricAlgorithm CreateCipher(string passPhrase, string saltValue, string hashAlgorithm, int passwordIterations, string initVector, int keySize)
        {
            // The salt is ASCII-encoded, so each non-ASCII character in it becomes '?', and the
            // same holds for the init vector.
            PasswordDeriveBytes password = new PasswordDeriveBytes(passPhrase, Encoding.ASCII.GetBytes(saltValue), hashAlgorithm, passwordIterations);
            SymmetricAlgorithm cipher = Aes.Create();
            cipher.Mode = CipherMode.CBC;
            // keySize is in bits, so 256 takes 32 derived bytes; AES accepts only 128, 192 or 256,
            // and other sizes make the Key setter throw.
            cipher.Key = password.GetBytes(keySize / 8);
            // The init vector is fitted to the cipher's block size, padded with zeros.
            byte[] iv = new byte[cipher.BlockSize / 8];
            byte[] ivBytes = Encoding.ASCII.GetBytes(initVector);
            // AES blocks are 128 bits, so iv has 16 bytes: a 20-character vector keeps its first
            // 16, and a 10-character one is followed by 6 zeros.
            Array.Copy(ivBytes, iv, Math.Min(ivBytes.Length, iv.Length));
            cipher.IV = iv;
            return cipher;
        }
    }
}
