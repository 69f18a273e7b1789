''' <summary>
''' A form whose two clickable labels, lblOK and lblAnnulla, both simply close it, so each dismisses
''' the form identically.
''' </summary>
Public Class FrmProperty
    Private Sub lblOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOK.Click
        Me.Close()
    End Sub

    Private Sub lblAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAnnulla.Click
        Me.Close()
    End Sub
End Class
