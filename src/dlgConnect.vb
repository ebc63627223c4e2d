Public Class dlgConnect

    ''' <summary>
    ''' The device IP address typed in the dialog.
    ''' </summary>
    Public ReadOnly Property ipAddress() As String
        Get
            Return txtIP.Text.Trim()
        End Get
    End Property

    Private Sub dlgConnect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If cmbCom.SelectedIndex < 0 Then
            cmbCom.SelectedIndex = 0
        End If
    End Sub
End Class
