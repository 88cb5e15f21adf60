/*
 * Defines an exception with a parameterless constructor and the protected serialization
 * constructor that rebuilds an instance from serialized data.
 */
using System;
using System.Runtime.Serialization;

namespace ModuleSupport
{
    [Serializable]
    internal class OpenMPWithMultipleAppdomainsException : Exception
    {
        protected OpenMPWithMultipleAppdomainsException(SerializationInfo info, StreamingContext context) : base(info, context)
        {
        }

        public OpenMPWithMultipleAppdomainsException() : base()
        {
        }
    }
}
