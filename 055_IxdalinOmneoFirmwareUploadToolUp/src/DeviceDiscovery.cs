using Ixdalin.CAP.OCP.IBonjourServices;
using Ixdalin.Omneo.Helpers;
using Ixdalin.Omneo.HostInterface.Interfaces;
using Oca.HostInterface.Interfaces;
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
	/// <summary>
	/// Helper class only to attach the domain to the registration record, created to
	/// keep the dictionaries readable and small memory footprint.
	/// </summary>
	internal sealed class DeviceRegistration
	{
        /// <summary>
        /// Current and pre-existing registration types in this domain under the same name. Pre-existing
        /// registrations will not be kept when the unit reboots.
        /// </summary>
        private string m_registrationType;
        private string m_registrationTypeOld;

        /// <summary>
        /// Registration name and host name are used to create device specific string
        /// for debug log only.
        /// </summary>
        private string m_registrationHostName;
        private string m_registrationName;

		/// <summary>
		/// Service name as under <see cref="m_registrationType"/>
		/// </summary>
        public string RegistrationName
        {
            get { return m_registrationName; }
        }

        /// <summary>
        /// Current registration type as under <see cref="m_registrationName"/>
        /// </summary>
		public string RegistrationType
        {
            get { return m_registrationType; }
        }

        /// <summary>
        /// Pre-existing registration until a new type is registered under this name.
        /// </summary>
		public string RegistrationTypeOld
        {
            get { return m_registrationTypeOld; }
        }

		/// <summary>
		/// Extract device name from registered host/instance name, or empty if name doesn't match.
		/// Host name is used but only if it contains a dash, otherwise name.
		/// Omneo syntax for registered host names is "prefix-name-id.local".
		/// </summary>
		public string DeviceSpecific
        {
            // This yields the last dash-separated part, cut at its first dot. For example,
            // "prefix-name-id.local" gives "id". A name without a dash, or a null or empty name,
            // gives an empty string. The host name takes precedence over the instance name
            // whenever it contains a dash.
            get
            {
                string deviceSpecific = string.Empty;
                if (!string.IsNullOrEmpty(m_registrationHostName) && m_registrationHostName.Contains("-"))
                {
                    deviceSpecific = m_registrationHostName;
                }
                else if (!string.IsNullOrEmpty(m_registrationName) && m_registrationName.Contains("-"))
                {
                    deviceSpecific = m_registrationName;
                }
                if (!string.IsNullOrEmpty(deviceSpecific))
                {
                    var names = deviceSpecific.Split(new[] { '-' });
                    if (names.Length >= 2)
                    {
                        deviceSpecific = names[names.Length - 1];
                        if (deviceSpecific.Contains("."))
                        {
                            deviceSpecific = deviceSpecific.Split(new[] { '.' })[0];
                        }
                    }
                    else
                    {
                        // This branch is reached only for a string of "-" alone or similar, where
                        // Split still gives at least two parts, so in practice it only resets to
                        // empty.
                        deviceSpecific = string.Empty;
                    }
                }
                return deviceSpecific;
            }
        }

        public DeviceRegistration(string registrationType, string registrationName, string registrationHostName)
        {
            m_registrationType = registrationType;
            m_registrationName = registrationName;
            m_registrationHostName = registrationHostName;
        }

		/// <summary>
		/// Update the device registration with a new registration type, keeping track of
		/// pre-existing registrations that shouldn't exist anymore.
		/// </summary>
		/// <param name="newRegistrationType">New registration type</param>
        public void UpdateRegistationType(string newRegistrationType)
        {
			//	Forget the type registered before the current one
            if (m_registrationTypeOld != m_registrationType)
            {
                m_registrationTypeOld = m_registrationType;
			}
			//	New registration type
            m_registrationType = newRegistrationType;
        }
    }

	/// <summary>
	/// This wraps the browsers for the _ocp._tcp and _ocp-updt._tcp types so they are stored as
	/// IServiceBrowser. Callers must unwrap it to reach the underlying browser for terminate and
	/// dispose.
	/// </summary>
	internal sealed class OmneoServiceBrowserWrapper : IServiceBrowser
	{
		private OmneoServiceBrowser m_serviceBrowser;
		public OmneoServiceBrowserWrapper(OmneoServiceBrowser serviceBrowser)
        {
			m_serviceBrowser = serviceBrowser;
		}
		public bool ReconfirmService(string serviceName, uint interfaceIndex, string domain)
        {
			// The interface index and domain are ignored, because the wrapped browser already
			// carries both from its Browse call.
			return m_serviceBrowser.ReconfirmService(serviceName); 
		}
		public OmneoServiceBrowser OmneoServiceBrowser { get { return m_serviceBrowser; } }
	}

	public class DeviceDiscovery : BaseClass
	{
        #region Private data
		/// <summary>
		/// Locker for browser dictionary and all service reference inside browsers
		/// </summary>
        private object m_browsersLocker = new object();

		/// <summary>
		/// Locker for registrations dictionary.
		/// </summary>
        private object m_registrationsLocker = new object();

		/// <summary>
		/// Service browsers, grouped by discovery domain and registration type.
		/// You need to lock m_browsersLocker when accessing the collection or any inner reference.
		/// </summary>
		private Dictionary<string, Dictionary<string, object>> m_browsers;

		/// <summary>
		/// Registrations found, grouped by domain and registered name. Each device may register
		/// with multiple services and several instances in each.
		/// _ocp._tcp
		/// _ocp._tcp.local
		/// </summary>
		private Dictionary<string, Dictionary<string, DeviceRegistration>> m_registrations;

		/// <summary>
		/// Interface index to use for browsing
		/// </summary>
		private uint m_interfaceIndex;

		/// <summary>
		/// Browse using the secure registration type.
		/// </summary>
		private bool m_bSecure;

		/// <summary>
		/// Browse available discovery domains first
		/// </summary>
        private bool m_bBrowseDomains;

		/// <summary>
		/// Thread pool used to handle service browse replies.
		/// </summary>
		private ManagedThreadPool m_serviceBrowsePool;
		#endregion

		/// <summary>
		/// Event notifying of a newly discovered useful device.
		/// </summary>
		public event EventHandler<DiscoveredDeviceEventArgs> DeviceDiscovered;

        public DeviceDiscovery()
        {
            m_browsers = new Dictionary<string, Dictionary<string, object>>();
            m_registrations = new Dictionary<string, Dictionary<string, DeviceRegistration>>();
            m_serviceBrowsePool = new ManagedThreadPool(5);
        }

		/// <summary>
		/// Initialize and start discovery on all services including discovery domains.
		/// </summary>
		/// <param name="interfaceIndex">Interface index to browse on</param>
		/// <param name="dnsSuffix">Any desired subdomain/suffix under .local to browse discovery under, preferably "local"</param>
		/// <param name="browseSecure">If true, discovery will be done using a secure registration type</param>
		public void Initialize(uint interfaceIndex, string dnsSuffix, bool browseSecure)
        {
			m_interfaceIndex = interfaceIndex;
			m_bSecure = browseSecure;
			// Any suffix that does not end in the discovery postfix falls back to the local
			// registration domain, so m_bBrowseDomains is true only for a suffix carrying that
			// postfix.
			string desiredDomain = string.IsNullOrEmpty(dnsSuffix) || (false == dnsSuffix.EndsWith(OmneoArniAgent.DomainPostfix, StringComparison.OrdinalIgnoreCase)) ? Oca.Ocp1.Ocp1Network.LocalRegistrationDomain : dnsSuffix;
            m_bBrowseDomains = desiredDomain.EndsWith(OmneoArniAgent.DomainPostfix, StringComparison.OrdinalIgnoreCase);

			//	Browse for discovery domains first
			if (m_bBrowseDomains)
            {
                OcfHostInterface.LogInfo("Initializing domain browser");
                // The domain browser runs without resolving, since its replies carry only a domain
                // label and are used to start further browsers rather than to reach a host.
                InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_DOMAIN, OmneoArniAgent.ArniERegistrationDomain, false);
            }

			//	Add root domain for default discovery
			desiredDomain += ".";

			//	Next browse for device discovery
			if (browseSecure)
            {
                InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC, desiredDomain, true);
            }
			else
            {
                InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA, desiredDomain, true);
            }
            // These two types are browsed in every domain regardless of browseSecure.
            // InitializeBrowser stores them wrapped as IServiceBrowser.
            InitializeBrowser("_ocp._tcp.", desiredDomain, true);
            InitializeBrowser("_ocp-updt._tcp.", desiredDomain, true);

            //	Device discovery directly on .local
            InitializeBrowser("_dante-safe._udp.", Oca.Ocp1.Ocp1Network.LocalRegistrationDomain + ".", false);
        }

		public void Teardown()
        {
            if (null != m_browsers)
            {
                // Teardown runs in two passes. First, every browser is pre-terminated and
                // unsubscribed, so no new replies are queued while others are still being torn
                // down. Only then is each browser terminated and disposed.
                lock (m_browsersLocker)
                {
                    foreach (string registrationType in m_browsers.Keys)
                    {
                        if (null != m_browsers[registrationType])
                        {
                            foreach (var browser in m_browsers[registrationType].Values)
                            {
                                OmneoServiceBrowser browseRef = browser as OmneoServiceBrowser;
                                if (null == browseRef)
                                {
                                    // A stored browser is either a plain browser or a wrapper. The
                                    // same unwrap is repeated in the second pass.
                                    browseRef = (browser as OmneoServiceBrowserWrapper).OmneoServiceBrowser;
                                }
                                browseRef.PreTerminate();
                                browseRef.ServiceBrowseReply -= OnServiceBrowseReply;
                            }
                        }
                    }
                    foreach (string registrationType in m_browsers.Keys)
                    {
                        if (null != m_browsers[registrationType])
                        {
                            foreach (var browser in m_browsers[registrationType].Values)
                            {
                                OmneoServiceBrowser browseRef = browser as OmneoServiceBrowser;
                                if (null == browseRef)
                                {
                                    browseRef = (browser as OmneoServiceBrowserWrapper).OmneoServiceBrowser;
                                }
                                browseRef.Terminate(false);
                                browseRef.Dispose();
                            }
                        }
                    }
                    m_browsers.Clear();
                }
            }

            if (null != m_registrations)
            {
                lock (m_registrationsLocker)
                {
                    m_registrations.Clear();
                }
            }

            //	Terminate after all browsers
            if (null != m_serviceBrowsePool)
            {
                m_serviceBrowsePool.Terminate();
                m_serviceBrowsePool.Dispose();
                m_serviceBrowsePool = null;
            }
		}

        /// <summary>
        /// Return a reference to an existing service browser for a specified domain,
        /// if any.
        /// </summary>
        /// <param name="registrationType">The registration type a browser was initialized with</param>
        /// <param name="domainName">The domain the browser was initialized with</param>
        /// <returns>Service browser or null if it was not found</returns>
		public object GetServiceBrowser(string registrationType, string domainName)
        {
			object foundBrowser = null;
            // Both keys are normalised with a trailing dot, matching how InitializeBrowser stored
            // them. A null or empty argument becomes the empty string and is not found.
            registrationType = TailingDot(registrationType);
            domainName = TailingDot(domainName);
            if (null != m_browsers)	//	Double safety only
            {
				lock (m_browsersLocker)
                {
					if (m_browsers.ContainsKey(domainName)
						&& (null != m_browsers[domainName])
						&& m_browsers[domainName].ContainsKey(registrationType) )
					{
						foundBrowser = m_browsers[domainName][registrationType];
					}
				}
			}
			return foundBrowser;
		}

        /// <summary>
        /// Return the registration type of a specific record under a specific domain.
        /// </summary>
        /// <param name="deviceName">Service instance name</param>
        /// <param name="domainName">Domain the service record is registered under</param>
        /// <returns>Registration type for devices with the specified service instance name
        /// under the specified domain, empty if not found or available .</returns>
        public string GetRegistrationType(string deviceName, string domainName)
        {
            string foundRegistrationType = string.Empty;
            if (null != m_registrations)
            {
                lock (m_registrationsLocker)
                {
                    // Only the domain is normalised. The device name must match the instance name
                    // exactly as reported by the browse reply.
                    domainName = TailingDot(domainName);
                    if (m_registrations.ContainsKey(domainName)
                        && m_registrations[domainName].ContainsKey(deviceName))
                    {
                        foundRegistrationType = m_registrations[domainName][deviceName].RegistrationType;
                    }
                }
            }
            return foundRegistrationType;
        }

        /// <summary>
        /// Reconfirm a service record under a certain domain.
        /// </summary>
        /// <param name="deviceName">Service instance name</param>
        /// <param name="registrationType">Registration type</param>
		/// <param name="domainName">Discovery domain to browse</param>
		public void ReconfirmService(string deviceName, string registrationType, string domainName)
        {
            registrationType = TailingDot(registrationType);
            domainName = TailingDot(domainName);
            object serviceBrowser = GetServiceBrowser(registrationType, domainName);
            OmneoServiceBrowser browseRef = serviceBrowser as OmneoServiceBrowser;
            OmneoServiceBrowserWrapper wrappedBrowser = serviceBrowser as OmneoServiceBrowserWrapper;
            if (null != browseRef)
            {
                browseRef.ReconfirmService(deviceName);
            }
            else if (null != wrappedBrowser)
            {
                wrappedBrowser.OmneoServiceBrowser.ReconfirmService(deviceName);
            }
        }

        /// <summary>
        /// Iterate through all known registrations and issue reconfirm calls to discovery
        /// which should get devices to report in with their whereabouts.
        /// </summary>
        public void ReconfirmAll()
        {
            if (null != m_registrations)
            {
                // The registrations lock is held while ReconfirmService takes the browsers lock,
                // so the lock order is registrations before browsers. Code holding the browsers
                // lock must not take the registrations lock.
                lock (m_registrationsLocker)
                {
                    foreach (var domain in m_registrations.Keys)
                    {
                        foreach (var deviceName in m_registrations[domain].Keys)
                        {
                            ReconfirmService(deviceName, m_registrations[domain][deviceName].RegistrationType, domain);
                        }
                    }
                }
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (null != m_serviceBrowsePool)
                {
                    m_serviceBrowsePool.Terminate();
                    m_serviceBrowsePool.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        #region Private methods
		/// <summary>
		/// Initialize a service browser and order a device discovery request in a certain
		/// registration domain, unless it is already pending. If it needs to be created it will
		/// be staved away in a dictionary together with other browsers initialized by domain.
		/// </summary>
		/// <param name="registrationType">Registration type to use, such as _ocp._tcp</param>
		/// <param name="domainName">Discovery domain to browse</param>
        /// <param name="bResolve">Specifies whether the browser shall resolve the host name as
        /// soon as a new service is registered in the network.</param>
        private void InitializeBrowser(string registrationType, string domainName, bool bResolve)
        {
            if (null != m_browsers)
            {
                lock (m_browsersLocker)
                {
                    registrationType = TailingDot(registrationType);
                    domainName = TailingDot(domainName);
                    // Creating a browser is idempotent per domain and type. A second request for
                    // the same pair does nothing, which keeps repeated domain-add replies from
                    // starting duplicate browses.
                    if (m_browsers.ContainsKey(domainName) == false)
                    {
                        m_browsers.Add(domainName, new Dictionary<string, object>());
                    }
                    if (m_browsers[domainName].ContainsKey(registrationType) == false)
                    {
                        object foundBrowser = null;
                        OmneoServiceBrowser serviceBrowser = OmneoHostInterface.Instance.RetrieveServiceBrowser();
                        // If no browser can be retrieved, nothing is stored, and a later call for
                        // the same pair will try again.
                        if (null != serviceBrowser)
                        {
                            // The handler is attached before Browse starts, so no early reply is
                            // missed.
                            serviceBrowser.ServiceBrowseReply += OnServiceBrowseReply;
                            serviceBrowser.Browse(m_interfaceIndex, registrationType, domainName, bResolve);
                            if ("_ocp._tcp.".Equals(registrationType)
                                || "_ocp-updt._tcp.".Equals(registrationType))
                            {
                                foundBrowser = new OmneoServiceBrowserWrapper(serviceBrowser);
                            }
                            else
                            {
                                foundBrowser = serviceBrowser;
                            }
                            m_browsers[domainName].Add(registrationType, foundBrowser);
                        }
                    }
                }
            }
        }

		/// <summary>
		/// Return a string that has a tailing dot.
		/// </summary>
		/// <param name="name">Input string</param>
		/// <returns>Input string with tailing dot</returns>
		private static string TailingDot(string name)
        {
            // A null or empty input returns the empty string, not a lone dot.
            string nameWithDot = string.Empty;
            if (false == string.IsNullOrEmpty(name))
            {
                if (name.EndsWith(".", StringComparison.OrdinalIgnoreCase) == false)
                {
                    nameWithDot = string.Format(CultureInfo.InvariantCulture, "{0}.", name);
                }
                else
                {
                    nameWithDot = name;
                }
            }
            return nameWithDot;
        }

		/// <summary>
		/// Service browse reply (add/remove registration under a specified name in a domain).
		/// This is handled in a thread pool. The service reference is kept around by the browse reply,
		/// so it needs to be disposed when handled.
		/// </summary>
		/// <param name="sender">Source of reply, browser reference</param>
		/// <param name="e">Reply event with service instance and browse result</param>
		private void OnServiceBrowseReply(object sender, ServiceBrowseReplyEventArgs e)
		{
			ManagedThreadPool pool = m_serviceBrowsePool;
			if (null != pool)
            {
                pool.Execute(HandleServiceBrowseReply, new object[] { e });
                // Setting this flag keeps the service reference alive past this event for the pool
                // worker. ReportDiscovery disposes it once the reply is handled.
                e.KeepsServiceReference = true;
			}
        }

		/// <summary>
		/// Handle service browse reply (add/remove registration under a specified name in a domain)
		/// and release one reference to the service instance when done.
		/// </summary>
		/// <param name="args">Browse info</param>
		private void HandleServiceBrowseReply(object[] args)
        {
            ServiceBrowseReplyEventArgs brArgs = args[0] as ServiceBrowseReplyEventArgs;
            if (null != brArgs)
            {
                if (FirmwareUploadManagerHelpers.REG_TYPE_DOMAIN.Equals(brArgs.Service.RegistrationType, StringComparison.OrdinalIgnoreCase))
                {
                    OcfHostInterface.LogInfo("Domain browse reply {0} {1} on {2} ({3} {4})", brArgs.ServiceAdded ? "add" : "remove", brArgs.Service.Name, brArgs.Service.RegistrationType, string.IsNullOrEmpty(brArgs.Service.HostName) ? "unknown host" : brArgs.Service.HostName, string.IsNullOrEmpty(brArgs.Service.HostIpAddress) ? "unknown ip" : brArgs.Service.HostIpAddress);
					if (brArgs.ServiceAdded)
                    {
                        // A discovered domain is the reply's instance name followed by the
                        // discovery postfix. Device browsers are started there with the same types
                        // used for the initial domain.
                        string domainName = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", brArgs.Service.Name, OmneoArniAgent.DomainPostfix);
                        if (m_bSecure)
                        {
                            InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA_SEC, domainName, true);
                        }
                        else
                        {
                            InitializeBrowser(FirmwareUploadManagerHelpers.REG_TYPE_OCA, domainName, true);
                        }
                        InitializeBrowser("_ocp._tcp.", domainName, true);
                        InitializeBrowser("_ocp-updt._tcp.", domainName, true);
                    }
                    brArgs.Service.Dispose();
                }
                else
                {
                    // The registration is built from the reply before the lock, so its
                    // DeviceSpecific serves both for logging and for matching against stored
                    // entries.
                    DeviceRegistration currentRegistration = new DeviceRegistration(brArgs.Service.RegistrationType, brArgs.Service.Name, brArgs.Service.HostName);
                    OcfHostInterface.LogInfo("[{0}] Browse reply {1} {2} on {3} ({4} {5})", currentRegistration.DeviceSpecific, brArgs.ServiceAdded ? "add" : "remove", brArgs.Service.Name, brArgs.Service.RegistrationType, string.IsNullOrEmpty(brArgs.Service.HostName) ? "unknown host" : brArgs.Service.HostName, string.IsNullOrEmpty(brArgs.Service.HostIpAddress) ? "unknown ip" : brArgs.Service.HostIpAddress);

                    if (brArgs.ServiceAdded)
					{ 
						if (null != m_registrations)
						{
							lock (m_registrationsLocker)
							{
								//	Add domain to collection if needed
								if (false == m_registrations.ContainsKey(brArgs.Service.DomainName))
								{
									m_registrations.Add(brArgs.Service.DomainName, new Dictionary<string, DeviceRegistration>());
								}
                                bool bRegistrationChanged = false;
								//	Add device registration to collection if needed
								if (false == m_registrations[brArgs.Service.DomainName].ContainsKey(brArgs.Service.Name))
                                {
									m_registrations[brArgs.Service.DomainName].Add(brArgs.Service.Name, currentRegistration);
                                    OcfHostInterface.LogInfo("[{0}] Adding entry for {1}.{2} on {3}", currentRegistration.DeviceSpecific, brArgs.Service.Name, brArgs.Service.RegistrationType, brArgs.Service.DomainName);
                                }
                                else if(m_registrations[brArgs.Service.DomainName][brArgs.Service.Name].RegistrationType != brArgs.Service.RegistrationType)
                                {
                                    OcfHostInterface.LogInfo("[{0}] Modify entry for {1}.{2} -> {3} on {4}", currentRegistration.DeviceSpecific, brArgs.Service.Name, brArgs.Service.RegistrationType, m_registrations[brArgs.Service.DomainName][brArgs.Service.Name].RegistrationType, brArgs.Service.DomainName);
                                    m_registrations[brArgs.Service.DomainName][brArgs.Service.Name].UpdateRegistationType(brArgs.Service.RegistrationType);
                                    bRegistrationChanged = true;
                                }
                                // Every stored registration with the same device-specific part as
                                // this reply is a sibling on the same device; a reply without one
                                // has only its own entry. Siblings whose type differs from the
                                // reply's, or all siblings after a type change, are asked to
                                // reconfirm so that stale records expire.
                                foreach (var registration in m_registrations[brArgs.Service.DomainName])
                                {
                                    if (string.IsNullOrEmpty(currentRegistration.DeviceSpecific) ? registration.Key == brArgs.Service.Name : currentRegistration.DeviceSpecific.Equals(registration.Value.DeviceSpecific))
                                    {
                                        if (bRegistrationChanged || registration.Value.RegistrationType != brArgs.Service.RegistrationType)
                                        {
                                            // If no browser exists for that type in the reply's
                                            // domain, or the reconfirm call fails, the same record
                                            // is retried on the local domain.
                                            if (false == ReconfirmRegistrations(registration.Value.DeviceSpecific, registration.Value.RegistrationType, brArgs.Service.DomainName, registration.Value.RegistrationName))
                                            {
                                                ReconfirmRegistrations(registration.Value.DeviceSpecific, registration.Value.RegistrationType, Oca.Ocp1.Ocp1Network.LocalRegistrationDomain, registration.Value.RegistrationName);
                                            }
                                            // The old type is reconfirmed as well. When it is null
                                            // or empty, TailingDot yields an empty key, no browser
                                            // is found, and the call returns false.
                                            if(false == ReconfirmRegistrations(registration.Value.DeviceSpecific, registration.Value.RegistrationTypeOld, brArgs.Service.DomainName, registration.Value.RegistrationName))
                                            {
                                                ReconfirmRegistrations(registration.Value.DeviceSpecific, registration.Value.RegistrationTypeOld, Oca.Ocp1.Ocp1Network.LocalRegistrationDomain, registration.Value.RegistrationName);
                                            }
                                        }
                                    }
                                }
							}
						}
					}
                    // Discovery is reported for both adds and removes, and outside the
                    // registrations lock, so event handlers never run while it is held.
                    ReportDiscovery(brArgs, currentRegistration.DeviceSpecific);
                }
			}
		}

        /// <summary>
        /// Reconfirm a specified service instance under a registration type in a domain.
        /// </summary>
        /// <param name="deviceSpecific">Device specific part of service record name in its registered network host name</param>
        /// <param name="registrationType">Registration type to browse for</param>
        /// <param name="registrationDomain">Domain where the type and device specific name was seen</param>
        /// <param name="registrationName">Registered service instance name under the registration type</param>
        /// <returns>True if reconfirm call was generated, otherwise false</returns>
		private bool ReconfirmRegistrations(string deviceSpecific, string registrationType, string registrationDomain, string registrationName)
        {
            bool reconfirmed = false;
            // This returns true only when a browser for the type and domain exists and its
            // reconfirm call reports success.
            object serviceBrowser = GetServiceBrowser(registrationType, registrationDomain);
            if (null != serviceBrowser)
            {
                OmneoServiceBrowser brReference = serviceBrowser as OmneoServiceBrowser;
                OmneoServiceBrowserWrapper brWrapper = serviceBrowser as OmneoServiceBrowserWrapper;
                if (null != brReference)
                {
                    OcfHostInterface.LogInfo("[{0}] Reconfirm {1}.{2} on {3}", deviceSpecific, registrationName, registrationDomain, registrationType);
                    reconfirmed = brReference.ReconfirmService(registrationName);
                }
                else if (null != brWrapper)
                {
                    OcfHostInterface.LogInfo("[{0}] Reconfirm {1}.{2} on {3}", deviceSpecific, registrationName, registrationDomain, registrationType);
                    reconfirmed = brWrapper.OmneoServiceBrowser.ReconfirmService(registrationName);
                }
            }
            return reconfirmed;
        }

        /// <summary>
        /// Report discovered and browsed Omneo device
        /// </summary>
        /// <param name="serviceBrowseReplyArgs">Status info to report</param>
        /// <param name="deviceSpecific">Device specific part of reported service (Host) name, not Instance name</param>
        private void ReportDiscovery(ServiceBrowseReplyEventArgs serviceBrowseReplyArgs, string deviceSpecific)
        {
            if (null != DeviceDiscovered)
            {
                //  Add discovery domain to instance name for safe services, otherwise use the host name
                string nameWithoutTrailingDot = string.Empty;
                // Safe services are named by instance name plus domain. All other services use the
                // resolved host name.
                if (serviceBrowseReplyArgs.Service.RegistrationType == "_dante-safe._udp.")
                {
                    nameWithoutTrailingDot = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", serviceBrowseReplyArgs.Service.Name, serviceBrowseReplyArgs.Service.DomainName);
                }
                else
                {
                    nameWithoutTrailingDot = serviceBrowseReplyArgs.Service.HostName;
                }
                //  Check the discovered device for interest
                DeviceDiscovered(this, new DiscoveredDeviceEventArgs(deviceSpecific, serviceBrowseReplyArgs.ServiceAdded, serviceBrowseReplyArgs.Service.DomainName, serviceBrowseReplyArgs.Service.Name, serviceBrowseReplyArgs.Service.HostIpAddress, nameWithoutTrailingDot, serviceBrowseReplyArgs.Service.InterfaceIndex, serviceBrowseReplyArgs.Service.Name, serviceBrowseReplyArgs.Service.Port, serviceBrowseReplyArgs.Service.RegistrationType, serviceBrowseReplyArgs.Service.TxtRecord));
            }
            else
            {
                OcfHostInterface.LogError("DeviceDiscovered event not available. Ignoring {0}", serviceBrowseReplyArgs.Service.FullName);
            }

			//	Done with this piece, release browser ref to service
			serviceBrowseReplyArgs.Service.Dispose();
        }
		#endregion
	}
}
