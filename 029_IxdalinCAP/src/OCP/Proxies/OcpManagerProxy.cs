/*
 * Intermediate proxy base that adds nothing of its own: the constructor passes every argument to
 * OcpRootProxy, and Dispose only forwards the disposing flag to the base.
 */
using Ixdalin.CAP.OCP.Data;

using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP.OCP.Proxies
{
	public class OcpManagerProxy : OcpRootProxy
	{
		#region Dispose
	  [HandleProcessCorruptedStateExceptions]
	  protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				try
				{
				}
				finally
				{
					base.Dispose(true);
				}
			}
			else
			{
				try
				{
				}
				finally
				{
					base.Dispose(false);
				}
			}
		}
		#endregion

		#region Protected Helpers
	  /// <summary>
	  /// Protected, so instances exist only through derived manager proxies.
	  /// </summary>
	  protected OcpManagerProxy(SessionID sessionID, OcpONo targetONo, bool registerEvents, bool createNativeEventHandler)
		  : base(sessionID, targetONo, registerEvents, createNativeEventHandler)
		{
		}
		#endregion
	}
}
