using System;
using System.Linq;
using System.IO;
using Ixdalin.Omneo.DataTypes;

namespace Ixdalin.Omneo.FirmwareImageHandling
{
    /// <summary>
    /// Interface defining public access for a FirmwareImageHeader
    /// </summary>
    public interface IFirmwareImageHeader
    {
        /// <summary>
        /// Model ID of the device this firmware is for
        /// </summary>
        UInt64 ModelId { get; }

        /// <summary>
        /// Component of the device that this image represents
        /// </summary>
        OmneoComponent Component { get; }

        /// <summary>
        /// Version of the firmware this image represents
        /// </summary>
        String Version { get; }

        /// <summary>
        /// Description of the firmware
        /// </summary>
        String Description { get; }

        /// <summary>
        /// Flag whether the image includes a checksum off the data
        /// </summary>
        Boolean HasCrc { get; }

        /// <summary>
        /// Checksum of the data
        /// </summary>
        UInt32 Crc { get; }

        /// <summary>
        /// Size of the image in bytes
        /// </summary>
        Int32 Size { get; }
    }

    /// <summary>
    /// Internal class to handle the Firmware Header
    /// </summary>
    public class FirmwareImageHeader : IFirmwareImageHeader
    {
        /// <summary>
        /// Model ID of the device this firmware is for
        /// </summary>
        private UInt64 m_modelId;

        /// <summary>
        /// Component of the device that this image represents
        /// </summary>
        private OmneoComponent m_component;

        /// <summary>
        /// Version of the firmware this image represents
        /// </summary>
        private String m_version;

        /// <summary>
        /// Description of the firmware
        /// </summary>
        private String m_description;

        /// <summary>
        /// Flag whether the image includes a checksum off the data
        /// </summary>
        private Boolean m_hasCrc;

        /// <summary>
        /// Checksum of the data
        /// </summary>
        private UInt32 m_crc;

        /// <summary>
        /// Size of the image in bytes
        /// </summary>
        private Int32 m_size;

        #region Properties

        /// <summary>
        /// Model ID of the device this firmware is for
        /// </summary>
        public UInt64 ModelId
        {
            get
            {
                return m_modelId;
            }
        }

        /// <summary>
        /// Component of the device that this image represents
        /// </summary>
        public OmneoComponent Component
        {
            get
            {
                return m_component;
            }
        }

        /// <summary>
        /// Version of the firmware this image represents
        /// </summary>
        public String Version
        {
            get
            {
                return m_version;
            }
        }

        /// <summary>
        /// Description of the firmware
        /// </summary>
        public String Description
        {
            get
            {
                return m_description;
            }
        }

        /// <summary>
        /// Flag whether the image includes a checksum off the data
        /// </summary>
        public Boolean HasCrc
        {
            get
            {
                return m_hasCrc;
            }
        }

        /// <summary>
        /// Checksum of the data
        /// </summary>
        public UInt32 Crc
        {
            get
            {
                return m_crc;
            }
        }

        /// <summary>
        /// Size of the image in bytes
        /// </summary>
        public Int32 Size
        {
            get
            {
                return m_size;
            }
        }
        #endregion /Properties

        /// <summary>
        /// Public constructor
        /// </summary>
        /// <param name="modelId">Model ID of the device this firmware is for</param>
        /// <param name="component">Component of the device that this image represents</param>
        /// <param name="version">Version of the firmware this image represents</param>
        /// <param name="description">Description of the firmware</param>
        /// <param name="addCrc">Flag whether the image includes a checksum off the data</param>
        /// <param name="crc">Checksum of the data</param>
        /// <param name="size">Size of the image in bytes</param>
        internal FirmwareImageHeader(UInt64 modelId, OmneoComponent component, String version, String description, Boolean addCrc, UInt32 crc, Int32 size)
            :base()
        {
            m_modelId       = modelId;
            m_component     = component;
            m_version       = version;
            m_description   = description;

            // When addCrc is false the crc argument is ignored and Crc stays 0. This keeps the
            // stored value in line with the read and write paths, which skip the field in that
            // case.
            m_hasCrc        = addCrc;
            if (m_hasCrc)
            {
                m_crc       = crc;
            }

            m_size          = size;
        }

        /// <summary>
        /// Constructor that parses the header from a BinaryReader
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="firmwareFileVersion"></param>
        /// <param name="modelId"></param>
        internal FirmwareImageHeader(BinaryReader reader, Int16 firmwareFileVersion, UInt64 modelId)
        {
            // Format versions 3 and up store a model id per image. Older formats inherit the
            // file-level model id passed in by the caller.
            if (firmwareFileVersion >= 3)
            {
                m_modelId = reader.ReadUInt64();
            }
            else
            {
                m_modelId = modelId;
            }

            // The field order here must match WriteHeader exactly, because the bytes WriteHeader
            // produces are covered by the file signature.
            m_component = (OmneoComponent)reader.ReadUInt16();
            m_version   = reader.ReadString();
            m_description = reader.ReadString();

            // The CRC field is present in the stream only when this flag is true. Reading it
            // unconditionally would shift every field that follows.
            m_hasCrc = reader.ReadBoolean();
            if (m_hasCrc)
            {
                m_crc = reader.ReadUInt32();
            }

            // Size is the length of the payload only. For version 5 and up, the 16-byte IV follows
            // the payload and is not counted here.
            m_size = reader.ReadInt32();
        }

        /// <summary>
        /// Write the header to an OPP file
        /// </summary>
        /// <param name="writer"></param>
        internal void WriteHeader(BinaryWriter writer)
        {
            // The model id is always written, matching the version 3+ read layout. This is the
            // form used when the signed data block is rebuilt.
            writer.Write(m_modelId);
            writer.Write((UInt16)m_component);

            writer.Write(m_version);
            writer.Write(m_description);
            writer.Write(m_hasCrc);

            if (m_hasCrc)
            {
                writer.Write(m_crc);
            }

            writer.Write(m_size);
        }
    }
}
