using System;
using System.Runtime.Serialization;
using Oca.Occ.ConstructionParameters.Networks;
using System.Runtime.InteropServices;
using System.Runtime.ExceptionServices;
namespace Oca.Aes67.ConstructionParameters {
    /// <summary>OcaMediaTransportNetworkAes67ConstructionParameters class</summary>
    /// <remarks>None</remarks>
    [Serializable]
    public partial class OcaMediaTransportNetworkAes67ConstructionParameters : OcaMediaTransportNetworkConstructionParameters
    {
        /// <summary>Deserialization Constructor</summary>
        /// <remarks>None</remarks>
        /// <param name="info"></param>
        /// <param name="context"></param>
        protected OcaMediaTransportNetworkAes67ConstructionParameters(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
        }
        /// <summary>OcaMediaTransportNetworkAes67ConstructionParameters constructor</summary>
        /// <remarks>None</remarks>
        public OcaMediaTransportNetworkAes67ConstructionParameters()
        {
        }
        /// <summary>Serializes an instance of OcaMediaTransportNetworkAes67ConstructionParameters</summary>
        /// <remarks>None</remarks>
        /// <param name="info"></param>
        /// <param name="context"></param>
        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            // There are no fields of its own, so only the base state is serialized. The
            // deserialization constructor likewise only calls the base.
            base.GetObjectData(info, context);
        }
        /// <summary>This is the derived classes finalizer</summary>
        /// <remarks>None</remarks>
        /// <param name="disposing">bool true if called by dispose, false if GC</param>
        [HandleProcessCorruptedStateExceptions]
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            // Only the finalizer releases native memory here. Explicit disposal is left to the
            // base.
            if(!disposing)
            {
                try
                {
                    ReleaseNative();
                } 
                finally
                {
                    // The base finalizer runs after this one on its own (C# chains finalizers).
                }
            }
        }
    }
}
