/*
 * Wraps a native Dante local flow record as a managed, serializable OCA data type. It follows the
 * same pattern as the Dante flow wrapper: the copy constructor allocates a private native copy,
 * the cast operators convert to and from the raw pointer, and Dispose deletes that copy.
 * SinkMediaPorts gives a second name to the inherited MediaPorts collection. Equality defers to
 * this type's == operator, and hashing and serialization both cover the local flow's own set of
 * properties, which includes SourceMediaPorts and omits the destination, latency and direction
 * fields used by the other flow type.
 */
using System.Collections.ObjectModel;
using System.Runtime.Serialization;

namespace Ixdalin.Omneo.DataTypes.Network
{
  //////////////////////////////////////////////////////////////////////////////////////////////
  // DataType OmneoNetworkDanteLocalFlow
  //////////////////////////////////////////////////////////////////////////////////////////////

  [global::System.Serializable()]
	public sealed unsafe partial class OmneoNetworkDanteLocalFlow : global::Oca.Occ.DataTypes.Network.OcaNetworkDanteFlow
	{
		//////////////////////////////////////////////////////////////////////////////////////////////
		// non-member functions
		//////////////////////////////////////////////////////////////////////////////////////////////

		public OmneoNetworkDanteLocalFlow( OmneoNetworkDanteLocalFlow source ) : base( source )
		{
			// Gives the field a defined value before anything can throw; base( source ) has
			// already run, so the check below only guards the native copy.
			m_native	= null;

			if( null == (object) source )
				throw new System.ArgumentNullException( "source" );

			// Allocation and copying are separate steps, so a failed copy can be undone by freeing
			// this allocation.
			global::OmneoNetworkDanteLocalFlow* nativeCopy	= global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteLocalFlow.OmneoNetworkDanteLocalFlow_New();
			try
			{
				if( null != nativeCopy )
				{
					// The field takes the assign helper's return value as the wrapper's native
					// record.
					m_native	                = global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteLocalFlow.OmneoNetworkDanteLocalFlow_Assign_WithoutThisCheck( nativeCopy, source.m_native );
				}
				else
				{
					// A failed allocation leaves the wrapper without a native record; no exception
					// is raised for it.
					m_native					= null;
				}
			}
			catch
			{
				// Releases the new allocation only if the copy throws, then rethrows the same
				// exception.
				global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteLocalFlow.OmneoNetworkDanteLocalFlow_Free( nativeCopy );
				throw;
			}
			// Prevents source from being finalized, and its native record deleted, before the copy
			// above has finished reading it.
			global::System.GC.KeepAlive( source );
		}

    #region Properties
    /// <summary>
    /// Returns whatever the inherited MediaPorts property returns; no separate storage is kept for
    /// sink ports.
    /// </summary>
    public ReadOnlyCollection<global::Oca.Occ.DataTypes.Framework.OcaONo> SinkMediaPorts
    {
      get
      {
        return (MediaPorts);
      }
    }
    #endregion

    //////////////////////////////////////////////////////////////////////////////////////////////
    // operators
    //////////////////////////////////////////////////////////////////////////////////////////////

    public override sealed bool Equals( object obj )
		{
			// Null or a different runtime type fails the cast and yields false before == is
			// reached.
			OmneoNetworkDanteLocalFlow rhs	= obj as OmneoNetworkDanteLocalFlow;
			bool isEqual = null != rhs;
			if( isEqual )
			{
				isEqual = ( this == rhs );
			}

			return isEqual;
		}

		public override sealed int GetHashCode()
		{
			// XOR of the property hashes; each media-port collection is folded in order as
			// hash*31+item starting from 17, with unchecked letting the arithmetic wrap on
			// overflow.
			return (
				Encoding.GetHashCode() ^
				System.Linq.Enumerable.Aggregate( SourceMediaPorts, 17, ( hash, item ) => unchecked( hash * 31 + item.GetHashCode() ) ) ^
				SampleRate.GetHashCode() ^
				System.Linq.Enumerable.Aggregate( NrMediaPortsPerSlot, 17, ( hash, item ) => unchecked( hash * 31 + item.GetHashCode() ) ) ^
				SecurityParameters.GetHashCode() ^
				Secure.GetHashCode() ^
				NrSlots.GetHashCode() ^
				base.GetHashCode()
				);
		}

		//////////////////////////////////////////////////////////////////////////////////////////////
		// from 'OcaDataType'
		//////////////////////////////////////////////////////////////////////////////////////////////

		public override sealed void GetObjectData( SerializationInfo info, StreamingContext context )
		{
			// Base entries are added before the local flow's own keys.
			base.GetObjectData( info, context );

			if( null != info )
			{
				// Encoding, the source ports and the security parameters are stored as they are;
				// the scalar values are first converted to their OCA wrapper types.
				info.AddValue( "Encoding", Encoding );

				info.AddValue( "SourceMediaPorts", SourceMediaPorts );

				Oca.Occ.DataTypes.Worker.OcaFrequency sampleRate_serialized = SampleRate;
				info.AddValue( "SampleRate", sampleRate_serialized );

				// The key name is not the property name; readers must use NrOfMediaPortsPerSlot.
				info.AddValue( "NrOfMediaPortsPerSlot", NrMediaPortsPerSlot );

				Oca.Occ.DataTypes.OcaBoolean secure_serialized = Secure;
				info.AddValue( "Secure", secure_serialized );

				info.AddValue( "SecurityParameters", SecurityParameters );

				Oca.Occ.DataTypes.OcaUint16 nrSlots_serialized = NrSlots;
				info.AddValue( "NrSlots", nrSlots_serialized );
			}
		}

		//////////////////////////////////////////////////////////////////////////////////////////////
		// cast operator
		//////////////////////////////////////////////////////////////////////////////////////////////

		[global::System.Runtime.CompilerServices.SpecialName]
		public global::OmneoNetworkDanteLocalFlow* op_Implicit()
		{
			// Exposes the raw native pointer while this object still owns it, so the wrapper has
			// to outlive any use of the result.
			return( m_native );
		}

		public static explicit operator OmneoNetworkDanteLocalFlow( global::OmneoNetworkDanteLocalFlow* value )
		{
			// Creates a new managed wrapper through the constructor that takes a native pointer.
			return( new OmneoNetworkDanteLocalFlow( value ) );
		}

		public static bool operator !=( OmneoNetworkDanteLocalFlow lhs, OmneoNetworkDanteLocalFlow rhs )
		{
			// Inequality is the negation of ==, so the two cannot disagree.
			return( !( lhs == rhs ) );
		}

		//////////////////////////////////////////////////////////////////////////////////////////////
		// from 'global::System.IDisposable'
		//////////////////////////////////////////////////////////////////////////////////////////////

		[global::System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions]
		protected override sealed void Dispose( bool disposing )
		{
			// Native memory is deleted on both the Dispose path and the finalizer path.
			{
				// Setting the pointer to null after deleting it means a second call passes null
				// instead of a freed address.
				try
				{
					// non-managed cleanup
					global::Ixdalin.Omneo.DataTypes.Network.NativeHelper_OmneoNetworkDanteLocalFlow.OmneoNetworkDanteLocalFlow_Delete( m_native );
					m_native	= null;
				}
				finally
				{
					// In finally so the base cleanup runs even if the native delete throws.
					base.Dispose( disposing );
				}
			}
		}
	}

}
