/*
 * Wraps a native AES67 media stream parameter record in a managed, serializable type. The
 * deserialization, copy and field-by-field constructors each allocate a sixteen-byte native block
 * through Module1, build the record in place and store the resulting pointer in m_native. Every
 * property getter and setter, the comparison operators, GetHashCode and GetObjectData then reach
 * the fields through Module1 calls on that pointer. Deserialization reads thirteen named values
 * and passes them to the same native constructor the field-by-field constructor uses, and
 * GetObjectData writes those same thirteen names. Equality is decided by comparing native contents
 * rather than references, and Dispose releases the native record before the base class disposes.
 */
using System;
using Oca.Ocp1;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
using Oca.Occ.DataTypes;
using Oca.Occ.DataTypes.Worker;
using Oca.Occ.DataTypes.Network.MediaStream;
using System.Runtime.Serialization;
namespace Oca.Aes67.DataTypes {
    using OcaString = Oca.Occ.DataTypes.OcaString;
    using Ocp1NetworkAddress = Oca.Ocp1.Ocp1NetworkAddress;
    using OcaMediaStreamParameters = Oca.Occ.DataTypes.Network.MediaStream.OcaMediaStreamParameters;
    /// <summary>OcaMediaStreamParametersAes67 class</summary>
    /// <remarks>None</remarks>
    [Serializable]
    public sealed partial class OcaMediaStreamParametersAes67 : OcaMediaStreamParameters
    {
        /// <summary>Deserialization Constructor</summary>
        /// <remarks>None</remarks>
        /// <param name="info"></param>
        /// <param name="context"></param>
        unsafe protected OcaMediaStreamParametersAes67(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            // m_native is cleared before any other work and assigned only after construction
            // succeeds, so an exception from any step below leaves it null.
            m_native=null;
            // GetValue throws if a name is missing, so every key read here must have been written
            // by GetObjectData under exactly the same spelling.
            OcaUint16 SdpVersion = (OcaUint16)info.GetValue("SdpVersion", typeof(OcaUint16));
            OcaString UserName = (OcaString)info.GetValue("UserName", typeof(OcaString));
            OcaUint64 SessionID = (OcaUint64)info.GetValue("SessionID", typeof(OcaUint64));
            OcaUint64 SessionVersion = (OcaUint64)info.GetValue("SessionVersion", typeof(OcaUint64));
            Ocp1NetworkAddress OriginAddress = (Ocp1NetworkAddress)info.GetValue("OriginAddress", typeof(Ocp1NetworkAddress));
            OcaString SessionName = (OcaString)info.GetValue("SessionName", typeof(OcaString));
            Ocp1NetworkAddress DestinationAddress = (Ocp1NetworkAddress)info.GetValue("DestinationAddress", typeof(Ocp1NetworkAddress));
            OcaUint8 TimeToLive = (OcaUint8)info.GetValue("TimeToLive", typeof(OcaUint8));
            OcaString MediaLabel = (OcaString)info.GetValue("MediaLabel", typeof(OcaString));
            OcaTimeInterval PacketTime = (OcaTimeInterval)info.GetValue("PacketTime", typeof(OcaTimeInterval));
            OcaUint32 Offset = (OcaUint32)info.GetValue("Offset", typeof(OcaUint32));
            OcaTimeInterval LinkOffset = (OcaTimeInterval)info.GetValue("LinkOffset", typeof(OcaTimeInterval));
            OcaUint8 PayloadType = (OcaUint8)info.GetValue("PayloadType", typeof(OcaUint8));
            // A null result from the allocation is not treated as an error here; it simply leaves
            // native, and so m_native, null, with nothing to free.
            var tmpm_native = (global::OcaMediaStreamParametersAes67*)Module1.@new(16U);
            bool constructed = false;
            global::OcaMediaStreamParametersAes67* native;
            try
            {
                if(null != tmpm_native)
                {
                // The managed values are converted for the native call. Strings and addresses pass
                // as the pointers returned by op_Implicit, the integer types narrow to ushort,
                // ulong, byte and uint, and each OcaTimeInterval becomes a float.
                native = Module1.ConstructMediaStreamParametersAes67(tmpm_native,(ushort)SdpVersion,(global::OcaString*)UserName.op_Implicit(),(ulong)SessionID,(ulong)SessionVersion,(global::Ocp1NetworkAddress*)OriginAddress.op_Implicit(),(global::OcaString*)SessionName.op_Implicit(),(global::Ocp1NetworkAddress*)DestinationAddress.op_Implicit(),(byte)TimeToLive,(global::OcaString*)MediaLabel.op_Implicit(),(float)PacketTime,(uint)Offset,(float)LinkOffset,(byte)PayloadType);
                } else
                native = null;
                // This is set only after ConstructMediaStreamParametersAes67 returns, so the finally block frees the raw block
                // only when construction threw.
                constructed = true;
            }
            finally
            {
                if(!constructed)
                Module1.delete((void*)tmpm_native,16U);
            }
            m_native = native;
            // These keep the wrapper objects reachable until after the native call, so their
            // finalizers cannot free the native strings and addresses while ConstructMediaStreamParametersAes67 is still reading
            // them.
            GC.KeepAlive(UserName);
            GC.KeepAlive(OriginAddress);
            GC.KeepAlive(SessionName);
            GC.KeepAlive(DestinationAddress);
            GC.KeepAlive(MediaLabel);
        }
        /// <summary>OcaMediaStreamParametersAes67 constructor</summary>
        /// <remarks>None</remarks>
        /// <param name="source"></param>
        unsafe public OcaMediaStreamParametersAes67(OcaMediaStreamParametersAes67 source)
        {
            // m_native is cleared first, so the null check below throws with no pointer stored.
            m_native=null;
            // A null source is rejected before anything is allocated, so no native memory needs
            // releasing on this path.
            if(null == source)
            {
                throw new System.ArgumentNullException("source");
            }
            var tmpm_native = (global::OcaMediaStreamParametersAes67*)Module1.@new(16U);
            bool constructed = false;
            global::OcaMediaStreamParametersAes67* native;
            try
            {
                if(null != tmpm_native)
                {
                // This copy uses the overload of ConstructMediaStreamParametersAes67 that takes an
                // existing record and passes source.m_native directly, instead of reading the
                // fields out one by one.
                native = Module1.ConstructMediaStreamParametersAes67(tmpm_native,source.m_native);
                } else
                native = null;
                constructed = true;
            }
            finally
            {
                if(!constructed)
                Module1.delete((void*)tmpm_native,16U);
            }
            m_native = native;
            // Keeps source reachable until the native constructor has finished reading
            // source.m_native.
            GC.KeepAlive(source);
        }
        /// <summary>OcaMediaStreamParametersAes67 constructor</summary>
        /// <remarks>None</remarks>
        /// <param name="sdpVersion"></param>
        /// <param name="userName"></param>
        /// <param name="sessionID"></param>
        /// <param name="sessionVersion"></param>
        /// <param name="originAddress"></param>
        /// <param name="sessionName"></param>
        /// <param name="destinationAddress"></param>
        /// <param name="timeToLive"></param>
        /// <param name="mediaLabel"></param>
        /// <param name="packetTime"></param>
        /// <param name="offset"></param>
        /// <param name="linkOffset"></param>
        /// <param name="payloadType"></param>
        unsafe public OcaMediaStreamParametersAes67(OcaUint16 sdpVersion, OcaString userName, OcaUint64 sessionID, OcaUint64 sessionVersion, Ocp1NetworkAddress originAddress, OcaString sessionName, Ocp1NetworkAddress destinationAddress, OcaUint8 timeToLive, OcaString mediaLabel, OcaTimeInterval packetTime, OcaUint32 offset, OcaTimeInterval linkOffset, OcaUint8 payloadType)
        {
            // Only the five string and address arguments are null-checked. Each check runs before
            // any native memory is allocated, so a rejected call leaves nothing to free.
            m_native=null;
            if(null == userName)
            {
                throw new System.ArgumentNullException("userName");
            }
            if(null == originAddress)
            {
                throw new System.ArgumentNullException("originAddress");
            }
            if(null == sessionName)
            {
                throw new System.ArgumentNullException("sessionName");
            }
            if(null == destinationAddress)
            {
                throw new System.ArgumentNullException("destinationAddress");
            }
            if(null == mediaLabel)
            {
                throw new System.ArgumentNullException("mediaLabel");
            }
            var tmpm_native = (global::OcaMediaStreamParametersAes67*)Module1.@new(16U);
            bool constructed = false;
            global::OcaMediaStreamParametersAes67* native;
            try
            {
                if(null != tmpm_native)
                {
                // This is the same native constructor with the same conversions as the
                // deserialization path, so an instance built here and one rebuilt from its
                // serialized values reach native code in the same form.
                native = Module1.ConstructMediaStreamParametersAes67(tmpm_native,(ushort)sdpVersion,(global::OcaString*)userName.op_Implicit(),(ulong)sessionID,(ulong)sessionVersion,(global::Ocp1NetworkAddress*)originAddress.op_Implicit(),(global::OcaString*)sessionName.op_Implicit(),(global::Ocp1NetworkAddress*)destinationAddress.op_Implicit(),(byte)timeToLive,(global::OcaString*)mediaLabel.op_Implicit(),(float)packetTime,(uint)offset,(float)linkOffset,(byte)payloadType);
                } else
                native = null;
                constructed = true;
            }
            finally
            {
                if(!constructed)
                Module1.delete((void*)tmpm_native,16U);
            }
            m_native = native;
            GC.KeepAlive(userName);
            GC.KeepAlive(originAddress);
            GC.KeepAlive(sessionName);
            GC.KeepAlive(destinationAddress);
            GC.KeepAlive(mediaLabel);
        }
        /// <summary>
        /// Each getter reads one field from the native record and then calls GC.KeepAlive(this), so
        /// the wrapper cannot be collected before the native read returns.
        /// </summary>
        public unsafe OcaUint16 SdpVersion
        {
            get
            { 
                OcaUint16 _ret = (OcaUint16)Module1.GetSdpVersion(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
        }
        /// <summary>
        /// SessionID and SessionVersion are read back as 64-bit values, matching the ulong casts
        /// used when the record is constructed.
        /// </summary>
        public unsafe OcaUint64 SessionID
        {
            get
            { 
                OcaUint64 _ret = (OcaUint64)Module1.GetSessionID(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
        }
        public unsafe OcaUint64 SessionVersion
        {
            get
            { 
                OcaUint64 _ret = (OcaUint64)Module1.GetSessionVersion(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
        }
        public unsafe OcaUint8 TimeToLive
        {
            get
            { 
                OcaUint8 _ret = (OcaUint8)Module1.GetTimeToLive(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
        }
        /// <summary>
        /// OcaTimeInterval values cross the native boundary as float, both here and in LinkOffset.
        /// </summary>
        public unsafe OcaTimeInterval PacketTime
        {
            get
            { 
                OcaTimeInterval _ret = (OcaTimeInterval)Module1.GetPacketTime(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
        }
        public unsafe OcaUint32 Offset
        {
            get
            { 
                OcaUint32 _ret = (OcaUint32)Module1.GetOffset(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
        }
        public unsafe OcaTimeInterval LinkOffset
        {
            get
            { 
                OcaTimeInterval _ret = (OcaTimeInterval)Module1.GetLinkOffset(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
            // LinkOffset and PayloadType are the only settable fields. The setter writes straight
            // into the native record, so later getters, operator ==, GetHashCode and GetObjectData
            // all see the new value.
            set
            {
                Module1.SetLinkOffset(m_native,(float)value);
                GC.KeepAlive(this);
            }
        }
        public unsafe OcaUint8 PayloadType
        {
            get
            { 
                OcaUint8 _ret = (OcaUint8)Module1.GetPayloadType(m_native);
                GC.KeepAlive(this);
                return _ret;
            }
            // The OcaUint8 is narrowed to the native byte field, the same conversion the
            // constructors use for this value.
            set
            {
                Module1.SetPayloadType(m_native,(byte)value);
                GC.KeepAlive(this);
            }
        }
        /// <summary>Compares references or values of OcaMediaStreamParametersAes67</summary>
        /// <remarks>None</remarks>
        /// <param name="obj">reference or value to compare</param>
        /// <returns>bool</returns>
        [return: MarshalAs(UnmanagedType.U1)]
        public sealed override bool Equals(object obj)
        {
            // Any object that is not an OcaMediaStreamParametersAes67, including null, gives
            // false. Otherwise the result is that of operator ==, which compares native contents,
            // so two distinct wrappers with matching fields are equal.
            bool _ret;
            var objOcaMediaStreamParametersAes67 = obj as OcaMediaStreamParametersAes67;
            _ret = null != objOcaMediaStreamParametersAes67;
            if(_ret)
            {
                _ret = this == objOcaMediaStreamParametersAes67;
            }
            return _ret;
        }
        /// <summary>Determines the hash code</summary>
        /// <remarks>None</remarks>
        /// <returns>int 32 bit hash</returns>
        public sealed override int GetHashCode()
        {
            // Folds thirteen field hashes together with XOR. The scalar fields are read once into
            // locals through their getters, while the string and address properties are used
            // directly. Because XOR is order-free, the sequence of folding does not change the
            // result.
            OcaUint16 _SdpVersion = SdpVersion;
            OcaUint64 _SessionID = SessionID;
            OcaUint64 _SessionVersion = SessionVersion;
            OcaUint8 _TimeToLive = TimeToLive;
            OcaTimeInterval _PacketTime = PacketTime;
            OcaUint32 _Offset = Offset;
            OcaTimeInterval _LinkOffset = LinkOffset;
            OcaUint8 _PayloadType = PayloadType;
            int tmp0 = UserName.GetHashCode() ^ OriginAddress.GetHashCode();
            int tmp1 = SessionName.GetHashCode() ^ tmp0;
            int tmp2 = DestinationAddress.GetHashCode() ^ tmp1;
            int tmp3 = MediaLabel.GetHashCode() ^ tmp2;
            int tmp4 = _PayloadType.GetHashCode() ^ tmp3;
            int tmp5 = _LinkOffset.GetHashCode() ^ tmp4;
            int tmp6 = _Offset.GetHashCode() ^ tmp5;
            int tmp7 = _PacketTime.GetHashCode() ^ tmp6;
            int tmp8 = _TimeToLive.GetHashCode() ^ tmp7;
            int tmp9 = _SessionVersion.GetHashCode() ^ tmp8;
            int tmp10 = _SessionID.GetHashCode() ^ tmp9;
            return _SdpVersion.GetHashCode() ^ tmp10;
        }
        /// <summary>Serializes an instance of OcaMediaStreamParametersAes67</summary>
        /// <remarks>None</remarks>
        /// <param name="info"></param>
        /// <param name="context"></param>
        public sealed override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // The base class writes its values first. The thirteen field values are then added
            // only when info is not null.
            base.GetObjectData(info, context);
            if(null != info)
            {
            // Scalar fields are read through their getters into locals before AddValue. The names
            // used here must stay in step with the keys the deserialization constructor reads, or
            // reading back will throw.
            OcaUint16 _SdpVersion = SdpVersion;
            info.AddValue("SdpVersion", _SdpVersion);
            info.AddValue("UserName", UserName);
            OcaUint64 _SessionID = SessionID;
            info.AddValue("SessionID", _SessionID);
            OcaUint64 _SessionVersion = SessionVersion;
            info.AddValue("SessionVersion", _SessionVersion);
            info.AddValue("OriginAddress", OriginAddress);
            info.AddValue("SessionName", SessionName);
            info.AddValue("DestinationAddress", DestinationAddress);
            OcaUint8 _TimeToLive = TimeToLive;
            info.AddValue("TimeToLive", _TimeToLive);
            info.AddValue("MediaLabel", MediaLabel);
            OcaTimeInterval _PacketTime = PacketTime;
            info.AddValue("PacketTime", _PacketTime);
            OcaUint32 _Offset = Offset;
            info.AddValue("Offset", _Offset);
            OcaTimeInterval _LinkOffset = LinkOffset;
            info.AddValue("LinkOffset", _LinkOffset);
            OcaUint8 _PayloadType = PayloadType;
            info.AddValue("PayloadType", _PayloadType);
            }
        }
        /// <summary>
        /// Returns the stored pointer itself, not a copy. Callers in this file pass it straight to
        /// native code and then call GC.KeepAlive on the owning wrapper, so the wrapper stays
        /// reachable until that call returns.
        /// </summary>
        unsafe public global::OcaMediaStreamParametersAes67* op_Implicit()
        {
            return m_native;
        }
        /// <summary>
        /// The conversion must be written as an explicit cast, and each cast returns a new wrapper
        /// object.
        /// </summary>
        unsafe public static explicit operator OcaMediaStreamParametersAes67(global::OcaMediaStreamParametersAes67* value)
        {
            return new OcaMediaStreamParametersAes67(value);
        }
        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public static bool operator ==(OcaMediaStreamParametersAes67 lhs, OcaMediaStreamParametersAes67 rhs)
        {
            // Two nulls give true and exactly one null gives false; MediaStreamParametersEquals is
            // called only when both sides are non-null. For example, a == null with a non-null a
            // stays false without any native call.
            bool _ret = false;
            // Casting to object makes this a reference null test. Writing lhs != null directly
            // would call this type's own operators again and recurse.
            if(null != (object)lhs)
            {
                if(null != (object)rhs)
                {
                {
                // Both pointers are cast to the base native parameter type, so the comparison goes
                // through the shared media-stream-parameters equality routine.
                _ret = Module1.MediaStreamParametersEquals((global::OcaMediaStreamParameters*)lhs.m_native,(global::OcaMediaStreamParameters*)rhs.m_native);
                }
                }
            }
            else
            {
                if(null != (object)rhs)
                {
                }
                else
                {
                    _ret = true;
                }
            }
            // Keeps both wrappers alive until the native comparison has returned.
            GC.KeepAlive(lhs);
            GC.KeepAlive(rhs);
            return _ret;
        }
        [return: MarshalAs(UnmanagedType.U1)]
        public static bool operator!=(OcaMediaStreamParametersAes67 lhs, OcaMediaStreamParametersAes67 rhs)
        {
            // Defined as the negation of ==, so the same null rules carry over.
            return !(lhs == rhs);
        }
        [HandleProcessCorruptedStateExceptions]
        protected sealed override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Both the explicit dispose path and the finalizer path release native memory here.
            {
                // The finally block passes disposing on to the base class even when ReleaseNative
                // throws.
                try
                {
                    ReleaseNative();
                } 
                finally
                {
                    base.Dispose(disposing);
                }
            }
        }
    }
}
