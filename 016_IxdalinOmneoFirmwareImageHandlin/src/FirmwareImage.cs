using System;
using System.IO;
using System.Security.Cryptography;
using BC = Ixdalin.Omneo.Cryptography;

namespace Ixdalin.Omneo.FirmwareImageHandling
{
    /// <summary>
    /// Public class defining access to a firmware image in a file
    /// </summary>
    public class FirmwareImage
    {
        /// <summary>
        /// Header for the image
        /// </summary>
        private FirmwareImageHeader m_header;

        /// <summary>
        /// Decrypted data block for the file
        /// </summary>
        private Byte[] m_data;

        /// <summary>
        /// Encrypted data block for the file
        /// </summary>
        private Byte[] m_secureData;

        /// <summary>
        /// Length of the initialization vector stored after the encrypted data
        /// </summary>
        private const Int32 IV_LENGTH = 16;

        #region Properties

        /// <summary>
        /// Header for the image
        /// </summary>
        public FirmwareImageHeader Header
        {
            get
            {
                return m_header;
            }
        }

        #endregion /Properties
        #region Public methods

        /// <summary>
        /// Constructor to create a new firmware image
        /// </summary>
        /// <param name="modelId">Model ID of the device this firmware is for</param>
        /// <param name="component">Component of the device that this image represents</param>
        /// <param name="version">Version of the firmware this image represents</param>
        /// <param name="description">Description of the firmware</param>
        /// <param name="addCrc">Flag whether the image includes a checksum off the data</param>
        /// <param name="data">Array of bytes for the image</param>
        public FirmwareImage(UInt64 modelId, DataTypes.OmneoComponent component, String version, String description, Boolean addCrc, Byte[] data)
        {
            if (data == null)
            {
                throw new ArgumentNullException("data");
            }

            m_data = data;
            UInt32 crc = 0;

            if (addCrc)
            {
                crc = CalculateCrc();
            }

            m_header = new FirmwareImageHeader(modelId, component, version, description, addCrc, crc, data.Length);
        }
        
        /// <summary>
        /// Constructor used for parsing the file
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="bHeadersOnly"></param>
        /// <param name="firmwareFileVersion"></param>
        /// <param name="modelId"></param>
        internal FirmwareImage(BinaryReader reader, Boolean bHeadersOnly, Int16 firmwareFileVersion, UInt64 modelId)
            : base()
        {
            m_header = new FirmwareImageHeader(reader, firmwareFileVersion, modelId);
            if (bHeadersOnly)
            {
                // For version 5 and up the encrypted bytes are kept even when only headers are
                // loaded, because signature verification re-serializes every image. The caller
                // clears them afterwards.
                if (firmwareFileVersion >= FirmwareImageFile.FIRST_SIGNED_ENCRYPTED_VERSION)
                {
                    // Reads Size + 16 bytes: the ciphertext followed by the IV. ReadBytes returns
                    // fewer bytes rather than throwing if the stream ends early.
                    m_secureData = reader.ReadBytes(m_header.Size + IV_LENGTH);
                }
                else
                {
                    // Skip the actual data, we don't need it
                    reader.BaseStream.Seek(m_header.Size, SeekOrigin.Current);
                }
            }
            else
            {
                if (firmwareFileVersion >= FirmwareImageFile.FIRST_SIGNED_ENCRYPTED_VERSION)
                {
                    m_secureData = reader.ReadBytes(m_header.Size + IV_LENGTH);
                }
                else
                {
                    m_data = reader.ReadBytes(m_header.Size);
                }

                if (m_header.HasCrc)
                {
                    // For encrypted images, CalculateCrc decrypts via GetData first, so the stored
                    // CRC is checked against the plaintext.
                    if (CalculateCrc() != m_header.Crc)
                    {
                        throw new InvalidDataException("Data CRC incorrect");
                    }
                }
            }
        }

        /// <summary>
        /// Get the firmware data
        /// </summary>
        /// <returns></returns>
        public Byte[] GetData()
        {
            // Decryption is done lazily, once. The result is cached in m_data, so later calls
            // return the same array without decrypting again.
            if ((null == m_data) && (null != m_secureData))
            {
                // decryption is necessary
                Byte[] inputData = new Byte[m_secureData.Length - IV_LENGTH];
                Array.Copy(m_secureData, inputData, m_secureData.Length - IV_LENGTH);

                Byte[] inputIv = new Byte[IV_LENGTH];
                Array.Copy(m_secureData, m_secureData.Length - IV_LENGTH, inputIv, 0, IV_LENGTH);

                // The model id is cast to 32 bits, so only its low 32 bits select the decryption
                // key.
                if (!BC.CryptoFirmwareUtilitiesPublic.DecryptDataForModelID(inputData, (UInt32)m_header.ModelId, out m_data, inputIv))
                {
                    throw new ArgumentException("Failed to decrypt data");
                }
            }

            return m_data;
        }

