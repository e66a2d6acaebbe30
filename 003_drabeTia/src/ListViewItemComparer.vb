''' <summary>
''' Compares ListView items by the text of the sub item in Column. Setting Column to the column
''' already sorted reverses the order; another column sorts ascending.
''' </summary>
Public Class ListViewItemComparer
    Implements IComparer

    Private vColumn As Integer = 0

    Public Property Order As SortOrder = SortOrder.Ascending

    Public Property Column As Integer
        Get
            Return vColumn
        End Get
        Set(ByVal value As Integer)
            If value = vColumn Then
                Order = If(Order = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending)
            Else
                vColumn = value
                Order = SortOrder.Ascending
            End If
        End Set
    End Property

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim vResult As Integer = String.Compare(getText(x), getText(y), StringComparison.CurrentCulture)
        Return If(Order = SortOrder.Descending, -vResult, vResult)
    End Function

    Private Function getText(ByVal pItem As Object) As String
        Dim vItem As ListViewItem = DirectCast(pItem, ListViewItem)
        If vColumn < vItem.SubItems.Count Then Return vItem.SubItems(vColumn).Text
        Return String.Empty
    End Function

End Class
