''' <summary>
''' Holds one page range, inclusive at both ends; a negative nLast leaves it open above nFirst.
''' </summary>
Class CRange
    Public nFirst As Integer
    Public nLast As Integer
    '
    Public Function IsItemInRange(ByVal nItemNum As Integer) As Boolean
        If nLast < 0 Then
            Return (nItemNum >= nFirst)
        End If
        Return (nItemNum >= nFirst) And (nItemNum <= nLast)
    End Function
End Class
