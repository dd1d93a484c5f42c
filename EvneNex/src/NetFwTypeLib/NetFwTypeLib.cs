using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace NetFwTypeLib
{
    /// <summary>
    /// The Guid must equal the COM interface id of the rules collection. TypeIdentifier lets the
    /// runtime treat this as the same type as any other NetFwTypeLib declaration with that id.
    /// DispId -4 marks the collection enumerator, and the custom marshaler wraps the COM enumerator
    /// as an IEnumerator, so the rules can be walked with foreach.
    /// </summary>
    [CompilerGenerated]
    [Guid("9C4C6277-5027-441E-AFAE-CA1F542DA009")]
    [ComImport]
    public interface INetFwRules : IEnumerable
    {
        //
        // Summary:
        //     Creates an enumerator for firewall rule collections.
        [DispId(-4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        IEnumerator GetEnumerator();
        //
        // Summary:
        //     Removes a firewall rule.
        //
        // Parameters:
        //   Name:
        //     A string value that contains the name of the firewall rule to remove.
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(3)]
        void Remove([MarshalAs(UnmanagedType.BStr)][In] string Name);
    }
    /// <summary>
    /// TypeIdentifier pairs the type library id with the full type name; changing either breaks
    /// type equivalence with other copies.
    /// </summary>
    [CompilerGenerated]
    public enum NET_FW_IP_PROTOCOL_
    {
        /// <summary>
        /// Values are the IP protocol numbers for TCP and UDP.
        /// </summary>
        NET_FW_IP_PROTOCOL_TCP = 6,
        NET_FW_IP_PROTOCOL_UDP = 17,
        /// <summary>
        /// 256 is above the largest protocol number, 255, so it cannot match a real protocol.
        /// </summary>
        NET_FW_IP_PROTOCOL_ANY = 256
    }
    [Guid("C0E9D7FA-E07E-430A-B19A-090CE82D92E2")]
    [CompilerGenerated]
    [ComImport]
    public interface INetFwOpenPorts : IEnumerable
    {
        //
        // Summary:
        //     Adds an open port to the collection.
        //
        // Parameters:
        //   Port:
        //     An INetFwOpenPort interface that represents an open port on the local computer.
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Add([In][MarshalAs(UnmanagedType.Interface)] INetFwOpenPort Port);
    }
    [CompilerGenerated]
    public enum NET_FW_SCOPE_
    {
        /// <summary>
        /// Implicit values run from 0 to 3; MAX marks the end, not a usable scope.
        /// </summary>
        NET_FW_SCOPE_ALL,
        NET_FW_SCOPE_LOCAL_SUBNET,
        NET_FW_SCOPE_CUSTOM,
        NET_FW_SCOPE_MAX
    }
    [CompilerGenerated]
    public enum NET_FW_IP_VERSION_
    {
        NET_FW_IP_VERSION_V4 = 0,
        NET_FW_IP_VERSION_V6 = 1,
        NET_FW_IP_VERSION_ANY = 2,
        /// <summary>
        /// MAX is 3, one past ANY.
        /// </summary>
        NET_FW_IP_VERSION_MAX = 3
    }
    /// <summary>
    /// Only Name is declared; its DispId 1 must match the COM rule object.
    /// </summary>
    [Guid("AF230D27-BABA-4E42-ACED-F524F22CFCE2")]
    [CompilerGenerated]
    [ComImport]
    public interface INetFwRule
    {
        //
        // Summary:
        //     Gets or sets the friendly name of the firewall rule.
        //
        // Returns:
        //     A string value that contains the name of the firewall rule.
        [DispId(1)]
        string Name
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            [DispId(1)]
            set;
        }
    }
    [Guid("174A0DDA-E9F9-449D-993B-21AB667CA456")]
    [CompilerGenerated]
    [ComImport]
    public interface INetFwProfile
    {
        //
        // Summary:
        //     Gets a collection of firewall ports that are globally open.
        //
        // Returns:
        //     An INetFwOpenPorts interface that represents a collection of firewall ports.
        [DispId(8)]
        INetFwOpenPorts GloballyOpenPorts
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(8)]
            get;
        }
    }
    /// <summary>
    /// CurrentProfile yields one profile object; INetFwPolicy2 reports the active profile types as
    /// flags.
    /// </summary>
    [Guid("D46D2478-9AC9-4008-9DC7-5563CE5536CC")]
    [CompilerGenerated]
    [ComImport]
    public interface INetFwPolicy
    {
        //
        // Summary:
        //     Gets the current firewall profile that is active on the local pc or the Group
        //     Policy Object.
        //
        // Returns:
        //     An INetFwProfile interface that represents the firewall profile settings that
        //     are active on the computer.
        [DispId(1)]
        INetFwProfile CurrentProfile
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(1)]
            get;
        }
    }
    [Guid("98325047-C671-4174-8D81-DEFCD3F03186")]
    [CompilerGenerated]
    [ComImport]
    public interface INetFwPolicy2
    {
        //
        // Summary:
        //     Gets a collection of firewall rules that are applied to the local computer or
        //     the Group Policy Object.
        //
        // Returns:
        //     An INetFwRules interface that represents the firewall rules that are applied
        //     to the local firewall or Group Policy Object.
        [DispId(7)]
        INetFwRules Rules
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            [DispId(7)]
            get;
        }

        //
        // Summary:
        //     Gets the network profiles that are currently active on the local computer or
        //     the Group Policy Object.
        //
        // Returns:
        //     A NET_FW_PROFILE_TYPE2_ integer that represents the network profiles that are
        //     currently active on the computer.
        [DispId(1)]
        int CurrentProfileTypes
        {
            // Several profile types can be active together, so the int is a set of flags; test
            // bits instead of comparing for equality.
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(1)]
            get;
        }
    }
}
