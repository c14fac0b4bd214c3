namespace SimMan3GVitalsBridge
{
    public enum DeviceType
    {
        VitalsBridge
    }

    public enum DataStreamDirection
    {
        Incoming,
        Outgoing
    }

    public enum DeviceState
    {
        Invalid,
        Stopped,
        Initializing,
        Started
    }

    public enum DeviceClassType
    {
        Unknown
    }

    /// <summary>
    /// A new log entry starts as New, the default value.
    /// </summary>
    public enum DataLogEntryState
    {
        New,
        Read
    }

    public enum InvasivePressureType
    {
        ABP,
        CVP,
        PAP,
        ICP
    }

    /// <summary>
    /// None, the default, is the type before the user chooses one.
    /// </summary>
    public enum SelectedCalType
    {
        None,
        SpO2,
        CO2,
        Temperature
    }

    public enum ECGCompatiblityState
    {
        Unknown,
        Compatible,
        Incompatible
    }
}
