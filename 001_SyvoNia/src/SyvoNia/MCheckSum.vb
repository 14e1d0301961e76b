' Computes a 16-bit one's-complement checksum over UInt16 words, using explicit-layout structures
' to read the two 16-bit halves of a 32-bit sum without shifting.
Namespace SyvoNia
Module MCheckSum
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)> _
    Public Structure UNION_INT16
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public lsb As Byte
        <System.Runtime.InteropServices.FieldOffset(1)> _
        Public msb As Byte
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public w16 As Int16
    End Structure

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)> _
    Public Structure UNION_INT32
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public lsw As UNION_INT16
        <System.Runtime.InteropServices.FieldOffset(2)> _
        Public msw As UNION_INT16
        <System.Runtime.InteropServices.FieldOffset(0)> _
        Public w32 As Int32
    End Structure

    Function Calculate(ByRef buffer() As UInt16, ByVal size As Integer) As UInt16
        Dim ptr As Integer = 0
        Dim v As UNION_INT32


        While (size > 0)
            v.w32 += CInt(buffer(ptr))
            ptr += 1
            size -= 1
        End While

        ' Folds the high half into the low half so carries wrap around, then adds any carry from
        ' that fold and complements the low half. Example: words FFFF and 0002 sum to 10001;
        ' folding gives 1+1=2; result FFFD.
        v.w32 = (v.msw.w16 And &HFFFF) + (v.lsw.w16 And &HFFFF)
        v.w32 = v.w32 + v.msw.w16
        Calculate = Convert.ToUInt16((v.lsw.w16 And &HFFFF) Xor &HFFFF)
    End Function
End Module
End Namespace
