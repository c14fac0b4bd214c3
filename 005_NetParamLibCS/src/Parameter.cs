using System;
using System.IO;

using NetDataLib;
using NetRpcLib;

namespace NetParamLibCS
{
    /// <summary>
    /// Kind of behaviour of a parameter; the factory picks the documentation and web API kinds
    /// by it, and the ParameterVariable kinds for any other.
    /// </summary>
    public enum ParameterType
    {
        VARIABLE,
        DOCUMENTATION,
        WEBAPI
    }

    /// <summary>
    /// Base type of a parameter's value.
    /// </summary>
    public enum VariantType
    {
        INTEGER,
        DOUBLE,
        GENERIC_STRING,
        BOOL,
        ENUM,
        EVENT,
        SCALED_DOUBLE,
        EVENT_BOOL,
        TIMELIST_INT
    }

    /// <summary>
    /// A named value shared over the network. Each kind reads its value from a stream and writes
    /// it back; a set goes out through the SetParamCall, or, with none, is read back at once.
    /// </summary>
    public class Parameter
    {
        protected internal VariantData mVariantData;
        protected internal SetParamCall mSetParamCall;

        public Parameter(VariantData aVariantData, SetParamCall aSetParamCall)
        {
            mVariantData = aVariantData;
            mSetParamCall = aSetParamCall;
        }

        public String Name
        {
            get { return mVariantData.mParameterName; }
        }

        /// <summary>
        /// Reads the parameter's fields from data; false when they are missing or not to be acted on.
        /// </summary>
        public virtual bool DeserializeData(MemoryStream data, ref bool unpackEverything)
        {
            return true;
        }

        public virtual bool SerializeData(MemoryStream stream)
        {
            return true;
        }

        /// <summary>
        /// The serialized value, one char a byte; empty when it cannot be serialized.
        /// </summary>
        public String Serialize()
        {
            MemoryStream stream = new MemoryStream();
            if (!SerializeData(stream))
            {
                return "";
            }
            return DataSerialization.DefaultEncoding.GetString(stream.ToArray());
        }

        /// <summary>
        /// Reads a serialized value as a full set; 1 when it was read, 0 when not.
        /// </summary>
        public virtual int SetValue(String aValue)
        {
            bool unpackEverything = true;
            return DeserializeData(new MemoryStream(DataSerialization.DefaultEncoding.GetBytes(aValue)), ref unpackEverything) ? 1 : 0;
        }
    }

    /// <summary>
    /// Base of the documentation parameters.
    /// </summary>
    public class ParameterDoc : Parameter
    {
        public ParameterDoc(VariantData aVariantData, SetParamCall aSetParamCall)
            : base(aVariantData, aSetParamCall)
        {
        }
    }
}
