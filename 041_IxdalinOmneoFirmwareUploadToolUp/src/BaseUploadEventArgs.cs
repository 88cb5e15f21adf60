using System;
using Ixdalin.CAP.OCP.Data;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   /// <summary>
   /// The BaseUploadEventArgs class is designed to be a parent class which extends the diagnostic and upload statuses with a
   /// HostOrIPAddress field, to make it easier to track 
   /// </summary>
   public abstract class BaseUploadEventArgs : EventArgs
   {
      /// <summary>
      /// The m_hostOrIPAddress field can be set to that, when a upload instance does not yet have the host name or IP of a device,
      /// the IP address of the device is the only known information.
      /// Therefore, we fall back to the IP address, an interface Guid or an arbitrary name in form of the UNKNOWN_HOST_NAME
      /// constant as hostname.
      /// </summary>
      public const string UNKNOWN_HOST_NAME = "<unknown>";

      private OcpComponent m_component;
      private string m_hostOrIPAddress;
      private int m_port;

      /// <summary>
      /// An enum which specifies the component which is being communicated
      /// with (for transparent, also the component which it is connected to
      /// should be specified).
      /// </summary>
      public OcpComponent Component
      {
         get { return m_component; }
      }

      public string HostOrIpAddress
      {
         get { return m_hostOrIPAddress; }
      }

      public int Port
      {
         get { return m_port; }
      }

      /// <summary>
      /// A null or empty host is stored as UNKNOWN_HOST_NAME, so HostOrIpAddress is never null or
      /// empty; the port is kept as given, even when zero.
      /// </summary>
      protected BaseUploadEventArgs( OcpComponent component, string hostOrIPAddress, int port )
      {
         m_component = component;

         // An empty string is treated like null here, so handlers can show the value without
         // checking it first.
         if( string.IsNullOrEmpty( hostOrIPAddress ) )
         {
            m_hostOrIPAddress = UNKNOWN_HOST_NAME;
         }
         else
         {
            m_hostOrIPAddress = hostOrIPAddress;
         }

         m_port = port;
      }
   }
}
