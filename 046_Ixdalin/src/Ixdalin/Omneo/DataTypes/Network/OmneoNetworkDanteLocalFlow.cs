/*
 * Wraps a native local-flow record using the same pattern as OmneoNetworkDanteFlow. Properties
 * read fixed offsets from m_native, convert the values, and call GC.KeepAlive so the object
 * outlives each read. SampleRate and Encoding sit at the same offsets, 40 and 44, in both classes,
 * but the list, slot-count, Secure and security fields sit elsewhere. Offsets cannot be copied
 * between the two classes. Equality, hashing and serialization are composed from the properties.
 * SinkMediaPorts makes no native read and simply exposes the base MediaPorts list.
 */
namespace Ixdalin.Omneo.DataTypes.Network {
    using Ixdalin.Omneo.DataTypes;
    using Oca.Occ.DataTypes;
    using Oca.Occ.DataTypes.Network;
    using System;
    using System.Collections.ObjectModel;
    using System.Runtime.Serialization;
    
    
    [System.Serializable()]
    public sealed partial class OmneoNetworkDanteLocalFlow : OcaNetworkDanteFlow {
        
        public unsafe OmneoEncoding Encoding {
            get {
                global::OmneoEncoding _ret_val_ = *((global::OmneoEncoding*)((byte*)this.m_native + 44));
                GC.KeepAlive(this);
                return ((OmneoEncoding)(_ret_val_));
            }
        }
        
        public unsafe Oca.Occ.DataTypes.Worker.OcaFrequency SampleRate {
            get {
                float _ret_val_ = *((float*)((byte*)this.m_native + 40));
                Oca.Occ.DataTypes.Worker.OcaFrequency _sh0001_utn_val_ = ((Oca.Occ.DataTypes.Worker.OcaFrequency)(_ret_val_));
                GC.KeepAlive(this);
                return _sh0001_utn_val_;
            }
        }
        
