using System;
using System.Net.NetworkInformation;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Represents information about an interface, such as the index
	/// and the name
	/// </summary>
	internal sealed class InterfaceData
	{
		// Index of the interface
		private int m_interfaceIndex;
		// Name of the interface
		private string m_interfaceName;
		private string m_dnsSuffix;

		/// <summary>
		/// Constructor for an interface
		/// </summary>
		/// <param name="index">Index of this interface</param>
		/// <param name="name">Name for this interface</param>
		public InterfaceData( int index, string name, string dnsSuffix )
		{
			m_interfaceIndex = index;
			m_interfaceName = name;
			m_dnsSuffix = dnsSuffix;
		}

		/// <summary>
		/// Interface index
		/// </summary>
		public int InterfaceIndex
		{
			get { return m_interfaceIndex; }
		}

		/// <summary>
		/// Interface name
		/// </summary>
		public string InterfaceName
		{
			get { return m_interfaceName; }
		}

		/// <summary>
		/// DNS suffix for Interface 
		/// </summary>
		public string DNSSuffix
		{
			get { return m_dnsSuffix; }
		}

	};

	/// <summary>
	/// Class that helps selecting the network interface
	/// </summary>
	public static class NICSelector
	{
		/// <summary>
		/// Value reported through selectedIndex when neither requested family has a usable adapter.
		/// </summary>
		private const int ALL_INTERFACES = 0;

		/// <summary>
		/// Shows network interfaces which can be used to connect to a device
		/// in using a dialog from where a particular interface can be selected
		/// </summary>
		/// <param name="title">Title of the dialog</param>
		/// <param name="userHint">Hint to display in the dialog</param>
		/// <param name="listIPv4">Whether to list IPv4 interfaces</param>
		/// <param name="listIPv6">Whether to list IPv6 interfaces</param>
		/// <param name="selectedIndex">
		/// Index of the NIC for which the connection will be created. If this
		/// index is ALL_INTERFACES, then a new connection is created for all
		/// the network interfaces
		/// </param>
		/// <param name="dnsSuffix">DNS Suffix of the selected NIC</param>
		/// <param name="isIPv6NIC">Whether selected NIC is IPv6</param>
		/// <param name="unicastAddresses">Unicast IP addresses of the selected NIC</param>
		public static void SelectNIC(
			string title,
			string userHint,
			bool listIPv4,
			bool listIPv6,
			ref int selectedIndex,
			ref string selectedIndexName,
			ref string dnsSuffix,
			ref bool isIPv6NIC,
			ref UnicastIPAddressInformationCollection unicastAddresses )
			{
			// A null owner makes the dialog unowned and shown on the calling thread.
			SelectNIC( null, title, userHint, listIPv4, listIPv6, ref selectedIndex, ref selectedIndexName, ref dnsSuffix, ref isIPv6NIC, ref unicastAddresses );
			}

		/// <summary>
		/// Shows network interfaces which can be used to connect to a device
		/// in using a dialog from where a particular interface can be selected
		/// </summary>
		/// <param name="owner">Owner of the dialog</param>
		/// <param name="title">Title of the dialog</param>
		/// <param name="userHint">Hint to display in the dialog</param>
		/// <param name="listIPv4">Whether to list IPv4 interfaces</param>
		/// <param name="listIPv6">Whether to list IPv6 interfaces</param>
		/// <param name="selectedIndex">
		/// Index of the NIC for which the connection will be created. If this
		/// index is ALL_INTERFACES, then a new connection is created for all
		/// the network interfaces
		/// </param>
		/// <param name="dnsSuffix">DNS Suffix of the selected NIC</param>
		/// <param name="isIPv6NIC">Whether selected NIC is IPv6</param>
		/// <param name="unicastAddresses">Unicast IP addresses of the selected NIC</param>
		public static void SelectNIC(
			Form owner,
			string title,
			string userHint,
			bool listIPv4,
			bool listIPv6,
			ref int selectedIndex,
			ref string selectedIndexName,
			ref string dnsSuffix,
			ref bool isIPv6NIC,
			ref UnicastIPAddressInformationCollection unicastAddresses )
		{
			// Left null when the family is not requested. Every later use is guarded by listIPv4
			// or listIPv6, so those guards must stay.
			Dictionary<int, InterfaceData> ipv4Adapters = listIPv4 ? new Dictionary<int, InterfaceData>() : null;
			Dictionary<int, InterfaceData> ipv6Adapters = listIPv6 ? new Dictionary<int, InterfaceData>() : null;
			// Always created and keyed by the same interface index as the adapter maps, so a
			// chosen index leads back to its NetworkInterface.
			Dictionary<int, NetworkInterface> ipv4NICs = new Dictionary<int, NetworkInterface>();
			Dictionary<int, NetworkInterface> ipv6NICs = new Dictionary<int, NetworkInterface>();

			foreach ( NetworkInterface nic in NetworkInterface.GetAllNetworkInterfaces() )
			{
				// Interfaces that are not up, and loopback interfaces, are never offered.
				if ( OperationalStatus.Up != nic.OperationalStatus ||
					 NetworkInterfaceType.Loopback == nic.NetworkInterfaceType )
					continue;

				if ( listIPv4 && nic.Supports( NetworkInterfaceComponent.IPv4 ) )
				{
					// Have to use GetIPProperties().GetIPv4Properties()
					// because nic.GetIPv4Properties() is NOT supported on Mono
					IPInterfaceProperties ipIProp = nic.GetIPProperties();
					IPv4InterfaceProperties  ipv4IProp = null;
					if ( ipIProp != null )
						ipv4IProp = ipIProp.GetIPv4Properties();

					if ( ipv4IProp != null )
					{                        
						UnicastIPAddressInformationCollection unicastAddr = nic.GetIPProperties().UnicastAddresses;
						if ( unicastAddr != null )
						{
							// We are listing Ethernet adapters here; sometimes
							// there may be one on an OMNEO device if it catches
							// an Ethernet link from a test PC; we need to ignore
							// such adapters
							bool addValidInterface = false;
							// An adapter that supports the protocol but has no address of that
							// family is left out; one matching address is enough.
							foreach ( UnicastIPAddressInformation unicastInfo in unicastAddr )
							{
								// We are only interested in unicast IPv4 addresses
								if ( unicastInfo.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork )
								{
									addValidInterface = true;
									break;
								}
							}

							if ( addValidInterface )
							{
								// The key is the interface index, which is also the combo box
								// value, so a dialog selection indexes both maps directly.
								ipv4Adapters.Add( ipv4IProp.Index, new InterfaceData( ipv4IProp.Index, nic.Description, ipIProp.DnsSuffix ) );
								ipv4NICs.Add( ipv4IProp.Index, nic );
							}
						}
					}
				}

				if ( listIPv6 && nic.Supports( NetworkInterfaceComponent.IPv6 ) )
				{
					// Have to use GetIPProperties().GetIPv6Properties()
					// because the NIC's own IP properties are NOT supported on Mono
					IPInterfaceProperties ipIProp = nic.GetIPProperties();
					IPv6InterfaceProperties ipv6IProp = null;
					if ( ipIProp != null )
						ipv6IProp = ipIProp.GetIPv6Properties();

					if ( ipv6IProp != null )
					{                        
						UnicastIPAddressInformationCollection unicastAddr = nic.GetIPProperties().UnicastAddresses;
						if ( unicastAddr != null )
						{
							// We are listing Ethernet adapters here; sometimes
							// there may be one on an OMNEO device if it catches
							// an Ethernet link from a test PC; we need to ignore
							// such adapters
							bool addValidInterface = false;
							// Same rule as the IPv4 pass; an interface with both address families
							// lands in both maps under its per-family index.
							foreach ( UnicastIPAddressInformation unicastInfo in unicastAddr )
							{
								// We are only interested in unicast IPv6 addresses
								if ( unicastInfo.Address.AddressFamily == System.Net.Sockets.AddressFamily.InterNetworkV6 )
								{
									addValidInterface = true;
									break;
								}
							}

							if ( addValidInterface )
							{
								ipv6Adapters.Add( ipv6IProp.Index, new InterfaceData( ipv6IProp.Index, nic.Description, ipIProp.DnsSuffix ) );
								ipv6NICs.Add( ipv6IProp.Index, nic );
							}
						}
					}
				}
			}
            
			// Do not pop up the dialog if there are no available network interfaces
			if ( ( listIPv4 && ipv4Adapters.Count > 1 ) || 
				 ( listIPv6 && ipv6Adapters.Count > 1 ) )
			{
				// The dialog appears only when some requested family has two or more adapters.
				// With exactly one, that adapter is taken without asking.
				NICSelectionDialog dialog = new NICSelectionDialog( title, userHint, ipv4Adapters, ipv6Adapters );
				// Initialize the dialog with current settings
				dialog.UseIPv6 = isIPv6NIC ? ( listIPv6 && 0 < ipv6Adapters.Count ) : !( listIPv4 && 0 < ipv4Adapters.Count );
				dialog.SelectedIndex = selectedIndex;
				DialogResult dialogResult = DialogResult.None;
				// Makes this method wait until the dialog closes, on whichever thread it was
				// shown.
				AutoResetEvent semaphore = new AutoResetEvent( false );

				// We are showing the dialog in the parent's thread and blocking the current
				// thread so that the caller doesn't take any action until the dialog is
				// dismissed.
				// Note that the parent's thread may not be the one thats invoking this method,
				// so we need to use BeginInvoke and a separate thread in place of a regular
				// ShowDialog() call
				if ( null != owner && owner.InvokeRequired )
				{
					// Queued to the owner's UI thread. Returns immediately, so the wait below is
					// what holds the caller.
					owner.BeginInvoke( (MethodInvoker)delegate
						{
							dialogResult = dialog.ShowDialog( owner );
							semaphore.Set();
						} );
				}
				else
				{
					dialogResult = dialog.ShowDialog( owner );
					semaphore.Set();
				}
				// On the direct path the event is already set, so this returns at once.
				semaphore.WaitOne();

				// If user accepts the change, pick up their selection
				if ( DialogResult.OK == dialogResult )
				{
					// This is the interface index from the combo box value, not the row position.
					selectedIndex = dialog.SelectedIndex;
					if ( listIPv4 && !dialog.UseIPv6 )
					{
						dnsSuffix = ipv4Adapters[selectedIndex].DNSSuffix;
						selectedIndexName = ipv4Adapters[selectedIndex].InterfaceName;
					}
					else if ( listIPv6 )
					{
						dnsSuffix = ipv6Adapters[selectedIndex].DNSSuffix;
						selectedIndexName = ipv6Adapters[selectedIndex].InterfaceName;
					}
					isIPv6NIC = dialog.UseIPv6;
					// Addresses come from the family chosen in the dialog, as the name and suffix do.
					unicastAddresses = ( isIPv6NIC ? ipv6NICs : ipv4NICs )[selectedIndex].GetIPProperties().UnicastAddresses;
				}
				dialog.Dispose();
				semaphore.Dispose();
			}
			else if ( listIPv4 && ipv4Adapters.Count > 0 )
			{
				// else find the index of the one network interface which we have
				foreach ( int index in ipv4Adapters.Keys )
					selectedIndex = index;
				// Reaching here means each requested family has at most one adapter, so the loop
				// leaves selectedIndex on the single key.
				dnsSuffix = ipv4Adapters[selectedIndex].DNSSuffix;
				selectedIndexName = ipv4Adapters[selectedIndex].InterfaceName;
				isIPv6NIC = false;
				unicastAddresses = ipv4NICs[selectedIndex].GetIPProperties().UnicastAddresses;
			}
			else if ( listIPv6 && ipv6Adapters.Count > 0 )
			{
				// Find the first IPv6 NIC
				foreach ( int index in ipv6Adapters.Keys )
					selectedIndex = index;
				// Used only when IPv4 was not requested or had no adapter.
				dnsSuffix = ipv6Adapters[selectedIndex].DNSSuffix;
				selectedIndexName = ipv6Adapters[selectedIndex].InterfaceName;
				isIPv6NIC = true;
				unicastAddresses = ipv6NICs[selectedIndex].GetIPProperties().UnicastAddresses;
			}
			else
			{
				// The other ref outputs keep the values the caller passed in.
				selectedIndexName = "No available network interfaces";
				selectedIndex = ALL_INTERFACES;
			}

			// Clear any remaining references to a NetworkInterface object
			// as finalisers for some objects don't get called until AFTER
			// our plugins are unloaded in Omneo .NET API; only GC knows why...
			ipv4NICs.Clear();
			ipv6NICs.Clear();
		}
	}
}
