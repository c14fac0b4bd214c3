/*
 * Declares the COM interfaces and enum through which managed code reaches the Windows Firewall: a
 * policy exposes its rule collection, a rule carries its name, protocol, ports, profiles, enabled
 * state and action, and the collection adds a rule or removes one by name. Each interface is
 * matched to the system type by its GUID, so those strings must not change.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace NetFwTypeLib
{
    [TypeIdentifier("98325047-C671-4174-8D81-DEFCD3F03186", "NetFwTypeLib.INetFwPolicy2")]
    [CompilerGenerated]
    [ComImport]
    [Guid("98325047-C671-4174-8D81-DEFCD3F03186")]
    public interface INetFwPolicy2
    {
        /// <summary>
        /// Gives the rule collection that is used both to add a rule after install and to remove it
        /// before uninstall.
        /// </summary>
        [DispId(7)]
        INetFwRules Rules { [DispId(7)] [return: MarshalAs(UnmanagedType.Interface)] get; }
    }

    [TypeIdentifier("9C27C8DA-189B-4DDE-89F7-8B39A316782C", "NetFwTypeLib.INetFwRule2")]
    [Guid("9C27C8DA-189B-4DDE-89F7-8B39A316782C")]
    [CompilerGenerated]
    [ComImport]
    public interface INetFwRule2 : INetFwRule
    {
        [DispId(1)]
        string Name { [DispId(1)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(1)] [param: In] [param: MarshalAs(UnmanagedType.BStr)] set; }

        /// <summary>
        /// Takes an IP protocol number, for example 17 for UDP, as the installer sets it.
        /// </summary>
        [DispId(5)]
        int Protocol { [DispId(5)] get; [DispId(5)] [param: In] set; }

        [DispId(6)]
        string LocalPorts { [DispId(6)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(6)] [param: In] [param: MarshalAs(UnmanagedType.BStr)] set; }

        [DispId(14)]
        bool Enabled { [DispId(14)] get; [DispId(14)] [param: In] set; }

        /// <summary>
        /// Takes a bit mask of firewall profiles; the installer's value of 0x7fffffff sets all bits
        /// except the sign bit.
        /// </summary>
        [DispId(16)]
        int Profiles { [DispId(16)] get; [DispId(16)] [param: In] set; }

        [DispId(18)]
        NET_FW_ACTION_ Action { [DispId(18)] get; [DispId(18)] [param: In] set; }
    }

    /// <summary>
    /// The base of INetFwRule2 and the type that INetFwRules.Add takes; no member of its own is called.
    /// </summary>
    [TypeIdentifier("AF230D27-BABA-4E42-ACED-F524F22CFCE2", "NetFwTypeLib.INetFwRule")]
    [Guid("AF230D27-BABA-4E42-ACED-F524F22CFCE2")]
    [ComImport]
    [CompilerGenerated]
    public interface INetFwRule
    {
    }

    [TypeIdentifier("9C4C6277-5027-441E-AFAE-CA1F542DA009", "NetFwTypeLib.INetFwRules")]
    [Guid("9C4C6277-5027-441E-AFAE-CA1F542DA009")]
    [ComImport]
    [CompilerGenerated]
    public interface INetFwRules : System.Collections.IEnumerable
    {
        [DispId(2)]
        void Add([In][MarshalAs(UnmanagedType.Interface)] INetFwRule rule);

        [DispId(3)]
        void Remove([In] [MarshalAs(UnmanagedType.BStr)] string Name);
    }

    [TypeIdentifier("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_ACTION_")]
    public enum NET_FW_ACTION_
    {
        /// <summary>
        /// These values cross into COM as plain integers, so each must keep its number.
        /// </summary>
        NET_FW_ACTION_BLOCK = 0,
        NET_FW_ACTION_ALLOW = 1,
        NET_FW_ACTION_MAX = 2
    }
}
