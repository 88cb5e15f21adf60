using System;

namespace Ixdalin.CAP.OCP.IBonjourServices
{
	/// <summary>
	/// DNS-SD browser a connection may ask to reconfirm a service that did not answer.
	/// </summary>
	public interface IServiceBrowser
	{
		bool ReconfirmService(string serviceName, UInt32 interfaceIndex, string domain);
	}
}
