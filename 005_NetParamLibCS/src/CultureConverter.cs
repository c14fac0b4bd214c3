using System;
using System.Globalization;

namespace NetParamLibCS
{
    /// <summary>
    /// Helper class for culture reasons
    /// </summary>
    public static class CultureConverter
    {
        private static Translator translator = null;
        /// <summary>
        /// Values sent over the network are formatted with this culture, so "1.5" keeps a dot
        /// whatever culture the machine uses.
        /// </summary>
        private static CultureInfo networkCulture = new CultureInfo("en-US");

        /// <summary>
        /// Active translator
        /// </summary>
        public static Translator ActiveTranslator { get { return translator; } set { translator = value; } }

        /// <summary>
        /// Translate (english only when no translator is set)
        /// </summary>
        public static string translate(string key)
        {
            if (translator != null) return translator.translate(key);
            return key;
        }
        /// <summary>
        /// Translate (defaultValue when no translator is set)
        /// </summary>
        public static string translate(string key, string defaultValue)
        {
            if (translator != null) return translator.translate(key, defaultValue);
            return defaultValue;
        }

        /// <summary>
        /// Retrieve the NumberFormatInfo of the network culture
        /// </summary>
        public static NumberFormatInfo NumberFormat
        {
            get
            {
                return networkCulture.NumberFormat;
            }
        }

        /// <summary>
        /// Get or set the culture used by the network set/get facilities
        /// </summary>
        /// <remarks>The culture converter will use a default of "en-US" unless this method has been invoked.</remarks>
        public static String NetworkCulture
        {
            get { return networkCulture.Name; }
            // Changing this affects every later number conversion in both directions, so both ends
            // must agree on the culture.
            set { networkCulture = new CultureInfo(value); }
        }

        public static String ToString(double val) 
        {
            return val.ToString(NumberFormat); 
        }

        /// <summary>
        /// Only doubles get the network number format; other types use their own ToString, which
        /// follows the current culture.
        /// </summary>
        public static String ToString(object o)
        {
            // Dirt: Special handling because doubles should be correctly represented
            if (o.GetType().Equals(typeof(double)))
            {
                return ((double)o).ToString(NumberFormat);
            }
            else
            {
                return o.ToString();
            }
        }
       
    }
}
