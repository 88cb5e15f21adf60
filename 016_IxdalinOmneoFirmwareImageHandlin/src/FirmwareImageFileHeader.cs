using System;
using System.Collections.Generic;
using System.Globalization;
using Ixdalin.Omneo.DataTypes;
using System.Collections.ObjectModel;

namespace Ixdalin.Omneo.FirmwareImageHandling
{
    /// <summary>
    /// Public interface to a firmware file header
    /// </summary>
    public interface IFirmwareImageFileHeader
    {
        /// <summary>
        /// Full complete path of the file
        /// </summary>
        String FileName { get; }

        /// <summary>
        /// Firmware image leading model id
        /// </summary>
        UInt64 LeadingModelId { get; }

        /// <summary>
        /// Firmware image description
        /// </summary>
        String ModelDescription { get; }

        /// <summary>
        /// Firmware image model id
        /// </summary>
        UInt64 ModelId { get; }

        /// <summary>
        /// Image file model name
        /// </summary>
        String ModelName { get; }

        /// <summary>
        /// Image file model version
        /// </summary>
        String ModelVersion { get; }

        /// <summary>
        /// Number of images in the file
        /// </summary>
        Int32 NumberOfImages { get; }

        /// <summary>
        /// Upload sequence to follow
        /// </summary>
        ReadOnlyCollection<OmneoComponent> UploadOrder { get; }

        /// <summary>
        /// Firmware file version
        /// </summary>
        Int16 Version { get; }
    }

    /// <summary>
    /// Internal class to hold a firmware image file header
    /// </summary>
    public class FirmwareImageFileHeader : IFirmwareImageFileHeader
    {
        /// <summary>
        /// Full complete path of the file
        /// </summary>
        private String m_fileName;

        /// <summary>
        /// Version number of current implementation
        /// </summary>
        private Int16 m_version = 1;
        
        /// <summary>
        /// Image file model name
        /// </summary>
        private String m_modelName;

        /// <summary>
        /// Image file model version
        /// </summary>
        private String m_modelVersion;

        /// <summary>
        /// Additional model version description
        /// </summary>
        private String m_modelDescription;

        /// <summary>
        /// Model id of the top level component
        /// </summary>
        private UInt64 m_leadingModelId;

        /// <summary>
        /// Model id of the actual device this firmware is for
        /// </summary>
        private UInt64 m_modelId;
        
        /// <summary>
        /// Sequence to use when updating the models
        /// </summary>
        private List<OmneoComponent> m_uploadOrder = new List<OmneoComponent>();

        /// <summary>
        /// Number of images in the file
        /// </summary>
        private Int32 m_numberOfImages;

        /// <summary>
        /// signature of firmware image
        /// </summary>
        private Byte[] m_signResult;

        /// <summary>
        /// Additional sign message included in firmware file
        /// </summary>
        private String m_signMessage = String.Empty;


        #region Properties

        /// <summary>
        /// Full complete path of the file
        /// </summary>
        public String FileName 
        { 
            get
            {
                return m_fileName;
            }

            internal set
            {
                m_fileName = value;
            }
        }

        /// <summary>
        /// Firmware file version
        /// </summary>
        public Int16 Version
        {
            get
            {
                return m_version;
            }
        }

        /// <summary>
        /// Image file model name
        /// </summary>
        public String ModelName 
        { 
            get
            {
                return m_modelName;
            }
        }

        /// <summary>
        /// Image file model version
        /// </summary>
        public String ModelVersion
        {
            get
            {
                return m_modelVersion;
            }
        }

        /// <summary>
        /// Firmware image description
        /// </summary>
        public String ModelDescription
        {
            get
            {
                return m_modelDescription;
            }
        }

        /// <summary>
        /// Firmware image leading model id
        /// </summary>
        public UInt64 LeadingModelId
        {
            get
            {
                return m_leadingModelId;
            }
        }
                
        /// <summary>
        /// Firmware image model id
        /// </summary>
        public UInt64 ModelId 
        { 
            get
            {
                return m_modelId;
            }
        }

        /// <summary>
        /// Upload sequence to follow
        /// </summary>
        public ReadOnlyCollection<OmneoComponent> UploadOrder
        {
            get
            {
                // Each call wraps the internal list in a new read-only view. Callers cannot add or
                // remove entries, but they do see the current list contents.
                return new ReadOnlyCollection<OmneoComponent>(m_uploadOrder);
            }
        }

        /// <summary>
        /// Number of images in the file
        /// </summary>
        public Int32 NumberOfImages
        {
            get
            {
                return m_numberOfImages;
            }

            internal set
            {
                m_numberOfImages = value;
            }
        }

        /// <summary>
        /// signature of the firmware file
        /// </summary>
        public Byte[] SignResult
        {
            get
            {
                return m_signResult;
            }
        }

        /// <summary>
        /// Additional sign message created when file was created
        /// </summary>
        public String SignMessage
        {
            get
            {
                return m_signMessage;
            }
        }
        

        #endregion /Properties

        /// <summary>
        /// Constructor to create a new firmware header
        /// </summary>
        /// <param name="version"></param>
        /// <param name="modelName"></param>
        /// <param name="modelVersion"></param>
        /// <param name="modelDescription"></param>
        /// <param name="modelId"></param>
        /// <param name="leadingModelId"></param>
        /// <param name="uploadOrder"></param>
        /// <param name="numberOfImages"></param>
        /// <param name="signResult"></param>
        /// <param name="signMessage"></param>
        public FirmwareImageFileHeader(Int16 version, String modelName, String modelVersion, String modelDescription, UInt64 modelId, UInt64 leadingModelId, ReadOnlyCollection<OmneoComponent> uploadOrder, Int32 numberOfImages, Byte[] signResult, String signMessage)
        {
            // Stores whatever version the caller passes, overriding the field's default of 1.
            // Files being read keep their on-disk version this way.
            m_version           = version;

            m_modelName         = modelName;
            m_modelVersion      = modelVersion;
            m_modelDescription  = modelDescription;

            m_modelId           = modelId;
            m_leadingModelId    = leadingModelId;

            // Copies the collection so later changes to the caller's list do not affect this
            // header. A null uploadOrder throws ArgumentNullException here.
            m_uploadOrder       = new List<OmneoComponent>(uploadOrder);

            m_numberOfImages    = numberOfImages;
            // Stored by reference without copying; it is null when the file carries no signature
            // bytes.
            m_signResult        = signResult;

            m_signMessage       = signMessage;

            // A null or empty message is replaced with the creating user and the local time. This
            // value is written first into the signed data block, so it must not change after
            // signing.
            if (String.IsNullOrEmpty(m_signMessage))
            {
                // DateTime.Now is formatted with the invariant culture, so the text does not
                // depend on the machine's regional settings.
                m_signMessage = String.Format(CultureInfo.InvariantCulture, "Created by {0}\\{1} on {2}", Environment.UserDomainName, Environment.UserName, DateTime.Now);
            }
        }
    }
}
