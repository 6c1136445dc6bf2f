Imports System.Security.Cryptography

''' <summary>
''' CRC-32 (IEEE 802.3, reflected polynomial EDB88320) as a HashAlgorithm. The hash is the four
''' bytes of the checksum, most significant first, so its hex form is the usual eight digits.
''' </summary>
Public Class CRC32
    Inherits HashAlgorithm

    Private Shared ReadOnly crcTable As UInteger() = BuildTable()
    Private crc As UInteger

    Public Sub New()
        HashSizeValue = 32
        Initialize()
    End Sub

    Private Shared Function BuildTable() As UInteger()
        Dim table(255) As UInteger
        For i As UInteger = 0 To 255
            Dim c As UInteger = i
            For k As Integer = 1 To 8
                c = If((c And 1UI) = 1UI, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            table(i) = c
        Next
        Return table
    End Function

    Public Overrides Sub Initialize()
        crc = &HFFFFFFFFUI
    End Sub

    Protected Overrides Sub HashCore(ByVal array() As Byte, ByVal ibStart As Integer, ByVal cbSize As Integer)
        For i As Integer = ibStart To ibStart + cbSize - 1
            crc = crcTable(CInt((crc Xor array(i)) And &HFFUI)) Xor (crc >> 8)
        Next
    End Sub

    Protected Overrides Function HashFinal() As Byte()
        Dim value As UInteger = crc Xor &HFFFFFFFFUI
        Return New Byte() {CByte(value >> 24), CByte((value >> 16) And &HFFUI), CByte((value >> 8) And &HFFUI), CByte(value And &HFFUI)}
    End Function
End Class
