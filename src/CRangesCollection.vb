''' <summary>
''' Keeps an ordered list of page ranges built from number pairs or from a text list, and answers
''' whether a page falls in any of them. The string form of Add splits the text and calls the pair
''' form once per piece.
''' </summary>
Class CRangesCollection
    ' ==========================================================================
    '                    RANGES LIST
    ' ==========================================================================
    Protected m_RangesList As New List(Of CRange)
    '
    Public Function GetItemsQuantity() As Integer
        Return m_RangesList.Count
    End Function
    '
    Public Function GetItem(ByVal i As Integer) As CRange
        ' An index outside 0 to count-1 raises ApplicationException.
        If i < 0 Or i >= GetItemsQuantity() Then
            Throw (New ApplicationException)
        End If
        Return m_RangesList(i)
    End Function
    '
    Public Sub Clear()
        m_RangesList.Clear()
    End Sub
    '
    Public Sub Add(ByVal nFirst As Integer, ByVal nLast As Integer)
        Dim RangeBuffer As New CRange
        '
        RangeBuffer.nFirst = nFirst
        RangeBuffer.nLast = nLast
        m_RangesList.Add(RangeBuffer)
    End Sub
    '
    Public Function GetSeparatorPosition(ByRef s As String, ByVal ch As Char) As Integer
        Dim n As Integer
        n = s.IndexOf(ch)
        ' Returns 0 both when ch is absent and when it is the first character; Add reads 0 as 'no
        ' separator, take the rest'.
        If n < 0 Then
            Return 0
        End If
        Return n
    End Function
    '
    ' ==========================================================================
    '  Function PullRangesStringValue
    '  - rcvs:
    '   sRange - page ranges list as a string like '1-3,5,7-9'
    ' ==========================================================================
    Public Sub Add(ByVal sRange As String)
        Dim i, n, nSep, nRangeStart, nRngSep As Integer
        Dim s, str1, str2 As String
        '
        nRangeStart = 0
        ' Semicolons are accepted as separators as well as commas.
        sRange = sRange.Replace(";", ",")   ' For statistic corrent useing and more lower error probability.
        ' Trace for '1-3;5': the text becomes '1-3,5'; the first piece '1-3' adds (1,3) and moves
        ' the start to 4; the second piece '5' has no comma, so it adds (5,5) and the start
        ' reaches 6, ending the loop.
        While (nRangeStart < sRange.Length)
            s = sRange.Substring(nRangeStart)
            nSep = GetSeparatorPosition(s, ","c)
            If (nSep = 0) Then nSep = s.Length
            s = s.Substring(0, nSep).ToLower
            ' 'all', in any case, becomes (0, -1), the open range that PrintPSFile sends to the
            ' printer directly.
            If (s = ("all")) Then
                Add(0, -1)
            Else
                nRngSep = s.IndexOf("-")
                If (nRngSep < 0) Then
                    ' A piece that is not a whole number makes Convert.ToInt32 throw; nothing here
                    ' catches it.
                    Add(Convert.ToInt32(s), Convert.ToInt32(s))
                Else
                    str1 = s.Substring(0, nRngSep)
                    str2 = s.Substring(nRngSep + 1, s.Length - nRngSep - 1)
                    Add(Convert.ToInt32(str1), Convert.ToInt32(str2))
                End If
            End If

            nRangeStart += nSep + 1
        End While
    End Sub
    '
    Public Function IsItemInCollection(ByVal nItemNum As Integer) As Boolean
        Dim RangeBuffer As CRange
        ' Returns True as soon as any range contains the page; an empty list gives False.
        For Each RangeBuffer In m_RangesList
            If RangeBuffer.IsItemInRange(nItemNum) Then
                Return True
            End If
        Next
        Return False
        '
    End Function

End Class
