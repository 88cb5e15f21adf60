using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Text;
using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;

namespace Ixdalin.Omneo.FirmwareImageHandling
{
    /// <summary>
    /// Container of a firmware image header
    /// </summary>
    public class FirmwareImageHeader
    {
        private ulong m_modelId = 0;
        private OmneoComponent m_component = OmneoComponent.OmneoComponentActive;
        private string m_version = string.Empty;
        private string m_description = string.Empty;
        private bool m_hasCrc = false;
        private UInt32 m_crc = 0;
        private int m_size = 0;

        /// <summary>
        /// Model id of the firmware image.
        /// </summary>
        public ulong ModelId
        {
            get
            {
                return m_modelId;
            }
        }

        /// <summary>
        /// Target component for the firmware image.
        /// </summary>
        public OmneoComponent Component
        {
            get
            {
                return m_component;
            }
        }

        /// <summary>
        /// Firmware version.
        /// </summary>
        public string Version
        {
            get
            {
                return m_version;
            }
        }

        /// <summary>
        /// Firmware image description.
        /// </summary>
        public string Description
        {
            get
            {
                return m_description;
            }
        }

        /// <summary>
        /// Does the firmware image contain a CRC.
        /// </summary>
        public bool HasCrc
        {
            get
            {
                return m_hasCrc;
            }
        }

        /// <summary>
        /// Firmware image CRC value. Only valid if <see cref="HasCrc"/> is true.
        /// </summary>
        public UInt32 Crc
        {
            get
            {
                return m_crc;
            }
        }

        /// <summary>
        /// Firmware image data size in bytes.
        /// </summary>
        public int Size
        {
            get
            {
                return m_size;
            }
        }

        /// <summary>
        /// Firmware image header constructor.
        /// </summary>
        /// <param name="modelId">Model id of the firmware image.</param>
        /// <param name="component">Target component for the firmware image.</param>
        /// <param name="version">Firmware version.</param>
        /// <param name="description">Firmware image description.</param>
        /// <param name="addCrc">Add a CRC.</param>
        /// <param name="crc">CRC of the firmware image data.</param>
        /// <param name="size">Size of the firmware image data.</param>
        internal FirmwareImageHeader(ulong modelId, OmneoComponent component, string version, string description, bool addCrc, uint crc, int size)
        {
            m_modelId = modelId;
            m_component = component;
            m_version = version;
            m_description = description;
            m_hasCrc = addCrc;
            // The CRC is kept only when addCrc is set, so Crc stays 0 for images without one.
            if (m_hasCrc)
            {
                m_crc = crc;
            }
            m_size = size;
        }

        /// <summary>
        /// Read firmware image header from file.
        /// </summary>
        /// <param name="reader"><see cref="BinaryReader"/> object containing firmware image header data.</param>
        /// <param name="firmwareFileVersion">Version number of firmware image file.</param>
        /// <param name="modelId">Model id to be used if the firmware image file firmwareFileVersion is too old to support model ids.</param>
        internal FirmwareImageHeader(BinaryReader reader, short firmwareFileVersion, ulong modelId)
        {
            // The per-image model id is stored only from file version 3 on. Older files take the
            // id the caller read from the file header, which is 0 for version 1 files.
            if (firmwareFileVersion >= 3)
            {
                m_modelId = reader.ReadUInt64();
            }
            else
            {
                m_modelId = modelId;
            }
            m_component = (OmneoComponent)reader.ReadUInt16();
            m_version = reader.ReadString();
            m_description = reader.ReadString();
            m_hasCrc = reader.ReadBoolean();
            // The CRC field is present in the stream only when the flag is set. Reading or writing
            // it unconditionally would shift every later field.
            if (m_hasCrc)
            {
                m_crc = reader.ReadUInt32();
            }
            m_size = reader.ReadInt32();
        }

