namespace Ixdalin.Omneo.FirmwareUploadTool.Properties {
    
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class Resources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal Resources() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    resourceMan = new global::System.Resources.ResourceManager("Ixdalin.Omneo.FirmwareUploadTool.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }
        
        internal static global::System.Globalization.CultureInfo Culture {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }
        
        /// <summary>Looks up a localized string similar to Omneo Firmware &amp; Configuration Assistant.</summary>
        internal static string ToolName {
            get { return ResourceManager.GetString("ToolName", resourceCulture); }
        }
        
        /// <summary>Looks up a localized string similar to The tool is already running.</summary>
        internal static string AlreadyRunning {
            get { return ResourceManager.GetString("AlreadyRunning", resourceCulture); }
        }
        
        /// <summary>Looks up a localized string: the hint of the network interface selection.</summary>
        internal static string SelectNIC {
            get { return ResourceManager.GetString("SelectNIC", resourceCulture); }
        }
        
        /// <summary>Looks up a localized string: no free subnet for fail-safe recovery.</summary>
        internal static string FailsafeNotAvailable {
            get { return ResourceManager.GetString("FailsafeNotAvailable", resourceCulture); }
        }
        
        /// <summary>Looks up a localized string: the network interface {0} is not operational.</summary>
        internal static string NICNotOperational {
            get { return ResourceManager.GetString("NICNotOperational", resourceCulture); }
        }
        
        /// <summary>Looks up a localized string: no operational network interface.</summary>
        internal static string NoNICOperational {
            get { return ResourceManager.GetString("NoNICOperational", resourceCulture); }
        }
    }
}
