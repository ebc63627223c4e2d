' Drives frmModbus through its gateway workflows against a local ModbusGatewayStub, all on the
' test thread, while UiDriver records message box texts and answers dialogs. Each device test
' builds the stub with Stub and opens the form with Open. When the configuration mode is used, the
' test waits in Connected until the upload button is enabled before clicking anything. List
' contents are compared as comma-joined cell strings from Cells, and byte results are read back
' from the stub's RecTable, SendTable, Comm and Firmware. The last tests call the table parsers
' and ReadINI directly, with no device.
Imports System.IO

''' <summary>
''' Jobs 2 to 8: frmModbus against the Modbus/Tcp-Can gateway stand-in at 127.0.0.1.
''' </summary>
Public Class ModbusTests
    Private Const Ip As String = "127.0.0.1"

    ''' <summary>
    ''' Opens frmModbus as Gloable.main does once the dialog named this address.
    ''' </summary>
    Private Shared Function Open(Optional ByVal ipAddress As String = Ip) As frmModbus
        ' The form takes its device address from this global, so it must be set before the form is
        ' built.
        Gloable.gDeviceIP = ipAddress
        Dim f As New frmModbus
        f.Show()
        Return f
    End Function

    Private Shared Function Connected(ByVal f As frmModbus) As frmModbus
        ' An enabled upload button marks a finished mode-2 connection; WaitFor pumps messages for
        ' up to its default 10 seconds, and the assert fails on timeout.
        Assert.True(UiDriver.WaitFor(Function() f.btnUpLoad.Enabled))
        Return f
    End Function

    Private Shared Function Cells(ByVal list As ListView) As String()
        ' Subitem 0 is the row's own text, so it is skipped; each row becomes its remaining column
        ' texts joined by commas, e.g. "0123,1,0,01,5".
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join(",", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Skip(1).Select(Function(s) s.Text))).ToArray()
    End Function

    ''' <summary>
    ''' Going by the two Connect tests, mode 2 gives the configuration tree and mode 1 gives only
    ''' the firmware update.
    ''' </summary>
    Private Shared Function Stub(Optional ByVal mode As Byte = 2) As ModbusGatewayStub
        Dim s As New ModbusGatewayStub(Ip, mode, "GW123456789")
        ' A count byte is followed by eight bytes per row, the ID first in little-endian order:
        ' &H78,&H56,&H34,&H12 uploads as 12345678 and &H23,1,0,0 as 0123.
        s.RecTable = {2, &H23, 1, 0, 0, 1, 0, 1, 5, &H78, &H56, &H34, &H12, 1, 0, &H10, 4}
        ' One eleven-byte row follows the count; &HE8,3 is 1000 in little-endian order, the last
        ' column of the uploaded row.
        s.SendTable = {1, &H81, 0, 0, 0, 0, 0, 3, 8, 1, &HE8, 3}
        Return s
    End Function

    <Fact>
    Public Sub ConnectInMode2ShowsTheTreeAndEnablesTheConfigButtons()
        Using s = Stub(), ui As New UiDriver
            Dim f = Connected(Open())
            Dim root = f.TreeViewDevices.Nodes("1")
            Assert.Equal(Ip, root.Text)
            Assert.Equal({"Communication Setting", "Recieve CAN", "Transmit CAN"}, root.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text))
            Assert.True(f.btnDownLoad.Enabled And f.btnOpen.Enabled And f.btnSaveAs.Enabled)
            Assert.False(f.btnDownApp.Enabled)
            ' Selecting a child node swaps which list and edit panel are visible.
            f.TreeViewDevices.SelectedNode = root.Nodes(1)
            Assert.True(f.ListViewRec.Visible And f.panelRec.Visible)
            Assert.False(f.ListViewComm.Visible)
            f.TreeViewDevices.SelectedNode = root.Nodes(2)
            Assert.True(f.ListViewSend.Visible And f.panelSend.Visible)
            ' No message box appeared at all during the connect or the node switching.
            Assert.Empty(ui.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectInMode1EnablesOnlyTheFirmwareUpdate()
        Using s = Stub(1), ui As New UiDriver
            ' Mode 1 has the firmware button enabled as soon as Open returns, so there is no
            ' Connected wait here.
            Dim f = Open()
            Assert.True(f.btnDownApp.Enabled)
            ' The always-false condition only pumps messages for 300 ms, giving a late reply time
            ' to enable buttons that must stay disabled.
            UiDriver.WaitFor(Function() False, 300)
            Assert.False(f.btnUpLoad.Enabled Or f.btnOpen.Enabled Or f.btnSaveAs.Enabled)
            Assert.Equal(0, f.TreeViewDevices.Nodes.Count)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectWithNothingListeningReportsTheFault()
        Using ui As New UiDriver
            ' Nothing listens at this loopback address, so the connect attempt fails while Open
            ' runs.
            Open("127.0.0.8")
            Assert.Equal({"Device Connect Fault"}, ui.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectButtonAsksAgainAndReconnects()
        Using s = Stub(), ui As New UiDriver
            Dim f = Connected(Open())
            ' The dialog that the connect button reopens is answered with the same address and COM
            ' 1.
            ui.AnswerConnectDialog(Ip)
            f.btnConnect.PerformClick()
            Assert.Equal(Ip, f.TreeViewDevices.Nodes("1").Text)
            Assert.Equal(3, f.TreeViewDevices.Nodes("1").Nodes.Count)
            ' A successful upload shows that the new connection works.
            f.btnUpLoad.PerformClick()
            Assert.Equal({"UpLoad Data Success!"}, ui.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub UploadFillsTheListsFromTheDevice()
        Using s = Stub(), ui As New UiDriver
            Dim f = Connected(Open())
            f.btnUpLoad.PerformClick()
            Assert.Equal({"UpLoad Data Success!"}, ui.Messages)
            Assert.Equal({" 192. 168. 1. 10", " 255. 255. 255. 0", " 192. 168. 1. 1", "500000"}, Cells(f.ListViewComm))
            Assert.Equal({"0123,1,0,01,5", "12345678,1,0,10,4"}, Cells(f.ListViewRec))
            Assert.Equal({"81,0,0,103,8,1,1000"}, Cells(f.ListViewSend))
        End Using
    End Sub

    <Fact>
    Public Sub EditAddAndDeleteRowsThenDownloadWritesThemToTheDevice()
        Using s = Stub(), ui As New UiDriver
            Dim f = Connected(Open())
            f.btnUpLoad.PerformClick()
            f.TreeViewDevices.SelectedNode = f.TreeViewDevices.Nodes("1").Nodes(1)
            ' Selecting a row loads it into the edit boxes; the row keeps the list's colour until
            ' a box is changed.
            f.ListViewRec.Items(0).Selected = True
            Assert.Equal(f.ListViewRec.BackColor, f.ListViewRec.Items(0).BackColor)
            f.txtRecID.Text = "18EA00FE"
            ' Editing a box writes the value back to the selected row and colours that row red as
            ' changed.
            Assert.Equal(Drawing.Color.Red, f.ListViewRec.Items(0).BackColor)
            f.ListViewRec.Items(0).Selected = False
            f.ListViewRec.Items(1).Selected = True
            f.btnRecDelete.PerformClick()
            ' Button1 appends a blank row, shown unpadded as 0,0,0,0,0 until it has been through
            ' the device.
            f.Button1.PerformClick()
            Assert.Equal({"18EA00FE,1,0,01,5", "0,0,0,0,0"}, Cells(f.ListViewRec))
            f.TreeViewDevices.SelectedNode = f.TreeViewDevices.Nodes("1").Nodes(2)
            f.btnSendAdd.PerformClick()
            f.ListViewSend.Items(0).Selected = True
            ' Selecting two rows leaves the new row uncoloured; only an edit marks it.
            f.ListViewSend.Items(1).Selected = True
            Assert.Equal({"81,0,0,103,8,1,1000", "0,0,0,100,0,0,0"}, Cells(f.ListViewSend))
            Assert.NotEqual(Drawing.Color.Red, f.ListViewSend.Items(1).BackColor)
            f.ListViewSend.Items(0).Selected = False
            ' With only the new row selected, these edits go to it; the address 105 reads back as
            ' 105 after upload.
            f.txtSendID.Text = "0C00F003"
            f.txtSendAddr.Text = "105"
            f.TreeViewDevices.SelectedNode = f.TreeViewDevices.Nodes("1").Nodes(0)
            ' Row 3 of the communication list holds the 500000 value that is edited next.
            f.ListViewComm.Items(3).Selected = True
            f.txtComEdit.Text = "250000"
            f.btnDownLoad.PerformClick()
            Assert.Equal({"UpLoad Data Success!", "Download data Success!"}, ui.Messages)
            ' 18EA00FE is stored little-endian as &HFE,0,&HEA,&H18; the deleted row is gone, and
            ' the blank row is left as eight zero bytes.
            Assert.Equal(New Byte() {2, &HFE, 0, &HEA, &H18, 1, 0, 1, 5, 0, 0, 0, 0, 0, 0, 0, 0}, s.RecTable)
            ' 250000 is &H3D090, so it lands little-endian as &H90,&HD0,3,0 from offset 20 of the
            ' communication block.
            Assert.Equal(New Byte() {5, 6, &H90, &HD0, 3, 0}, s.Comm.Skip(18))

            ' Clearing first shows that the next upload refills the list rather than keeping the
            ' local rows.
            f.ListViewRec.Items.Clear()
            f.btnUpLoad.PerformClick()
            ' Rows read from the device are zero-padded, so the blank row now reads 00,0,0,00,0.
            Assert.Equal({"18EA00FE,1,0,01,5", "00,0,0,00,0"}, Cells(f.ListViewRec))
            Assert.Equal({"81,0,0,103,8,1,1000", "0C00F003,0,0,105,0,0,0"}, Cells(f.ListViewSend))
            Assert.Equal("250000", f.ListViewComm.Items(3).SubItems(1).Text)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadOfARowTheParserRejectsStops()
        Using s = Stub(), ui As New UiDriver
            Dim f = Connected(Open())
            f.btnUpLoad.PerformClick()
            f.TreeViewDevices.SelectedNode = f.TreeViewDevices.Nodes("1").Nodes(1)
            f.ListViewRec.Items(0).Selected = True
            ' XYZ is not hex, so building the receive table fails.
            f.txtRecID.Text = "XYZ"
            f.btnDownLoad.PerformClick()
            ' The parser's own message comes before the download fault.
            Assert.Equal({"UpLoad Data Success!", "读取数据错误Rec!", "Download Data Fault..2"}, ui.Messages)
            ' The count byte is still 2, which shows nothing was written to the device.
            Assert.Equal(2, s.RecTable(0))
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsThenOpenRestoresTheLists()
        Using s = Stub(), ui As New UiDriver
            Dim f = Connected(Open())
            f.btnUpLoad.PerformClick()
            ' TempFile sets FileAnswer, so the save dialog and the later open dialog both get this
            ' same path.
            Dim path As String = ui.TempFile(".cfg")
            f.btnSaveAs.PerformClick()
            Assert.Contains("[Trasmit CAN]", File.ReadAllText(path))
            f.ListViewRec.Items.Clear()
            f.ListViewSend.Items.Clear()
            f.ListViewComm.Items.Clear()
            ' With the tree cleared, Open must rebuild it; its root then shows the stored
            ' communication IP text, not the connect address.
            f.TreeViewDevices.Nodes.Clear()
            f.btnOpen.PerformClick()
            ' Open adds no message of its own.
            Assert.Equal({"UpLoad Data Success!", "Save As Success!"}, ui.Messages)
            Assert.Equal(" 192. 168. 1. 10", f.TreeViewDevices.Nodes("1").Text)
            Assert.Equal("500000", f.ListViewComm.Items(3).SubItems(1).Text)
            Assert.Equal({"0123,1,0,01,5", "12345678,1,0,10,4"}, Cells(f.ListViewRec))
            Assert.Equal({"81,0,0,103,8,1,1000"}, Cells(f.ListViewSend))
        End Using
    End Sub

    <Fact>
    Public Sub FirmwareUpdateLoadsTheFileIntoTheDevice()
        Using s = Stub(1), ui As New UiDriver
            ' 32800 random bytes from a fixed seed make the expected image repeatable.
            Dim data(32799) As Byte
            Call New Random(7).NextBytes(data)
            ' TempFile hands this path to the file dialog that btnOpenFile opens.
            File.WriteAllBytes(ui.TempFile(".bin"), data)
            Dim f = Open()
            f.btnDownApp.PerformClick()
            Assert.Equal("DeviceSN:GW123456789", f.labSn.Text)
            f.btnOpenFile.PerformClick()
            Assert.Equal({"down app success"}, ui.Messages)
            Assert.Equal(data, s.Firmware.Bytes)
        End Using
    End Sub

    <Fact>
    Public Sub MapTablesShownInTheListsParseBackToTheSameBytes()
        Using f As New frmModbus
            Dim rec As Byte() = {2, &H23, 1, 0, 0, 1, 0, 1, 5, &H78, 0, &H34, &H12, 1, 1, &H10, 4}
            Dim send As Byte() = {2, &H81, 0, 0, 0, 0, 0, 3, 8, 1, &HE8, 3, 0, 7, 0, 5, 1, 1, &H7F, 2, 0, 5, 0}
            ' Each table is first shown in the lists, then turned back into text and parsed into
            ' buf. The parser returns the bytes written: 17 for receive (1 + 2 × 8) and 23 for
            ' send (1 + 2 × 11).
            f.MapValueToRec(2, rec, 1)
            f.MapValueToSend(2, send, 1)
            Dim buf(400) As Byte
            Assert.Equal(rec.Length, f.GetMapValue(f.listRecToStr(), buf, 0))
            Assert.Equal(rec, buf.Take(rec.Length))
            Assert.Equal(send.Length, f.GetMapValue2(f.listSendToStr(), buf, 0))
            Assert.Equal(send, buf.Take(send.Length))
            ' MapValueToStr and MapValueToStr2 build the same text straight from the bytes,
            ' without the lists.
            Assert.Equal(rec.Length, f.GetMapValue(f.MapValueToStr(2, rec, 1), buf, 0))
            Assert.Equal(rec, buf.Take(rec.Length))
            Assert.Equal(send.Length, f.GetMapValue2(f.MapValueToStr2(2, send, 1), buf, 0))
            Assert.Equal(send, buf.Take(send.Length))
        End Using
    End Sub

    <Fact>
    Public Sub MapTablesRejectBadLinesAndMoreThan32()
        Using f As New frmModbus
            Dim buf(400) As Byte
            ' A non-hex ID gives 0, and so does a row with four fields instead of five.
            Assert.Equal(0, f.GetMapValue("XYZ,1,0,01,5", buf, 0))
            Assert.Equal(0, f.GetMapValue("123,1,0,01", buf, 0))
            ' A trailing line break is accepted; one row gives 1 + 8 = 9 bytes.
            Assert.Equal(9, f.GetMapValue("123,1,0,01,5" & vbCrLf, buf, 0))
            ' A blank line between rows is rejected.
            Assert.Equal(0, f.GetMapValue("123,1,0,01,5" & vbCrLf & vbCrLf & "123,1,0,01,5", buf, 0))
            ' 0FF is rejected in the send address field.
            Assert.Equal(0, f.GetMapValue2("81,0,0,0FF,8,1,1000", buf, 0))
            Dim lines As String = String.Join(vbCrLf, Enumerable.Repeat("123,1,0,01,5", 33))
            ' 33 rows exceed the 32-row limit and give 0, while 32 rows give 1 + 32 × 8 = 257.
            Assert.Equal(0, f.GetMapValue(lines, buf, 0))
            Assert.Equal(1 + 32 * 8, f.GetMapValue(String.Join(vbCrLf, Enumerable.Repeat("123,1,0,01,5", 32)), buf, 0))
        End Using
    End Sub

    <Fact>
    Public Sub ReadINIFindsSectionAndKeyInAnyCaseAndGivesEmptyOtherwise()
        Dim path As String = IO.Path.GetTempFileName()
        Try
            File.WriteAllText(path, "[Setting]" & vbCrLf & "IP Address=10.0.0.1" & vbCrLf & "IP=Dev.Local" & vbCrLf & "[Other]" & vbCrLf & "Mask=255" & vbCrLf)
            ' Section and key match in any case, but a key must match whole: ip skips IP Address
            ' and finds IP.
            Assert.Equal("Dev.Local", Gloable.ReadINI(path, "setting", "ip"))
            Assert.Equal("255", Gloable.ReadINI(path, "OTHER", "MASK"))
            ' A key missing from its section, a missing section and a missing file each give an
            ' empty string.
            Assert.Equal("", Gloable.ReadINI(path, "Setting", "Mask"))
            Assert.Equal("", Gloable.ReadINI(path, "Missing", "IP"))
            Assert.Equal("", Gloable.ReadINI(path & ".none", "Setting", "IP"))
        Finally
            File.Delete(path)
        End Try
    End Sub
End Class