        /// <summary>
        /// Write firmware image header to file.
        /// </summary>
        /// <param name="writer"><see cref="BinaryWriter"/> object to write firmware image header data to.</param>
        internal void WriteHeader(BinaryWriter writer)
        {
            // The model id is always written, so this layout matches only readers of version 3 or
            // later. Write always stamps CURRENT_VERSION to keep the two in step.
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

    /// <summary>
    /// Firmware image with header.
    /// </summary>
    public class FirmwareImage
    {
        private const UInt32 CRC_POLYNOMIAL = 0xEDB88320;

        private static object s_crcCacheLocker = new object();

        private FirmwareImageHeader m_header;
        private byte[] m_data;
        private static UInt32[] s_crcTableCache = null;

        /// <summary>
        /// Firmware image header.
        /// </summary>
        public FirmwareImageHeader Header
        {
            get
            {
                return m_header;
            }
        }

        /// <summary>
        /// Firmware image constructor.
        /// </summary>
        /// <param name="modelId">The models product code.</param>
        /// <param name="component">Component targeted by the firmware image.</param>
        /// <param name="version">Firmware image version string.</param>
        /// <param name="description">Description of the firmware image.</param>
        /// <param name="addCrc">True to add a crc to the data, otherwise false.</param>
        /// <param name="data">Firmware image data.</param>
        public FirmwareImage(ulong modelId, OmneoComponent component, string version, string description, bool addCrc, byte[] data)
        {
            // The array is stored by reference, and the CRC and Size are taken from it now.
            // Changing the array afterwards leaves the header out of date.
            m_data = data;
            UInt32 crc = 0;
            if (addCrc)
            {
                crc = CalculateCrc();
            }
            m_header = new FirmwareImageHeader(modelId, component, version, description, addCrc, crc, data.Length);
        }

        /// <summary>
        /// Get firmware image binary data.
        /// </summary>
        /// <returns>Firmware image data.</returns>
        public byte[] GetData()
        {
            return m_data;
        }

        /// <summary>
        /// Firmware image constructor.
        /// </summary>
        /// <param name="reader"><see cref="BinaryReader"/> object containing firmware image data.</param>
        /// <param name="bHeadersOnly">Read image headers only, no image data.</param>
        /// <param name="firmwareFileVersion">Version number of firmware image file.</param>
        /// <param name="modelId">Model id to be used if the firmware image file firmwareFileVersion is too old to support model ids.</param>
        internal FirmwareImage(BinaryReader reader, bool bHeadersOnly, short firmwareFileVersion, ulong modelId)
        {
            m_header = new FirmwareImageHeader(reader, firmwareFileVersion, modelId);
            if (bHeadersOnly)
            {
                // In header-only mode the image data is skipped by seeking, so GetData returns
                // null and no CRC is checked. The seek needs a seekable stream, and the stream
                // position must land exactly on the next image header.
                reader.BaseStream.Seek(m_header.Size, SeekOrigin.Current);
            }
            else
            {
                // ReadBytes returns fewer bytes at end of stream instead of throwing. A truncated
                // file therefore shows up here as a CRC mismatch when a CRC is present, and
                // otherwise as a short data array.
                m_data = reader.ReadBytes(m_header.Size);
                if (m_header.HasCrc)
                {
                    UInt32 crc = CalculateCrc();
                    if (crc != m_header.Crc)
                    {
                        // Load catches InvalidDataException and returns null, so a CRC mismatch in
                        // any image fails the whole file.
                        throw new InvalidDataException("Data CRC incorrect");
                    }
                }
            }
        }

        /// <summary>
        /// Write firmware image to file.
        /// </summary>
        /// <param name="writer"><see cref="BinaryWriter"/> object to write firmware image data to.</param>
        internal void WriteImage(BinaryWriter writer)
        {
            m_header.WriteHeader(writer);
            writer.Write(m_data);
        }

        private UInt32 CalculateCrc()
        {
            // Double-checked locking: the outer check avoids taking the lock once the table
            // exists, and the inner check stops two threads that both saw null from building the
            // table twice. The table is shared by all images and built only once per process.
            if (s_crcTableCache == null)
            {
                lock (s_crcCacheLocker)
                {
                    if (s_crcTableCache == null)
                    {
                        UInt32[] table = new UInt32[256];
                        // Each entry holds the CRC of one byte value shifted through eight rounds
                        // of the reflected polynomial. This lets the main loop handle a whole byte
                        // per step instead of one bit.
                        for (int i = 0; i < 256; ++i)
                        {
                            UInt32 crc = (uint)i;
                            for (int j = 8; j > 0; --j)
                            {
                                if ((crc & 1) == 1)
                                {
                                    crc = (crc >> 1) ^ CRC_POLYNOMIAL;
                                }
                                else
                                {
                                    crc >>= 1;
                                }
                            }
                            table[i] = crc;
                        }
                        s_crcTableCache = table;
                    }
                }
            }
            // The register starts at 0 and the result is not inverted at the end, so this value is
            // not the common zlib CRC-32 even though it uses the same reflected polynomial. Files
            // written earlier hold CRCs made this way, so changing the start value or adding a
            // final XOR would make every stored CRC fail to match. Empty data gives 0.
            UInt32 result = 0;
            for (int i = 0; i < m_data.Length; ++i)
            {
                // Operator precedence makes this (result & 0xFF) ^ m_data[i]: the low byte of the
                // running CRC combined with the next data byte, always in 0..255, so it indexes
                // the 256-entry table.
                UInt64 index = result & 0xFF ^ m_data[i];
                result >>= 8;
                result ^= s_crcTableCache[index];
            }
            return result;
        }
    }

    /// <summary>
    /// Container representing an array of firmware images.
    /// </summary>
    public class FirmwareImageFile : BaseClass
    {
        /// <summary>
        /// Constant <c>IMAGE_FILE_EXTENSION</c> defines the firmware images file extension.
        /// </summary>
        public const string IMAGE_FILE_EXTENSION = ".capfw";

        private const short CURRENT_VERSION = 4;
        private string m_fileName = null;
        private short m_version = 1;
        private string m_modelName = null;
        private string m_modelVersion = null;
        private string m_modelDescription = null;
        private ulong m_leadingModelId = 0;
        private List<OmneoComponent> m_uploadOrder = new List<OmneoComponent>();
        private FileStream m_fileStream = null;
        private ulong m_modelId;
        private List<FirmwareImage> m_images = new List<FirmwareImage>();

        /// <summary>
        /// Name of the file.
        /// </summary>
        public string FileName
        {
            get
            {
                return m_fileName;
            }
        }

        /// <summary>
        /// Version of the firmware image file.
        /// </summary>
        public short Version
        {
            get
            {
                return m_version;
            }
        }

        /// <summary>
        /// Name of the model this firmware image is compatible with.
        /// </summary>
        public string ModelName
        {
            get
            {
                return m_modelName;
            }
        }

        /// <summary>
        /// Model version.
        /// </summary>
        public string ModelVersion
        {
            get
            {
                return m_modelVersion;
            }
        }

        /// <summary>
        /// Description of the model this firmware image is compatible with.
        /// </summary>
        public string ModelDescription
        {
            get
            {
                return m_modelDescription;
            }
        }

        /// <summary>
        /// Leading model id.
        /// </summary>
        public ulong LeadingModelId
        {
            get
            {
                return m_leadingModelId;
            }
        }

        /// <summary>
        /// Order in which components should be upgraded.
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> UploadOrder
        {
            get
            {
                // A new read-only wrapper is returned on each call. It is a view of the internal
                // list, not a copy.
                return new ReadOnlyCollection<OmneoComponent>(m_uploadOrder);
            }
        }

        /// <summary>
        /// The number of images contained in this file.
        /// </summary>
        public int NumberOfImages
        {
            get
            {
                return m_images.Count;
            }
        }

        /// <summary>
        /// Indexer - access an indivividual firmware image.
        /// </summary>
        /// <param name="index">The index of the image to access.</param>
        /// <returns>The firmware image.</returns>
        public FirmwareImage this[int index]
        {
            get
            {
                return m_images[index];
            }
        }

        /// <summary>
        /// Add a firmware image.
        /// </summary>
        /// <param name="image">The firmware image to add.</param>
        public void AddImage(FirmwareImage image)
        {
            m_images.Add(image);
        }

        /// <summary>
        /// Save an individual component not embedded within the .capfw.
        /// </summary>
        /// <param name="component">Component to be saved.</param>
        /// <param name="fileName">Name of the file.</param>
        /// <returns>True if saved.</returns>
        public bool SaveComponent(OmneoComponent component, string fileName)
        {
            bool ret = false;
            BinaryWriter writer = null;
            // m_fileName is replaced with the exported file's name even when no component matches.
            m_fileName = CreateCompleteFileNameForComponent(fileName, component);
            try
            {
                foreach (FirmwareImage image in m_images)
                {
                    if (image.Header.Component == component)
                    {
                        // The output file is created only once a matching component is found. If
                        // none matches, no file is touched and false is returned. Only the first
                        // image for the component is exported.
                        if (m_fileStream != null)
                        {
                            m_fileStream.Close();
                        }
                        m_fileStream = File.Create(m_fileName);
                        writer = new BinaryWriter(m_fileStream, Encoding.UTF8);
                        // Only the raw image bytes are written, with no header or CRC.
                        writer.Write(image.GetData());
                        ret = true;
                        break;
                    }

                }
            }
            catch (UnauthorizedAccessException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Unauthorized access to \'{0}\'", m_fileName);
            }
            catch (ArgumentException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Path contains illegal characters in \'{0}\'", m_fileName);
            }
            catch (PathTooLongException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Path too long when opening \'{0}\'", m_fileName);
            }
            catch (DirectoryNotFoundException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Directory not found when opening \'{0}\'", m_fileName);
            }
            catch (FileNotFoundException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("File not found when opening \'{0}\'", m_fileName);
            }
            catch (NotSupportedException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Invalid path format in \'{0}\'", m_fileName);
            }
            catch (IOException e)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Failed to write file \'{0}\': {1}", m_fileName, e.Message);
            }
            finally
            {
                if (writer != null)
                {
                    writer.Close();
                }
            }
            return ret;
        }

        /// <summary>
        /// Save image.
        /// </summary>
        /// <param name="fileName">Name of file to save to. If file name doesn't end in \'.capfw\' it will automatically be added.</param>
        /// <returns>True on success.</returns>
        public bool Save(string fileName)
        {
            bool ret = true;
            m_fileName = CreateCompleteFileName(fileName);
            BinaryWriter writer = null;
            try
            {
                // File.Create truncates any existing file before writing, so a failure part way
                // through leaves a partial file on disk.
                if (m_fileStream != null)
                {
                    m_fileStream.Close();
                }
                m_fileStream = File.Create(m_fileName);
                writer = new BinaryWriter(m_fileStream, Encoding.UTF8);
                Write(ref writer);
            }
            catch (UnauthorizedAccessException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Unauthorized access to \'{0}\'", m_fileName);
                ret = false;
            }
            catch (ArgumentException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Path contains illegal characters in \'{0}\'", m_fileName);
                ret = false;
            }
            catch (PathTooLongException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Path too long when opening \'{0}\'", m_fileName);
                ret = false;
            }
            catch (DirectoryNotFoundException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Directory not found when opening \'{0}\'", m_fileName);
                ret = false;
            }
            catch (FileNotFoundException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("File not found when opening \'{0}\'", m_fileName);
                ret = false;
            }
            catch (NotSupportedException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Invalid path format in \'{0}\'", m_fileName);
                ret = false;
            }
            catch (IOException e)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Failed to write file \'{0}\': {1}", m_fileName, e.Message);
                ret = false;
            }
            finally
            {
                if (writer != null)
                {
                    writer.Close();
                }
            }
            return ret;
        }