        public unsafe System.Collections.ObjectModel.ReadOnlyCollection<Oca.Occ.DataTypes.OcaUint16> NrMediaPortsPerSlot {
            get {
                // The uint16 list header at offset 52 is passed by address to the marshaller. In
                // OmneoNetworkDanteFlow the same property reads offset 60.
                System.Collections.ObjectModel.ReadOnlyCollection<Oca.Occ.DataTypes.OcaUint16> _ret_val_ = Oca.Occ.DataTypes.UInt16ListMarshaller.ConvertNativeToManaged(((NativeUInt16List*)((byte*)this.m_native + 52)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe System.Collections.ObjectModel.ReadOnlyCollection<Oca.Occ.DataTypes.Framework.OcaONo> SourceMediaPorts {
            get {
                // Source ports come from a NativeValue at offset 24, read by the media port
                // marshaller. Sink ports, in the next property, come from the base class, so the
                // two lists are produced by different code.
                System.Collections.ObjectModel.ReadOnlyCollection<Oca.Occ.DataTypes.Framework.OcaONo> _ret_val_ = Oca.Occ.DataTypes.MediaPortListMarshaller.ConvertNativeToManaged(((NativeValue*)((byte*)this.m_native + 24)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public System.Collections.ObjectModel.ReadOnlyCollection<Oca.Occ.DataTypes.Framework.OcaONo> SinkMediaPorts {
            get {
                // No native read and no KeepAlive call here; the base property does all the work.
                return base.MediaPorts;
            }
        }
        
        public unsafe Oca.Occ.DataTypes.OcaUint16 NrSlots {
            get {
                // Here NrSlots is a uint16 at offset 48, which is the offset FramesPerPacket uses
                // in the flow class.
                Oca.Occ.DataTypes.OcaUint16 _ret_val_ = *((ushort*)((byte*)this.m_native + 48));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe Oca.Occ.DataTypes.OcaBoolean Secure {
            get {
                // Any nonzero byte at offset 68 reads as true; only 0 gives false.
                Oca.Occ.DataTypes.OcaBoolean _ret_val_ = ((bool)((*((byte*)this.m_native + 68) != 0)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        public unsafe OmneoSecurityParameters SecurityParameters {
            get {
                // The address of the field at offset 72, not a value read from it, is passed to
                // the conversion.
                OmneoSecurityParameters _ret_val_ = ((OmneoSecurityParameters)((global::OmneoSecurityParameters*)((byte*)this.m_native + 72)));
                GC.KeepAlive(this);
                return _ret_val_;
            }
        }
        
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U1)]
        public sealed override bool Equals(object obj) {
            // A null argument or one of another type fails the != test, so the method returns
            // false without reaching ==.
            OmneoNetworkDanteLocalFlow other = obj as OmneoNetworkDanteLocalFlow;
            bool _ret_val_ = ((OmneoNetworkDanteLocalFlow)(null)) != other;
            if (_ret_val_) {
                _ret_val_ = (this == other);
            }
            return _ret_val_;
        }
        
        public sealed override int GetHashCode() {
            Oca.Occ.DataTypes.Worker.OcaFrequency sampleRate = this.SampleRate;
            Oca.Occ.DataTypes.OcaBoolean secure = this.Secure;
            Oca.Occ.DataTypes.OcaUint16 nrSlots = this.NrSlots;
            // Values are combined with XOR, so the order of these lines has no effect. The list
            // properties are hashed by content through ListHash.
            int hash = ((System.Enum)(this.Encoding)).GetHashCode() ^ ListHash(this.SourceMediaPorts);
            hash = ListHash(this.NrMediaPortsPerSlot) ^ hash;
            hash = this.SecurityParameters.GetHashCode() ^ hash;
            hash = base.GetHashCode() ^ hash;
            hash = nrSlots.GetHashCode() ^ hash;
            hash = secure.GetHashCode() ^ hash;
            return sampleRate.GetHashCode() ^ hash;
        }
        
        private static int ListHash<T>(System.Collections.Generic.IEnumerable<T> items) {
            // Starts at 0, so an empty list hashes to 0. For element hashes 1 then 2 the fold
            // gives 0*31+1 = 1, then 1*31+2 = 33. EqualityComparer.Default gives 0 for a null
            // element, and unchecked lets the value wrap.
            int h = 0;
            foreach (T item in items) {
                h = unchecked(h * 31 + System.Collections.Generic.EqualityComparer<T>.Default.GetHashCode(item));
            }
            return h;
        }
        
        public sealed override void GetObjectData(System.Runtime.Serialization.SerializationInfo info, System.Runtime.Serialization.StreamingContext context) {
            // Base fields are written first. The keys that follow must match whatever reads this
            // info, and NrMediaPortsPerSlot is stored under the key NrOfMediaPortsPerSlot.
            base.GetObjectData(info, context);
            info.AddValue("Encoding", this.Encoding);
            info.AddValue("SourceMediaPorts", this.SourceMediaPorts);
            Oca.Occ.DataTypes.Worker.OcaFrequency sampleRate = this.SampleRate;
            info.AddValue("SampleRate", sampleRate);
            info.AddValue("NrOfMediaPortsPerSlot", this.NrMediaPortsPerSlot);
            Oca.Occ.DataTypes.OcaBoolean secure = this.Secure;
            info.AddValue("Secure", secure);
            info.AddValue("SecurityParameters", this.SecurityParameters);
            Oca.Occ.DataTypes.OcaUint16 nrSlots = this.NrSlots;
            info.AddValue("NrSlots", nrSlots);
        }
        [global::System.Runtime.CompilerServices.SpecialName()]
        public unsafe global::OmneoNetworkDanteLocalFlow* op_Implicit() {
            // Hands out m_native itself with no KeepAlive, so the caller must keep this object
            // alive and undisposed while it uses the pointer.
            return (global::OmneoNetworkDanteLocalFlow*)this.m_native;
        }
        
        [return: System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U1)]
        public static bool operator !=(OmneoNetworkDanteLocalFlow lhs, OmneoNetworkDanteLocalFlow rhs) {
            return (bool)(!((lhs == rhs)));
        }

        public static unsafe explicit operator OmneoNetworkDanteLocalFlow(global::OmneoNetworkDanteLocalFlow* value) {
            // Every cast builds a separate wrapper, even when the same native pointer is cast
            // twice.
            return new OmneoNetworkDanteLocalFlow(value);
        }
        [System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptions()]
        protected sealed override void Dispose([System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.U1)] bool disposing) {
            {
                try {
                    // Native memory is released first. The finally still runs base.Dispose with
                    // the same flag if the release throws.
                    this.ReleaseNative();
                } finally {
                    base.Dispose(disposing);
                }
            }
        }
    }
}
