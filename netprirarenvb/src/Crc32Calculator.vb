''' <summary>
''' Computes the standard reflected CRC-32 (polynomial EDB88320) of a string's characters: the
''' 256-entry lookup table is built on first use, and each character then takes one table lookup.
''' ComputeCrc wraps update_crc with the all-ones start value and the final inversion.
''' </summary>
Public Class Crc32Calculator
    Dim crc_table(256) As Long
    Dim crc_table_computed As Integer = 0

    Sub make_crc_table()
        Dim n As Integer
        Dim k As Integer
        Dim c As Integer

        For n = 0 To 256 - 1
            c = n
            For k = 0 To 8 - 1
                If c And 1 Then
                    ' Integer >> is an arithmetic shift, so the mask clears the copied sign bit;
                    ' for n = 1 the eight rounds give 77073096.
                    c = &HEDB88320 Xor ((c >> 1) And &H7FFFFFFF)
                Else
                    c = ((c >> 1) And &H7FFFFFFF)
                End If
            Next k
            crc_table(n) = c
        Next n
        crc_table_computed = 1
    End Sub

    Function update_crc(ByVal crc As Integer, ByVal buf As String, ByVal len As Long) As Integer
        Dim c As Integer = crc
        Dim n As Integer

        If crc_table_computed = 0 Then
            make_crc_table()
        End If

        For n = 0 To len - 1
            c = crc_table((c Xor Asc(buf.Chars(n))) And 255) Xor ((c >> 8) And &HFFFFFF)
        Next n

        Return (c)
    End Function

    Function ComputeCrc(ByVal buf As String, ByVal len As Long) As Integer
        ComputeCrc = update_crc(&HFFFFFFFF, buf, len) Xor &HFFFFFFFF
    End Function

End Class
