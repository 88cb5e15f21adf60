/*
 * Gathers model identifiers and builds OCA model GUIDs from them. The model IDs are small fixed
 * numbers, except two that are fetched from NativeModule at each read. CreateIxdalinModelGUID
 * places IxdalinManufacturerCode in the upper 32 bits of a 64-bit value and the model ID in the
 * lower 32.
 */
namespace Ixdalin.Omneo.DataTypes
{
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Management;
    
    
    public static class OmneoModel
    {
        /// <summary>
        /// Creates an Omneo Model GUID
        /// </summary>
        /// <param name="modelId"/>
        /// <returns>The OcaModelGUID for the ModelId specified based on the Oca Manufacturer Code</returns>
        /// <remarks>Use this method to create a Model GUID when the user already knows the ModelId.</remarks>
        public static OcaModelGUID CreateIxdalinModelGUID(OcaUint32 modelId)
        {
        	// The constant equals 7236 shifted left by 32 and has a zero low word, so OR-ing in a
        	// 32-bit model ID acts as addition. For model ID 7 the GUID value is 7236 × 2^32 + 7.
        	return new Oca.Occ.DataTypes.Management.OcaModelGUID((OcaUint64)((uint)modelId | 31078383353856ul));
        }

        public static OcaUint32 IxdalinManufacturerCode
        {
            get
            {
                // This is the same number that CreateIxdalinModelGUID places in the upper 32 bits
                // of its literal.
                return (OcaUint32)7236u;
            }
        }
        
        public static OcaUint32 Spartan3DemoBoardModelId
        {
            get
            {
                return (OcaUint32)0u;
            }
        }
        
        public static OcaUint32 Spartan6LX45DemoBoard8ModelId
        {
            get
            {
                return (OcaUint32)1u;
            }
        }
        
        public static OcaUint32 Spartan6LX45DemoBoard128ModelId
        {
            get
            {
                return (OcaUint32)3u;
            }
        }
        
        public static OcaUint32 DemoPCAudioDeviceModelId
        {
            get
            {
                return (OcaUint32)4u;
            }
        }
        
        public static OcaUint32 DemoControllerModelId
        {
            get
            {
                return (OcaUint32)5u;
            }
        }
        
        public static OcaUint32 ArniDeviceModelId
        {
            get
            {
                return (OcaUint32)6u;
            }
        }
        
        public static OcaUint32 OM18x8ModelId
        {
            get
            {
                return (OcaUint32)7u;
            }
        }
        
        public static OcaUint32 OM132x32ModelId
        {
            get
            {
                return (OcaUint32)8u;
            }
        }
        
        public static OcaUint32 FirmwareUploadToolModelId
        {
            get
            {
                return (OcaUint32)9u;
            }
        }
        
        public static OcaUint32 ArniConifgurationToolModelId
        {
            get
            {
                return (OcaUint32)10u;
            }
        }
        
        public static OcaUint32 Bultimo2x2ModelId
        {
            get
            {
                return (OcaUint32)11u;
            }
        }

        public static OcaUint32 ArniDeviceCentosG2ModelId
        {
            get
            {
                return (OcaUint32)12u;
            }
        }
        
        public static OcaUint32 ArniDeviceCentosG1ModelId
        {
            get
            {
                return (OcaUint32)13u;
            }
        }

        public static OcaUint32 OmneoBrowserModelId
        {
            get
            {
                // Obtained from NativeModule on every read instead of being fixed in this class.
                return (OcaUint32)NativeModule.OmneoBrowserModelId();
            }
        }

        public static OcaUint32 DocentToolModelId
        {
            get
            {
                // Also fetched from NativeModule on each access, not fixed here.
                return (OcaUint32)NativeModule.DocentToolModelId();
            }
        }
    }
}
