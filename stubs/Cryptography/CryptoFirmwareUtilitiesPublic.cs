// Stand-in for the outside Ixdalin.Omneo.Cryptography library: the two calls the firmware image
// reader (016) makes, doing the real work with BouncyCastle (ECDSA) and the framework's AES.
//
// Scheme of this stand-in (the original algorithms are not known; this one is made for this project):
// - Signature: ECDSA over NIST P-256 with SHA-256. The signature is 64 bytes, r then s, each
//   32 bytes big-endian. The public key is a DER SubjectPublicKeyInfo (the omneo_public resource).
// - Encryption: AES-256 in CBC mode with PKCS#7 padding and the 16-byte IV stored in the file.
//   Per-model key = SHA-256 over the UTF-8 bytes of MODEL_KEY_PREFIX followed by the model id as
//   4 bytes little-endian.
using System;
using System.Security.Cryptography;
using System.Text;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;

namespace Ixdalin.Omneo.Cryptography
{
    public static class CryptoFirmwareUtilitiesPublic
    {
        /// <summary>Text the per-model AES key is derived from, together with the model id.</summary>
        public const string MODEL_KEY_PREFIX = "Ixdalin.Omneo.Cryptography stand-in firmware key ";

        private const int SIGNATURE_HALF_LENGTH = 32;

        /// <summary>
        /// True if signature (r || s) is a valid ECDSA P-256/SHA-256 signature of data under the
        /// DER-encoded public key; false for a missing, malformed or wrong signature.
        /// </summary>
        public static bool ValidateDataWithPublicKey(byte[] publicKey, byte[] data, byte[] signature)
        {
            if (publicKey == null || data == null || signature == null || signature.Length != 2 * SIGNATURE_HALF_LENGTH)
            {
                return false;
            }

            ECPublicKeyParameters key = PublicKeyFactory.CreateKey(publicKey) as ECPublicKeyParameters;
            if (key == null)
            {
                return false;
            }

            byte[] hash;
            using (SHA256 sha = SHA256.Create())
            {
                hash = sha.ComputeHash(data);
            }

            ECDsaSigner verifier = new ECDsaSigner();
            verifier.Init(false, key);
            BigInteger r = new BigInteger(1, signature, 0, SIGNATURE_HALF_LENGTH);
            BigInteger s = new BigInteger(1, signature, SIGNATURE_HALF_LENGTH, SIGNATURE_HALF_LENGTH);
            return verifier.VerifySignature(hash, r, s);
        }

        /// <summary>
        /// Decrypts data with the key of the model id and the given IV; false (and null output)
        /// if the data do not decrypt.
        /// </summary>
        public static bool DecryptDataForModelID(byte[] data, uint modelId, out byte[] decryptedData, byte[] iv)
        {
            decryptedData = null;
            try
            {
                using (Aes aes = Aes.Create())
                {
                    aes.Mode = CipherMode.CBC;
                    aes.Padding = PaddingMode.PKCS7;
                    aes.Key = GetModelKey(modelId);
                    aes.IV = iv;
                    using (ICryptoTransform decryptor = aes.CreateDecryptor())
                    {
                        decryptedData = decryptor.TransformFinalBlock(data, 0, data.Length);
                    }
                }
                return true;
            }
            catch (CryptographicException)
            {
                return false;
            }
        }

        private static byte[] GetModelKey(uint modelId)
        {
            byte[] prefix = Encoding.UTF8.GetBytes(MODEL_KEY_PREFIX);
            byte[] input = new byte[prefix.Length + 4];
            Array.Copy(prefix, input, prefix.Length);
            Array.Copy(BitConverter.GetBytes(modelId), 0, input, prefix.Length, 4);
            using (SHA256 sha = SHA256.Create())
            {
                return sha.ComputeHash(input);
            }
        }
    }
}
