''' <summary>
''' Orders ListView rows by the text of one column.
''' </summary>
Public Class ListViewItemComparer
    Implements IComparer

    Private ReadOnly Kolumn As Integer

    Public Sub New(ByVal column As Integer)
        Kolumn = column
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return String.Compare(CType(x, ListViewItem).SubItems(Kolumn).Text, CType(y, ListViewItem).SubItems(Kolumn).Text)
    End Function
End Class