        /// <summary>
        /// Create an image file object.
        /// </summary>
        /// <param name="modelName">Product code.</param>
        /// <param name="modelVersion">Model version.</param>
        /// <param name="modelDescription">Description of the model this firmware image is compatible with.</param>
        /// <param name="leadingModelId">Leading model id.</param>
        /// <param name="uploadOrder">Order in which components should be upgraded.</param>
        /// <returns>Firmware image file object.</returns>
        public static FirmwareImageFile CreateNew(string modelName, string modelVersion, string modelDescription, ulong leadingModelId, ReadOnlyCollection<OmneoComponent> uploadOrder)
        {
            return new FirmwareImageFile(modelName, modelVersion, modelDescription, leadingModelId, uploadOrder);
        }

        /// <summary>
        /// Load firmware image file and return an object representing it.
        /// </summary>
        /// <param name="fileName">File name</param>
        /// <returns>Image file object or null on failure to load file.</returns>
        public static FirmwareImageFile Load(string fileName)
        {
            return Load(fileName, false);
        }

        /// <summary>
        /// Load firmware image file and return an object representing it.
        /// </summary>
        /// <param name="fileName">File name</param>
        /// <param name="bHeadersOnly">Read image headers only, no image data.</param>
        /// <returns>Image file object or null on failure to load file.</returns>
        public static FirmwareImageFile Load(string fileName, bool bHeadersOnly)
        {
            FirmwareImageFile file = null;
            try
            {
                // The constructor opens the file, but Load disposes nothing. The stream stays in
                // m_fileStream until the returned object is disposed, and a failed load closes it
                // in the constructor.
                file = new FirmwareImageFile(fileName, bHeadersOnly);
            }
            catch (UnauthorizedAccessException)
            {
                // The name is rebuilt here because the object, and the name it built, do not exist
                // after a throw.
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Unauthorized access to \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }
            catch (ArgumentException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Path contains illegal characters in \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }
            catch (PathTooLongException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Path too long when opening \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }
            catch (DirectoryNotFoundException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Directory not found when opening \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }
            catch (FileNotFoundException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("File not found when opening \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }
            catch (NotSupportedException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Invalid path format in \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }
            catch (EndOfStreamException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Unexpected end of file reached in \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }
            catch (IOException e)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Failed to load file \'{0}\': {1}", CreateCompleteFileName(fileName), e.Message);
                file = null;
            }
            catch (InvalidDataException)
            {
                Oca.HostInterface.Interfaces.OcfHostInterface.LogError("File corrupt \'{0}\'", CreateCompleteFileName(fileName));
                file = null;
            }

            return file;
        }

        /// <summary>
        /// Returns an array of <see cref="FirmwareImageHeader"/> objects of the firmware images contained within the file name <c>fileName</c>.
        /// </summary>
        /// <param name="fileName">File name to return the image contents for.</param>
        /// <returns>Array of <see cref="FirmwareImageHeader"/> objects.</returns>
        public static FirmwareImageHeader[] GetContents(string fileName)
        {
            List<FirmwareImageHeader> list = new List<FirmwareImageHeader>();
            FirmwareImageFile file = Load(fileName, true);
            if (file != null)
            {
                for (int i = 0; i < file.NumberOfImages; i++)
                {
                    list.Add(file[i].Header);
                }
                file.Dispose();
            }
            return list.ToArray();
        }

        /// <summary>
        /// Clean up any owned/created disposable objects.
        /// </summary>
        /// <param name="disposing">True if disposing, false if simply destructing.</param>
        protected override void Dispose(bool disposing)
        {
            try
            {
                // Save and SaveComponent close the writer, which closes the stream, but
                // m_fileStream stays set. The Close call here runs a second time on that stream.
                if (!Disposed && m_fileStream != null)
                {
                    m_fileStream.Close();
                    m_fileStream = null;
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        private FirmwareImageFile(string modelName, string modelVersion, string modelDescription, ulong leadingModelId, ReadOnlyCollection<OmneoComponent> uploadOrder)
        {
            m_version = CURRENT_VERSION;
            m_modelName = modelName;
            m_modelVersion = modelVersion;
            m_modelDescription = modelDescription;
            m_leadingModelId = leadingModelId;
            m_uploadOrder = new List<OmneoComponent>(uploadOrder);
        }

        private FirmwareImageFile(string fileName, bool bHeadersOnly)
        {
            m_fileName = CreateCompleteFileName(fileName);
            m_fileStream = File.OpenRead(m_fileName);
            BinaryReader reader = new BinaryReader(m_fileStream, Encoding.UTF8);

            try
            {
                Read(ref reader, bHeadersOnly);
            }
            catch
            {
                m_fileStream.Close();
                m_fileStream = null;
                throw;
            }
        }

        private void Read(ref BinaryReader reader, bool bHeadersOnly)
        {
            // A non-negative first Int32 marks a version 1 file, where that value is already the
            // image count and no model details follow. Files written by Write always start with
            // -1, so the version and model details follow it.
            int numberOfImages = reader.ReadInt32();
            if (numberOfImages < 0)
            {
                // Version
                m_version = reader.ReadInt16();
                // A newer version is only logged and no images are read. Load still returns a file
                // object, with zero images and empty model fields.
                if (m_version > CURRENT_VERSION)
                {
                    Oca.HostInterface.Interfaces.OcfHostInterface.LogError("Version {0} not supported by current version {1}. Please use a newer version of this tool.", m_version, CURRENT_VERSION);
                    numberOfImages = 0;
                }
                else if (2 == m_version)
                {
                    // basically want to treat model id like omneo model name from now on
                    m_modelId = reader.ReadUInt64();
                    m_leadingModelId = m_modelId;
                    m_modelName = string.Format(CultureInfo.InvariantCulture, "Model {0}", m_modelId);
                    numberOfImages = reader.ReadInt32();
                }
                else if (3 == m_version)
                {
                    m_modelName = reader.ReadString();
                    m_modelVersion = reader.ReadString();
                    m_modelDescription = reader.ReadString();
                    m_leadingModelId = reader.ReadUInt64();
                    m_modelId = m_leadingModelId;
                    numberOfImages = reader.ReadInt32();
                }
                else if (CURRENT_VERSION == m_version)
                {
                    m_modelName = reader.ReadString();
                    m_modelVersion = reader.ReadString();
                    m_modelDescription = reader.ReadString();
                    m_leadingModelId = reader.ReadUInt64();
                    m_modelId = m_leadingModelId;
                    // Only version 4 carries an upload order. For older files the list stays
                    // empty.
                    UInt16 uploadOrderLength = reader.ReadUInt16();
                    m_uploadOrder = new List<OmneoComponent>();
                    for (UInt16 j = 0; j < uploadOrderLength; ++j)
                    {
                        m_uploadOrder.Add((OmneoComponent)reader.ReadUInt16());
                    }
                    numberOfImages = reader.ReadInt32();
                }
            }
            else
            {
                m_version = 1;
            }
            // For version 1 files m_modelId is still 0 here, and it is passed down as each image's
            // model id.
            for (int i = 0; i < numberOfImages; ++i)
            {
                m_images.Add(new FirmwareImage(reader, bHeadersOnly, m_version, m_modelId));
            }
        }

        private void Write(ref BinaryWriter writer)
        {
            // Version
            writer.Write(-1);
            writer.Write(CURRENT_VERSION);

            // BinaryWriter.Write(string) throws on null, so model fields left null by loading a
            // version 1 or 2 file are written as empty strings.
            writer.Write(m_modelName ?? string.Empty);
            writer.Write(m_modelVersion ?? string.Empty);
            writer.Write(m_modelDescription ?? string.Empty);
            writer.Write(m_leadingModelId);
            // The count is cast to UInt16 to match Read, so an upload order longer than 65535
            // entries would be cut short on disk.
            writer.Write((UInt16)m_uploadOrder.Count);
            for (int i = 0; i < m_uploadOrder.Count; i++)
            {
                writer.Write((UInt16)m_uploadOrder[i]);
            }
            writer.Write(NumberOfImages);
            foreach (FirmwareImage image in m_images)
            {
                image.WriteImage(writer);
            }
        }

        private static string CreateCompleteFileName(string fileName)
        {
            string fileNameAsWritten = fileName;
            // The extension check ignores case, so "FW.CAPFW" is kept unchanged, while "fw"
            // becomes "fw.capfw".
            if (!fileNameAsWritten.EndsWith(IMAGE_FILE_EXTENSION, StringComparison.OrdinalIgnoreCase))
            {
                fileNameAsWritten += IMAGE_FILE_EXTENSION;
            }
            return fileNameAsWritten;
        }

        private static string CreateCompleteFileNameForComponent(string fileName, OmneoComponent component)
        {
            string fileNameAsWritten = fileName;
            switch (component)
            {
                // These two components are exported with a ".dnt" extension and every other
                // component with ".bin". A matching extension already on the name is kept,
                // whatever its case.
                case OmneoComponent.OmneoComponentFixedAppBootLoader:
                case OmneoComponent.OmneoComponentFixedDsp:
                    if (!fileNameAsWritten.EndsWith(".dnt", StringComparison.OrdinalIgnoreCase))
                    {
                        fileNameAsWritten += ".dnt";
                    }
                    break;
                default:
                    if (!fileNameAsWritten.EndsWith(".bin", StringComparison.OrdinalIgnoreCase))
                    {
                        fileNameAsWritten += ".bin";
                    }
                    break;
            }
            return fileNameAsWritten;
        }
    }
}
