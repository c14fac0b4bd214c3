// Replacement for the NetRpcLib library (not the original): only the members NetParamLibCS calls.
namespace NetRpcLib
{
    /// <summary>Sends a parameter's serialized value to the other side of the system.</summary>
    public delegate void SetParamCall(string aHostName, string aParameterName, int aParameterType, string aValue);

    /// <summary>One entry of an enumeration parameter.</summary>
    public class EnumData
    {
        public string mEnumName;
        public int mEnumValue;
    }

    /// <summary>The description of a parameter as it comes over the network, its value included.</summary>
    public class VariantData
    {
        public string mHostName;
        public string mParameterName;
        public string mDescription;
        public int mParameterType;
        public int mVariantType;
        public string mValue = "";
        public EnumData[] mEnumEntriesList = new EnumData[0];

        /// <summary>The value as the bytes of a serialized stream.</summary>
        public byte[] GetValueBytes()
        {
            return NetDataLib.DataSerialization.DefaultEncoding.GetBytes(mValue ?? "");
        }
    }
}
