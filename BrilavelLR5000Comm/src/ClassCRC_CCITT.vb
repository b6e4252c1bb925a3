''' <summary>
''' Frame check sequence of a frame (RFC 1662 FCS-16: reflected CCITT polynomial &amp;H8408).
''' The sender complements the result and sends it low byte first; a receiver that runs the
''' check over the data and the two FCS bytes gets the good residue &amp;HF0B8.
''' </summary>
Friend NotInheritable Class ClassCRC_CCITT

    Private Const POLYNOMIAL As Integer = &H8408
    Private Const GOOD_FCS As Integer = &HF0B8

    Private Shared Function update(ByVal data() As Byte, ByVal start As Integer, ByVal len As Integer, ByVal fcs As Integer) As Integer
        For i As Integer = start To start + len - 1
            fcs = fcs Xor data(i)
            For bit As Integer = 0 To 7
                If (fcs And 1) <> 0 Then
                    fcs = (fcs >> 1) Xor POLYNOMIAL
                Else
                    fcs >>= 1
                End If
            Next
        Next
        Return fcs
    End Function

    ''' <summary>FCS of data(start) to data(start + len - 1), complemented, ready to send.</summary>
    Friend Shared Function CalcFCS(ByVal data() As Byte, ByVal start As Integer, ByVal len As Integer, ByVal fcs As Integer) As UShort
        Return CUShort(update(data, start, len, fcs) Xor &HFFFF)
    End Function

    ''' <summary>True when the block, whose last two bytes are the received FCS, passes.</summary>
    Friend Shared Function IsFCS_OK(ByVal data() As Byte, ByVal start As Integer, ByVal len As Integer, ByVal fcs As Integer) As Boolean
        Return len >= 2 AndAlso update(data, start, len, fcs) = GOOD_FCS
    End Function

End Class
