/*
 * Wraps a native DNS subdomain record built from two OcaString values, IpAddress and Subdomain, in
 * a serializable class. Both constructors allocate a 68-byte block and pass the strings' native
 * pointers to ConstructDnsSubdomain, deleting the block if that call throws. The public
 * constructor first rejects null arguments. GetObjectData writes the two strings under the keys
 * the serialization constructor reads back, and equality goes through DnsSubdomainsEqual on the
 * native records.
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
			public sealed partial class OmneoDnsSubdomain : ISerializable
			{
				/// <summary>
				/// Set only after ConstructDnsSubdomain returns; null if the allocation returned
				/// null.
				/// </summary>
				private unsafe global::Natives.OmneoDnsSubdomain* m_native;
				
				protected unsafe OmneoDnsSubdomain(SerializationInfo info, StreamingContext context)
				{
					m_native = null;
					global::Natives.OmneoDnsSubdomain* native = null;
					global::Natives.OmneoDnsSubdomain* result = null;
					// GetValue throws for a missing key before any allocation. A stored null would
					// make op_Implicit throw inside the try, after which the finally deletes the
					// block.
					Oca.Occ.DataTypes.OcaString ipAddress = (Oca.Occ.DataTypes.OcaString)info.GetValue("IpAddress", typeof(Oca.Occ.DataTypes.OcaString));
					Oca.Occ.DataTypes.OcaString subdomain = (Oca.Occ.DataTypes.OcaString)info.GetValue("Subdomain", typeof(Oca.Occ.DataTypes.OcaString));
					// The 68-byte native record is built by ConstructDnsSubdomain from both strings' native
					// pointers. If ConstructDnsSubdomain throws, the finally frees the allocation.
					native = (global::Natives.OmneoDnsSubdomain*)Module1.@new(68u);
					bool constructed = false;
					try
					{
						if (native != null)
						{
							result = Module1.ConstructDnsSubdomain(native, (global::OcaString*)ipAddress.op_Implicit(), (global::OcaString*)subdomain.op_Implicit());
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
					m_native = result;
					GC.KeepAlive(ipAddress);
					GC.KeepAlive(subdomain);
				}
				
				public unsafe OmneoDnsSubdomain(Oca.Occ.DataTypes.OcaString ipAddress, Oca.Occ.DataTypes.OcaString subdomain)
				{
					m_native = null;
					// Both checks run before allocating, so a null argument throws with nothing to
					// free.
					if (object.ReferenceEquals(ipAddress, null))
					{
						throw new System.ArgumentNullException("ipAddress");
					}
					if (object.ReferenceEquals(subdomain, null))
					{
						throw new System.ArgumentNullException("subdomain");
					}
					global::Natives.OmneoDnsSubdomain* native = (global::Natives.OmneoDnsSubdomain*)Module1.@new(68u);
					global::Natives.OmneoDnsSubdomain* result = null;
					bool constructed = false;
					try
					{
						if (native != null)
						{
							result = Module1.ConstructDnsSubdomain(native, (global::OcaString*)ipAddress.op_Implicit(), (global::OcaString*)subdomain.op_Implicit());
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
					m_native = result;
					// Keeps the argument wrappers reachable until ConstructDnsSubdomain has used their native
					// pointers.
					GC.KeepAlive(ipAddress);
					GC.KeepAlive(subdomain);
				}
				public sealed override bool Equals(object obj)
				{
					OmneoDnsSubdomain other = obj as OmneoDnsSubdomain;
					// A null or non-OmneoDnsSubdomain obj yields false; otherwise operator==
					// decides.
					bool result = !((OmneoDnsSubdomain)null == other);
					if (result)
					{
						result = this == other;
					}
					return result;
				}
				public sealed override int GetHashCode()
				{
					// This is the XOR of the two string hashes, so swapping the IP address and
					// subdomain values gives the same hash.
					return IpAddress.GetHashCode() ^ Subdomain.GetHashCode();
				}
				public void GetObjectData(SerializationInfo info, StreamingContext context)
				{
					// Key names match the serialization constructor's GetValue calls, so a round
					// trip rebuilds both strings.
					info.AddValue("IpAddress", (object)(IpAddress));
					info.AddValue("Subdomain", (object)(Subdomain));
				}
				/// <summary>
				/// Returns m_native itself, so this wrapper must stay reachable while a caller uses
				/// the pointer, as the GC.KeepAlive calls in this class do for their arguments.
				/// </summary>
				public unsafe global::Natives.OmneoDnsSubdomain* op_Implicit()
				{
					return m_native;
				}
				public static unsafe explicit operator OmneoDnsSubdomain(global::Natives.OmneoDnsSubdomain* value)
				{
					// Each call wraps value in a new object, so two conversions of one pointer are
					// not reference-equal. operator== still compares their records.
					return new OmneoDnsSubdomain(value);
				}
				public static unsafe bool operator==(OmneoDnsSubdomain lhs, OmneoDnsSubdomain rhs)
				{
					// Both null is equal and one null is unequal. Otherwise DnsSubdomainsEqual compares the
					// native records.
					bool result = false;
					if (!object.ReferenceEquals(lhs, null))
					{
						if (!object.ReferenceEquals(rhs, null))
						{
							result = Module1.DnsSubdomainsEqual(lhs.m_native, rhs.m_native);
						}
					}
					else
					{
						result = object.ReferenceEquals(rhs, null);
					}
					GC.KeepAlive(lhs);
					GC.KeepAlive(rhs);
					return result;
				}
				public static bool operator!=(OmneoDnsSubdomain lhs, OmneoDnsSubdomain rhs)
				{
					return !(lhs == rhs);
				}
				[HandleProcessCorruptedStateExceptions]
				protected void Dispose(bool disposing)
				{
					// Only the disposing == false path calls ReleaseNative.
					if (!disposing)
					{
						ReleaseNative();
					}
				}
			}
		}
	}
}
