Imports System.Windows.Forms
Imports System.Collections

''' <summary>
''' Comparer meant for ListView.ListViewItemSorter. It sorts on one column, in the direction given
''' by Order.
''' </summary>
Public Class ListViewColumnSorter
    Implements IComparer


    ''' <summary>
    ''' Specifies the column to be sorted
    ''' </summary>
    Private ColumnToSort As Integer
    ''' <summary>
    ''' Specifies the order in which to sort (i.e. 'Ascending').
    ''' </summary>
    Private OrderOfSort As SortOrder
    ''' <summary>
    ''' Case insensitive comparer object
    ''' </summary>
    Private ObjectCompare As CaseInsensitiveComparer

    ''' <summary>
    ''' Class constructor.  Initializes various elements
    ''' </summary>
    Public Sub New()
        ' Initialize the column to '0'
        ColumnToSort = 0

        ' Initialize the sort order to 'none'
        OrderOfSort = SortOrder.None

        ' Initialize the CaseInsensitiveComparer object
        ObjectCompare = New CaseInsensitiveComparer()
    End Sub

    ''' <summary>
    ''' This method is inherited from the IComparer interface.  It compares the two objects passed using a case insensitive comparison.
    ''' </summary>
    ''' <param name="x">First object to be compared</param>
    ''' <param name="y">Second object to be compared</param>
    ''' <returns>The result of the comparison. "0" if equal, negative if 'x' is less than 'y' and positive if 'x' is greater than 'y'</returns>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim compareResult As Integer
		Dim listviewX As ListViewItem
		Dim listviewY As ListViewItem

        ' Any exception leaves the function without a Return, so the pair compares as 0.
        Try


            ' Cast the objects to be compared to ListViewItem objects
			listviewX = CType(x, ListViewItem)
			listviewY = CType(y, ListViewItem)


			' The number path is used only when both texts are numeric. Int drops fractions, so
			' "2.7" and "2.1" compare as equal.
			If IsNumeric(listviewX.SubItems(ColumnToSort).Text) and IsNumeric(listviewY.SubItems(ColumnToSort).Text) Then	
				compareResult = ObjectCompare.Compare(int(listviewX.SubItems(ColumnToSort).Text), int(listviewY.SubItems(ColumnToSort).Text))
			Else
				' Compare the two items
				compareResult = ObjectCompare.Compare(listviewX.SubItems(ColumnToSort).Text, listviewY.SubItems(ColumnToSort).Text)
			End If

            ' Calculate correct return value based on object comparison
            If (OrderOfSort = SortOrder.Ascending) Then
                ' Ascending sort is selected, return (normal) result of compare operation
                Return compareResult
            ElseIf (OrderOfSort = SortOrder.Descending) Then
                ' Descending sort is selected, return negative result of compare operation
                Return (-compareResult)
            Else
                ' Return '0' to indicate they are equal
                Return 0
            End If

        Catch Ex as Exception
        End Try
    End Function

    ''' <summary>
    ''' Gets or sets the number of the column to which to apply the sorting operation (Defaults to '0').
    ''' </summary>
    Public Property SortColumn() As Integer
        Set(ByVal Value As Integer)
            ' This must be a valid subitem index for every item. Otherwise each compare fails and
            ' returns 0.
            ColumnToSort = Value
        End Set
        Get
            Return ColumnToSort
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the order of sorting to apply (for example, 'Ascending' or 'Descending').
    ''' </summary>
    Public Property Order() As SortOrder
        Set(ByVal Value As SortOrder)
            ' With SortOrder.None, every pair compares equal. Setting this only stores the value
            ' and does not re-sort the list.
            OrderOfSort = Value
        End Set
        Get
            Return OrderOfSort
        End Get
    End Property
End Class
