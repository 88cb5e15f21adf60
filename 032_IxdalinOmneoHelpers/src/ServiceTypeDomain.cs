/*
 * Holds a service type and domain pair upper-cased, so equality, hashing and dictionary lookups
 * ignore case, and prints it as type.domain.
 */
namespace Ixdalin.Omneo.Helpers
{
    using System;

    public class ServiceTypeDomain
    {
        string m_serviceType;
        string m_ServiceDomain;

        public ServiceTypeDomain(string serviceType, string serviceDomain)
        {
            // Upper-casing here lets Equals compare ordinally and still ignore case: "_oca._tcp"
            // with "local" equals "_OCA._TCP" with "LOCAL". A null argument throws.
            this.m_serviceType = serviceType.ToUpperInvariant();
            this.m_ServiceDomain = serviceDomain.ToUpperInvariant();
        }

        public string Type
        {
            get { return m_serviceType; }
        }

        public string Domain
        {
            get { return m_ServiceDomain; }
        }

        public override bool Equals(object obj)
        {
            ServiceTypeDomain compare = obj as ServiceTypeDomain;
            bool result = false;

            if (compare != null)
            {
                result = compare.Type.Equals(m_serviceType) &&
                            compare.Domain.Equals(m_ServiceDomain);
            }

            return result;
        }

        public override int GetHashCode()
        {
            // Hashes the same upper-cased fields Equals compares, so equal pairs hash alike.
            return m_serviceType.GetHashCode() ^ m_ServiceDomain.GetHashCode();
        }

        public override string ToString()
        {
            return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", m_serviceType, m_ServiceDomain);
        }
    }
}
