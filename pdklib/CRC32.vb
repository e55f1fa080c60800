Imports System.Security.Cryptography

''' <summary>
''' CRC-32 (reflected polynomial &amp;HEDB88320) as a hash algorithm; the hash is the 4 bytes of the
''' CRC in machine byte order.
''' </summary>
Public Class CRC32
    Inherits HashAlgorithm

    ''' <summary>
    ''' Built once for the type. Entry i is the register after byte value i is shifted through eight
    ''' steps, so entry 0 stays 0.
    ''' </summary>
    Private Shared ReadOnly Table As UInteger() = BuildTable()
    Private crc As UInteger

    Public Sub New()
        HashSizeValue = 32
        Initialize()
    End Sub

    Private Shared Function BuildTable() As UInteger()
        Dim result(255) As UInteger
        For i As UInteger = 0 To 255
            Dim value As UInteger = i
            For j As Integer = 1 To 8
                ' Each step shifts right one bit and XORs in the polynomial only when the bit
                ' shifted out was 1.
                value = If((value And 1UI) <> 0, (value >> 1) Xor &HEDB88320UI, value >> 1)
            Next
            result(i) = value
        Next
        Return result
    End Function

    Public Overrides Sub Initialize()
        ' The constructor calls this, so hashing starts from all ones.
        crc = &HFFFFFFFFUI
    End Sub

    Protected Overrides Sub HashCore(ByVal array() As Byte, ByVal ibStart As Integer, ByVal cbSize As Integer)
        For i As Integer = ibStart To ibStart + cbSize - 1
            ' The low byte of the register XOR the input byte picks a table entry, which is XORed
            ' into the register shifted right eight bits.
            crc = (crc >> 8) Xor Table(CInt((crc Xor array(i)) And &HFFUI))
        Next
    End Sub

    Protected Overrides Function HashFinal() As Byte()
        ' For empty input this gives Not &HFFFFFFFF = 0, so the hash is four zero bytes.
        Return BitConverter.GetBytes(Not crc)
    End Function
End Class
