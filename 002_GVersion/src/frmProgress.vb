Friend Class frmProgress

	Private Sub frmProgress_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Replaces the designer title at load and appends the current year.
		Me.Text = "Flexible - © TORVOZO France S.A. 1999-" & Today.ToString("yyyy")
	End Sub
End Class
