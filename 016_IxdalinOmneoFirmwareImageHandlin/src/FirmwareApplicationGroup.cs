using System;

namespace Ixdalin.Omneo.FirmwareImageHandling
{
    /// <summary>
    /// This class defines the updated Application Group definitions
    /// which are based on a range of model Ids as defined by Model Registry
    /// </summary>
    public static class FirmwareApplicationGroup
    {
        /// <summary>
        /// Defines the different types of Application Groups
        /// </summary>       
        public enum ApplicationGroup
        {
            NONE = 0,
            CO,
            INTERCOM,
            OMNEO,
            PA,
            PROSOUND,
            OEM,
        };

        // model ids that represent the upper and lower bounds for a given Application Group
        private const UInt64 FIRST_OMNEO_MODEL_ID        = 0;
        private const UInt64 LAST_OMNEO_MODEL_ID         = 1024;
        private const UInt64 FIRST_PROSOUND_MODEL_ID     = 1025;
        private const UInt64 LAST_PROSOUND_MODEL_ID      = 2048;
        private const UInt64 FIRST_INTERCOM_MODEL_ID     = 2049;
        private const UInt64 LAST_INTERCOM_MODEL_ID      = 3072;
        private const UInt64 FIRST_CO_MODEL_ID           = 3073;
        private const UInt64 LAST_CO_MODEL_ID            = 4096;
        private const UInt64 FIRST_PA_MODEL_ID           = 4097;
        private const UInt64 LAST_PA_MODEL_ID            = 5120;
        private const UInt64 FIRST_OEM_MODEL_ID          = 5121;
        private const UInt64 LAST_OEM_MODEL_ID           = 6144;

        /// <summary>
        /// Gets the Application Group enum based on the specified Model Id
        /// </summary>
        /// <param name="modelId"></param>
        /// <returns></returns>
        public static ApplicationGroup GetApplicationGroupFromModelId(UInt64 modelId)
        {
            // Stays NONE for model ids above 6144; the caller in FirmwareImageFile treats NONE as
            // having no public key and rejects the file.
            ApplicationGroup appGroup = ApplicationGroup.NONE;

            // Calculate the Application Group
            if ((FIRST_OMNEO_MODEL_ID <= modelId) && (modelId <= LAST_OMNEO_MODEL_ID))
            {
                // Ranges are inclusive on both ends and do not overlap, so at most one branch
                // matches. Model id 0 falls into OMNEO, and 1024 is the last id in that group.
                appGroup = ApplicationGroup.OMNEO;
            }

            // The checks are independent ifs with no else, so their order matters only if ranges
            // are ever made to overlap; in that case the last match would win.
            if ((FIRST_PROSOUND_MODEL_ID <= modelId) && (modelId <= LAST_PROSOUND_MODEL_ID))
            {
                appGroup = ApplicationGroup.PROSOUND;
            }

            if ((FIRST_INTERCOM_MODEL_ID <= modelId) && (modelId <= LAST_INTERCOM_MODEL_ID))
            {
                appGroup = ApplicationGroup.INTERCOM;
            }

            if ((FIRST_CO_MODEL_ID <= modelId) && (modelId <= LAST_CO_MODEL_ID))
            {
                appGroup = ApplicationGroup.CO;
            }

            // Example: model id 4097 is the first PA id, and 4096 still maps to CO.
            if ((FIRST_PA_MODEL_ID <= modelId) && (modelId <= LAST_PA_MODEL_ID))
            {
                appGroup = ApplicationGroup.PA;
            }

            // The enum names are lowercased and used to build resource keys of the form
            // "<group>_public", so renaming an enum member changes which key is looked up.
            if ((FIRST_OEM_MODEL_ID <= modelId) && (modelId <= LAST_OEM_MODEL_ID))
            {
                appGroup = ApplicationGroup.OEM;
            }

            return appGroup;
        }
    }
}
