/*
 * Wraps a native ARNI traffic record of four 32-bit counters (RxTraffic, RxErrors, TxTraffic and
 * TxErrors) in a serializable class. The serialization constructor reads the counters by name,
 * allocates a 20-byte native block and has ConstructArniTraffic fill it. GetObjectData writes the
 * same four names back. The properties read the counters straight from that block. Equals and
 * GetHashCode build on those properties and on operator==, which compares the native records.
 */
using System;
using System.Runtime.ExceptionServices;
using System.Runtime.Serialization;
using System.Security.Permissions;
namespace Ixdalin
{
	namespace Omneo
	{
		namespace DataTypes
		{
			[Serializable]
			public sealed partial class OmneoArniTraffic : ISerializable
			{
				/// <summary>
				/// The counters sit at byte offsets 4, 8, 12 and 16 of the 20-byte block. The
				/// pointer is null if the allocation returned null.
				/// </summary>
				private unsafe global::Natives.OmneoArniTraffic* m_native;
				
				/// <summary>
				/// A missing key makes GetValue throw a SerializationException before anything is
				/// allocated.
				/// </summary>
				protected unsafe OmneoArniTraffic(SerializationInfo info, StreamingContext context)
				{
					m_native = null;
					global::Natives.OmneoArniTraffic* native = null;
					global::Natives.OmneoArniTraffic* result = null;
					Oca.Occ.DataTypes.OcaUint32 rxTraffic = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("RxTraffic", typeof(Oca.Occ.DataTypes.OcaUint32));
					Oca.Occ.DataTypes.OcaUint32 rxErrors = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("RxErrors", typeof(Oca.Occ.DataTypes.OcaUint32));
					Oca.Occ.DataTypes.OcaUint32 txTraffic = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("TxTraffic", typeof(Oca.Occ.DataTypes.OcaUint32));
					Oca.Occ.DataTypes.OcaUint32 txErrors = (Oca.Occ.DataTypes.OcaUint32)info.GetValue("TxErrors", typeof(Oca.Occ.DataTypes.OcaUint32));
					// If ConstructArniTraffic throws, the finally below deletes this allocation so it cannot leak.
					// A null allocation leaves m_native null.
					native = (global::Natives.OmneoArniTraffic*)Module1.@new(20u);
					bool constructed = false;
					try
					{
						if (native != null)
						{
							result = Module1.ConstructArniTraffic(native, (uint)rxTraffic, (uint)rxErrors, (uint)txTraffic, (uint)txErrors);
						}
						else
						{
							result = null;
						}
						constructed = true;
					}
					finally
					{
						if (!constructed)
						{
							Module1.delete((void*)native);
						}
					}
					// Assigned only after the try completes, so a throw from ConstructArniTraffic
					// leaves m_native null.
					m_native = result;
				}
				
				public unsafe Oca.Occ.DataTypes.OcaUint32 RxTraffic
				{
					get
					{
						// Reads the 32-bit word at offset 4 and reinterprets it as unsigned, so a
						// stored -1 reads back as 4294967295. m_native must be non-null here.
						Oca.Occ.DataTypes.OcaUint32 value = (Oca.Occ.DataTypes.OcaUint32)(uint)(*(int*)((byte*)m_native + 4));
						// Keeps this wrapper reachable until the read through m_native has
						// finished.
						GC.KeepAlive(this);
						return value;
					}
				}
				public unsafe Oca.Occ.DataTypes.OcaUint32 RxErrors
				{
					get
					{
						Oca.Occ.DataTypes.OcaUint32 value = (Oca.Occ.DataTypes.OcaUint32)(uint)(*(int*)((byte*)m_native + 8));
						GC.KeepAlive(this);
						return value;
					}
				}
				public unsafe Oca.Occ.DataTypes.OcaUint32 TxTraffic
				{
					get
					{
						Oca.Occ.DataTypes.OcaUint32 value = (Oca.Occ.DataTypes.OcaUint32)(uint)(*(int*)((byte*)m_native + 12));
						GC.KeepAlive(this);
						return value;
					}
				}
				public unsafe Oca.Occ.DataTypes.OcaUint32 TxErrors
				{
					get
					{
						Oca.Occ.DataTypes.OcaUint32 value = (Oca.Occ.DataTypes.OcaUint32)(uint)(*(int*)((byte*)m_native + 16));
						GC.KeepAlive(this);
						return value;
					}
				}
				public sealed override bool Equals(object obj)
				{
					// A null or differently typed obj becomes null through as, which makes Equals
					// return false. Otherwise operator== compares the native records.
					OmneoArniTraffic other = obj as OmneoArniTraffic;
					bool result = !((OmneoArniTraffic)null == other);
					if (result)
					{
						result = this == other;
					}
					return result;
				}
				public sealed override int GetHashCode()
				{
					Oca.Occ.DataTypes.OcaUint32 rxTraffic = RxTraffic;
					Oca.Occ.DataTypes.OcaUint32 rxErrors = RxErrors;
					Oca.Occ.DataTypes.OcaUint32 txTraffic = TxTraffic;
					Oca.Occ.DataTypes.OcaUint32 txErrors = TxErrors;
					// XOR ignores order, so records that only swap values hash the same, for
					// example RxTraffic 5 with TxTraffic 9 versus RxTraffic 9 with TxTraffic 5.
					int txHash = txErrors.GetHashCode() ^ txTraffic.GetHashCode();
					int errorsHash = rxErrors.GetHashCode() ^ txHash;
					return rxTraffic.GetHashCode() ^ errorsHash;
				}
				public void GetObjectData(SerializationInfo info, StreamingContext context)
				{
					// These keys must match the GetValue names in the serialization constructor.
					info.AddValue("RxTraffic", (object)RxTraffic);
					info.AddValue("RxErrors", (object)RxErrors);
					info.AddValue("TxTraffic", (object)TxTraffic);
					info.AddValue("TxErrors", (object)TxErrors);
				}
				public unsafe global::Natives.OmneoArniTraffic* op_Implicit()
				{
					return m_native;
				}
				/// <summary>
				/// Each conversion makes a new wrapper around value, so converting the same pointer
				/// twice gives two distinct objects.
				/// </summary>
				public static unsafe explicit operator OmneoArniTraffic(global::Natives.OmneoArniTraffic* value)
				{
					return new OmneoArniTraffic(value);
				}
				public static unsafe bool operator==(OmneoArniTraffic lhs, OmneoArniTraffic rhs)
				{
					// Two nulls compare equal and exactly one null compares unequal. Otherwise ArniTrafficEqual
					// compares the two native records.
					bool result = false;
					if (!object.ReferenceEquals(lhs, null))
					{
						if (!object.ReferenceEquals(rhs, null))
						{
							result = Module1.ArniTrafficEqual(lhs.m_native, rhs.m_native);
						}
					}
					else
					{
						result = object.ReferenceEquals(rhs, null);
					}
					// Both operands stay reachable until ArniTrafficEqual has finished with their native
					// pointers.
					GC.KeepAlive(lhs);
					GC.KeepAlive(rhs);
					return result;
				}
				public static bool operator!=(OmneoArniTraffic lhs, OmneoArniTraffic rhs)
				{
					return !(lhs == rhs);
				}
				[HandleProcessCorruptedStateExceptions]
				protected void Dispose(bool disposing)
				{
					// ReleaseNative runs only when disposing is false; a call with true does
					// nothing here.
					if (!disposing)
					{
						ReleaseNative();
					}
				}
			}
		}
	}
}
