/*
 * Exposes a flow record that lives in native memory as a read-only managed object. Each property
 * reads a fixed byte offset from m_native and converts the raw value to its OCA or Omneo type.
 * Each then calls GC.KeepAlive so the object cannot be finalized, and its block released, while
 * the read is in progress. Equality, hashing and serialization are all built from these same
 * properties, so every call goes back to native memory. Every getter reads through m_native, so
 * all of them depend on Dispose not having run yet.
 */
namespace Ixdalin.Omneo.DataTypes.Network {
    using Ixdalin.Omneo.DataTypes;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Network;
    using System;
    using System.Collections.ObjectModel;
    using System.Runtime.Serialization;
    
    
    [System.Serializable()]
    public sealed partial class OmneoNetworkDanteFlow : OcaNetworkDanteFlow {
        
        /// <summary>
        /// Reads an unsigned 16-bit value at byte offset 48 of the native block. Every offset in
        /// this class must match the native layout exactly, because a wrong offset silently reads a
        /// neighbouring field instead of failing.
        /// </summary>
        public unsafe Oca.Occ.DataTypes.OcaUint16 FramesPerPacket {
            get {
                Oca.Occ.DataTypes.OcaUint16 _ret_val_ = *((ushort*)((byte*)this.m_native + 48));
                // Without this call the object could become unreachable right after m_native is
                // loaded. The finalizer path of Dispose could then release the block before the
                // dereference completes. The same reason applies to every getter here.
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe System.Collections.ObjectModel.ReadOnlyCollection<Ixdalin.Omneo.DataTypes.Network.OmneoNetworkAddress> DestinationAddresses {
            get {
                // Offset 24 holds a native list header rather than a plain value. Its address is
                // passed to the marshaller, which builds the managed address collection from it.
                System.Collections.ObjectModel.ReadOnlyCollection<Ixdalin.Omneo.DataTypes.Network.OmneoNetworkAddress> _ret_val_ = NetworkAddressListMarshaller.ConvertNativeToManaged(((NativeNetworkAddressList*)((byte*)this.m_native + 24)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe OmneoEncoding Encoding {
            get {
                // The value is read as the native enum and cast to the managed OmneoEncoding, so
                // the two enums must use the same numeric values for the cast to keep its meaning.
                global::OmneoEncoding _ret_val_ = *((global::OmneoEncoding*)((byte*)this.m_native + 44));
                GC.KeepAlive(this);
                return ((OmneoEncoding)(_ret_val_));
            }
        }
        
        public unsafe Oca.Occ.DataTypes.Worker.OcaFrequency SampleRate {
            get {
                // Offset 40 holds a 32-bit float that is cast to OcaFrequency. Latency at offset
                // 52 is read the same way and cast to OcaTimeInterval.
                float _ret_val_ = *((float*)((byte*)this.m_native + 40));
                Oca.Occ.DataTypes.Worker.OcaFrequency _sh0001_utn_val_ = ((Oca.Occ.DataTypes.Worker.OcaFrequency)(_ret_val_));
                GC.KeepAlive(this);
                return _sh0001_utn_val_;
            }
        }
        
        public unsafe Oca.Occ.DataTypes.Worker.OcaTimeInterval Latency {
            get {
                float _ret_val_ = *((float*)((byte*)this.m_native + 52));
                Oca.Occ.DataTypes.Worker.OcaTimeInterval _sh0001_utn_val_ = ((Oca.Occ.DataTypes.Worker.OcaTimeInterval)(_ret_val_));
                GC.KeepAlive(this);
                return _sh0001_utn_val_;
            }
        }
        
        public unsafe System.Collections.ObjectModel.ReadOnlyCollection<Oca.Occ.DataTypes.OcaUint16> NrMediaPortsPerSlot {
            get {
                System.Collections.ObjectModel.ReadOnlyCollection<Oca.Occ.DataTypes.OcaUint16> _ret_val_ = Oca.Occ.DataTypes.UInt16ListMarshaller.ConvertNativeToManaged(((NativeUInt16List*)((byte*)this.m_native + 60)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint16 NrSlots {
            get {
                Oca.Occ.DataTypes.OcaUint16 _ret_val_ = *((ushort*)((byte*)this.m_native + 56));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe Oca.Occ.DataTypes.OcaBoolean Secure {
            get {
                // Only the single byte at offset 76 is read. Any nonzero value maps to true, so 0
                // gives false while 1 and 255 both give true.
                Oca.Occ.DataTypes.OcaBoolean _ret_val_ = ((bool)((*((byte*)this.m_native + 76) != 0)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe OmneoSecurityParameters SecurityParameters {
            get {
                // The address of the field at offset 80 is passed to the OmneoSecurityParameters
                // conversion, not a value read from it. That field therefore lives inside the
                // block this object releases on Dispose.
                OmneoSecurityParameters _ret_val_ = ((OmneoSecurityParameters)((global::OmneoSecurityParameters*)((byte*)this.m_native + 80)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe Oca.Occ.DataTypes.Network.Media.OcaNetworkMediaSourceOrSink SourceOrSink {
            get {
                // The enum at offset 124 is read as the native type and cast to the managed OCA
                // enum, which relies on both enums sharing numeric values.
                global::OcaNetworkMediaSourceOrSink _ret_val_ = *((global::OcaNetworkMediaSourceOrSink*)((byte*)this.m_native + 124));
                GC.KeepAlive(this);
                return ((Oca.Occ.DataTypes.Network.Media.OcaNetworkMediaSourceOrSink)(_ret_val_));
            }
        }
        
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U1)]
        public sealed override bool Equals(object obj) {
            // A null argument or one of another type makes as yield null. The != test is then
            // false, and the method returns false without reaching the == comparison.
            OmneoNetworkDanteFlow other = obj as OmneoNetworkDanteFlow;
            bool _ret_val_ = ((OmneoNetworkDanteFlow)(null)) != other;
            if (_ret_val_) {
                _ret_val_ = (this == other);
            }
            return _ret_val_;
        }
        
        public sealed override int GetHashCode() {
            Oca.Occ.DataTypes.OcaUint16 framesPerPacket = this.FramesPerPacket;
            Oca.Occ.DataTypes.Worker.OcaFrequency sampleRate = this.SampleRate;
            Oca.Occ.DataTypes.Worker.OcaTimeInterval latency = this.Latency;
            Oca.Occ.DataTypes.OcaBoolean secure = this.Secure;
            Oca.Occ.DataTypes.OcaUint16 nrSlots = this.NrSlots;
            // Starts from the two enum properties, boxed to System.Enum, then XORs in every other
            // property and the base hash. Because XOR ignores order, reordering the following
            // lines does not change the result.
            int hash = ((System.Enum)(this.SourceOrSink)).GetHashCode() ^ ((System.Enum)(this.Encoding)).GetHashCode();
            // The collection getters build a new object on each call, so their hash is taken from
            // their elements.
            hash = ElementsHash(this.DestinationAddresses) ^ hash;
            hash = ElementsHash(this.NrMediaPortsPerSlot) ^ hash;
            hash = this.SecurityParameters.GetHashCode() ^ hash;
            hash = base.GetHashCode() ^ hash;
            hash = nrSlots.GetHashCode() ^ hash;
            hash = secure.GetHashCode() ^ hash;
            hash = latency.GetHashCode() ^ hash;
            hash = sampleRate.GetHashCode() ^ hash;
            return framesPerPacket.GetHashCode() ^ hash;
        }
        
        private static int ElementsHash<T>(System.Collections.Generic.IEnumerable<T> items) {
            // An order-sensitive fold. For element hashes 1 then 2 it gives 17*31+1 = 528, then
            // 528*31+2 = 16370. An empty collection gives 17, null elements count as 0, and
            // unchecked lets the product wrap instead of throwing.
            int hash = 17;
            foreach (T item in items) {
                hash = unchecked((hash * 31) + ((item == null) ? 0 : item.GetHashCode()));
            }
            return hash;
        }
        
        public sealed override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) {
            // Base fields are written first. The keys below are the names any reader of this info
            // must look up. Destinations and NrOfMediaPortsPerSlot differ from their property
            // names.
            base.GetObjectData(info, context);
            Oca.Occ.DataTypes.OcaUint16 framesPerPacket = FramesPerPacket;
            info.AddValue("FramesPerPacket", framesPerPacket);
            info.AddValue("Encoding", this.Encoding);
            Oca.Occ.DataTypes.Worker.OcaFrequency sampleRate = this.SampleRate;
            info.AddValue("SampleRate", sampleRate);
            info.AddValue("Destinations", this.DestinationAddresses);
            Oca.Occ.DataTypes.Worker.OcaTimeInterval latency = this.Latency;
            info.AddValue("Latency", latency);
            info.AddValue("NrOfMediaPortsPerSlot", this.NrMediaPortsPerSlot);
            Oca.Occ.DataTypes.OcaBoolean secure = this.Secure;
            info.AddValue("Secure", secure);
            info.AddValue("SecurityParameters", this.SecurityParameters);
            Oca.Occ.DataTypes.OcaUint16 nrSlots = this.NrSlots;
            info.AddValue("NrSlots", nrSlots);
            info.AddValue("SourceOrSink", this.SourceOrSink);
        }
        [global::System.Runtime.CompilerServices.SpecialName()]
        public unsafe global::OmneoNetworkDanteFlow* op_Implicit() {
            return (global::OmneoNetworkDanteFlow*)this.m_native;
        }
        
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U1)]
        public static bool operator !=(OmneoNetworkDanteFlow lhs, OmneoNetworkDanteFlow rhs) {
            // Defined purely as the negation of ==, so the two operators always give opposite
            // answers for the same pair.
            return (bool)(!((lhs == rhs)));
        }

        public static unsafe explicit operator OmneoNetworkDanteFlow(global::OmneoNetworkDanteFlow* value) {
            // Each cast creates a new wrapper object. Two casts of the same pointer therefore
            // yield distinct references, and comparing them goes through Equals and the operators,
            // not identity.
            return new OmneoNetworkDanteFlow(value);
        }
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()]
        protected sealed override void Dispose([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
            // Both the Dispose and the finalizer path free native memory here; the finally
            // makes base cleanup run even if the release throws.
            {
                try {
                    this.ReleaseNative();
                } finally {
                    base.Dispose(disposing);
                }
            }
        }
    }
}
