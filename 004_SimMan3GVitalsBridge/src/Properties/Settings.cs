/*
 * Per-user settings of the bridge. They cover how the VitalsBridge is reached (IP address, name,
 * serial port, baud rate, UDP port and link source) and which named SpO2, CO2 and temperature
 * calibrations are selected. Each property reads and writes its value by key through
 * ApplicationSettingsBase and falls back to its DefaultSettingValue when nothing was saved.
 * Default is one synchronized instance, and MainForm saves it when it closes.
 */
using System.Configuration;

namespace SimMan3GVitalsBridge.Properties
{
    /// <summary>
    /// The VitalsBridge connection and the selected calibrations, kept per user.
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

        /// <summary>
        /// Each key string must equal its property name; a mismatch throws
        /// SettingsPropertyNotFoundException on first access.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("0.0.0.0")]
        public string VBConnInfoIP
        {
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
        [DefaultSettingValue("none")]
        public string VBConnInfoComPort
        {
            get { return (string)this["VBConnInfoComPort"]; }
            set { this["VBConnInfoComPort"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("0")]
        public uint VBConnInfoSource
        {
            get { return (uint)this["VBConnInfoSource"]; }
            set { this["VBConnInfoSource"] = value; }
        }

        /// <summary>
        /// Default strings are converted to the property type, so "57600" becomes the int 57600 and
        /// "0" becomes the uint 0.
        /// </summary>
        [UserScopedSetting]
        [DefaultSettingValue("57600")]
        public int VBComPortBaudRate
        {
            get { return (int)this["VBComPortBaudRate"]; }
            set { this["VBComPortBaudRate"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("14996")]
        public int VitalsBridgeUDPPort
        {
            get { return (int)this["VitalsBridgeUDPPort"]; }
            set { this["VitalsBridgeUDPPort"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("Default (Nellcor generic)")]
        public string SpO2Selection
        {
            get { return (string)this["SpO2Selection"]; }
            set { this["SpO2Selection"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("Default")]
        public string CO2Selection
        {
            get { return (string)this["CO2Selection"]; }
            set { this["CO2Selection"] = value; }
        }

        [UserScopedSetting]
        [DefaultSettingValue("Default")]
        public string TemperatureSelection
        {
            get { return (string)this["TemperatureSelection"]; }
            set { this["TemperatureSelection"] = value; }
        }
    }
}
