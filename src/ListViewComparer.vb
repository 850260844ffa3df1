''' <summary>
''' Orders ListView items by the text of one column; when both texts are numbers they are
''' compared as numbers, so 9 comes before 10.
''' </summary>
Public Class ListViewComparer
    Implements IComparer

    Private ReadOnly column As Integer
    Private ReadOnly order As SortOrder

    Public Sub New(ByVal column As Integer, ByVal order As SortOrder)
        Me.column = column
        Me.order = order
    End Sub

    ''' <summary>
    ''' Form1.ServiceMenuAndProcesses.vb imports System.Data.SqlClient, so the SortOrder it passes
    ''' is that enum.
    ''' </summary>
    Public Sub New(ByVal column As Integer, ByVal order As System.Data.SqlClient.SortOrder)
        Me.New(column, If(order = System.Data.SqlClient.SortOrder.Descending, SortOrder.Descending, SortOrder.Ascending))
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim a As String = CellText(x)
        Dim b As String = CellText(y)
        Dim na, nb As Double
        Dim result As Integer
        If Double.TryParse(a, na) AndAlso Double.TryParse(b, nb) Then
            result = na.CompareTo(nb)
        Else
            result = String.Compare(a, b, StringComparison.CurrentCultureIgnoreCase)
        End If
        If order = SortOrder.Descending Then result = -result
        Return result
    End Function

    Private Function CellText(ByVal item As Object) As String
        Dim lvi As ListViewItem = CType(item, ListViewItem)
        If column < lvi.SubItems.Count Then Return lvi.SubItems(column).Text
        Return String.Empty
    End Function
End Class
