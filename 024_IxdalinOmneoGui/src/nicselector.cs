using System.Windows.Forms;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;
using System.Collections.Generic;

namespace Ixdalin.Omneo.Gui
{
	/// <summary>
	/// Network interface data as listed in the selection dialog
	/// </summary>
	internal sealed class InterfaceData
	{
		/// <summary>
		/// Immutable record. The combo box binds to InterfaceName and InterfaceIndex by name, so
		/// renaming those properties breaks the dialog.
		/// </summary>
		private int m_interfaceIndex;
		private string m_interfaceName;
		private string m_dnsSuffix;

		public InterfaceData( int index, string name, string dnsSuffix )
		{
			m_interfaceIndex = index;
			m_interfaceName = name;
			m_dnsSuffix = dnsSuffix;
		}

		public int InterfaceIndex
		{
			get
			{
				return m_interfaceIndex;
			}
		}

		public string InterfaceName
		{
			get
			{
				return m_interfaceName;
			}
		}

		public string DNSSuffix
		{
			get
			{
				return m_dnsSuffix;
			}
		}
	}

	/// <summary>
	/// Helper class to allow the user to select a network interface
	/// </summary>
	/// <remarks>
	/// If only one network interface statisfies the required selection, no dialog will be displayed
	/// </remarks>
	public static class NICSelector
	{
		/// <summary>
		/// Index handed out when no interface qualifies.
		/// </summary>
		private const int ALL_INTERFACES = 0;

		//////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Display NIC selection box
		/// </summary>
		///	<param name="title">Dialog window title</param>
		///	<param name="userHint">User-defined hint (may be null)</param>
		///	<param name="listIPv4">True if IPv4 is to be selected from</param>
		///	<param name="listIPv6">True if IPv6 is to be selected from</param>
		/// <param name="selectedIndex">On input, the preselected interface index. On output, the new selection</param>
		/// <param name="selectedIndexName">On output, the name of the adapter</param>
		/// <param name="dnsSuffix">On output, the DNS suffix</param>
		/// <param name="isIPv6NIC">On output, true if the selection is IPv6</param>
		/// <param name="unicastAddresses">On output, the list of IP addresses on that interface</param>
		/// <remarks>
		/// Only one NIC is auto selected, see <seealso cref="Ixdalin.Omneo.Gui.NICSelectionDialog"/>
		/// </remarks>
		public static void SelectNIC( string title, string userHint, bool listIPv4, bool listIPv6, ref int selectedIndex, ref string selectedIndexName, ref string dnsSuffix, ref bool isIPv6NIC, ref UnicastIPAddressInformationCollection unicastAddresses )
		{
			SelectNIC( null, title, userHint, listIPv4, listIPv6, ref selectedIndex, ref selectedIndexName, ref dnsSuffix, ref isIPv6NIC, ref unicastAddresses );
		}

