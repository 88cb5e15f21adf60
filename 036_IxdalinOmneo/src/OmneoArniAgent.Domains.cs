namespace Ixdalin.Omneo
{
    /// <summary>
    /// The ARNI domain names that no copy of OmneoArniAgent holds; the native half keeps them.
    /// </summary>
    public partial class OmneoArniAgent
    {
        private static OmneoArniAgent s_singleton;
        private static readonly object s_singletonLock = new object();

        private bool m_bDisposed;

        /// <summary>
        /// Postfix of the ARNI discovery domains
        /// </summary>
        public static string DomainPostfix
        {
            get { return NativeModule.ArniDomainPostfix(); }
        }

        /// <summary>
        /// Registration domain of the ARNI-E domain browse
        /// </summary>
        public static string ArniERegistrationDomain
        {
            get { return NativeModule.ArniERegistrationDomain(); }
        }

        /// <summary>
        /// Service type under which OMNEO domains are registered
        /// </summary>
        public static string OmneoDomainServiceType
        {
            get { return NativeModule.OmneoDomainServiceType(); }
        }
    }
}
