using System;
using System.Collections.Generic;
using System.Globalization;
using Ixdalin.Omneo.Helpers;
using Oca.HostInterface.Interfaces;
using Oca.Ocp1;
using Ixdalin.Omneo.HostInterface.Interfaces;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
    /// <summary>
    /// Handles device discovery.
    /// </summary>
    public class DeviceDiscovery
    {

        #region Public Delegates

        /// <summary>
        /// Subscribe to this events to be notified when a new device is discovered.
        /// </summary>
        public event EventHandler<DiscoveredDeviceEventArgs> DeviceDiscovered;

        #endregion

        #region Private Members

        /// <summary>
        /// The locker
        /// </summary>
        private object m_browsersLocker = new object();

        /// <summary>
        /// The locker
        /// </summary>
        private object m_registrationsLocker = new object();

        #endregion

        #region Private Members

        /// <summary>
        /// The service browsers
        /// structure is m_browsers[DomainName][RegistrationType] = ServiceBrowser
        /// </summary>
        private Dictionary<string, Dictionary<string, object>> m_browsers;

        /// <summary>
        /// Domain/device map
        /// structure is [domain][device name] = registration type
        /// </summary>
        private Dictionary<string, Dictionary<string, DeviceRegistration>> m_registrations;

        /// <summary>
        /// The interface index to use to browser
        /// </summary>
        private uint m_interfaceIndex;

        /// <summary>
        /// Flag to indicate if devices support secure communication
        /// </summary>
        private bool m_bSecure;

        /// <summary>
        /// True to browse domains
        /// </summary>
        private bool m_bBrowseDomains;

        /// <summary>
        /// Thread pool
        /// </summary>
        private ManagedThreadPool m_serviceBrowsePool;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the DeviceDiscovery class.
        /// </summary>
        public DeviceDiscovery()
        {
            m_browsers = new Dictionary<string, Dictionary<string, object>>();
            m_registrations = new Dictionary<string, Dictionary<string, DeviceRegistration>>();
            m_serviceBrowsePool = new ManagedThreadPool(5);
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Initializes the device discovery.
        /// </summary>
        /// <param name="interfaceIndex">The interface index.</param>
        /// <param name="dnsSuffix">DNS suffix from the UI</param>
        /// <param name="bSecure">True if secure browsing should be invoked, false otherwise.</param>
        public void Initialize(uint interfaceIndex, string dnsSuffix, bool bSecure)
        {
            m_interfaceIndex = interfaceIndex;
            m_bSecure = bSecure;

            // Resolve the registration domain we want to use
            string searchDomain = (string.IsNullOrEmpty(dnsSuffix)  || !dnsSuffix.EndsWith(OmneoArniAgent.DomainPostfix, StringComparison.OrdinalIgnoreCase))
                                      ? Ocp1Network.LocalRegistrationDomain
                                      : dnsSuffix;

            // Check if we're browsing the zeroconf local domain or domain created by ArniE
            // For the ArniE registration browsing domain only Legacy browsers exists cause
            // unlike the long secure zeroconf domain the ArniE domain is pretty short
            // and only legacy OCP devices supporting browsing can live there. 
            m_bBrowseDomains = searchDomain.EndsWith(OmneoArniAgent.DomainPostfix, StringComparison.OrdinalIgnoreCase);

            // The domain browser is registered only for ArniE domains. Each domain it reports
            // later gets its own OCA, monitoring and firmware update browsers in
            // HandleServiceBrowseReply.
            if (m_bBrowseDomains)
            {
                OcfHostInterface.LogInfo("Initializing domain browser");

                // Register the browser for the domain browse registration type
                InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_DOMAIN, OmneoArniAgent.ArniERegistrationDomain, false);
            }

            // Browser keys always end in a dot, so domains are normalized before registration and
            // lookup.
            searchDomain = searchDomain + ".";

            // Register the secure browser
            if (bSecure)
            {
                InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC, searchDomain, true);
            }
            else
            {
                InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA, searchDomain, true);
            }

            // Register the Monitoring browser
            InitializeBrowser("_ocp._tcp.", searchDomain, true);

            // Register the Firmware Uploader browser
            InitializeBrowser("_ocp-updt._tcp.", searchDomain, true);

            // Register the Dante browser
            InitializeBrowser("_dante-safe._udp.", Ocp1Network.LocalRegistrationDomain + ".", false);
        }

        /// <summary>
        /// Terminates any pending operations.
        /// </summary>
        public void Teardown()
        {
            // Terminate browser
            if (m_browsers != null)
            {
                lock (m_browsersLocker)
                {
                    // Two passes are made: every browser is pre-terminated and unsubscribed first,
                    // and only then terminated and disposed, so no browser is still delivering
                    // replies while another is being torn down.
                    foreach (string domain in m_browsers.Keys)
                    {
                        if (m_browsers[domain] != null)
                        {
                            foreach (object browser in m_browsers[domain].Values)
                            {
                                OmneoServiceBrowser serviceBrowser = browser as OmneoServiceBrowser;
                        
                                // Anything that is not a plain browser is assumed to be a wrapper;
                                // any other type stored in m_browsers would throw here.
                                if(serviceBrowser == null)
                                {
                                    OmneoServiceBrowserWrapper wrapper = browser as OmneoServiceBrowserWrapper;
                                    serviceBrowser = wrapper.OmneoServiceBrowser;
                                }
                        
                                serviceBrowser.PreTerminate();
                                serviceBrowser.ServiceBrowseReply -= this.OnServiceBrowseReply;
                            }
                        }
                    }
                    foreach (string domain in m_browsers.Keys)
                    {
                        if (m_browsers[domain] != null)
                        {
                            foreach (object browser in m_browsers[domain].Values)
                            {
                                OmneoServiceBrowser serviceBrowser = browser as OmneoServiceBrowser;

                                if(serviceBrowser == null)
                                {
                                    OmneoServiceBrowserWrapper wrapper = browser as OmneoServiceBrowserWrapper;
                                    serviceBrowser = wrapper.OmneoServiceBrowser;
                                }

                                serviceBrowser.Terminate(false);
                                serviceBrowser.Dispose();
                            }
                        }
                    }

                    // Teardown leaves the instance unusable: the pool is gone, so replies are
                    // ignored, and Initialize does not recreate it.
                    m_browsers.Clear();
                }
            }

            if (m_registrations != null)
            {
                lock (m_registrationsLocker)
                {
                    m_registrations.Clear();
                }
            }

            // Terminate thread pool
            if (m_serviceBrowsePool != null)
            {
                m_serviceBrowsePool.Terminate();
                m_serviceBrowsePool.Dispose();
                m_serviceBrowsePool = null;
            }
        }

        /// <summary>
        /// Retrieves the browser
        /// </summary>
        /// <param name="registrationType">The registration type of the browser</param>
        /// <param name="domainName">The domain of the device</param>
        /// <returns>The browser</returns>
        public object GetServiceBrowser(string registrationType, string domainName)
        {
            object retVal = null;

            registrationType = TailingDot(registrationType);
            domainName = TailingDot(domainName);

            if (m_browsers != null)
            {
                lock (m_browsersLocker)
                {
                    if (m_browsers.ContainsKey(domainName) && m_browsers[domainName] != null && m_browsers[domainName].ContainsKey(registrationType))
                    {
                        retVal = m_browsers[domainName][registrationType];
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Gets the registration type for a given device.
        /// </summary>
        /// <param name="deviceName">The device name.</param>
        /// <param name="domainName">The name of the domain</param>
        /// <returns>The registration type.</returns>
        public string GetRegistrationType(string deviceName, string domainName)
        {
            // An unknown device or domain gives an empty string, never null.
            string retVal = string.Empty;
            if (m_registrations != null)
            {
                lock (m_registrationsLocker)
                {
                    domainName = TailingDot(domainName);
                    if (m_registrations.ContainsKey(domainName) && m_registrations[domainName].ContainsKey(deviceName))
                    {
                        retVal = m_registrations[domainName][deviceName].RegistrationType;
                    }
                }
            }
            return retVal;
        }

        /// <summary>
        /// Reconfirms a service
        /// </summary>
        /// <param name="deviceName">The device name</param>
        /// <param name="registrationType">The registration type of the device.</param>
        /// <param name="domainName">The name of the domain</param>
        public void ReconfirmService(string deviceName, string registrationType, string domainName)
        {
            registrationType = TailingDot(registrationType);
            domainName = TailingDot(domainName);

            object serviceBrowser = GetServiceBrowser(registrationType, domainName);

            OmneoServiceBrowser omneoServiceBrowser = serviceBrowser as OmneoServiceBrowser;
            OmneoServiceBrowserWrapper omneoServiceBrowserWrapper = serviceBrowser as OmneoServiceBrowserWrapper;

            if(omneoServiceBrowser != null)
            {
                omneoServiceBrowser.ReconfirmService(deviceName);
            }
            else if(omneoServiceBrowserWrapper != null)
            {
                omneoServiceBrowserWrapper.OmneoServiceBrowser.ReconfirmService(deviceName);
            }
        }

        /// <summary>
        /// Reconfirms all the devices
        /// </summary>
        public void ReconfirmAll()
        {
            if (m_registrations != null)
            {
                lock (m_registrationsLocker)
                {
                    // The call to ReconfirmService must be made for each domain, or else the browser object created for
                    // the changed registration type will not get the call.
                    foreach (string domain in m_registrations.Keys)
                    {
                        foreach (string deviceName in m_registrations[domain].Keys)
                        {
                            ReconfirmService(deviceName, m_registrations[domain][deviceName].RegistrationType, domain);
                        }
                    }
                }
            }
        }

        #endregion

        #region Initialization

        /// <summary>
        /// Initializes a service browser.
        /// </summary>
        /// <param name="registrationType">Registration type of the device.</param>
        /// <param name="domainName">The name of the domain</param>
        /// <param name="bResolve">True to resolve the textrecord at browse time.</param>
        private void InitializeBrowser(string registrationType, string domainName, bool bResolve)
        {
            if (m_browsers != null)
            {
                lock (m_browsersLocker)
                {
                    registrationType = TailingDot(registrationType);
                    domainName = TailingDot(domainName);

                    if (!m_browsers.ContainsKey(domainName))
                    {
                        m_browsers.Add(domainName, new Dictionary<string, object>());
                    }

                    // A domain and registration type pair gets at most one browser; calls for the
                    // same pair are ignored, which keeps repeated domain announcements from
                    // creating duplicate browsers.
                    if (!m_browsers[domainName].ContainsKey(registrationType))
                    {
                        object retVal = null;

                        OmneoServiceBrowser serviceBrowser = OmneoHostInterface.Instance.RetrieveServiceBrowser();

                        // If no browser can be retrieved, nothing is stored, so a later call for
                        // the same pair will try again.
                        if (serviceBrowser != null)
                        {
                            // Subscribe to the callback
                            serviceBrowser.ServiceBrowseReply += this.OnServiceBrowseReply;

                            // Start browsing
                            serviceBrowser.Browse(m_interfaceIndex, registrationType, domainName, bResolve);

                            // Reconfirmation and discovery is broken with 1.2.0 zeroconf and mDNS responder 775.100
                            // We need to use a wrapper until these libraries are updated
                            // This only occurs for OCP registration types
                            if("_ocp._tcp.".Equals(registrationType) || "_ocp-updt._tcp.".Equals(registrationType))
                            {
                                // Wrap it and return the wrapper
                                retVal = new OmneoServiceBrowserWrapper(serviceBrowser);
                            }
                            else
                            {
                                // Return the service browser
                                retVal = serviceBrowser;
                            }
                            
                            m_browsers[domainName].Add(registrationType, retVal);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Check if the string ends with a dot. If it doesnt, it returns a string with an appended dot.
        /// </summary>
        /// <param name="name">The string to check for an tailing dot</param>
        /// <returns>The string with an ending dot</returns>
        private static string TailingDot(string name)
        {
            string returnValue = string.Empty;
            if (!string.IsNullOrEmpty(name))
            {
                if (!name.EndsWith(".", StringComparison.OrdinalIgnoreCase))
                {
                    returnValue = string.Format(CultureInfo.InvariantCulture, "{0}.", name);
                }
                else
                {
                    returnValue = name;
                }
            }

            return returnValue;
        }

        #endregion

        #region Callbacks

        /// <summary>
        /// Method invoked when a browse reply event occurs.
        /// </summary>
        /// <param name="sender">Object that triggered the event.</param>
        /// <param name="e">Event arguments.</param>
        private void OnServiceBrowseReply(object sender, ServiceBrowseReplyEventArgs e)
        {
            // After Teardown the pool is null, so late replies are dropped here, and their
            // services are never kept or disposed by this class.
            ManagedThreadPool pool = m_serviceBrowsePool;
            if (pool != null)
            {
                // We must execute this task on a separate thread because otherwise ReconfirmService doesn't work.
                // This is because ReconfirmService works by sending a Resolve request, and if this callback is
                // invoked by the main mdns responder thread, then the Resolve requests will never complete
                pool.Execute(new ManagedThreadPool.MethodToInvoke(HandleServiceBrowseReply), new object[] { e }); 

                // By calling KeepsServiceReference = true we must assume that we will dispose of the service later
                e.KeepsServiceReference = true;
            }
        }

        /// <summary>
        /// Method invoked when a browse reply event occurs.
        /// </summary>
        /// <param name="args">Arguments as follows: Event arguments.</param>
        private void HandleServiceBrowseReply(object[] args)
        {
            ServiceBrowseReplyEventArgs e = args[0] as ServiceBrowseReplyEventArgs;

            if (e != null)
            {
                OcfHostInterface.LogInfo("Browse reply {0} {1} on {2} ({3} {4})", e.ServiceAdded ? "add" : "remove", e.Service.Name, e.Service.RegistrationType, string.IsNullOrEmpty(e.Service.HostName) ? "unknown host" : e.Service.HostName, string.IsNullOrEmpty(e.Service.HostIpAddress) ? "unknown ip" : e.Service.HostIpAddress);

                if (FirmwareUploadManagerHelpers.REG_TYPE_DOMAIN.Equals(e.Service.RegistrationType, StringComparison.OrdinalIgnoreCase))
                {
                    // This is a domain browse reply... This will tell us of new domains where we can register some extra browsers
                    if (e.ServiceAdded)
                    {
                        // Compose the domain name we need
                        string domainName = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", e.Service.Name, OmneoArniAgent.DomainPostfix);

                        // Register the secure browser
                        if (m_bSecure)
                        {
                            InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC, domainName, true);
                        }
                        else
                        {
                            InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA, domainName, true);
                        }

                        // Register the Monitoring browser
                        InitializeBrowser("_ocp._tcp.", domainName, true);

                        // Register the Firmware Uploader browser
                        InitializeBrowser("_ocp-updt._tcp.", domainName, true);
                    }

                    // We're done with the domain service, dispose of it now
                    e.Service.Dispose();
                }
                else
                {
                    // Store the device for later reconfirmation if needed.
                    if (e.ServiceAdded && m_registrations != null)
                    {
                        lock (m_registrationsLocker)
                        {
                            // Keys here come straight from the reply's DomainName, while lookups
                            // go through TailingDot; a domain reported without a trailing dot
                            // would be stored but never found by GetRegistrationType.
                            if (!m_registrations.ContainsKey(e.Service.DomainName))
                            {
                                m_registrations.Add(e.Service.DomainName, new Dictionary<string, DeviceRegistration>());
                            }

                            if (!m_registrations[e.Service.DomainName].ContainsKey(e.Service.Name))
                            {
                                m_registrations[e.Service.DomainName].Add(e.Service.Name, new DeviceRegistration(e.Service.RegistrationType));
                            }
                            else
                            {
                                // A device seen again under a different registration type is
                                // reconfirmed on the browser for its old type, so that browser can
                                // drop the stale entry. The stored type is updated either way,
                                // even when no browser for the old type exists.
                                if (m_registrations[e.Service.DomainName][e.Service.Name].RegistrationType != e.Service.RegistrationType)
                                {
                                    // If the device has already been registered, and its registration type has changed, then we need to
                                    // to reconfirm the service the for the browser corresponding to its old registration type. This
                                    // will cause the registration type to switch from any secure type to the legacy type.
                                    object serviceBrowser = GetServiceBrowser(m_registrations[e.Service.DomainName][e.Service.Name].RegistrationType, e.Service.DomainName);

                                    OmneoServiceBrowser browser = serviceBrowser as OmneoServiceBrowser;
                                    OmneoServiceBrowserWrapper omneoServiceBrowserWrapper = serviceBrowser as OmneoServiceBrowserWrapper;

                                    if(browser != null)
                                    {
                                       OcfHostInterface.LogInfo("Reconfirm {0}.{1} on {2}", e.Service.Name, e.Service.DomainName, m_registrations[e.Service.DomainName][e.Service.Name].RegistrationType);
                                       browser.ReconfirmService(e.Service.Name);
                                    }
                                    else if(omneoServiceBrowserWrapper != null)
                                    {
                                        OcfHostInterface.LogInfo("Reconfirm {0}.{1} on {2}", e.Service.Name, e.Service.DomainName, m_registrations[e.Service.DomainName][e.Service.Name].RegistrationType);
                                        omneoServiceBrowserWrapper.OmneoServiceBrowser.ReconfirmService(e.Service.Name);
                                    }
                                }

                                // Update the new registration type with any change
                                m_registrations[e.Service.DomainName][e.Service.Name].RegistrationType = e.Service.RegistrationType;
                            }
                        }
                    }
                    // Removals are not taken out of m_registrations, so a lost device can still be
                    // reconfirmed later; both adds and removals are reported.
                    ReportDiscovery(e);
                }
            }
        }

        /// <summary>
        /// Reports discovery of a device.
        /// </summary>
        /// <param name="e">Browse reply event argument.</param>
        private void ReportDiscovery(ServiceBrowseReplyEventArgs e)
        {
            if (DeviceDiscovered != null)
            {
                string hostName = string.Empty; 
                
                // The comparison is exact and case-sensitive, so the reported type must include
                // the trailing dot to match.
                if (e.Service.RegistrationType == "_dante-safe._udp.") 
                {
                    //For a DANTE device, we want to see if we can see the website so we'll create a valid URL from the device name. This is because no hostname is broadcast by dante devices.
                    hostName = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", e.Service.Name, e.Service.DomainName);
                }
                else
                {
                    hostName = e.Service.HostName;
                }

                DeviceDiscovered(this, new DiscoveredDeviceEventArgs(e.ServiceAdded, e.Service.DomainName, e.Service.Name, e.Service.HostIpAddress, hostName, e.Service.InterfaceIndex, e.Service.Name, e.Service.Port, e.Service.RegistrationType, e.Service.TxtRecord));
            }
            else
            {
                // When no one listens, the reply is only logged, but the service is still disposed
                // below.
                OcfHostInterface.LogError("DeviceDiscovered event not available. Ignoring {0}", e.Service.FullName);
            }

            // We're done, dispose of that service now
            e.Service.Dispose();
        }

        #endregion
    }
}