		//////////////////////////////////////////////////////////////////////////////////////////
		/// <summary>
		/// Display NIC selection box
		/// </summary>
		/// <param name="owner">Owner control if any</param>
		///	<param name="title">Dialog window title</param>
		///	<param name="userHint">User-defined hint (may be null)</param>
		///	<param name="listIPv4">True if IPv4 is to be selected from</param>
		///	<param name="listIPv6">True if IPv6 is to be selected from</param>
		/// <param name="selectedIndex">On input, the preselected interface index. On output, the new selection</param>
		/// <param name="selectedIndexName">On output, the name of the adapter</param>
		/// <param name="dnsSuffix">On output, the DNS suffix</param>
		/// <param name="isIPv6NIC">On output, true if the selection is IPv6</param>
		/// <param name="unicastAddresses">On output, the list of IP addresses on that interface</param>
		/// <remarks>
		/// Only one NIC is auto selected, see <seealso cref="Ixdalin.Omneo.Gui.NICSelectionDialog"/>
		/// </remarks>
		public static void SelectNIC( Form owner, string title, string userHint, bool listIPv4, bool listIPv6, ref int selectedIndex, ref string selectedIndexName, ref string dnsSuffix, ref bool isIPv6NIC, ref UnicastIPAddressInformationCollection unicastAddresses )
		{
			// The dictionary of a family not requested stays null. The checks below test listIPv4
			// or listIPv6 before touching it.
			var ipv4Interfaces = listIPv4 ? new Dictionary<int, InterfaceData>() : null;
			var ipv6Interfaces = listIPv6 ? new Dictionary<int, InterfaceData>() : null;
			var ipv4NetworkInterfaces = new Dictionary<int, NetworkInterface>();
			var ipv6NetworkInterfaces = new Dictionary<int, NetworkInterface>();

			// Get list of reasonable IPv4 / IPv6 network interfaces.
			foreach ( NetworkInterface ni in NetworkInterface.GetAllNetworkInterfaces() )
			{
				// Only interested in 'Up' interfaces, capable of sending and receiving data
				// NOTE: we will not filter our own network adapter here on the presumption that it
				//       may be in control of the communication
				if ( OperationalStatus.Up == ni.OperationalStatus && NetworkInterfaceType.Loopback != ni.NetworkInterfaceType )
				{
					// IPv4 - expect some kind of valid address assignment
					if ( listIPv4 && ni.Supports( NetworkInterfaceComponent.IPv4 ) )
					{
						// Get the inner interface property container, to validate/retrieve the IPv4 info
						IPInterfaceProperties ipProps = ni.GetIPProperties();
						IPv4InterfaceProperties v4Props = null;
						if ( null != ipProps )
						{
							v4Props = ipProps.GetIPv4Properties();
						}
						if ( null != v4Props )
						{
							// Final check - valid IP address?
							UnicastIPAddressInformationCollection ips = ni.GetIPProperties().UnicastAddresses;
							if ( null != ips )
							{
								bool hasIPv4 = false;
								foreach ( UnicastIPAddressInformation ip in ips )
								{
									if ( AddressFamily.InterNetwork == ip.Address.AddressFamily )
									{
										hasIPv4 = true;
										break;
									}
								}

								if ( hasIPv4 )
								{
									// Keyed by interface index, so a second interface with the
									// same index would make Add throw. An interface with both
									// families appears in both dictionaries.
									ipv4Interfaces.Add( v4Props.Index, new InterfaceData( v4Props.Index, ni.Description, ipProps.DnsSuffix ) );
									ipv4NetworkInterfaces.Add( v4Props.Index, ni );
								}
							}
						}
					}

					// IPv6 - expect some kind of valid address assignment
					if ( listIPv6 && ni.Supports( NetworkInterfaceComponent.IPv6 ) )
					{
						// Get the inner interface property container, to validate/retrieve the IPv6 info
						IPInterfaceProperties ipProps = ni.GetIPProperties();
						IPv6InterfaceProperties v6Props = null;
						if ( null != ipProps )
						{
							v6Props = ipProps.GetIPv6Properties();
						}
						if ( null != v6Props )
						{
							// Final check - valid IP address?
							UnicastIPAddressInformationCollection ips = ni.GetIPProperties().UnicastAddresses;
							if ( null != ips )
							{
								bool hasIPv6 = false;
								foreach ( UnicastIPAddressInformation ip in ips )
								{
									if ( AddressFamily.InterNetworkV6 == ip.Address.AddressFamily )
									{
										hasIPv6 = true;
										break;
									}
								}

								if ( hasIPv6 )
								{
									ipv6Interfaces.Add( v6Props.Index, new InterfaceData( v6Props.Index, ni.Description, ipProps.DnsSuffix ) );
									ipv6NetworkInterfaces.Add( v6Props.Index, ni );
								}
							}
						}
					}
				}
			}

			// Display a selection box if needed
			if ( ( listIPv4 && ( 1 < ipv4Interfaces.Count ) ) || 
			     ( listIPv6 && ( 1 < ipv6Interfaces.Count ) ) )
			{
				// Reached when a requested family has more than one entry. Both dictionaries are
				// passed, one possibly null.
				var dlg = new NICSelectionDialog( title, userHint, ipv4Interfaces, ipv6Interfaces );
				// UseIPv6 rebuilds the list and selects its first entry, so it must come before
				// SelectedIndex. An index not in that list falls back to the first entry.
				dlg.UseIPv6 = isIPv6NIC ? ( listIPv6 && 0 < ipv6Interfaces.Count ) : !( listIPv4 && 0 < ipv4Interfaces.Count );
				dlg.SelectedIndex = selectedIndex;

				// If the call is cross-thread, the dialog cannot be made modal, so we'll use a AutoResetEvent
				// to synchronize..
				DialogResult dlgResult = DialogResult.None;
				// Across threads, the calling thread blocks on WaitOne until the dialog closes on
				// the owner's thread. On the same thread ShowDialog has already blocked, so
				// WaitOne returns at once.
				var semaphore = new AutoResetEvent(false);
				if ( null != owner && owner.InvokeRequired )
				{
					owner.BeginInvoke( new MethodInvoker( () => 
					{
						dlgResult = dlg.ShowDialog( owner );
						semaphore.Set();
					} ) );
				}
				else
				{
					dlgResult = dlg.ShowDialog( owner );
					semaphore.Set();
				}
				semaphore.WaitOne();
				
				// Any other result leaves every ref output as it came in.
				if ( DialogResult.OK == dlgResult )
				{
					// This is an interface index and serves as the key into the dictionaries
					// below.
					selectedIndex = dlg.SelectedIndex;
					// IPv4 is used only when it was requested and chosen; otherwise the IPv6
					// dictionary is read.
					if ( listIPv4 && !dlg.UseIPv6 )
					{
						dnsSuffix = ipv4Interfaces[ selectedIndex ].DNSSuffix;
						selectedIndexName = ipv4Interfaces[ selectedIndex ].InterfaceName;
					}
					else if ( listIPv6 )
					{
						dnsSuffix = ipv6Interfaces[ selectedIndex ].DNSSuffix;
						selectedIndexName = ipv6Interfaces[ selectedIndex ].InterfaceName;
					}
					isIPv6NIC = dlg.UseIPv6;
					unicastAddresses = ( dlg.UseIPv6 ? ipv6NetworkInterfaces : ipv4NetworkInterfaces )[ selectedIndex ].GetIPProperties().UnicastAddresses;
				}
				dlg.Dispose();
				semaphore.Dispose();
			}
			// Single NIC - select it without displaying a dialog
			else if ( listIPv4 && ( 0 < ipv4Interfaces.Count ) )
			{
				// SelectedIndex is either 0 or the only index
				foreach ( int i in ipv4Interfaces.Keys  )
				{
					// The loop leaves the sole key in selectedIndex. When both families are
					// requested and each has exactly one entry, IPv4 is taken.
					selectedIndex = i;
				}
				dnsSuffix = ipv4Interfaces[ selectedIndex ].DNSSuffix;
				selectedIndexName = ipv4Interfaces[ selectedIndex ].InterfaceName;
				isIPv6NIC = false;
				unicastAddresses = ipv4NetworkInterfaces[ selectedIndex ].GetIPProperties().UnicastAddresses;
			}
			else if ( listIPv6 && ( 0 < ipv6Interfaces.Count ) )
			{
				// SelectedIndex is either 0 or the only index
				foreach ( int i in ipv6Interfaces.Keys  )
				{
					selectedIndex = i;
				}
				dnsSuffix = ipv6Interfaces[ selectedIndex ].DNSSuffix;
				selectedIndexName = ipv6Interfaces[ selectedIndex ].InterfaceName;
				isIPv6NIC = true;
				unicastAddresses = ipv6NetworkInterfaces[ selectedIndex ].GetIPProperties().UnicastAddresses;
			}
			// No NICs - hand out an empty selection
			else
			{
				// Only the name and index change here; the other outputs keep their input values.
				selectedIndexName = "No available network interfaces";
				selectedIndex = ALL_INTERFACES;
			}

			//////////////////////////////////////////////////////////////////////////////////////
			ipv4NetworkInterfaces.Clear();
			ipv6NetworkInterfaces.Clear();
		}
	}
}
