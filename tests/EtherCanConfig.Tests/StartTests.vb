''' <summary>
''' Job 1: Gloable.main shows the connect dialog and opens the chosen device's form.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Builds an OnForm handler that fills the connect dialog with a device type index, an address
    ''' and the first COM entry, then clicks OK. Once a message has been recorded, the handler
    ''' closes the CANet form so main can return.
    ''' </summary>
    Private Shared Function Answer(ByVal ui As UiDriver, ByVal deviceType As Integer, ByVal ip As String) As Action(Of Form)
        Return Sub(f As Form)
                   Dim dlg As dlgConnect = TryCast(f, dlgConnect)
                   If dlg IsNot Nothing AndAlso dlg.Visible Then
                       dlg.cmbDeviceType.SelectedIndex = deviceType
                       dlg.txtIP.Text = ip
                       dlg.cmbCom.SelectedIndex = 0
                       dlg.OK_Button.PerformClick()
                   ElseIf TypeOf f Is FrmCANet AndAlso ui.Messages.Count > 0 Then
                       f.Close()
                   End If
               End Sub
    End Function

    <Fact>
    Public Sub NoDeviceTypeAsksForOneAndEnds()
        Using ui As New UiDriver
            ui.OnForm = Answer(ui, -1, "")
            Gloable.main()
            Assert.Equal({"Please select device!"}, ui.Messages)
            ' With no type chosen, main stops before setting the device type.
            Assert.Null(Gloable.gDeviceType)
        End Using
    End Sub

    <Fact>
    Public Sub CANetOpensItsFormAndReportsNoDevice()
        Using ui As New UiDriver
            ui.OnForm = Answer(ui, 2, "127.0.0.9")
            Gloable.main()
            Assert.Equal("CANet", Gloable.gDeviceType)
            Assert.Equal("127.0.0.9", Gloable.gDeviceIP)
            ' COM entry 0 is stored as number 1.
            Assert.Equal(1, Gloable.gComNum)
            Assert.Equal({"Device Connect Fault"}, ui.Messages)
        End Using
    End Sub
End Class
