' Stand-in for TelreLor.Foundation.Utilities.Crc32, part of the maker's general library TelreLor.Foundation, which
' can't be had: the standard CRC-32 (IEEE 802.3, reflected polynomial &HEDB88320, initial value and final XOR
' &HFFFFFFFF) of a text encoded with the given encoding. "123456789" in UTF-8 gives &HCBF43926.
Imports System.Text

Namespace TelreLor.Foundation.Utilities

    Public NotInheritable Class Crc32

        Private Shared ReadOnly FTable As UInteger() = CreateTable()

        Private Sub New()
        End Sub

        Public Shared Function Calculate(Text As String, Enc As Encoding) As UInteger
            Dim Crc As UInteger = &HFFFFFFFFUI
            For Each B As Byte In Enc.GetBytes(Text)
                Crc = FTable(CInt((Crc Xor B) And &HFFUI)) Xor (Crc >> 8)
            Next
            Return Not Crc
        End Function

        Private Shared Function CreateTable() As UInteger()
            Dim Table(255) As UInteger
            For I As Integer = 0 To 255
                Dim Value As UInteger = CUInt(I)
                For Bit As Integer = 1 To 8
                    Value = If((Value And 1UI) <> 0, (Value >> 1) Xor &HEDB88320UI, Value >> 1)
                Next
                Table(I) = Value
            Next
            Return Table
        End Function

    End Class

End Namespace
