Imports System, System.Data, System.Collections, System.Globalization


Public Class RowItemComparer
    Implements IComparer

    Public CompareFieldName As String = ""

    Public Sub New(ByVal FieldName As String)
        CompareFieldName = FieldName
    End Sub

    ' Defines the methods that compare two objects.
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                Implements IComparer.Compare
        ' Casts both arguments to DataRow and compares their CompareFieldName values through the
        ' first value's IComparable; both values need the same type, and a DBNull first value
        ' fails the cast.
        Return DirectCast(DirectCast(x, DataRow)(CompareFieldName), IComparable). _
                        CompareTo(DirectCast(y, DataRow)(CompareFieldName))
    End Function

End Class