        /// <summary>
        /// Gets the Encrypted firmware data; if no encrypted data available, throws exception
        /// </summary>
        /// <returns></returns>
        public Byte[] GetDataEncrypted()
        {
            // Images that only have plaintext have no encrypted form to return. When both are
            // null, null is returned.
            if ((null == m_secureData) && (null != m_data))
            {
                throw new InvalidOperationException("Invalid request");
            }

            return m_secureData;
        }

        #endregion /Public methods

        #region Crc calculation

        /// <summary>
        /// CRC polynomial
        /// </summary>
        private const uint CRC_POLYNOMIAL = 0xedb88320;
        
        /// <summary>
        /// Cached CRC calculation table
        /// </summary>
        private static uint[] s_crcTableCache = null;
        
        /// <summary>
        /// Used to synchronize the load of the CRC calculation table
        /// </summary>
        private static object s_crcCacheLocker = new object();
        #endregion /Crc calculation

        #region Internal methods
        /// <summary>
        /// Write an image to the opp file
        /// </summary>
        /// <param name="writer"></param>
        internal void WriteImage(BinaryWriter writer)
        {
            m_header.WriteHeader(writer);
            // Writes the still-encrypted bytes including the trailing IV, so the rebuilt block
            // matches the bytes originally read from the file.
            writer.Write(GetDataEncrypted());
        }

        /// <summary>
        /// Clear all loaded data to save memory
        /// </summary>
        internal void Clear()
        {
            // After this call GetData and GetDataEncrypted return null; the header remains valid.
            m_data = null;
            m_secureData = null;
        }
        #endregion /Internal methods

        #region Private methods
        /// <summary>
        /// Calculate the CRC value for the current data block
        /// </summary>
        /// <returns>The CRC value of the data block</returns>
        private UInt32 CalculateCrc()
        {
            #region Initialize the CRC cache
            
            // Do we have a calculation table
            if (null == s_crcTableCache)
            {
                // No, lock
                lock (s_crcCacheLocker)
                {
                    // Check again if the cache is still empty
                    if (null == s_crcTableCache)
                    {
                        // Init the cache
                        uint[] table = new uint[256];

                        // Fill the cache
                        for (int i = 0; i < 256; ++i)
                        {
                            // The standard reflected CRC-32 table built from polynomial
                            // 0xEDB88320.
                            uint remainder = (uint)i;

                            // Generate 8-bit lookup table
                            for (byte bBit = 8; bBit > 0; --bBit)
                            {
                                // Do we need to divide?
                                if ((remainder & 1) == 1)
                                {
                                    // The lowest bit set means the polynomial divides in, so the
                                    // value is shifted and XORed with the polynomial.
                                    remainder = (remainder >> 1) ^ CRC_POLYNOMIAL;
                                }
                                else
                                {
                                    remainder = remainder >> 1;
                                }
                            }

                            // Written while holding the lock, after the earlier null check. The
                            // table is only published once every entry is filled.
                            table[i] = remainder;
                        }

                        s_crcTableCache = table;
                    }
                }
            }            
#endregion /Initialize the CRC cache
            
            #region Calculate the CRC value

            // Get data block to use
            Byte[] dataBlock = GetData();

            // Actual calculation
            UInt32 sPolynomialRemainder = 0xFFFFFFFF;

            // Starts from 0xFFFFFFFF but is not inverted at the end, so results differ from the
            // common CRC-32 by a final XOR with 0xFFFFFFFF. Stored CRCs must use the same
            // convention.
            for (int i = 0; i < dataBlock.Length; ++i)
            {
                // The index is always in the range 0..255, because the low byte is XORed with a
                // data byte.
                UInt64 nDivider = (sPolynomialRemainder & 0xFF) ^ dataBlock[i];
                sPolynomialRemainder = sPolynomialRemainder >> 8;
                sPolynomialRemainder = sPolynomialRemainder ^ s_crcTableCache[nDivider];
            }

            #endregion /Calculate the CRC value
            
            return sPolynomialRemainder;
        }
        #endregion /Private methods

    }
}
