Imports System.Collections
Imports System.Windows.Forms
''' <summary>
''' Sorts ListView rows by the text of one column.
''' </summary>
Public Class ListViewColumnSorter
    Implements IComparer

    Private ColumnToSort As Integer
    Private OrderOfSort As SortOrder
    Private ObjectCompare As CaseInsensitiveComparer


    Public Sub New()

        ' Initialize the column to '0'.
        ColumnToSort = 0

        ' Initialize the sort order to 'ascending'.
        OrderOfSort = SortOrder.Ascending

        ' Initialize the CaseInsensitiveComparer object.
        ObjectCompare = New CaseInsensitiveComparer()
    End Sub


    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim compareResult As Integer
        Dim listviewX As ListViewItem
        Dim listviewY As ListViewItem

        On Error Resume Next

        ' Cast the objects to be compared to ListViewItem objects.
        listviewX = CType(x, ListViewItem)
        listviewY = CType(y, ListViewItem)

        Dim textX As String
        Dim textY As String

        ' Compare the two items.
        If listviewX.SubItems.Count <= ColumnToSort Then
            textX = ""

        Else
            textX = listviewX.SubItems(ColumnToSort).Text
        End If

        If listviewY.SubItems.Count <= ColumnToSort Then
            textY = ""
        Else
            textY = listviewY.SubItems(ColumnToSort).Text
        End If

        ' The comparison is ordinal and case-sensitive. For example, "B" (66) sorts before "a"
        ' (97).
        compareResult = String.CompareOrdinal(textX, textY)

        ' Calculate correct return value based on object comparison.
        If OrderOfSort = SortOrder.Ascending Then
            ' Ascending sort is selected, return normal result of compare operation.
            Compare = compareResult
        ElseIf OrderOfSort = SortOrder.Descending Then
            ' Descending sort is selected, return negative result of compare operation.
            Compare = (-compareResult)
        Else
            ' Return '0' to indicate that they are equal.
            Compare = 0
        End If
    End Function


    ''' <summary>
    ''' Index into SubItems. Column 0 is the item's own text.
    ''' </summary>
    Public Property SortColumn() As Integer
        Set(ByVal Value As Integer)
            ColumnToSort = Value
        End Set
        Get
            Return ColumnToSort
        End Get
    End Property

 
    Public Property Order() As SortOrder
        Set(ByVal Value As SortOrder)
            OrderOfSort = Value
        End Set
        Get
            Return OrderOfSort
        End Get
    End Property

End Class
