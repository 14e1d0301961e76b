using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using System.Management;
using System.Collections;

namespace NetFwTypeLib
{
    //
    // Summary:
    //     Encapsulates the set of rules related to your firewall policy.
    [Guid("9C4C6277-5027-441E-AFAE-CA1F542DA009")]
    [ComImport]
    [TypeIdentifier]
    public interface INetFwRules : IEnumerable
    {
        void _VtblGap1_1();
        //
        // Summary:
        //     Creates a new firewall rule.
        //
        // Parameters:
        //   rule:
        //     The INetFwRule implementation that sets the firewall for a specific application
        //     and port.
        [DispId(2)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Add([In][MarshalAs(UnmanagedType.Interface)] INetFwRule rule);

        void _VtblGap2_2();
        //
        // Summary:
        //     Enumerates the firewall rules.
        [DispId(-4)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        new IEnumerator GetEnumerator();
    }
}
