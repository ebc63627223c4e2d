Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal windows that the forms open while a test drives them: a timer on the test's
''' own thread ticks inside their modal loops, records each message box's text and clicks it away,
''' gives FileAnswer to an Open or Save file dialog, and hands every other open form to OnForm.
''' </summary>
Public Class UiDriver
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public FileAnswer As String
    Public OnForm As Action(Of Form)
    Private ReadOnly mTempFiles As New List(Of String)
    Private WithEvents mTimer As New System.Windows.Forms.Timer With {.Interval = 30}
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    Public Sub New()
        mTimer.Start()
    End Sub

    Private Sub mTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name.Contains("MessageBox") Then
                If Not f.Visible Then Continue For
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", Flags).GetValue(f)))
                CType(f.GetType().GetField("buttons", Flags).GetValue(f), Button())(0).PerformClick()
            ElseIf f.GetType().Name = "DialogForm" Then
                Dim dlg As Object = f.GetType().GetField("owner", Flags).GetValue(f)
                Dim t As Type = GetType(FileDialog)
                CType(t.GetField("fileNameComboBox", Flags).GetValue(dlg), ComboBox).Text = FileAnswer
                CType(t.GetField("openSaveButton", Flags).GetValue(dlg), Button).PerformClick()
            ElseIf OnForm IsNot Nothing Then
                OnForm(f)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A new temporary path, given to the next file dialog and deleted at Dispose.
    ''' </summary>
    Public Function TempFile(ByVal extension As String) As String
        FileAnswer = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & extension)
        mTempFiles.Add(FileAnswer)
        Return FileAnswer
    End Function

    ''' <summary>
    ''' Answers the connect dialog with OK, after typing ip when one is given.
    ''' </summary>
    Public Sub AnswerConnectDialog(Optional ByVal ip As String = Nothing, Optional ByVal com As Integer = 1)
        OnForm = Sub(f)
                     Dim dlg As dlgConnect = TryCast(f, dlgConnect)
                     If dlg Is Nothing OrElse Not dlg.Visible Then Return
                     If ip IsNot Nothing Then dlg.txtIP.Text = ip
                     dlg.cmbCom.SelectedIndex = com - 1
                     dlg.OK_Button.PerformClick()
                 End Sub
    End Sub

    ''' <summary>
    ''' Pumps messages until the condition holds; False after the time runs out.
    ''' </summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 10000) As Boolean
        Dim start As Date = Now
        While Not condition()
            If (Now - start).TotalMilliseconds > ms Then Return False
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Stop()
        mTimer.Dispose()
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            f.Close()
        Next
        For Each path As String In mTempFiles
            IO.File.Delete(path)
        Next
    End Sub
End Class
