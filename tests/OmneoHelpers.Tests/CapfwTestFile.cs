using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using Ixdalin.Omneo.Cryptography;
using Org.BouncyCastle.Crypto.Digests;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities;

namespace OmneoHelpers.Tests
{
    /// <summary>
    /// Test-only writer of .capfw files (format version 5 as FirmwareImageFile reads it), signed with
    /// the private half of this project's firmware key pair (public half: 016's omneo_public resource)
    /// and encrypted with the Cryptography stand-in's per-model key scheme.
    /// </summary>
    public class CapfwTestFile
    {
        /// <summary>Private half (ECDSA P-256, PKCS#8) of the key pair made for this project; lies among the tests only.</summary>
        public const string PRIVATE_KEY_PEM = @"-----BEGIN PRIVATE KEY-----
MIGHAgEAMBMGByqGSM49AgEGCCqGSM49AwEHBG0wawIBAQQgck1dTHXOzbRzIkS6
HoAsBZpOLlmrysoN7Q/fJ1BLkNehRANCAATsf/LXYRaBOjlnDg/O+J83HLok6YQ+
lOi5avMlwiQwsSHn/ERBiOBHefsoVM4ZFx4HQ0PnOyucSRDWR0Q1qP/O
-----END PRIVATE KEY-----";

        public short Version = 5;
        public string ModelName = "Test model";
        public string ModelVersion = "1.2.3";
        public string ModelDescription = "Test firmware";
        public ulong LeadingModelId = 42;
        public string SignMessage = "signed for tests";
        public List<ushort> UploadOrder = new List<ushort>();
        public List<Tuple<ushort, string, byte[]>> Images = new List<Tuple<ushort, string, byte[]>>();
        /// <summary>Stores a CRC off by one in every image.</summary>
        public bool WrongCrc;
        /// <summary>Flips a bit of the signature.</summary>
        public bool BadSignature;

        public void AddImage(ushort component, string version, byte[] data)
        {
            UploadOrder.Add(component);
            Images.Add(Tuple.Create(component, version, data));
        }

        public string Write(string path)
        {
            // Images: header fields, then ciphertext and IV, exactly as FirmwareImage.WriteImage serializes them
            MemoryStream images = new MemoryStream();
            BinaryWriter iw = new BinaryWriter(images);
            foreach (var image in Images)
            {
                byte[] iv = new byte[16];
                new Random(image.Item1).NextBytes(iv);
                byte[] cipher = Encrypt(image.Item3, (uint)LeadingModelId, iv);
                iw.Write(LeadingModelId);
                iw.Write(image.Item1);
                iw.Write(image.Item2);
                iw.Write("image " + image.Item1);
                iw.Write(true);
                iw.Write(Crc(image.Item3) + (WrongCrc ? 1u : 0u));
                iw.Write(cipher.Length);
                iw.Write(cipher);
                iw.Write(iv);
            }
            iw.Flush();

            MemoryStream signed = new MemoryStream();
            BinaryWriter sw = new BinaryWriter(signed);
            sw.Write(SignMessage);
            sw.Write(Version);
            WriteModel(sw);
            sw.Write(Images.Count);
            sw.Write(images.ToArray());
            sw.Flush();
            byte[] signature = Sign(signed.ToArray());
            if (BadSignature)
            {
                signature[5] ^= 1;
            }

            using (BinaryWriter w = new BinaryWriter(File.Create(path)))
            {
                w.Write(-1);
                w.Write(Version);
                WriteModel(w);
                w.Write(Images.Count);
                if (Version >= 5)
                {
                    w.Write((ushort)signature.Length);
                    w.Write(signature);
                    w.Write(SignMessage);
                }
                w.Write(images.ToArray());
            }
            return path;
        }

        private void WriteModel(BinaryWriter w)
        {
            w.Write(ModelName);
            w.Write(ModelVersion);
            w.Write(ModelDescription);
            w.Write(LeadingModelId);
            w.Write((ushort)UploadOrder.Count);
            foreach (ushort component in UploadOrder)
            {
                w.Write(component);
            }
        }

        private static byte[] Sign(byte[] data)
        {
            string base64 = PRIVATE_KEY_PEM.Replace("-----BEGIN PRIVATE KEY-----", "").Replace("-----END PRIVATE KEY-----", "");
            ECPrivateKeyParameters key = (ECPrivateKeyParameters)PrivateKeyFactory.CreateKey(Convert.FromBase64String(base64));
            ECDsaSigner signer = new ECDsaSigner(new HMacDsaKCalculator(new Sha256Digest()));
            signer.Init(true, key);
            var rs = signer.GenerateSignature(SHA256.Create().ComputeHash(data));
            return Arrays.Concatenate(BigIntegers.AsUnsignedByteArray(32, rs[0]), BigIntegers.AsUnsignedByteArray(32, rs[1]));
        }

        private static byte[] Encrypt(byte[] data, uint modelId, byte[] iv)
        {
            byte[] seed = Arrays.Concatenate(Encoding.UTF8.GetBytes(CryptoFirmwareUtilitiesPublic.MODEL_KEY_PREFIX), BitConverter.GetBytes(modelId));
            using (Aes aes = Aes.Create())
            {
                aes.Key = SHA256.Create().ComputeHash(seed);
                aes.IV = iv;
                return aes.CreateEncryptor().TransformFinalBlock(data, 0, data.Length);
            }
        }

        /// <summary>CRC-32 (reflected 0xEDB88320, start 0xFFFFFFFF) without the final XOR, as the reader checks it.</summary>
        private static uint Crc(byte[] data)
        {
            uint crc = 0xFFFFFFFF;
            foreach (byte b in data)
            {
                crc ^= b;
                for (int bit = 0; bit < 8; bit++)
                {
                    crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xEDB88320 : crc >> 1;
                }
            }
            return crc;
        }
    }
}
