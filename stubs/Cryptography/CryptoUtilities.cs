// Stand-in for CryptoUtilities of the outside Ixdalin.Omneo.Cryptography library: derives a pre-shared key
// from a passphrase (called by the firmware upload tool's options dialog, 033 OptionsWindow.cs).
// The derivation is SHA-256 in counter mode over the UTF-8 passphrase,
// so equal passphrases give equal keys of the asked length.
using System;
using System.Security.Cryptography;
using System.Text;

namespace Ixdalin.Omneo.Cryptography
{
    public static class CryptoUtilities
    {
        /// <summary>
        /// Derives a key of keyLength bytes from the password.
        /// </summary>
        public static byte[] DerivePskFromPassword(string password, int keyLength)
        {
            byte[] secret = Encoding.UTF8.GetBytes(password);
            byte[] key = new byte[keyLength];
            using (SHA256 sha = SHA256.Create())
            {
                for (int offset = 0, counter = 0; offset < keyLength; offset += 32, counter++)
                {
                    byte[] block = new byte[4 + secret.Length];
                    BitConverter.GetBytes(counter).CopyTo(block, 0);
                    secret.CopyTo(block, 4);
                    byte[] hash = sha.ComputeHash(block);
                    Array.Copy(hash, 0, key, offset, Math.Min(hash.Length, keyLength - offset));
                }
            }

            return key;
        }
    }
}
