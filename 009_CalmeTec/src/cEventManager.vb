Public Class cEventManager
	''' <summary>
	''' Visualizza il form in modo modale
	''' </summary>
	''' <param name="OwnerForm"></param>
	''' <remarks></remarks>
    Public Shared Sub Main(Optional ByVal OwnerForm As System.Windows.Forms.Form = Nothing)

        Dim fbrma As New FrmMain()

        ' With no owner the form opens modal; an owner that is not an MDI container gets nothing
        ' shown.
        If (OwnerForm Is Nothing) Then
			'Mostra modale
			fbrma.ShowDialog()
			fbrma.Dispose()

        Else
			'Visualizza dentro una Mdi
			If OwnerForm.IsMdiContainer Then
				fbrma.MdiParent = OwnerForm
				fbrma.WindowState = FormWindowState.Maximized

				' The owner's menu must have at least one top-level item; the form's File menu is
				' merged into the first.
				Dim ownerMenu As MainMenu = OwnerForm.Menu.GetMainMenu()
				MergeMenuItem(ownerMenu.MenuItems.Item(0), fbrma.mnuFile)

				fbrma.Show()
			End If
		End If
	End Sub

End Class
