/*
 * Wraps a native Dante flow record in a managed, serializable OCA data type, and each instance
 * holds its own native copy. The copy constructor allocates that copy and fills it from the
 * source's native pointer. The cast operators convert between the managed wrapper and the raw
 * pointer, and Dispose deletes the native record. Equality defers to this type's == operator,
 * hashing folds in the flow's properties, and GetObjectData writes those properties under fixed
 * key names. The native pointer field is the shared state: every native-facing member reads it,
 * and Dispose sets it to null.
 */
using System.Runtime.Serialization;

namespace Ixdalin.Omneo.DataTypes.Network
{
  //////////////////////////////////////////////////////////////////////////////////////////////
  // DataType OmneoNetworkDanteFlow
  //////////////////////////////////////////////////////////////////////////////////////////////

  [global::System.Serializable()]
	public sealed unsafe partial class OmneoNetworkDanteFlow : global::Oca.Occ.DataTypes.Network.OcaNetworkDanteFlow
	{
		//////////////////////////////////////////////////////////////////////////////////////////////
		// non-member functions
		//////////////////////////////////////////////////////////////////////////////////////////////

		public OmneoNetworkDanteFlow( OmneoNetworkDanteFlow source ) : base( source )
		{
			// The field is set before the null check so it holds a defined value even if the
			// constructor throws; base( source ) has already run by this point, so this check only
			// guards this class's own copy.
			m_native	= null;

			if( null == (object) source )
				throw new System.ArgumentNullException( "source" );

			// Allocates an empty native record first; the source's contents are copied into it in
			// a second step, so the two steps can fail separately.
			global::OmneoNetworkDanteFlow* nativeCopy	= global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteFlow.OmneoNetworkDanteFlow_New();
			try
			{
				if( null != nativeCopy )
				{
					// Stores whatever the assign helper returns, not nativeCopy itself, so the
					// field holds the helper's result pointer.
					m_native	                = global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteFlow.OmneoNetworkDanteFlow_Assign_WithoutThisCheck( nativeCopy, source.m_native );
				}
				else
				{
					// If allocation returned null, the wrapper is left without a native record
					// instead of throwing.
					m_native					= null;
				}
			}
			catch
			{
				// Frees the fresh allocation only when the copy step throws, so nothing is leaked;
				// the exception is then rethrown unchanged.
				global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteFlow.OmneoNetworkDanteFlow_Free( nativeCopy );
				throw;
			}
			// Keeps source reachable until after its native pointer has been read, so its
			// finalizer cannot delete source.m_native during the copy.
			global::System.GC.KeepAlive( source );
		}

		//////////////////////////////////////////////////////////////////////////////////////////////
		// operators
		//////////////////////////////////////////////////////////////////////////////////////////////

		public override sealed bool Equals( object obj )
		{
			// A null argument or an object of another type fails the as cast, so Equals returns
			// false without calling ==.
			OmneoNetworkDanteFlow rhs	= obj as OmneoNetworkDanteFlow;
			bool isEqual = null != rhs;
			if( isEqual )
			{
				isEqual = ( this == rhs );
			}

			return isEqual;
		}

		public override sealed int GetHashCode()
		{
			// Combines the property hashes with XOR; the two collections are hashed in order,
			// starting from 17 and using hash*31+item, so two items with hashes 2 and 5 give
			// 17*31+2=529, then 529*31+5=16404, and unchecked lets large values wrap instead of
			// throwing.
			return (
				FramesPerPacket.GetHashCode() ^
				SampleRate.GetHashCode() ^
				Latency.GetHashCode() ^
				Secure.GetHashCode() ^
				NrSlots.GetHashCode() ^
				SourceOrSink.GetHashCode() ^
				Encoding.GetHashCode() ^
				System.Linq.Enumerable.Aggregate( DestinationAddresses, 17, ( hash, item ) => unchecked( hash * 31 + item.GetHashCode() ) ) ^
				System.Linq.Enumerable.Aggregate( NrMediaPortsPerSlot, 17, ( hash, item ) => unchecked( hash * 31 + item.GetHashCode() ) ) ^
				SecurityParameters.GetHashCode() ^
				base.GetHashCode()
				);
		}

		//////////////////////////////////////////////////////////////////////////////////////////////
		// from 'OcaDataType'
		//////////////////////////////////////////////////////////////////////////////////////////////

		public override sealed void GetObjectData( SerializationInfo info, StreamingContext context )
		{
			// The base class writes its own entries first; this override then adds the
			// flow-specific ones.
			base.GetObjectData( info, context );

			if( null != info )
			{
				// Converts to the OCA wrapper type before storing, so the stored value has that
				// type and not the property's own type.
				Oca.Occ.DataTypes.OcaUint16 framesPerPacket_serialized = FramesPerPacket;
				info.AddValue( "FramesPerPacket", framesPerPacket_serialized );

				info.AddValue( "Encoding", Encoding );

				Oca.Occ.DataTypes.Worker.OcaFrequency sampleRate_serialized = SampleRate;
				info.AddValue( "SampleRate", sampleRate_serialized );

				// The key name differs from the property name, and so does NrOfMediaPortsPerSlot
				// below; any code reading this data must use these key strings.
				info.AddValue( "Destinations", DestinationAddresses );

				Oca.Occ.DataTypes.Worker.OcaTimeInterval latency_serialized = Latency;
				info.AddValue( "Latency", latency_serialized );

				info.AddValue( "NrOfMediaPortsPerSlot", NrMediaPortsPerSlot );

				Oca.Occ.DataTypes.OcaBoolean secure_serialized = Secure;
				info.AddValue( "Secure", secure_serialized );

				info.AddValue( "SecurityParameters", SecurityParameters );

				Oca.Occ.DataTypes.OcaUint16 nrSlots_serialized = NrSlots;
				info.AddValue( "NrSlots", nrSlots_serialized );

				info.AddValue( "SourceOrSink", SourceOrSink );
			}
		}

		//////////////////////////////////////////////////////////////////////////////////////////////
		// cast operator
		//////////////////////////////////////////////////////////////////////////////////////////////

		[global::System.Runtime.CompilerServices.SpecialName]
		public global::OmneoNetworkDanteFlow* op_Implicit()
		{
			// Hands out the raw pointer without transferring it: Dispose still deletes it, so
			// callers must keep this wrapper alive while they use the pointer.
			return( m_native );
		}

		public static explicit operator OmneoNetworkDanteFlow( global::OmneoNetworkDanteFlow* value )
		{
			// Builds a new managed wrapper from a native pointer through the constructor that
			// takes one.
			return( new OmneoNetworkDanteFlow( value ) );
		}

		public static bool operator !=( OmneoNetworkDanteFlow lhs, OmneoNetworkDanteFlow rhs )
		{
			// Defined as the negation of ==, so the two operators always agree.
			return( !( lhs == rhs ) );
		}

		//////////////////////////////////////////////////////////////////////////////////////////////
		// from 'global::System.IDisposable'
		//////////////////////////////////////////////////////////////////////////////////////////////

		[global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected override sealed void Dispose( bool disposing )
		{
			// Native memory is deleted on both the Dispose and the finalizer path.
			{
				// Deleting and nulling the pointer lets a repeated Dispose pass null to the delete
				// helper instead of a stale address.
				try
				{
					// non-managed cleanup
					global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteFlow.OmneoNetworkDanteFlow_Delete( m_native );
					m_native	= null;
				}
				finally
				{
					// Runs in finally so the base cleanup still happens if the native delete
					// throws.
					base.Dispose( disposing );
				}
			}
		}
	}

}
