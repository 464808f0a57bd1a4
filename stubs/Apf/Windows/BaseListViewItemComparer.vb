' Stand-in for the framework library (Esri.Apf.Windows): sorts ListView items on one column,
' as dates when both texts are dates; sorting the same list on the same column again reverses it.

Namespace Esri.Apf.Windows

    Public Class BaseListViewItemComparer
        Implements IComparer

        ''' <summary>Per list name: the column sorted last and whether it went descending.</summary>
        Private Shared ReadOnly mLastSort As New Dictionary(Of String, KeyValuePair(Of Integer, Boolean))

        Private ReadOnly miSortColumn As Integer
        Private ReadOnly mbDescending As Boolean

        Public Sub New(ByVal sListViewName As String, ByVal iColumnCount As Integer, ByVal iSortColumn As Integer)
            miSortColumn = Math.Max(0, Math.Min(iSortColumn, iColumnCount - 1))
            Dim sKey As String = If(sListViewName, "")
            SyncLock mLastSort
                Dim last As KeyValuePair(Of Integer, Boolean)
                If mLastSort.TryGetValue(sKey, last) AndAlso last.Key = miSortColumn Then mbDescending = Not last.Value
                mLastSort(sKey) = New KeyValuePair(Of Integer, Boolean)(miSortColumn, mbDescending)
            End SyncLock
        End Sub

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim sX As String = ColumnText(x)
            Dim sY As String = ColumnText(y)
            Dim dX, dY As DateTime
            Dim iResult As Integer
            If DateTime.TryParse(sX, dX) AndAlso DateTime.TryParse(sY, dY) Then
                iResult = DateTime.Compare(dX, dY)
            Else
                iResult = String.Compare(sX, sY, StringComparison.CurrentCultureIgnoreCase)
            End If
            If mbDescending Then Return -iResult
            Return iResult
        End Function

        Private Function ColumnText(ByVal item As Object) As String
            Dim lvi As ListViewItem = TryCast(item, ListViewItem)
            If lvi Is Nothing OrElse miSortColumn >= lvi.SubItems.Count Then Return ""
            Return lvi.SubItems(miSortColumn).Text
        End Function

    End Class

End Namespace
