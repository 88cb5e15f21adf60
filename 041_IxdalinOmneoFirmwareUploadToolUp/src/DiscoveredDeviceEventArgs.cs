using System;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   /// <summary>
   /// This class is used for the added and removed events of the FirmwareUploadManager. All parameters
   /// are optional and should be provided if available.
   /// </summary>
   public class DiscoveredDeviceEventArgs : EventArgs
   {
      /// <summary>
      /// Added tells handlers whether this event reports a device that appeared or one that went
      /// away; the other fields describe that device as discovery saw it.
      /// </summary>
      private bool m_bAdded;
      private string m_domainName;
      private string m_fullName;
      private string m_hostIpAddress;
      private string m_hostName;
      private uint m_interfaceIndex;
      private string m_name;
      private ushort m_port;
      private string m_registrationType;
      private System.Collections.ObjectModel.ReadOnlyCollection<string> m_txtRecord;
      
      /// <summary>
      /// Indicator if the device has been added or removed
      /// </summary>
      public bool Added
      {
         get { return m_bAdded; }
      }

      /// <summary>
      /// The domain name field
      /// </summary>
      public string DomainName
      {
         get { return m_domainName; }
      }

      /// <summary>
      /// The full name field
      /// </summary>
      public string FullName
      {
         get { return m_fullName; }
      }

      /// <summary>
      /// Reports the IP address of the discovered device
      /// </summary>
      public string HostIpAddress
      {
         get { return m_hostIpAddress; }
      }      

      /// <summary>
      /// The Host name field
      /// </summary>
      public string HostName
      {
         get { return m_hostName; }
      }

      /// <summary>
      /// The interfaceIndex field
      /// </summary>
      public uint InterfaceIndex
      {
         get { return m_interfaceIndex; }
      }

      /// <summary>
      /// The name field
      /// </summary>
      public string Name
      {
         get { return m_name; }
      }

      /// <summary>
      /// The port field
      /// </summary>
      public ushort Port
      {
         get { return m_port; }
      }

      /// <summary>
      /// The registration type field
      /// </summary>
      public string RegistrationType
      {
         get { return m_registrationType; }
      }

      /// <summary>
      /// The Text record field, this will hold the OCA Object number to enable updates on components
      /// which are not yet discovered.
      /// </summary>
      public System.Collections.ObjectModel.ReadOnlyCollection<string> TxtRecord
      {
         get { return m_txtRecord; }
      }

      /// <summary>
      /// Every argument is stored as passed, with no null checks; the txtRecord collection is kept
      /// by reference, so handlers see the caller's list rather than a snapshot of it.
      /// </summary>
      public DiscoveredDeviceEventArgs( bool bAdded, string domainName, string fullName, string hostIpAddress, string hostName, uint interfaceIndex, string name, ushort port, string registrationType, System.Collections.ObjectModel.ReadOnlyCollection<string> txtRecord)
      {
         m_bAdded = bAdded;
         m_domainName = domainName;
         m_fullName = fullName;
         m_hostIpAddress = hostIpAddress;
         m_hostName = hostName;
         m_interfaceIndex = interfaceIndex;
         m_name = name;
         m_port = port;
         m_registrationType = registrationType;
         m_txtRecord = txtRecord;
      }
   }
}
