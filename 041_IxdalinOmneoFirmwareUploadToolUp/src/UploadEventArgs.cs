using System;
using System.Collections.Generic;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   public class UploadEventArgs : BaseUploadEventArgs
   {
      private FirmwareUploadStatus m_status;

      /// <summary>
      /// An enum which indicates the status of the communication with the device.  
      /// </summary>
      public FirmwareUploadStatus Status
      {
         get { return m_status; }
      }

      public UploadEventArgs(OcpComponent component, string hostOrIPAddress, int port, FirmwareUploadStatus status ) : 
         base( component, hostOrIPAddress, port )
      {
         m_status = status;
      }
   }

   /// <summary>
   /// This class extends the UploadEventArgs class with a property to indicate the physical device being updated.
   /// </summary>
   public class GUIUploadEventArgs : UploadEventArgs
   {
      private ulong m_physicalDeviceId;
      
      /// <summary>
      /// The physical device id lets GUI handlers match the status to a row even when the host
      /// field holds UNKNOWN_HOST_NAME.
      /// </summary>
      public ulong PhysicalDeviceId
      {
         get { return m_physicalDeviceId; }
      }

      public GUIUploadEventArgs(OcpComponent component, string hostOrIPAddress, int port, FirmwareUploadStatus status, ulong physicalDeviceId) :
         base( component, hostOrIPAddress, port, status )
      {
         m_physicalDeviceId = physicalDeviceId;
      }
   }

   public class GUIComponentStatusEventArgs : EventArgs
   {
      private Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> m_status;

      /// <summary>
      /// The status of each component which is being updated on each device.  Key: PhysicalDeviceId, 
      /// Key: OmneoComponent, Value: FirmwareUploadStatus.
      /// </summary>
      public Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> Status
      {
         get { return m_status; }
      }

      /// <summary>
      /// This is a convenience form that reports a single component on a single device as a
      /// one-entry nested map.
      /// </summary>
      public GUIComponentStatusEventArgs( ulong physicalDeviceId, OmneoComponent component, FirmwareUploadStatus status )
      {
         m_status = new Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>>();
         Dictionary<OmneoComponent, FirmwareUploadStatus> dict = new Dictionary<OmneoComponent, FirmwareUploadStatus>();
         dict.Add( component, status );
         m_status.Add( physicalDeviceId, dict );
      }

      public GUIComponentStatusEventArgs( Dictionary<ulong, Dictionary<OmneoComponent, FirmwareUploadStatus>> status )
      {
         // Unlike the other status events, this stores the caller's dictionary itself, not a copy,
         // so later changes by the caller show up in the event.
         m_status = status;
      }
   }

   public class GUILogicalDeviceStatusEventArgs : EventArgs
   {
      private Dictionary<ulong, FirmwareUploadStatus> m_status;

      /// <summary>
      /// The status of each device which is being updated.  Key: LogicalDeviceId, 
      /// Value: FirmwareUploadStatus.
      /// </summary>
      public Dictionary<ulong, FirmwareUploadStatus> Status
      {
         get { return m_status; }
      }

      public GUILogicalDeviceStatusEventArgs( ulong logicalDeviceId, FirmwareUploadStatus status )
      {
         m_status = new Dictionary<ulong, FirmwareUploadStatus>();
         m_status.Add( logicalDeviceId, status );
      }

      public GUILogicalDeviceStatusEventArgs( Dictionary<ulong, FirmwareUploadStatus> status )
      {
         // This is a shallow copy, so the caller can keep updating its own map without changing
         // this event.
         m_status = new Dictionary<ulong, FirmwareUploadStatus>( status );
      }
   }

   public class GUILogicalDeviceConnectionStatusEventArgs : EventArgs
   {
      private Dictionary<ulong, FirmwareUploadConnectionStatus> m_status;

      /// <summary>
      /// The connection status of each device which is being updated.  Key: LogicalDeviceId, 
      /// Value: FirmwareUploadConnectionStatus.
      /// </summary>
      public Dictionary<ulong, FirmwareUploadConnectionStatus> Status
      {
         get { return m_status; }
      }

      public GUILogicalDeviceConnectionStatusEventArgs( ulong logicalDeviceId, FirmwareUploadConnectionStatus status )
      {
         // Keys are logical device ids, not physical ones, unlike the component events.
         m_status = new Dictionary<ulong, FirmwareUploadConnectionStatus>();
         m_status.Add( logicalDeviceId, status );
      }

      public GUILogicalDeviceConnectionStatusEventArgs( Dictionary<ulong, FirmwareUploadConnectionStatus> status )
      {
         // The caller's dictionary is copied here, so the event stays fixed even if the source
         // keeps changing.
         m_status = new Dictionary<ulong, FirmwareUploadConnectionStatus>( status );
      }
   }
}
