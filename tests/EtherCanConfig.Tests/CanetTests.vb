Imports System.IO

''' <summary>
''' Jobs 9 to 14: FrmCANet against the CANet stand-in at 127.0.0.2.
''' </summary>
Public Class CanetTests
    ''' <summary>
    ''' CanetStub listens on port 22080 at this loopback address, and Open points the form at the
    ''' same address.
    ''' </summary>
    Private Const Ip As String = "127.0.0.2"

    ''' <summary>
    ''' Opens FrmCANet as Gloable.main does once the dialog named the stand-in's address.
    ''' </summary>
    Private Shared Function Open() As FrmCANet
        ' The tests check the tree and the serial number right after Open returns, so connecting
        ' must be finished once Show has run. That is why the address has to be set before the
        ' form is created.
        Gloable.gDeviceIP = Ip
        Dim f As New FrmCANet
        f.Show()
        Return f
    End Function

    ''' <summary>
    ''' Values returns the second column of each row, in row order.
    ''' </summary>
    Private Shared Function Values(ByVal list As ListView) As String()
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(1).Text).ToArray()
    End Function

    <Fact>
    Public Sub ConnectInMode2ShowsTheTreeAndSerialNumber()
        ' Using disposes the stub, which closes its listener and clients, at the end of each test.
        ' The next test can then bind the same address and port again.
        Using s As New CanetStub(Ip, 2, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            Dim root = f.TreeViewDevices.Nodes("1")
            Assert.Equal(Ip, root.Text)
            Assert.Equal({"IP Address Info", "CAN1 Info", "CAN2 Info"}, root.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
            Assert.Equal("DeviceSN:CN123456789", f.labItems.Text)
            Assert.True(f.btnUpLoad.Enabled And f.btnDownLoad.Enabled And f.btnOpen.Enabled And f.btnSaveAs.Enabled)
            Assert.False(f.btnDownApp.Enabled)
            Assert.Empty(ui.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectInMode1EnablesOnlyTheFirmwareUpdate()
        Using s As New CanetStub(Ip, 1, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            Assert.True(f.btnDownApp.Enabled)
            Assert.False(f.btnUpLoad.Enabled Or f.btnDownLoad.Enabled Or f.btnOpen.Enabled Or f.btnSaveAs.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub UploadPutsEachParameterOfEachChannelInItsRow()
        Using s As New CanetStub(Ip, 2, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            f.btnUpLoad.PerformClick()
            Assert.Equal({"UpLoad Data Success!"}, ui.Messages)
            Assert.Equal({" 192. 168. 1. 20", " 255. 255. 255. 0", " 192. 168. 1. 1"}, Values(f.ListViewComm))
            ' The rows come in the order TCP port, baud, mode, filter count, which is Channels
            ' parameters 2, 1, 3, 4. Channel 1 therefore reads 4001, 500000, 0, 0.
            Assert.Equal({"4001", "500000", "0", "0"}, Values(f.ListViewCan1))
            Assert.Equal({"4002", "250000", "1", "2"}, Values(f.ListViewCan2))
        End Using
    End Sub

    <Fact>
    Public Sub UnansweredRequestStopsTheUpload()
        Using s As New CanetStub(Ip, 2, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            ' Mute is set only after Open, so connecting still gets its answers and only the
            ' upload goes unanswered.
            s.Mute = True
            f.btnUpLoad.PerformClick()
            Assert.Equal({"Upload Device Param Fault!"}, ui.Messages)
            Assert.Equal(0, f.ListViewCan1.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TreeShowsEachListAndAnEditMarksTheRow()
        Using s As New CanetStub(Ip, 2, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            f.btnUpLoad.PerformClick()
            Dim root = f.TreeViewDevices.Nodes("1")
            ' The child nodes are 0 for the address list, 1 for CAN1 and 2 for CAN2, matching the
            ' tree order checked in the first test.
            f.TreeViewDevices.SelectedNode = root.Nodes(2)
            Assert.True(f.ListViewCan2.Visible)
            Assert.False(f.ListViewCan1.Visible Or f.ListViewComm.Visible)
            f.TreeViewDevices.SelectedNode = root.Nodes(1)
            Assert.True(f.ListViewCan1.Visible)
            ' Row 2 is the mode row, whose uploaded value 0 comes from Channels(1, 3). Only the
            ' edited row is expected to turn red.
            f.ListViewCan1.Items(2).Selected = True
            Assert.Equal("0", f.txtComEdit.Text)
            f.txtComEdit.Text = "1"
            Assert.Equal(Drawing.Color.Red, f.ListViewCan1.Items(2).BackColor)
            Assert.NotEqual(Drawing.Color.Red, f.ListViewCan1.Items(1).BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadWritesTheListsAndKeepsUneditedValues()
        Using s As New CanetStub(Ip, 2, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            f.btnUpLoad.PerformClick()
            f.TreeViewDevices.SelectedNode = f.TreeViewDevices.Nodes("1").Nodes(0)
            f.ListViewComm.Items(0).Selected = True
            f.txtComEdit.Text = "10.1.2.3"
            f.btnDownLoad.PerformClick()
            Assert.Equal({"UpLoad Data Success!", "Download data Success!"}, ui.Messages)
            ' Only the edited address changes. Every channel value equals the stub's starting
            ' value, which shows that the unedited rows are written back as uploaded.
            Assert.Equal(New Byte() {10, 1, 2, 3}, s.Net(1))
            Assert.Equal(New UInteger() {500000, 4001, 0, 0, 250000, 4002, 1, 2}, {s.Channels(1, 1), s.Channels(1, 2), s.Channels(1, 3), s.Channels(1, 4), s.Channels(2, 1), s.Channels(2, 2), s.Channels(2, 3), s.Channels(2, 4)})
            ' A second upload reads back what the download stored in the stub.
            f.btnUpLoad.PerformClick()
            Assert.Equal("10.1.2.3", Values(f.ListViewComm)(0).Replace(" ", ""))
            Assert.Equal({"4002", "250000", "1", "2"}, Values(f.ListViewCan2))
            f.ListViewComm.Items(0).Selected = False
            f.ListViewComm.Items(1).Selected = True
            ' A mask with only three parts is expected to make the download fail. Messages(3) is
            ' the fourth message, after two uploads and one successful download.
            f.txtComEdit.Text = "255.255.0"
            f.btnDownLoad.PerformClick()
            Assert.StartsWith("Download data Fault!", ui.Messages(3))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsThenOpenRestoresTheLists()
        Using s As New CanetStub(Ip, 2, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            f.btnUpLoad.PerformClick()
            ' The assertion reads this file right after Save As, so the save is expected to have
            ' written here.
            Dim path As String = ui.TempFile(".cfg")
            f.btnSaveAs.PerformClick()
            Assert.Contains("[CAN2]", File.ReadAllText(path))
            ' The lists are emptied so that the values seen after Open can only have come from the
            ' saved file.
            f.ListViewCan1.Items.Clear()
            f.ListViewCan2.Items.Clear()
            f.btnOpen.PerformClick()
            ' Open adds no message of its own, so only the upload and Save As messages are
            ' present.
            Assert.Equal({"UpLoad Data Success!", "Save As Success!"}, ui.Messages)
            Assert.Equal({"4001", "500000", "0", "0"}, Values(f.ListViewCan1))
            Assert.Equal({"4002", "250000", "1", "2"}, Values(f.ListViewCan2))
            Assert.Equal(" 192. 168. 1. 20", f.TreeViewDevices.Nodes("1").Text)
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareUpdateLoadsTheFileIntoTheDevice()
        Using s As New CanetStub(Ip, 1, "CN123456789"), ui As New UiDriver
            ' The buffer holds 32800 bytes, which is 256 full 128-byte chunks plus 32. The stub's
            ' image length is the highest offset plus count, so the last chunk's count byte must
            ' read 32 for the whole-array comparison to pass. Seed 3 gives the same data on every
            ' run.
            Dim data(32799) As Byte
            Call New Random(3).NextBytes(data)
            File.WriteAllBytes(ui.TempFile(".bin"), data)
            Dim f = Open()
            f.btnDownApp.PerformClick()
            ' The serial number shown here comes from the stub's 0A 04 answer.
            Assert.Equal("DeviceSN:CN123456789", f.labSn.Text)
            f.btnOpenFile.PerformClick()
            Assert.Equal({"down app success"}, ui.Messages)
            Assert.Equal(data, s.Firmware.Bytes)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectButtonAsksAgainAndReconnects()
        Using s As New CanetStub(Ip, 2, "CN123456789"), ui As New UiDriver
            Dim f = Open()
            ' The answer is queued before the click because the click opens the connect dialog.
            ui.AnswerConnectDialog(Ip)
            f.btnConnect.PerformClick()
            ' Reconnecting is expected to replace the root node rather than add a second one.
            Assert.Equal(1, f.TreeViewDevices.Nodes.Count)
            Assert.True(f.btnUpLoad.Enabled)
            f.btnUpLoad.PerformClick()
            Assert.Equal({"UpLoad Data Success!"}, ui.Messages)
        End Using
    End Sub
End Class
