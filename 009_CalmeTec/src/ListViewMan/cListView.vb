' Fills a ListView from the first table of a DataSet and reads a ListView back into a DataTable,
' and supplies a comparer that orders ListView items by one column. PopolaGriglia takes the data
' column names from the grid's Tag, so the Tag must be set before it is called.
Imports System
Imports System.Math
Imports System.Collections
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Web

Imports System.Drawing.Image
Imports System.Drawing.Bitmap
Imports System.Drawing.Color
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Xml.XPath
Imports System.Xml.Xsl 

Imports System.Web.Mail

Namespace ListViewMan
Public Class cListView

	Public Shared Sub PopolaGriglia(ByVal Grid As ListView, ByVal DS As DataSet, Optional ByVal HideIID As Boolean = true)
		Dim IndexSelected As Integer
		Dim Line As String
        Dim ArrSource() As String


		if Not Grid.FocusedItem is Nothing Then
			IndexSelected = Grid.FocusedItem.Index
		End If

        ' The Tag holds "|"-separated column names: the first fills each item's text, and the rest
        ' fill its subitems in order.
        ArrSource = Split(Grid.Tag, "|")
		Grid.Items.Clear()

		For i As Integer = 0 To DS.tables(0).rows.count-1

			Line = "" & DS.tables(0).Rows(i).Item(ArrSource(0))
			Grid.Items.Add(Line)
			' The row's "iId" value goes into the item's Tag, so the DataSet must have that column
			' whenever HideIID is true.
			if HideIID then Grid.Items(i).Tag = DS.tables(0).Rows(i).Item("iId")

			For c As Integer = 1 To ArrSource.length-1
				Line= "" & DS.tables(0).Rows(i).Item(ArrSource(c))
				Grid.Items(i).SubItems.Add(Line)
			Next


		Next

		' Reselects the previously focused row if it still exists; with no focused item,
		' IndexSelected stays 0, so the first row is selected.
		if Grid.Items.count>IndexSelected then Grid.Items(IndexSelected).Selected = True
	End Sub	


	Public Shared Function GetDatatableFromGrid(Grid as ListView) As DataTable

		Dim t As Integer = 0
		Dim td As DataTable = New DataTable		
			
		' Each grid header becomes a string column, so every item needs at least as many subitems
		' as there are columns.
		for t = 0 to Grid.Columns.Count - 1
			td.Columns.Add(Grid.Columns(t).Text, GetType(String))
		next
		
		Dim riga As DataRow

		for t = 0 to Grid.Items.Count - 1
			riga = td.NewRow()
			
			for r As Integer = 0 to Grid.Columns.Count - 1
				riga.Item(r) = Grid.Items(t).SubItems(r).Text
			next

			td.Rows.Add(riga)
		next

		Return td
	End Function


End Class

Public Class ListViewItemComparer
	Implements IComparer

		Private M_ASC as Boolean
		Private col As Integer
		Public Sub New()
			col = 0
		End Sub
		Public Sub New(ByVal column As Integer, ByVal SortAsc as Boolean)
			col = column
		M_ASC=SortAsc
		End Sub
		Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

		Dim val1 as string=""
		Dim val2 as string=""
		
		Try
			' A date is reordered into a sortable string: "25/12/2023" becomes "20231225".
			If IsDate(CType(x, ListViewItem).SubItems(col).Text) Then
				 val1 = Right(CType(x, ListViewItem).SubItems(col).Text,4) & mid(CType(x, ListViewItem).SubItems(col).Text,4,2) & Left(CType(x, ListViewItem).SubItems(col).Text,2)
				 val2 =  Right(CType(y, ListViewItem).SubItems(col).Text,4) & mid(CType(y, ListViewItem).SubItems(col).Text,4,2) & Left(CType(y, ListViewItem).SubItems(col).Text,2)  
			ElseIf IsNumeric(CType(x, ListViewItem).SubItems(col).Text) and IsNumeric(CType(y, ListViewItem).SubItems(col).Text) Then	
				' Numbers are padded to eight digits so a string comparison matches numeric order:
				' 42 becomes "00000042".
				val1 = format(int(CType(x, ListViewItem).SubItems(col).Text), "00000000") 
				val2 = format(int(CType(y, ListViewItem).SubItems(col).Text),"00000000") 
			Else
				val1 = CType(x, ListViewItem).SubItems(col).Text
				val2 = CType(y, ListViewItem).SubItems(col).Text
			End If
		Catch Ex as Exception
		End Try	

		' Equal values return 0.
		If val1 = val2 Then Return 0
		' Both branches compare strings, so ascending and descending simply swap the returned
		' sign.
		If M_ASC Then
			If val1 > val2 Then Return 1
			Return - 1
		Else
			If val1 > val2 Then Return -1
			Return  1
		End If
		
		End Function
End Class

End Namespace
