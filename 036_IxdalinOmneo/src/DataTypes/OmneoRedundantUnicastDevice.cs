/*
 * Wraps a native redundant unicast device record in a serializable managed class. The record is
 * built from a virtual IP address and two device IP addresses. The serialization, copy and value
 * constructors each allocate a 152-byte native block with Module1.@new and fill it with
 * Module1.nwk, then keep the resulting pointer in m_native. Equality compares native values
 * through Module1.one, while hashing and serialization use the three address properties. The
 * implicit and explicit operators convert between the wrapper and the raw native pointer.
 */
namespace Ixdalin.Omneo.DataTypes
{

using System;
using System.Runtime.Serialization;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;
using System.Security;


[Serializable]
public sealed partial class OmneoRedundantUnicastDevice: ISerializable
{

// Construction
	  // Constructors
	protected unsafe OmneoRedundantUnicastDevice(SerializationInfo info, StreamingContext context)
	{
		
		m_native = null;

		// These keys must match the ones GetObjectData writes, and the device addresses are stored
		// as DeviceAddress1 and DeviceAddress2 rather than under their property names.
		Oca.Occ.DataTypes.OcaString virtualIpAddress =  (Oca.Occ.DataTypes.OcaString) info.GetValue("VirtualIpAddress", typeof(Oca.Occ.DataTypes.OcaString));
		Oca.Occ.DataTypes.OcaString deviceIpAddress1 =  (Oca.Occ.DataTypes.OcaString) info.GetValue("DeviceAddress1", typeof(Oca.Occ.DataTypes.OcaString));
		Oca.Occ.DataTypes.OcaString deviceIpAddress2 =  (Oca.Occ.DataTypes.OcaString) info.GetValue("DeviceAddress2", typeof(Oca.Occ.DataTypes.OcaString));

		global::OmneoRedundantUnicastDevice* pNative = (global::OmneoRedundantUnicastDevice*)Module1.@new(152ul);
		// The flag becomes true only after nwk returns. The finally block therefore frees the
		// 152-byte block only when construction throws; otherwise m_native owns it.
		bool _bDidThrow = false;
		try
		{
			m_native = pNative != null ? Module1.nwk(pNative, (OcaString*)virtualIpAddress, (OcaString*)deviceIpAddress1, (OcaString*)deviceIpAddress2) : null;
			_bDidThrow = true;
		}
		finally
		{
			if (!_bDidThrow) Module1.delete(pNative, 152ul);
		}
	}

	public unsafe OmneoRedundantUnicastDevice(OmneoRedundantUnicastDevice source)
	{
		
		m_native = null;
		if (null == (object)source)
		{
			throw new ArgumentNullException("source");
		}

		global::OmneoRedundantUnicastDevice* pNative = (global::OmneoRedundantUnicastDevice*)Module1.@new(152ul);
		bool _bDidThrow = false;
		try
		{
			m_native = pNative != null ? Module1.nwk(pNative, source.m_native) : null;
			_bDidThrow = true;
		}
		finally
		{
			if (!_bDidThrow) Module1.delete(pNative, 152ul);
		}
		// Keeps source reachable until nwk has finished reading its native pointer.
		GC.KeepAlive(source);
	}

	public unsafe OmneoRedundantUnicastDevice(
		Oca.Occ.DataTypes.OcaString virtualIpAddress,
		Oca.Occ.DataTypes.OcaString deviceIpAddress1,
		Oca.Occ.DataTypes.OcaString deviceIpAddress2
	)
	{
		
		m_native = null;
		// Arguments are checked in order, so when several are null the exception names the first
		// one.
		if (null == (object)virtualIpAddress)
		{
			throw new ArgumentNullException("virtualIpAddress");
		}
		if (null == (object)deviceIpAddress1)
		{
			throw new ArgumentNullException("deviceIpAddress1");
		}
		if (null == (object)deviceIpAddress2)
		{
			throw new ArgumentNullException("deviceIpAddress2");
		}

		global::OmneoRedundantUnicastDevice* pNative = (global::OmneoRedundantUnicastDevice*)Module1.@new(152ul);
		bool _bDidThrow = false;
		try
		{
			m_native = pNative != null ? Module1.nwk(pNative, (OcaString*)virtualIpAddress, (OcaString*)deviceIpAddress1, (OcaString*)deviceIpAddress2) : null;
			_bDidThrow = true;
		}
		finally
		{
			if (!_bDidThrow) Module1.delete(pNative, 152ul);
		}
		// Keeps the three strings reachable until the native call that received their pointers has
		// returned.
		GC.KeepAlive(virtualIpAddress);
		GC.KeepAlive(deviceIpAddress1);
		GC.KeepAlive(deviceIpAddress2);
	}



	
	[return: MarshalAs(UnmanagedType.U1)]
	public sealed override bool Equals(object obj)
	{
		

		OmneoRedundantUnicastDevice pValue = (obj as OmneoRedundantUnicastDevice);
		// The cast yields null for any other type, so such objects compare unequal, and matching
		// wrappers are compared by the == operator.
		return ((object)null != pValue) && (this == pValue);
	}

	public sealed override int GetHashCode()
	{
		
		// XOR is order-independent, so swapping DeviceIpAddress1 and DeviceIpAddress2 gives the
		// same hash.
		return VirtualIpAddress.GetHashCode() ^ DeviceIpAddress1.GetHashCode() ^ DeviceIpAddress2.GetHashCode();
	}

	


	[SecurityCritical]
	public void GetObjectData(SerializationInfo info, StreamingContext context)
	{
		// A null info is ignored and nothing is written.
		if (null != info)
		{
			info.AddValue("VirtualIpAddress", VirtualIpAddress);
			info.AddValue("DeviceAddress1", DeviceIpAddress1);
			info.AddValue("DeviceAddress2", DeviceIpAddress2);
		}
	}

	public static unsafe implicit operator global::OmneoRedundantUnicastDevice*(OmneoRedundantUnicastDevice value)
	{
		
		// A null wrapper converts to a null pointer.
		return value == null ? null : value.m_native;
	}

	public static unsafe explicit operator OmneoRedundantUnicastDevice(global::OmneoRedundantUnicastDevice* value)
	{
		
		return new OmneoRedundantUnicastDevice(value);
	}

	[return: MarshalAs(UnmanagedType.U1)]
	public static unsafe bool operator ==(OmneoRedundantUnicastDevice lhs, OmneoRedundantUnicastDevice rhs)
	{
		
		// Two non-null wrappers are compared natively by Module1.one. Otherwise the result is true
		// only when both are null, so null never equals a live object.
		bool retVal = null != (object)lhs && null != (object)rhs ? Module1.one(lhs.Native, rhs.Native) : null == (object)lhs && null == (object)rhs;

		
		GC.KeepAlive(lhs);
		GC.KeepAlive(rhs);

		return retVal;
	}

	[return: MarshalAs(UnmanagedType.U1)]
	public static bool operator !=(OmneoRedundantUnicastDevice lhs, OmneoRedundantUnicastDevice rhs)
	{
		
		return !(lhs == rhs);
	}

	unsafe protected global::OmneoRedundantUnicastDevice* Native
	{
		get
		{
			return m_native;
		}
	}

		[HandleProcessCorruptedStateExceptions]
		protected void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (!disposing)
			{
				pde();
			}
		}

	[SecurityCritical]
	unsafe private global::OmneoRedundantUnicastDevice* m_native;
}
}
