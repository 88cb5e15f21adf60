using System;
using System.Collections.Generic;
using Ixdalin.CAP.OCP.Data;
using Ixdalin.Omneo.DataTypes;

namespace Ixdalin.Omneo.FirmwareUploadTool.Upload
{
   public class ProgressEventArgs : BaseUploadEventArgs
   {
      /// <summary>
      /// Progress is stored without range checks, so values outside 0.0 to 1.0 from the sender
      /// reach handlers unchanged.
      /// </summary>
      private double m_progress;

      /// <summary>
      /// A double which represents the proportion of the upload which is complete.  This value is between 0.0 and 1.0, 
      /// inclusive of both endpoints.
      /// </summary>
      public double Progress
      {
         get { return m_progress; }
      }

      public ProgressEventArgs( OcpComponent component, string hostOrIPAddress, int port, double progress ) :
         base( component, hostOrIPAddress, port )
      {
         m_progress = progress;
      }
   }

   /// <summary>
   /// This class extends the ProgressEventArgs class with a property to indicate the physical device being updated.
   /// </summary>
   public class GUIProgressEventArgs : ProgressEventArgs
   {
      private ulong m_physicalDeviceId;
      
      public ulong PhysicalDeviceId
      {
         get { return m_physicalDeviceId; }
      }

      public GUIProgressEventArgs(OcpComponent component, string hostOrIPAddress, int port, double progress, ulong physicalDeviceId) :
         base( component, hostOrIPAddress, port, progress)
      {
         m_physicalDeviceId = physicalDeviceId;
      }
   }

   public class GUIComponentProgressEventArgs : EventArgs
   {
      private Dictionary<ulong, Dictionary<OmneoComponent, double>> m_progress;

      /// <summary>
      /// The progress of each component which is being updated on each device.  Key: PhysicalDeviceId, 
      /// Key: OmneoComponent, Value: progress (0-1).
      /// </summary>
      public Dictionary<ulong, Dictionary<OmneoComponent, double>> Progress
      {
         get { return m_progress; }
      }

      public GUIComponentProgressEventArgs(Dictionary<ulong, Dictionary<OmneoComponent, double>> progress)
      {
         // Only the outer dictionary is copied; the per-device inner dictionaries are shared with
         // the caller.
         m_progress = new Dictionary<ulong, Dictionary<OmneoComponent, double>>( progress );
      }

      /// <summary>
      /// This is a convenience form that reports a single component on a single device as a
      /// one-entry nested map.
      /// </summary>
      public GUIComponentProgressEventArgs( ulong physicalDeviceId, OmneoComponent component, double progress )
      {
         m_progress = new Dictionary<ulong, Dictionary<OmneoComponent, double>>();
         Dictionary<OmneoComponent, double> dict = new Dictionary<OmneoComponent, double>();
         dict.Add( component, progress );
         m_progress.Add( physicalDeviceId, dict );
      }
   }

   public class GUILogicalDeviceProgressEventArgs : EventArgs
   {
      private Dictionary<ulong, double> m_progress;

      /// <summary>
      /// The progress of each device which is being updated.  Key: LogicalDeviceId, 
      /// Value: progress (0-1).
      /// </summary>
      public Dictionary<ulong, double> Progress
      {
         get { return m_progress; }
      }

      public GUILogicalDeviceProgressEventArgs( Dictionary<ulong, double> progress )
      {
         // This is a shallow copy, so the caller can keep updating its own dictionary without
         // changing this event.
         m_progress = new Dictionary<ulong, double>( progress );
      }

      public GUILogicalDeviceProgressEventArgs( ulong logicalDeviceId, double progress )
      {
         m_progress = new Dictionary<ulong, double>();
         m_progress.Add( logicalDeviceId, progress );
      }
   }
}
