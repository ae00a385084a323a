''' <summary>
''' Holds program-wide state (connection flag, SQL server name, log list) and helpers that turn
''' little-endian hex slices into decimal text: Reverse flips byte pairs, then ConvertPOSRHextoDec
''' reads them directly or byte-swaps a UInt32 with ReverseBytes.
''' </summary>
Module vars

    Public bolConn As Boolean
    Public svrsql, mIpaddr As String

    Public lstLog As New List(Of String)

End Module
Module VarsFunc

    Public Function ConvertPOSRHextoDec(value As String, Optional wrd As Integer = 4)

        Dim tmpCad As String

        tmpCad = Reverse(value)

        If tmpCad.StartsWith("F") Then
            tmpCad = CLng(Val("&H" & tmpCad)).ToString
        Else

            Try

                'convert hex to uint32
                value = value.PadRight(8, "0"c)
                ' Right padding turns "1027" into "10270000", giving 10000; more than eight digits
                ' or non-hex text returns "0".
                tmpCad = CStr((ReverseBytes(Convert.ToUInt32(value, 16), 4)))

            Catch ex As Exception

                tmpCad = 0

            End Try

        End If

        'Devolvemos el valor
        Return tmpCad

    End Function
    Public Function Reverse(ByVal theString As String) As String
        Dim hex() As String
        ' Pairs move as units: "A1B2C3" becomes "C3B2A1".
        ReDim hex((Len(theString) - 1) \ 2)
        Dim count As Integer
        For place = 1 To Len(theString) Step 2
            hex(count) = Mid(theString, place, 2)
            count += 1
        Next
        Array.Reverse(hex)
        Return String.Join("", hex)
    End Function
    Public Function ReverseBytes(value As UInt32, Optional wrd As Integer = 4) As UInt32
        If wrd = 4 Then
            Return (value And &HFFUI) << 24 Or (value And &HFF00UI) << 8 Or
                                            (value And &HFF0000UI) >> 8 Or
                                            (value And &HFF000000UI) >> 24
        ElseIf wrd = 2 Then
            ' &HAABBCCDD gives &HBBAA; any other wrd returns 0.
            Return (value And &HFF0000UI) >> 8 Or
                                            (value And &HFF000000UI) >> 24
        End If

    End Function

End Module
