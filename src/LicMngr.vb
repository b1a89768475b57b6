''' <summary>
''' On load, appends the text returned by getPCinfos to TextBox1.
''' </summary>
Public Class LicMngr

    Private Sub LicMngr_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBox1.Text += getPCinfos()
    End Sub
End Class
