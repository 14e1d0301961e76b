using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Management;

namespace NetFwTypeLib
{
    //
    // Summary:
    //     Encapsulates methods for setting firewall rules for a specific application and
    //     port.
    [Guid("AF230D27-BABA-4E42-ACED-F524F22CFCE2")]
    [ComImport]
    [TypeIdentifier]
    public interface INetFwRule
    {
        //
        // Summary:
        //     Gets or sets the name of the firewall rule.
        [DispId(1)]
        string Name
        {
            // MarshalAs BStr makes the marshaller convert the COM BSTR to and from a .NET string.
            [DispId(1)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            // The setter takes its value as an In-only BSTR, so the COM side does not write back
            // to the managed string.
            [DispId(1)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        void _VtblGap1_2();
        //
        // Summary:
        //     Gets or sets the path of the application to which the rule applies.
        [DispId(3)]
        string ApplicationName
        {
            [DispId(3)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(3)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }

        void _VtblGap2_14();
        //
        // Summary:
        //     Gets or sets the traffic direction to which the firewall rule applies.
        [DispId(11)]
        NET_FW_RULE_DIRECTION_ Direction
        {
            // The direction is passed as the enum's int value. Only 1 (in) and 2 (out) are
            // directions, and 3 is the MAX sentinel.
            [DispId(11)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(11)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            set;
        }
        void _VtblGap3_2();
        //
        // Summary:
        //     Gets or sets the network interface types to which the firewall rule applies. Use
        //     "All" to leave the application open on all network interfaces.
        [DispId(13)]
        string InterfaceTypes
        {
            // The interface type is a plain string such as "All". It is not checked on the .NET
            // side, so a bad value fails only when the COM call is made.
            [DispId(13)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(13)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        //
        // Summary:
        //     Gets or sets a value that indicates whether the rule is enabled.
        [DispId(14)]
        bool Enabled
        {
            // Setting this to false keeps the rule in the policy but leaves it inactive.
            [DispId(14)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(14)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            set;
        }


        void _VtblGap4_6();
        //
        // Summary:
        //     Gets or sets whether matching traffic is allowed or blocked.
        [DispId(18)]
        NET_FW_ACTION_ Action
        {
            // Allow is 1 and Block is 0. MAX is not a usable action.
            [DispId(18)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(18)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            set;
        }
    }
}
