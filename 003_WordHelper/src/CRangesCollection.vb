''' <summary>
''' One page range; a bound left out is -1.
''' </summary>
Friend Class CRange
    Public nFirst As Integer = -1
    Public nLast As Integer = -1
End Class

''' <summary>
''' Page ranges read from text such as "1-3,7-": "N" is pages N to N, "N-" runs to the last page,
''' "-M" starts at the first and "-" is the whole document.
''' </summary>
Friend Class CRangesCollection
    Private m_Ranges As New List(Of CRange)

    Public Sub Add(ByVal sRanges As String)
        For Each sItem As String In sRanges.Split(","c)
            sItem = sItem.Trim()
            If sItem.Length = 0 Then Continue For

            Dim Range As New CRange
            Dim nDash As Integer = sItem.IndexOf("-"c)
            If nDash < 0 Then
                Range.nFirst = Convert.ToInt32(sItem)
                Range.nLast = Range.nFirst
            Else
                Dim sFirst As String = sItem.Substring(0, nDash).Trim()
                Dim sLast As String = sItem.Substring(nDash + 1).Trim()
                If sFirst.Length > 0 Then Range.nFirst = Convert.ToInt32(sFirst)
                If sLast.Length > 0 Then Range.nLast = Convert.ToInt32(sLast)
            End If
            m_Ranges.Add(Range)
        Next
    End Sub

    Public Function GetItemsQuantity() As Integer
        Return m_Ranges.Count
    End Function

    Public Function GetItem(ByVal index As Integer) As CRange
        Return m_Ranges(index)
    End Function
End Class
