/*
 * Declares COM interop views of the Windows Firewall policy, rule and rule-collection interfaces,
 * plus two enums used by rule properties. Each interface declares only a subset of its members;
 * the _VtblGap methods reserve the skipped vtable slots so every declared member keeps its native
 * position. TypeIdentifier makes these types equivalent to other declarations with the same GUID,
 * or the same scope and name, so COM objects can be cast to them. The usual flow reads Rules from
 * a policy object, then enumerates the collection or calls Add with INetFwRule objects whose
 * properties set name, application, protocol, direction, interface types, enabled state and
 * action.
 */
namespace NetFwTypeLib
{
    [System.Runtime.InteropServices.ComImport]
    [System.Runtime.InteropServices.Guid("98325047-C671-4174-8D81-DEFCD3F03186")]
    [System.Runtime.InteropServices.TypeIdentifier]
    public interface INetFwPolicy2
    {
        /// <summary>
        /// This reserves 11 slots, so Rules binds to the twelfth method after the IDispatch methods
        /// that a dual ComImport interface implies.
        /// </summary>
        void _VtblGap1_11();
        /// <summary>
        /// Only a getter is declared here, and it returns the rule collection as a COM interface
        /// pointer.
        /// </summary>
        [System.Runtime.InteropServices.DispId(7)]
        INetFwRules Rules
        {
            [System.Runtime.InteropServices.DispId(7)]
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
        }


    }

    [System.Runtime.InteropServices.ComImport]
    [System.Runtime.InteropServices.Guid("AF230D27-BABA-4E42-ACED-F524F22CFCE2")]
    [System.Runtime.InteropServices.TypeIdentifier]
    public interface INetFwRule
    {
        /// <summary>
        /// Each getter and each setter takes its own vtable slot, which is why the gaps below are
        /// counted in slots, not properties.
        /// </summary>
        [System.Runtime.InteropServices.DispId(1)]
        string Name
        {
            // Strings cross as BSTR in both directions, matching the COM string type.
            [System.Runtime.InteropServices.DispId(1)]
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            [System.Runtime.InteropServices.DispId(1)]
            [param: System.Runtime.InteropServices.In]
            [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            set;
        }
        /// <summary>
        /// Skips two slots between Name and ApplicationName.
        /// </summary>
        void _VtblGap1_2();
        [System.Runtime.InteropServices.DispId(3)]
        string ApplicationName
        {
            [System.Runtime.InteropServices.DispId(3)]
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            [System.Runtime.InteropServices.DispId(3)]
            [param: System.Runtime.InteropServices.In]
            [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            set;
        }
        /// <summary>
        /// Skips two slots between ApplicationName and Protocol.
        /// </summary>
        void _VtblGap2_2();
        [System.Runtime.InteropServices.DispId(5)]
        int Protocol
        {
            [System.Runtime.InteropServices.DispId(5)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            [System.Runtime.InteropServices.DispId(5)]
            [param: System.Runtime.InteropServices.In]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            set;
        }
        /// <summary>
        /// Skips ten slots before Direction, which carries DispId 11.
        /// </summary>
        void _VtblGap3_10();
        [System.Runtime.InteropServices.DispId(11)]
        NET_FW_RULE_DIRECTION_ Direction
        {
            [System.Runtime.InteropServices.DispId(11)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            [System.Runtime.InteropServices.DispId(11)]
            [param: System.Runtime.InteropServices.In]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            set;
        }
        void _VtblGap4_2();
        [System.Runtime.InteropServices.DispId(13)]
        string InterfaceTypes
        {
            [System.Runtime.InteropServices.DispId(13)]
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            [System.Runtime.InteropServices.DispId(13)]
            [param: System.Runtime.InteropServices.In]
            [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            set;
        }
        [System.Runtime.InteropServices.DispId(14)]
        bool Enabled
        {
            [System.Runtime.InteropServices.DispId(14)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            [System.Runtime.InteropServices.DispId(14)]
            [param: System.Runtime.InteropServices.In]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            set;
        }
        /// <summary>
        /// Skips six slots between Enabled and Action.
        /// </summary>
        void _VtblGap5_6();
        [System.Runtime.InteropServices.DispId(18)]
        NET_FW_ACTION_ Action
        {
            [System.Runtime.InteropServices.DispId(18)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            [System.Runtime.InteropServices.DispId(18)]
            [param: System.Runtime.InteropServices.In]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            set;
        }


    }

    [System.Runtime.InteropServices.ComImport]
    [System.Runtime.InteropServices.Guid("9C4C6277-5027-441E-AFAE-CA1F542DA009")]
    [System.Runtime.InteropServices.TypeIdentifier]
    public interface INetFwRules : System.Collections.IEnumerable
    {
        /// <summary>
        /// Skips one slot ahead of Add, so Add lands at its native position in the collection.
        /// </summary>
        void _VtblGap1_1();
        [System.Runtime.InteropServices.DispId(2)]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        void Add([System.Runtime.InteropServices.In] [System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)] INetFwRule rule);


        void _VtblGap2_2();
        /// <summary>
        /// DispId -4 marks the COM new-enum member. The custom marshaler wraps the returned COM
        /// enumerator as a .NET IEnumerator, and new hides the inherited IEnumerable method, so
        /// foreach over the rules goes through this slot.
        /// </summary>
        [System.Runtime.InteropServices.DispId(-4)]
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
        new System.Collections.IEnumerator GetEnumerator();
    }

    /// <summary>
    /// Members count from 0: BLOCK is 0, ALLOW is 1 and MAX is 2.
    /// </summary>
    [System.Runtime.InteropServices.TypeIdentifier("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_ACTION_")]
    public enum NET_FW_ACTION_
    {
        NET_FW_ACTION_BLOCK,
        NET_FW_ACTION_ALLOW,
        NET_FW_ACTION_MAX
    }

    /// <summary>
    /// Directions start at 1, so IN is 1, OUT is 2 and MAX is 3; 0 is not a member.
    /// </summary>
    [System.Runtime.InteropServices.TypeIdentifier("58fbcf7c-e7a9-467c-80b3-fc65e8fcca08", "NetFwTypeLib.NET_FW_RULE_DIRECTION_")]
    public enum NET_FW_RULE_DIRECTION_
    {
        NET_FW_RULE_DIR_IN = 1,
        NET_FW_RULE_DIR_OUT,
        NET_FW_RULE_DIR_MAX
    }
}
