/*
 * Carries one BOOTP request's state, client hardware address, seconds spent booting, client
 * address and assigned address to event handlers. All values are fixed by the internal
 * constructor, so only this assembly creates instances. The string properties format each address
 * on demand and show "<unknown>" for a null one.
 */
using System;
using System.Net;
using System.Net.NetworkInformation;

namespace Ixdalin.Omneo.Helpers.Bootp
{
	public class BootpRequestEventArgs : EventArgs
	{
	    private const string UNKNOWN_STRING = "<unknown>";

	    private BootpRequestState m_state;

        private PhysicalAddress m_physicalAddress;
		private int m_secondsBooting;
        private IPAddress m_clientAddress;
        private IPAddress m_assignedAddress;

	    public BootpRequestState State
	    {
	        get { return m_state; }
	    }

		/// <summary>
		/// The null check means handlers always get a printable string; null hardware and IP
		/// addresses share the same placeholder.
		/// </summary>
		public String PhysicalAddress
	    {
            get
            {
                if ( m_physicalAddress != null )
                {
                    return m_physicalAddress.ToString();
                }

                return UNKNOWN_STRING;
            }
	    }

		public int SecondsBooting
		{
            get { return m_secondsBooting; }
		}

        public string ClientAddress
        {
			get
			{
                if ( m_clientAddress != null )
				{
                    return m_clientAddress.ToString();
				}

				return UNKNOWN_STRING;
			}
        }

        public string AssignedAddress
        {
			get
			{
                if ( m_assignedAddress != null )
				{
                    return m_assignedAddress.ToString();
				}

				return UNKNOWN_STRING;
			}
        }

        internal BootpRequestEventArgs(
	        BootpRequestState state,
            PhysicalAddress physicalAddress,
			int secondsBooting,
            IPAddress clientAddress,
            IPAddress assignedAddress)
		{
            m_state = state;
            m_physicalAddress = physicalAddress;
			m_secondsBooting = secondsBooting;
			m_clientAddress = clientAddress;
			m_assignedAddress = assignedAddress;
		}
	}
}
