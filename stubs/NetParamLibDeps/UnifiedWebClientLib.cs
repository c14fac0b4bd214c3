// Replacement for the UnifiedWebClientLib library (not the original): only the members NetParamLibCS calls.
using System;
using System.Globalization;

namespace UnifiedWebClientLib
{
    /// <summary>Web API values as plain invariant-culture text.</summary>
    public static class WebAPIClient
    {
        public static T ValueFromString<T>(string value)
        {
            return (T)Convert.ChangeType(value, typeof(T), CultureInfo.InvariantCulture);
        }

        public static string ValueToString<T>(T value)
        {
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }
    }
}
