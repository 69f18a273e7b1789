Imports System.Windows.Forms

''' <summary>
''' Module members are shared by the whole namespace without qualification.
''' </summary>
Module ModDeclarations

    Public clEvent As New cEventObject

    Public Enum IdOperation
        Open = 0
        Insert = 1
        Delete = 2
        ExportCurr = 3
        ExportApplication = 4
        ExportLog = 5
        Clear = 6
    End Enum

    ''' <summary>
    ''' Merges a child menu into an MDI menu. An item whose text matches (ignoring case) is merged
    ''' into the existing item. Any other item is inserted at its own index in the child menu, or
    ''' at the end of a shorter MDI menu. Separators ("-") are skipped.
    ''' </summary>
    Public Sub MergeMenuItem(ByVal MdiMenuItem As MenuItem, ByVal ChildMenuItem As MenuItem)
        For Each ChildItem As MenuItem In ChildMenuItem.MenuItems
            If Not ChildItem Is Nothing Then
                If ChildItem.Text <> ("-") Then
                    Dim bFound As Boolean
                    For Each MdiItem As MenuItem In MdiMenuItem.MenuItems
                        If UCase(MdiItem.Text) = UCase(ChildItem.Text) Then
                            MdiItem.MergeType = MenuMerge.MergeItems
                            MdiItem.MergeMenu(ChildItem)
                            bFound = True
                            Exit For
                        Else
                            bFound = False
                        End If
                    Next MdiItem
                    If Not bFound Then
                        MdiMenuItem.MenuItems.Add(Math.Min(ChildItem.Index, MdiMenuItem.MenuItems.Count), ChildItem)
                    End If
                End If
            End If
        Next ChildItem

    End Sub

End Module
