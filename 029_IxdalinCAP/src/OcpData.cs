/*
 * Managed value types and native-backed wrappers for OCP data. OcpONo and SessionID are small
 * structs around an unsigned integer, with zero as INVALID. They are built explicitly from the raw
 * number and give it back through an internal op_Implicit method for interop calls. The class
 * wrappers each hold a pointer to a native object and free it through DestroyNativeObject from
 * their finalizer. Most also expose that pointer through op_Implicit, and OcpVersion reads its
 * fields straight from native memory.
 */
using System;

using System.Globalization;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace Ixdalin.CAP
{
  namespace OCP.Data
  {
    #region OCP basic data types

		#region OCP ONo
		/// <summary>
		/// Wraps a UInt32 object number; values come in only through the explicit cast and go out
		/// through op_Implicit.
		/// </summary>
		public struct OcpONo
		{
			/// <summary>
			/// Invalid ONo
			/// </summary>
			public static OcpONo INVALID
			{
				// Zero marks an invalid ONo, and default(OcpONo) holds the same value.
				get { return new OcpONo(0); }
			}

			/// <summary>
			/// The largest possible ONo.
			/// </summary>
			internal static OcpONo MaxValue
			{
				// All bits set, 4294967295, the top of the UInt32 range.
				get { return new OcpONo(UInt32.MaxValue); }
			}

			/// <summary>
			/// Explicit cast from uint.
			/// </summary>
			public static explicit operator OcpONo(UInt32 value)
			{
				return new OcpONo(value);
			}

			/// <summary>
			/// Prefix Decrement operator
			/// Decrement ONo's value by one and return it.
			/// </summary>
			internal static OcpONo op_Decrement(OcpONo oNo)
			{
				// oNo is a by-value copy, so the caller's ONo is unchanged and the decremented
				// value comes back in a new instance. In an unchecked context, decrementing 0
				// wraps to 4294967295, the same value as MaxValue.
				OcpONo temp;
				temp.m_value = --oNo.m_value;
				return temp;
			}

			/// <summary>
			/// Implicit cast OcpONo to uint
			/// </summary>
			internal UInt32 op_Implicit()
			{
				// A plain instance method, not a conversion operator, so callers must call it by
				// name, as the proxies do with op_Implicit().
				return m_value;
			}

			public override string ToString()
			{
				return m_value.ToString();
			}

			public string ToString(IFormatProvider formatProvider)
			{
				return m_value.ToString(formatProvider);
			}

			public string ToString(string format, IFormatProvider formatProvider)
			{
				// Formatting goes to UInt32, so ToString("X8", CultureInfo.InvariantCulture) on
				// ONo 255 gives 000000FF.
				return m_value.ToString(format, formatProvider);
			}

			private OcpONo(UInt32 value)
			{
				m_value = value;
			}

			private UInt32 m_value;
		}
		#endregion

		#region SessionID
		public struct SessionID
		{
			public static SessionID INVALID
			{
				// default(SessionID) also holds 0, so it equals INVALID under ==.
				get { return new SessionID(0); }
			}

			/// <summary>
			/// Implicit cast SessionID to ushort
			/// </summary>
			internal UInt16 op_Implicit()
			{
				return m_value;
			}

			/// <summary>
			/// Explicit cast from ushort.
			/// </summary>
			public static explicit operator SessionID(UInt16 value)
			{
				return new SessionID(value);
			}

			public override string ToString()
			{
				return m_value.ToString();
			}

			public string ToString(IFormatProvider formatProvider)
			{
				return m_value.ToString(formatProvider);
			}

			public string ToString(string format, IFormatProvider formatProvider)
			{
				return m_value.ToString(format, formatProvider);
			}

			public static bool operator ==(SessionID lhs, SessionID rhs)
			{
				// Compares only the raw 16-bit value, so two SessionIDs built from the same number
				// are equal.
				return lhs.m_value == rhs.m_value;
			}

			public static bool operator !=(SessionID lhs, SessionID rhs)
			{
				return lhs.m_value != rhs.m_value;
			}

			private SessionID(UInt16 value)
			{
				m_value = value;
			}

			private UInt16 m_value;
		}
		#endregion

    #region OcpMethodID
    public partial class OcpMethodID
    {
      /// <summary>
      /// Implicit cast OcpType to unmanaged pointer
      /// </summary>
      internal unsafe global::OcpMethodID* op_Implicit()
      {
        // Returns the stored native pointer itself, so the pointer's lifetime stays tied to this
        // wrapper.
        return m_native;
      }

      #region Dispose
      ~OcpMethodID()
      {
        Dispose(false);
      }

	    [HandleProcessCorruptedStateExceptions]
      protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
      {
        // Only the finalizer path (disposing false) destroys the native object here, and a call
        // with disposing true leaves it alone.
        if (!disposing)
        {
          DestroyNativeObject();
        }
      }
      #endregion

      private unsafe global::OcpMethodID* m_native;
    }
    #endregion

    #region OcpClassID
    public partial class OcpClassID
    {
      /// <summary>
      /// Implicit cast OcpType to unmanaged pointer
      /// </summary>
      internal unsafe global::OcpClassID* op_Implicit()
      {
        return m_native;
      }

      #region Dispose
      ~OcpClassID()
      {
        Dispose(false);
      }

	    [HandleProcessCorruptedStateExceptions]
      protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
      {
        if (!disposing)
        {
          DestroyNativeObject();
        }
      }
      #endregion

      private unsafe global::OcpClassID* m_native;
    }
    #endregion 

    #region OcpEvent
    public partial class OcpEvent
    {
      /// <summary>
      /// Implicit cast OcpType to unmanaged pointer
      /// </summary>
      internal unsafe global::OcpEvent* op_Implicit()
      {
        return m_native;
      }

      #region Dispose
      ~OcpEvent()
      {
        Dispose(false);
      }

	    [HandleProcessCorruptedStateExceptions]
	    protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
      {
        if (!disposing)
        {
          DestroyNativeObject();
        }
      }
      #endregion

      private unsafe global::OcpEvent* m_native;
    }
    #endregion

    #region OcpEventID
    public partial class OcpEventID
    {
      /// <summary>
      /// Implicit cast OcpType to unmanaged pointer
      /// </summary>
      internal unsafe global::OcpEventID* op_Implicit()
      {
        return m_native;
      }

      #region Dispose
      ~OcpEventID()
      {
        Dispose(false);
      }

	    [HandleProcessCorruptedStateExceptions]
      protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
      {
        if (!disposing)
        {
          DestroyNativeObject();
        }
      }
      #endregion

      private unsafe global::OcpEventID* m_native;
    }
    #endregion

    #region OcpNetworkConfigurationEx
    public partial class OcpNetworkConfigurationEx
    {
      #region Dispose
      ~OcpNetworkConfigurationEx()
      {
        Dispose(false);
      }

	    [HandleProcessCorruptedStateExceptions]
      protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
      {
        if (!disposing)
        {
          DestroyNativeObject();
        }
      }
      #endregion

      /// <summary>
      /// Unlike the other native wrappers here, this one has no op_Implicit; the pointer is
      /// released only through the finalizer path.
      /// </summary>
      private unsafe global::OcpNetworkConfigurationEx* m_native;
    }
    #endregion

    #region OcpSubscription
    public partial class OcpSubscription
    {
      /// <summary>
      /// Implicit cast OcpType to unmanaged pointer
      /// </summary>
      internal unsafe global::OcpSubscription* op_Implicit()
      {
        return m_native;
      }

      #region Dispose
      ~OcpSubscription()
      {
        Dispose(false);
      }

	    [HandleProcessCorruptedStateExceptions]
      protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
      {
        if (!disposing)
        {
          DestroyNativeObject();
        }
      }
      #endregion

      private unsafe global::OcpSubscription* m_native;
    }
    #endregion

	  #region OcpVersion
		public partial class OcpVersion
		{
			public unsafe OcpComponent Component
			{
				get
				{
					// GC.KeepAlive after the read keeps this wrapper reachable until the native
					// field is copied, so the finalizer cannot free m_native in the middle of the
					// access.
					OcpComponent value = (OcpComponent)m_native->component;
					GC.KeepAlive(this);
					return value;
				}
			}

			public unsafe UInt32 Major
			{
				get
				{
					UInt32 value = (UInt32)m_native->major;
					GC.KeepAlive(this);
					return value;
				}
			}

			public unsafe UInt32 Minor
			{
				get
				{
					UInt32 value = (UInt32)m_native->minor;
					GC.KeepAlive(this);
					return value;
				}
			}

			public unsafe UInt32 Build
			{
				get
				{
					UInt32 value = (UInt32)m_native->build;
					GC.KeepAlive(this);
					return value;
				}
			}

			public unsafe string Version
			{
				get
				{
					var invariantCulture = CultureInfo.InvariantCulture;
					// Uses the invariant culture, pads minor to two digits and build to four:
					// major 2, minor 3, build 45 gives "2.03.0045". Wider values are not
					// truncated, so a minor of 123 prints as 123.
					string value = String.Format(invariantCulture, "{0}.{1:D2}.{2:D4}",
						(UInt32)m_native->major,
						(UInt32)m_native->minor,
						(UInt32)m_native->build);
					GC.KeepAlive(this);
					return value;
				}
			}

			#region Dispose
			~OcpVersion()
			{
				Dispose(false);
			}

			[HandleProcessCorruptedStateExceptions]
			protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
			{
				if (!disposing)
				{
					DestroyNativeObject();
				}
			}
			#endregion

			/// <summary>
			/// Native version record that every property reads; it is freed only on the finalizer
			/// path.
			/// </summary>
			private unsafe global::OcpVersion* m_native;
		}
    #endregion
    #endregion
	}
}
