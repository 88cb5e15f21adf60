/*
 * Gives managed owners to native OCP structs: each constructor allocates one struct of the native
 * type with AllocHGlobal and fills its fields, and each DestroyNativeObject frees it and nulls the
 * pointer, so a repeated release does nothing. Structs nested inside another are copied by value
 * from the source object's memory, so the source keeps its own allocation.
 * OcpNetworkConfigurationEx also owns a second block for its address string, and OcpVersion copies
 * a native version passed in by value.
 */
using System;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP
{
  namespace OCP.Data
  {
    public partial class OcpMethodID : IDisposable
    {
      /// <summary>
      /// Method index within the class level that defines it.
      /// </summary>
      public unsafe OcpMethodID(UInt16 level, UInt16 index)
      {
        m_native = (global::OcpMethodID*)Marshal.AllocHGlobal(sizeof(global::OcpMethodID));
        m_native->Level = level;
        m_native->Index = index;
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      private unsafe void DestroyNativeObject()
      {
        if (null != m_native) { Marshal.FreeHGlobal((IntPtr)m_native); m_native = null; }
      }
    }

    public partial class OcpClassID : IDisposable
    {
      public unsafe OcpClassID(UInt16 level, UInt16 id)
      {
        m_native = (global::OcpClassID*)Marshal.AllocHGlobal(sizeof(global::OcpClassID));
        m_native->Level = level;
        m_native->Id = id;
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      private unsafe void DestroyNativeObject()
      {
        if (null != m_native) { Marshal.FreeHGlobal((IntPtr)m_native); m_native = null; }
      }
    }

    public partial class OcpEventID : IDisposable
    {
      /// <summary>
      /// Event index within the given class.
      /// </summary>
      public unsafe OcpEventID(OcpClassID classID, UInt16 index)
      {
        m_native = (global::OcpEventID*)Marshal.AllocHGlobal(sizeof(global::OcpEventID));
        // Only the Level of the class is copied, not its Id; a null classID gives level 0 rather
        // than throwing.
        m_native->Level = null != classID ? classID.op_Implicit()->Level : (UInt16)0;
        m_native->Index = index;
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      private unsafe void DestroyNativeObject()
      {
        if (null != m_native) { Marshal.FreeHGlobal((IntPtr)m_native); m_native = null; }
      }
    }

    public partial class OcpEvent : IDisposable
    {
      public unsafe OcpEvent(OcpONo emitterONo, OcpEventID eventID)
      {
        m_native = (global::OcpEvent*)Marshal.AllocHGlobal(sizeof(global::OcpEvent));
        m_native->EmitterONo = emitterONo.op_Implicit();
        // The event ID struct is dereferenced and copied into this block, not referenced, so later
        // changes to eventID's native memory do not show here.
        m_native->EventID = *eventID.op_Implicit();
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      private unsafe void DestroyNativeObject()
      {
        if (null != m_native) { Marshal.FreeHGlobal((IntPtr)m_native); m_native = null; }
      }
    }

    public partial class OcpSubscription : IDisposable
    {
      public unsafe OcpSubscription(OcpEvent ocpEvent, OcpONo subscriberONo)
      {
        m_native = (global::OcpSubscription*)Marshal.AllocHGlobal(sizeof(global::OcpSubscription));
        m_native->Event = *ocpEvent.op_Implicit();
        m_native->SubscriberONo = subscriberONo.op_Implicit();
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      private unsafe void DestroyNativeObject()
      {
        if (null != m_native) { Marshal.FreeHGlobal((IntPtr)m_native); m_native = null; }
      }
    }

    public partial class OcpNetworkConfigurationEx : IDisposable
    {
      internal unsafe OcpNetworkConfigurationEx(string ipAddress)
      {
        m_native = (global::OcpNetworkConfigurationEx*)Marshal.AllocHGlobal(sizeof(global::OcpNetworkConfigurationEx));
        // A null address is stored as an empty string; the UTF-16 copy is a separate HGlobal block
        // owned by this object.
        m_native->IPAddress = Marshal.StringToHGlobalUni(ipAddress ?? string.Empty);
      }

      /// <summary>
      /// IPv4 address of the device as text.
      /// </summary>
      public unsafe string IPAddress
      {
        get
        {
          // After release the pointer is null and the getter returns an empty string instead of
          // reading freed memory.
          string value = null != m_native ? Marshal.PtrToStringUni(m_native->IPAddress) : string.Empty;
          // Keeps this object reachable until PtrToStringUni has finished reading the native
          // string.
          GC.KeepAlive(this);
          return value;
        }
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      private unsafe void DestroyNativeObject()
      {
        if (null != m_native)
        {
          // The string block is freed first, since its pointer is read from the struct that is
          // freed next.
          Marshal.FreeHGlobal(m_native->IPAddress);
          Marshal.FreeHGlobal((IntPtr)m_native);
          m_native = null;
        }
      }
    }

    public partial class OcpVersion : IDisposable
    {
      internal unsafe OcpVersion(global::OcpVersion native)
      {
        // The native version is passed by value and copied into a block this object owns.
        m_native = (global::OcpVersion*)Marshal.AllocHGlobal(sizeof(global::OcpVersion));
        *m_native = native;
      }

      public override string ToString()
      {
        return Version;
      }

      public void Dispose()
      {
        Dispose(true);
        GC.SuppressFinalize(this);
      }

      private unsafe void DestroyNativeObject()
      {
        if (null != m_native) { Marshal.FreeHGlobal((IntPtr)m_native); m_native = null; }
      }
    }
  }
}
