' Computes a 16-bit ones'-complement checksum over an array of UInt16 words, using explicit-layout
' union structures whose Int32 field accumulates the sum.
Imports System.Data.SqlClient
Imports System.Data.Odbc

Imports System.Runtime.InteropServices

Namespace SyvoNia
Module MCheckSum

    ''' <summary>
    ''' Adds the first size words, folds the carries back into the low 16 bits and inverts the
    ''' result. For example, &amp;HFFFF plus &amp;H0002 is &amp;H10001, which folds to 2 and gives
    ''' &amp;HFFFD. When size is 0 the result is &amp;HFFFF.
    ''' </summary>
    Public Function Calculate(ByRef buffer() As UInt16, ByVal size As Integer) As UInt16

        Dim index As Integer = 0

        Dim checksum As New UNION_INT32

        While size > 0

            checksum.w32 += Convert.ToInt32(buffer(index))
            index += 1
            size -= 1

        End While

        ' Add the 2 16 bit halves and the carry that might occur
        checksum.w32 = (checksum.w32 >> 16) + (checksum.w32 And &HFFFF)
        checksum.w32 += (checksum.w32 >> 16)

        ' The bit-wise inverse of the above is the checksum.

        Return Convert.ToUInt16((checksum.w32 And &HFFFF) Xor &HFFFF)

    End Function
    <StructLayout(LayoutKind.Explicit)> _
    Structure UNION_INT16
        <FieldOffset(0)> _
        Dim lsb As Byte

        <FieldOffset(1)> _
        Dim msb As Byte

        <FieldOffset(0)> _
        Dim w16 As Int16
    End Structure

    <StructLayout(LayoutKind.Explicit)> _
    Structure UNION_INT32
        <FieldOffset(0)> _
        Dim lsw As UNION_INT16

        <FieldOffset(2)> _
        Dim msw As UNION_INT16

        <FieldOffset(0)> _
        Dim w32 As Int32
    End Structure

End Module
End Namespace
