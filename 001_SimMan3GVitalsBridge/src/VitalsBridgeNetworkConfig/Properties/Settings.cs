/*
 * Per-user settings for the chosen VitalsBridge: its IP address, name, link source and serial
 * port. Each value is read and written by key through ApplicationSettingsBase. Default is one
 * synchronized instance shared by the program, and changes stay in memory until Save is called.
 */
using System.Configuration;

namespace VitalsBridgeNetworkConfig.Properties
{
    /// <summary>
    /// The chosen VitalsBridge, kept per user.
    /// </summary>
    internal sealed class Settings : ApplicationSettingsBase
    {
        /// <summary>
        /// Synchronized wraps the single instance so that reads and writes from different threads
        /// are serialized.
        /// </summary>
        private static Settings defaultInstance = (Settings)Synchronized(new Settings());

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("0.0.0.0")]
        public string VBConnInfoIP
        {
            // The key string must equal the property name. When nothing was saved, the indexer
            // returns the DefaultSettingValue converted to the property type.
            get { return (string)this["VBConnInfoIP"]; }
            set { this["VBConnInfoIP"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("")]
        public string VBConnInfoName
        {
            get { return (string)this["VBConnInfoName"]; }
            set { this["VBConnInfoName"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public uint VBConnInfoSource
        {
            get { return (uint)this["VBConnInfoSource"]; }
            set { this["VBConnInfoSource"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("none")]
        public string VBConnInfoComPort
        {
            get { return (string)this["VBConnInfoComPort"]; }
            set { this["VBConnInfoComPort"] = value; }
        }
    }
}
