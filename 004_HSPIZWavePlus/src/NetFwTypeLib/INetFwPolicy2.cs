using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Management;

namespace NetFwTypeLib
{
    //
    // Summary:
    //     Provides access to the firewall rules and profiles in the firewall policy.
    [Guid("98325047-C671-4174-8D81-DEFCD3F03186")]
    [ComImport]
    [TypeIdentifier]
    public interface INetFwPolicy2
    {
        void _VtblGap1_11();
        //
        // Summary:
        //     Gets the collection of firewall rules in the policy.
        [DispId(7)]
        INetFwRules Rules
        {
            // The DispId on the getter must match the DispId on the property, or late-bound calls
            // reach the wrong member.
            [DispId(7)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
    }
}
