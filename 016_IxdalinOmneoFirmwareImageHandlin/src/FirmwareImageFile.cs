using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Collections.ObjectModel;
using System.Security;

using Ixdalin.Omneo.DataTypes;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.FirmwareImageHandling.Properties;
using BC = Ixdalin.Omneo.Cryptography;
using Oca.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareImageHandling
{
    /// <summary>
    /// Public class defining how to access a file containing a firmware image
    /// </summary>
    public class FirmwareImageFile : BaseClass
    {
        /// <summary>
        /// OPP image file extension
        /// </summary>
        public const String IMAGE_FILE_EXTENSION = ".capfw";

        // major verison than use sign and encryption
        public const Int16 FIRST_SIGNED_ENCRYPTED_VERSION = 5;
        /// <summary>
        /// Files with a version above this value are rejected by Read rather than being parsed with
        /// a guessed layout.
        /// </summary>
        public const Int16 CURRENT_VERSION = 5;

        /// <summary>
        /// Header describing the file
        /// </summary>
        private FirmwareImageFileHeader m_firmwareImageFileHeader;

        /// <summary>
        /// List of images within the file
        /// </summary>
        private List<FirmwareImage> m_images = new List<FirmwareImage>();
        
        /// <summary>
        /// File stream to the opp file (for closure)
        /// </summary>
        private FileStream m_fileStream;

        // Length of the signature (bit length/8)
        private const Int32 SIGNATURE_LENGTH = 64;

        #region Properties
        /// <summary>
        /// Header describing the file
        /// </summary>
        public FirmwareImageFileHeader Header
        {
            get
            {
                return m_firmwareImageFileHeader;
            }
        }
        /// <summary>
        /// Get a specific firmware image from the file
        /// </summary>
        /// <param name="index">Index of the image</param>
        /// <returns></returns>
        public FirmwareImage this[Int32 index]
        {
            get
            {
                return m_images[index];
            }
        }

        #endregion /Properties

        #region Public methods

        /// <summary>
        /// Load a firmware image file
        /// </summary>
        /// <param name="fileName">Name of the file</param>
        /// <returns></returns>
        public static FirmwareImageFile Load(String fileName)
        {
            // Full load: image data is read and CRCs are checked.
            return Load(fileName, false);
        }

        /// <summary>
        /// Load a firmware image file
        /// </summary>
        /// <param name="fileName">Name of the file</param>
        /// <param name="loadHeadersOnly">Flag whether to just load the headers</param>
        /// <returns></returns>
        public static FirmwareImageFile Load(String fileName, Boolean loadHeadersOnly)
        {
            // Each handled failure is logged and turned into a null result, so callers must check
            // for null. Exceptions not listed here, such as decryption ArgumentExceptions or the
            // InvalidOperationException from GetDataEncrypted, propagate or are logged as a path
            // error.
            FirmwareImageFile image = null;
            try
            {
                // Load the image
                image = new FirmwareImageFile(fileName, loadHeadersOnly);
            }
            catch (SecurityException ex)
            {
                // No access allowed
                OcfHostInterface.LogError("Invalid firmware file '{0}': {1}", CreateCompleteFileName(fileName), (ex.InnerException != null) ? ex.InnerException.Message.ToString() : ex.Message.ToString());
                image = null;
            }

            catch (UnauthorizedAccessException uaex)
            {
                // No access allowed
                OcfHostInterface.LogError("Unauthorized access to '{0}': {1}", CreateCompleteFileName(fileName), (uaex.InnerException != null) ? uaex.InnerException.Message.ToString() : uaex.Message.ToString());
                image = null;
            }
            catch (ArgumentException argEx)
            {
                // Invalid path
                OcfHostInterface.LogError("Path contains illegal characters in '{0}': {1}", CreateCompleteFileName(fileName), (argEx.InnerException != null) ? argEx.InnerException.Message.ToString() : argEx.Message.ToString());
                image = null;
            }
            catch (PathTooLongException ptlEx)
            {
                OcfHostInterface.LogError("Path too long when opening '{0}': {1}", CreateCompleteFileName(fileName), (ptlEx.InnerException != null) ? ptlEx.InnerException.Message.ToString() : ptlEx.Message.ToString());
                image = null;
            }
            catch (DirectoryNotFoundException dnfEx)
            {
                OcfHostInterface.LogError("Directory not found when opening '{0}': {1}", CreateCompleteFileName(fileName), (dnfEx.InnerException != null) ? dnfEx.InnerException.Message.ToString() : dnfEx.Message.ToString());
                image = null;
            }
            catch (FileNotFoundException fnfEx)
            {
                OcfHostInterface.LogError("File not found when opening '{0}': {1}", CreateCompleteFileName(fileName), (fnfEx.InnerException != null) ? fnfEx.InnerException.Message.ToString() : fnfEx.Message.ToString());
                image = null;
            }
            catch (NotSupportedException nsEx)
            {
                OcfHostInterface.LogError("Invalid path format in '{0}': {1}", CreateCompleteFileName(fileName), (nsEx.InnerException != null) ? nsEx.InnerException.Message.ToString() : nsEx.Message.ToString());
                image = null;
            }
            catch (EndOfStreamException eosEx)
            {
                // parse error
                OcfHostInterface.LogError("Unexpected end of file reached in '{0}': {1}", CreateCompleteFileName(fileName), (eosEx.InnerException != null) ? eosEx.InnerException.Message.ToString() : eosEx.Message.ToString());
                image = null;
            }
            catch (IOException ioEx)
            {
                // General I/O failure
                OcfHostInterface.LogError("Failed to load file '{0}': {1}", CreateCompleteFileName(fileName), (ioEx.InnerException != null) ? ioEx.InnerException.Message.ToString() : ioEx.Message.ToString());
                image = null;
            }
            catch (InvalidDataException idEx)
            {
                // Data in the file is corrupt
                OcfHostInterface.LogError("File corrupt '{0}': {1}", CreateCompleteFileName(fileName), (idEx.InnerException != null) ? idEx.InnerException.Message.ToString() : idEx.Message.ToString());
                image = null;
            }

            return image;
        }

        /// <summary>
        /// Retrieve all image headers from a given firmware image file
        /// </summary>
        /// <param name="fileName">Name of the file</param>
        /// <returns></returns>
        public static FirmwareImageHeader[] GetContents(String fileName)
        {
            List<FirmwareImageHeader> headers = new List<FirmwareImageHeader>();

            FirmwareImageFile image = FirmwareImageFile.Load(fileName, true);

            if (null != image)
            {
                // Iterates up to NumberOfImages from the header. This count matches the image list
                // after a successful load.
                for (Int32 irun = 0; irun < image.Header.NumberOfImages; ++irun)
                {
                    headers.Add(image[irun].Header);
                }
                image.Dispose();
            }

            return headers.ToArray();
        }

        #endregion /Public methods

        #region Dispose
        /// <summary>
        /// Clean up code
        /// </summary>
        /// <param name="disposing">Flag whether just cleaning up the local variables or also the reused ones</param>
        protected override void Dispose(Boolean disposing)
        {
            try
            {
                // Did we do a complete clean up already?
                if (!Disposed)
                {
                    // No, done with global variables?
                    if (null != m_fileStream)
                    {
                        // No, close the filestream
                        m_fileStream.Close();

                        // Clear it
                        m_fileStream = null;
                    }
                }
            }
            finally
            {
                // Do normal cleanup
                base.Dispose(disposing);
            }
        }
        #endregion
        
        #region Private methods

        /// <summary>
        /// Default constructor
        /// </summary>
        /// <param name="modelName"></param>
        /// <param name="modelVersion"></param>
        /// <param name="modelDescription"></param>
        /// <param name="leadingModelId"></param>
        /// <param name="uploadOrder"></param>
        private FirmwareImageFile(String modelName, String modelVersion, String modelDescription, UInt64 leadingModelId, ReadOnlyCollection<OmneoComponent> uploadOrder)
        {
            // The model id and the leading model id are both set to leadingModelId. The image
            // count starts at 0 and there is no signature yet.
            m_firmwareImageFileHeader = new FirmwareImageFileHeader(CURRENT_VERSION, modelName, modelVersion, modelDescription, leadingModelId, leadingModelId, uploadOrder, 0, null, String.Empty);
        }

        /// <summary>
        /// Internal constructor for reading an existing file
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="bHeadersOnly"></param>
        private FirmwareImageFile(String fileName, Boolean bHeadersOnly, bool bAllowLegacy = false)
        {
            // Convert file name to expected name
            String fileToLoad = CreateCompleteFileName(fileName);

            // Open the file containing the image
            // [PCLINT] Temporary diable Warning 429: 'm_fileStream' has not been freed
            //          This pointer will be handled centrally with an explicit Dispose call
            m_fileStream = File.OpenRead(fileToLoad);
            //lint -restore

            BinaryReader reader = new BinaryReader(m_fileStream, System.Text.Encoding.UTF8);
            if (null != reader)
            {
                // Read the entire file. Everything should be in memory
                try
                {
                    Read(ref reader, bHeadersOnly, fileToLoad, bAllowLegacy);
                }
                catch
                {
                    m_fileStream.Close();
                    m_fileStream = null;
                    throw;
                }
            }
            else
            {
                // Unreachable in practice, because a constructor never returns null.
                throw new ArgumentException(String.Format(CultureInfo.InvariantCulture, "Failed to load file {0}", fileName));
            }
        }

        /// <summary>
        /// Read the firmware image file
        /// </summary>
        /// <param name="reader"></param>
        /// <param name="bHeadersOnly"></param>
        /// <param name="completeFileName"></param>
        private void Read(ref BinaryReader reader, Boolean bHeadersOnly, String completeFileName, bool bAllowLegacy)
        {
            // Initialize empty values
            Int16 nVersion              = 0;        // Original format did not have versioning so unique
            UInt64 nModelId             = 0;
            UInt64 nLeadingModelId      = 0;
            String sModelName           = String.Empty;
            String sModelVersion        = String.Empty;
            String sModelDescription    = String.Empty;
            List<OmneoComponent> uploadOrder = new List<OmneoComponent>();
            Int32 nNumberOfImages       = 0;
            Byte[] bReadSignature = null;
            String sReadSignMesage = String.Empty;

            // Read version out first. Version 0 did not have the version uint32
            // to ident it. Hence if the expected version is < 0 assume that we have an old format
            nNumberOfImages = reader.ReadInt32();
            // A non-negative value is treated as the unversioned format. The count has already
            // been read and no model data follows it.
            if (nNumberOfImages >= 0)
            {
                // Try version 1 instead
                nVersion = 1;
            }
            else
            {
                nVersion = reader.ReadInt16();
                // Any negative marker is accepted; only the following version number decides the
                // layout.
                if (nVersion > CURRENT_VERSION)
                {
                    // No support for new formats
                    OcfHostInterface.LogError("Version {0} not supported by current version {1}. Please use a newer version of this tool.", nVersion, CURRENT_VERSION);
                    nNumberOfImages = 0;

                    throw new NotSupportedException(String.Format(CultureInfo.InvariantCulture, "Firmware file version {0} not supported by this version of the tool", nVersion));
                }

                // Versions 1 and 0 read after a negative marker match none of these branches, so
                // no image count is read and no images are parsed.
                if (2 == nVersion)
                {
                    // Without strings and component list, but with model id
                    nModelId = reader.ReadUInt64();
                    nLeadingModelId = nModelId;

                    // Create default strings
                    sModelName = String.Format(CultureInfo.InvariantCulture, "Model {0}", nModelId);

                    // Get the number of images in this file
                    nNumberOfImages = reader.ReadInt32();
                }
                else if (3 == nVersion)
                {
                    // parse strings and model Id but without component list - used for STL
                    sModelName          = reader.ReadString();
                    sModelVersion       = reader.ReadString();
                    sModelDescription   = reader.ReadString();

                    nLeadingModelId     = reader.ReadUInt64();
                    nModelId            = nLeadingModelId;

                    // Get the number of images in this file
                    nNumberOfImages     = reader.ReadInt32();
                }
                else if (4 == nVersion)
                {
                    // Up to the version number expected, parse like the new file structure
                    sModelName          = reader.ReadString();
                    sModelVersion       = reader.ReadString();
                    sModelDescription   = reader.ReadString();

                    nLeadingModelId     = reader.ReadUInt64();
                    nModelId            = nLeadingModelId;

                    // Get the upload order of the images in the file
                    UInt16 nNumberOfComponents = reader.ReadUInt16();
                    for (UInt16 icomponent = 0; icomponent < nNumberOfComponents; ++icomponent)
                    {
                        // Raw values are cast without any range check, so unknown component
                        // numbers are kept as they are.
                        uploadOrder.Add((OmneoComponent)reader.ReadUInt16());
                    }

                    // Get the number of images in this file
                    nNumberOfImages     = reader.ReadInt32();
                }
                else if (5 == nVersion)
                {
                    // Up to the version number expected, parse like the new file structure
                    sModelName = reader.ReadString();
                    sModelVersion = reader.ReadString();
                    sModelDescription = reader.ReadString();

                    nLeadingModelId = reader.ReadUInt64();
                    nModelId = nLeadingModelId;

                    // Get the upload order of the images in the file
                    UInt16 nNumberOfComponents = reader.ReadUInt16();
                    for (UInt16 icomponent = 0; icomponent < nNumberOfComponents; ++icomponent)
                    {
                        uploadOrder.Add((OmneoComponent)reader.ReadUInt16());
                    }

                    // Get the number of images in this file
                    nNumberOfImages = reader.ReadInt32();

                    // A length of 0 leaves the signature null; the verification call is then made
                    // with a null signature.
                    UInt16 signResultLength = reader.ReadUInt16();
                    if (signResultLength > 0)
                    {
                        bReadSignature = reader.ReadBytes(signResultLength);
                    }

                    sReadSignMesage = reader.ReadString();
                }
            }

            // Store the header info
            m_firmwareImageFileHeader = new FirmwareImageFileHeader(nVersion, sModelName, sModelVersion, sModelDescription, nModelId, nLeadingModelId, uploadOrder.AsReadOnly(), nNumberOfImages, bReadSignature, sReadSignMesage);
            m_firmwareImageFileHeader.FileName = completeFileName;

            // Read each image
            for (Int32 iimage = 0; iimage < nNumberOfImages; ++iimage)
            {
                // All images are parsed before the signature is checked, because the signed block
                // is rebuilt from the parsed images.
                m_images.Add(new FirmwareImage(reader, bHeadersOnly, nVersion, nModelId));
            }

            // check firmware format for signed firmware
            if( nVersion >= FIRST_SIGNED_ENCRYPTED_VERSION)
            {
                // verify signature with public key   
                FirmwareApplicationGroup.ApplicationGroup appGroup = FirmwareApplicationGroup.GetApplicationGroupFromModelId(nModelId);
                // The key is chosen by the file-level model id, not by the per-image ids.
                if (FirmwareApplicationGroup.ApplicationGroup.NONE != appGroup)
                {
                    // Looks up a resource key such as "omneo_public". A group without a matching
                    // resource ends in the SecurityException below.
                    object objRes = Resources.ResourceManager.GetObject(String.Format(CultureInfo.InvariantCulture, "{0}_public", appGroup.ToString().ToLowerInvariant()));
                    if (null != objRes)
                    {
                        // verify the public key with firmware header
                        if (false == BC.CryptoFirmwareUtilitiesPublic.ValidateDataWithPublicKey((Byte[])objRes, GetDataToSign(), bReadSignature))
                        {
                            // no access
                            m_images.Clear();
                            m_firmwareImageFileHeader.NumberOfImages = 0;

                            throw new SecurityException("Signature verification of firmware file failed");
                        }
                    }
                    else
                    {
                        throw new SecurityException("modelId", new Exception("Invalid modelId (no public key configured"));
                    }
                }
                else
                {
                    throw new SecurityException("modelId", new Exception("Invalid modelId (no application group configured"));
                }
            }
            else
            {
                // The public constructor path never sets the flag, so files older than version 5
                // are always rejected through Load.
                if (!bAllowLegacy)
                {
                    m_images.Clear();
                    m_firmwareImageFileHeader.NumberOfImages = 0;

                    throw new SecurityException("Legacy firmware file");
                }
            }

            // As we are done, clear all image data to conserve memory
            if (bHeadersOnly)
            {
                // Runs only after verification, since verification needs each image's encrypted
                // data.
                foreach (FirmwareImage image in m_images)
                {
                    image.Clear();
                }
            }
        }

        /// <summary>
        /// Creates the binary data block that the file signature covers
        /// </summary>
        /// <returns></returns>
        private Byte[] GetDataToSign()
        {
            Byte[] rval = null;

            MemoryStream stream = null;
            BinaryWriter writer = null;
            try
            {
                stream = new MemoryStream();
                writer = new BinaryWriter(stream);

                if( Header.Version >= FIRST_SIGNED_ENCRYPTED_VERSION)
                {
                    // The order and types of these fields must match what the signer wrote.
                    // Version is written as an Int16, and the image count is written as an Int32.
                    writer.Write(Header.SignMessage);
                    writer.Write(Header.Version);
                    writer.Write(Header.ModelName);
                    writer.Write(Header.ModelVersion);
                    writer.Write(Header.ModelDescription);
                    writer.Write(Header.LeadingModelId);

                    writer.Write((UInt16)Header.UploadOrder.Count);
                    for (Int32 icomp = 0; icomp < Header.UploadOrder.Count; ++icomp)
                    {
                        writer.Write((UInt16)Header.UploadOrder[icomp]);
                    }

                    // This uses the parsed image count, which equals the header count after
                    // reading.
                    writer.Write(m_images.Count);
                    foreach (FirmwareImage image in m_images)
                    {
                        image.WriteImage(writer);
                    }
                }

                rval = stream.ToArray();
            }
            finally
            {
                if (null != writer)
                {
                    // Closing the writer also closes the underlying stream. Setting the stream to
                    // null prevents closing it a second time.
                    writer.Close();
                    stream = null;
                }

                if( null != stream)
                {
                    // close it as well, because of possible exception
                    stream.Close();
                }
            }
            return rval;
        }

        /// <summary>
        /// Chooses the opp file for the given input
        /// </summary>
        /// <param name="fileName">Name of the opp file</param>
        /// <returns></returns>
        private static String CreateCompleteFileName(String fileName)
        {
            // Setup the actual filename to use. We only accept opp file extensions
            String fileToLoad = fileName;

            // Verify if we have the extension at the end
            if (!fileToLoad.EndsWith(IMAGE_FILE_EXTENSION, StringComparison.OrdinalIgnoreCase))
            {
                // Try to see if we can add it
                fileToLoad += IMAGE_FILE_EXTENSION;
            }

            return fileToLoad;
        }
        #endregion /Private methods
    }
}
