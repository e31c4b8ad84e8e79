/*
 * Enumerations naming ushort codes read from WMI; SettingType drives the snapshot filtering in
 * Guest and in the management service.
 */
namespace System.Management.HyperV
{
    public enum SettingType : ushort
    {
        VirtualSystemCurrent = 3,
        VirtualSystemSnapshot = 5,
    }

    /// <summary>
    /// Steps by five from 0 to 30, matching the raw HealthState codes.
    /// </summary>
    public enum HealthStateOption : ushort
    {
        Unknown = 0,
        OK = 5,
        DegradedOrWarning = 10,
        MinorFailure = 15,
        MajorFailure = 20,
        CriticalFailure = 25,
        NonRecoverableError = 30,
    }

    public enum EnabledDefaultOption : ushort
    {
        Enabled = 2,
        Disabled = 3,
        NotApplicable = 5,
        EnabledButOffline = 6,
        NoDefault = 7,
    }

    public enum EnabledStateOption : ushort
    {
        Unknown = 0,
        Other = 1,
        Enabled = 2,
        Disabled = 3,
        ShuttingDown = 4,
        NotApplicable = 5,
        EnabledButOffline = 6,
        InTest = 7,
        Deferred = 8,
        Quiesce = 9,
        Starting = 10
    }

    public enum VirtualHardDiskType : ushort
    {
        Fixed = 2,
        Dynamic = 3,
        /// <summary>
        /// Has no explicit value, so it follows Dynamic and equals 4.
        /// </summary>
        Differencing
    }
}
