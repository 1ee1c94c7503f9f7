' This partial form connects to a device, uploads its configuration in three sections, shows them
' in three list views, and lets the user edit list rows through side editors. btnConnect_Click
' shows the connect dialog and ConnectDevice builds the device tree, whose child nodes switch
' which list and panel are visible. btnUpLoad_Click calls SendUploadComm for commands 1, 2 and 3
' in that order, and after each reply doWithUpload parses the shared readBuffer into ListViewComm,
' ListViewRec or ListViewSend. Each request clears RecOK, sends, then polls RecOK for up to four
' seconds; a timeout closes mTcp's client and clears isConnect, which TimerState mirrors into the
' upload and download buttons. The editor change handlers write values back into the selected rows
' and mark changed rows with UpdateColor.
Partial Public Class frmModbus

    ''' <summary>
    ''' Formats mLen records of 11 bytes each, starting at rbuf(start), as comma-separated lines:
    ''' the 4-byte ID in hex (high byte first), five single bytes in decimal, then a 16-bit
    ''' little-endian value. Records are separated by CRLF with none after the last. With start 15
    ''' and mLen 2, the second record begins at 26. Str puts a leading space before each
    ''' non-negative number, so the decimal fields read as ", 5, 7" and are not trimmed here.
    ''' </summary>
    Public Function MapValueToStr2(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim mstrings As String = ""
        Dim i As Integer = start
        Dim strs As String = ""
        For j As Integer = 0 To mLen - 1
            ' The upper ID bytes are left out while myHex gives "00" from the top; a zero byte
            ' below a nonzero one is kept. The lowest byte is always written.
            strs = myHex(rbuf(i + 3))
            If strs <> "00" Then
                mstrings = mstrings + strs
            End If
            strs = myHex(rbuf(i + 2))
            If strs <> "00" Or rbuf(i + 3) <> 0 Then
                mstrings = mstrings + strs
            End If
            strs = myHex(rbuf(i + 1))
            If strs <> "00" Or rbuf(i + 3) <> 0 Or rbuf(i + 2) <> 0 Then
                mstrings = mstrings + strs
            End If
            ' The lowest ID byte is always appended, so a zero ID still yields one hex pair before
            ' the first comma.
            mstrings = mstrings + myHex(rbuf(i)) + ","
            ' i now moves past the four ID bytes to the five single-byte fields.
            i = i + 4
            mstrings = mstrings + Str(rbuf(i)) + ","
            i = i + 1
            mstrings = mstrings + Str(rbuf(i)) + ","
            i = i + 1
            mstrings = mstrings + Str(rbuf(i)) + ","
            i = i + 1
            mstrings = mstrings + Str(rbuf(i)) + ","
            i = i + 1
            mstrings = mstrings + Str(rbuf(i)) + ","
            i = i + 1
            ' Two bytes in little-endian order: low E8 and high 03 give 3*256+232 = 1000.
            mstrings = mstrings + Str(rbuf(i + 1) * 256 + rbuf(i))
            ' The separator is written only between records, so the result has no trailing line
            ' break.
            If j < (mLen - 1) Then
                mstrings = mstrings + vbCrLf
            End If
            ' Skips both bytes of the 16-bit value, leaving i at the next record's first ID byte.
            i = i + 2
        Next
        Return mstrings
    End Function
    ''' <summary>
    ''' Rebuilds the four fixed rows of the communication list, each with a placeholder second
    ''' subitem. doWithUpload writes into SubItems(1) of rows 0 to 3 by index, and
    ''' ListViewComm_MouseClick reads SubItems(1), so this row order and the second subitem must
    ''' both exist before either runs.
    ''' </summary>
    Public Sub newListViewComm()
        ListViewComm.Items.Clear()


        ListViewComm.Items.Add("IP Address", "IP Address", 0)
        ListViewComm.Items("IP Address").SubItems.Add(" ")

        ListViewComm.Items.Add("Subnet Mask", "Subnet Mask", 0)
        ListViewComm.Items("Subnet Mask").SubItems.Add(" ")

        ListViewComm.Items.Add("GateWay", "GateWay", 0)
        ListViewComm.Items("GateWay").SubItems.Add(" ")

        ListViewComm.Items.Add("CAN Baudrate", "CAN Baudrate", 0)
        ListViewComm.Items("CAN Baudrate").SubItems.Add(" ")


    End Sub
    ''' <summary>
    ''' Sends a fixed 13-byte request and waits up to about four seconds for a reply. On a reply it
    ''' returns byte 6 of readBuffer. On timeout it closes mTcp's client, clears isConnect, shows a
    ''' message and returns 0.
    ''' </summary>
    Public Function getMode() As Byte
        ' The array has 101 elements, but only the first 13 are sent.
        Dim sendOut(100) As Byte
        sendOut(0) = &H10
        sendOut(1) = &H0
        sendOut(2) = 0
        sendOut(3) = &H8
        sendOut(4) = &H0
        sendOut(5) = &H14
        sendOut(6) = &H0
        sendOut(7) = &H0
        sendOut(8) = &H0
        sendOut(9) = &H0
        sendOut(10) = &H0
        sendOut(11) = &H0
        sendOut(12) = &H0

        ' RecOK is cleared before sending so a flag left over from an earlier exchange cannot end
        ' the wait at once.
        RecOK = False
        '发送
        SendData(sendOut, 0, 13)
        Dim mtimer As TimeSpan
        Dim nowtimer As Date
        nowtimer = Now
        Do
            ' Sleeping 9 ms and calling DoEvents on each pass keeps the form processing window
            ' messages during the wait. Other handlers, including button clicks, can therefore run
            ' before this method returns.
            System.Threading.Thread.Sleep(9)
            Application.DoEvents()
            mtimer = Now - nowtimer
            If RecOK Then
                '成功
                Return readBuffer(6)
            End If
            ' The timeout is measured from the wall clock Now taken just before the loop.
            If mtimer.TotalMilliseconds > 4000 Then
                '读取数据超时
                mTcp.Client.Close()
                isConnect = False
                MsgBox("get device fault!")
                Return 0
            End If
        Loop

    End Function
    ''' <summary>
    ''' On a successful Connect this hides the start panel, marks the form connected, and adds a
    ''' device node keyed "1", labelled with the address, with three child nodes.
    ''' TreeViewDevices_AfterSelect matches those child texts exactly, including the spelling
    ''' "Recieve CAN", so renaming a node means changing both places. On failure only isConnect is
    ''' cleared and a message is shown.
    ''' </summary>
    Public Sub ConnectDevice(ByVal mIp As String)
        If Connect(mIp) Then
            PanelFirst.Visible = False
            PanelModbus.Dock = DockStyle.Fill
            isConnect = True
            TreeViewDevices.Nodes.Add("1", mIp, 1, 1)
            TreeViewDevices.Nodes("1").Nodes.Add("Communication Setting")
            TreeViewDevices.Nodes("1").Nodes.Add("Recieve CAN")
            TreeViewDevices.Nodes("1").Nodes.Add("Transmit CAN")
            TreeViewDevices.Nodes("1").ExpandAll()
        Else
            isConnect = False
            MsgBox("Device Connect Fault")
        End If
    End Sub
    Private Sub btnConnect_Click(ByVal sender As System.Object, _
             ByVal e As System.EventArgs) Handles btnConnect.Click
        ' The tree is emptied before the dialog, so a repeat connection does not add a second node
        ' with key "1". If the dialog is cancelled, the tree stays empty.
        TreeViewDevices.Nodes.Clear()

        ' The dialog's device type is reset to its first entry each time it opens.
        dlgConnect.cmbDeviceType.SelectedIndex = 0
        If dlgConnect.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ConnectDevice(dlgConnect.ipAddress)
        End If
    End Sub

    ''' <summary>
    ''' Copies isConnect into the upload and download buttons on each tick. A timeout in getMode or
    ''' SendUploadComm therefore disables both buttons on the next tick.
    ''' </summary>
    Private Sub TimerState_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerState.Tick
        If isConnect Then
            btnUpLoad.Enabled = True
            btnDownLoad.Enabled = True
        Else
            btnUpLoad.Enabled = False
            btnDownLoad.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Chooses the visible list and panel by node text; each case shows one pair and hides the
    ''' other two. The device node itself matches no case, so selecting it only updates labItems and
    ''' leaves the current view as it was.
    ''' </summary>
    Private Sub TreeViewDevices_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeViewDevices.AfterSelect
        labItems.Text = e.Node.Text
        Select Case e.Node.Text
            Case "Communication Setting"
                ListViewComm.Visible = True
                ListViewComm.Dock = DockStyle.Fill
                ListViewRec.Visible = False
                ListViewSend.Visible = False
                panelComm.Visible = True
                panelRec.Visible = False
                panelSend.Visible = False
                panelComm.Dock = DockStyle.Fill

            Case "Recieve CAN"
                ListViewComm.Visible = False
                ListViewRec.Visible = True
                ListViewSend.Visible = False
                ListViewRec.Dock = DockStyle.Fill
                panelComm.Visible = False
                panelRec.Visible = True
                panelSend.Visible = False
                panelRec.Dock = DockStyle.Fill
            Case "Transmit CAN"
                ListViewComm.Visible = False
                ListViewRec.Visible = False
                ListViewSend.Visible = True
                ListViewSend.Dock = DockStyle.Fill
                panelComm.Visible = False
                panelRec.Visible = False
                panelSend.Visible = True
                panelSend.Dock = DockStyle.Fill
        End Select
    End Sub

    Private Sub panelComm_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelComm.Paint

    End Sub

    ''' <summary>
    ''' Copies the single selected row's name and value into the editor. Setting txtComEdit.Text
    ''' raises txtComEdit_TextChanged, which writes the same text back into that row; because the
    ''' text does not change, the row is not coloured.
    ''' </summary>
    Private Sub ListViewComm_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListViewComm.MouseClick
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewComm.SelectedItems
        Dim x_item As ListViewItem
        ' With several rows selected the editors are left as they are: filling them would write
        ' one row's values into every selected row through the change handlers.
        If x_box.Count > 1 Then Exit Sub
        For Each x_item In x_box
            labComName.Text = x_item.SubItems.Item(0).Text
            txtComEdit.Text = x_item.SubItems.Item(1).Text
        Next

    End Sub

    Private Sub ListViewComm_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListViewComm.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Sends a 13-byte request whose last byte is the section number com, after ten fixed header
    ''' bytes and two zero bytes. It waits like getMode and returns True once RecOK is set, leaving
    ''' readBuffer for doWithUpload to parse. On timeout it closes the client, clears isConnect and
    ''' returns False.
    ''' </summary>
    Public Function SendUploadComm(ByVal com As Byte) As Boolean
        Dim sendOut(100) As Byte
        sendOut(0) = &H43
        sendOut(1) = &H4F
        sendOut(2) = &H4E
        sendOut(3) = &H46
        sendOut(4) = &H49
        sendOut(5) = &H47
        sendOut(6) = &H5F
        sendOut(7) = &H47
        sendOut(8) = &H45
        sendOut(9) = &H54
        sendOut(10) = &H0
        sendOut(11) = &H0
        sendOut(12) = com
        RecOK = False
        '发送
        SendData(sendOut, 0, 13)
        Dim mtimer As TimeSpan
        Dim nowtimer As Date
        nowtimer = Now
        Do
            System.Threading.Thread.Sleep(9)
            Application.DoEvents()
            mtimer = Now - nowtimer
            If RecOK Then
                '成功
                Return True
            End If
            If mtimer.TotalMilliseconds > 4000 Then
                '读取数据超时
                mTcp.Client.Close()
                isConnect = False
                MsgBox("Upload Device Param Fault!")
                Return False
            End If
        Loop
    End Function
    ''' <summary>
    ''' Requests sections 1, 2 and 3 in order, and parses each reply right after its own request,
    ''' before the next is sent. The first failed request stops the chain. The success message
    ''' appears only when all three requests return True.
    ''' </summary>
    Private Sub btnUpLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpLoad.Click
        If SendUploadComm(1) Then
            doWithUpload()
            If SendUploadComm(2) Then
                doWithUpload()
                If SendUploadComm(3) Then
                    doWithUpload()
                    MsgBox("UpLoad Data Success!")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Parses the reply in readBuffer. Bytes 0 to 9 form a text header, and only "CONFIG_ACK" is
    ''' handled. Byte 12 selects the section: 1 fills ListViewComm from tagged entries, and 2 or 3
    ''' pass the count at byte 14 and the records from byte 15 to MapValueToRec or MapValueToSend.
    ''' Any other header or section byte leaves every list unchanged.
    ''' </summary>
    Public Sub doWithUpload()
        Dim header As String = ""

        ' The loop runs with j from 0 to 9 inclusive, so the header is exactly ten characters.
        Dim j As Int16 = 0
        Do
            header = header + Chr(readBuffer(j))
            j += 1
        Loop While (j <= 9)
        Dim i As Integer
        i = 0

        Dim com1ip, com2ip, com3ip As String
        com1ip = ""
        com2ip = ""
        com3ip = ""
        Dim baudrate As Long
        baudrate = 0
        If header = "CONFIG_ACK" Then
            Select Case readBuffer(12)
                Case 1
                    'com1
                    newListViewComm()
                    Dim com_type As Integer
                    ' i starts at 13 and is incremented at the top of each pass, so the first tag
                    ' is read at byte 14. Each entry is tag &H5, then a subtag, then four data
                    ' bytes, and i is left on the last data byte. For example, a tag at 14 has its
                    ' subtag at 15 and data at 16 to 19, and the next tag is read at 20.
                    i = 13
                    Do
                        i += 1
                        com_type = readBuffer(i)
                        ' A byte other than &H5 is stepped over one byte at a time. The loop ends
                        ' only after the &H6 entry, so that entry is expected to come last.
                        Select Case com_type
                            Case &H5        'Addr
                                i += 1
                                Select Case readBuffer(i)

                                    Case &H3
                                        'ip
                                        i += 1
                                        ' Each octet goes through Str, which puts a leading space
                                        ' before it, so the shown text looks like " 192. 168. 1.
                                        ' 10".
                                        com1ip = Str(readBuffer(i)) + "." + Str(readBuffer(i + 1)) + "." + Str(readBuffer(i + 2)) + "." + Str(readBuffer(i + 3))

                                        i += 3
                                        ' Rows 0, 1 and 2 are the address, mask and gateway rows
                                        ' that newListViewComm creates.
                                        ListViewComm.Items(0).SubItems(1).Text = com1ip
                                    Case &H4
                                        'ip
                                        i += 1
                                        com2ip = Str(readBuffer(i)) + "." + Str(readBuffer(i + 1)) + "." + Str(readBuffer(i + 2)) + "." + Str(readBuffer(i + 3))

                                        i += 3
                                        ListViewComm.Items(1).SubItems(1).Text = com2ip
                                    Case &H5
                                        'ip
                                        i += 1
                                        com3ip = Str(readBuffer(i)) + "." + Str(readBuffer(i + 1)) + "." + Str(readBuffer(i + 2)) + "." + Str(readBuffer(i + 3))

                                        i += 3
                                        ListViewComm.Items(2).SubItems(1).Text = com3ip
                                    Case &H6
                                        'baudrate
                                        i += 1
                                        ' Builds the 32-bit value from four little-endian bytes,
                                        ' highest first. The bytes 90 D0 03 00 give
                                        ' ((0*256+3)*256+&HD0)*256+&H90 = 250000. A Long holds any
                                        ' four-byte value without overflow.
                                        baudrate = readBuffer(i + 3)

                                        baudrate = baudrate * 256 + readBuffer(i + 2)

                                        baudrate = baudrate * 256 + readBuffer(i + 1)
                                        baudrate = baudrate * 256 + readBuffer(i + 0)

                                        i += 3
                                        ListViewComm.Items(3).SubItems(1).Text = baudrate.ToString
                                        ' Exit Do ends the entry loop after the baud-rate entry;
                                        ' no later bytes are read.
                                        Exit Do
                                End Select
                        End Select
                    Loop

                Case 2
                    'rec
                    Dim reclen As Integer
                    ' Byte 14 holds the record count, so a section reports at most 255 records.
                    reclen = readBuffer(14)
                    MapValueToRec(reclen, readBuffer, 15)
                Case 3
                    'send
                    Dim sendlen As Integer
                    sendlen = readBuffer(14)
                    MapValueToSend(sendlen, readBuffer, 15)
            End Select

        End If
    End Sub
    ''' <summary>
    ''' Clears the receive list and adds one row per 8-byte record, numbered from 1. Subitems 1 to 5
    ''' hold the ID in hex (high byte first), two decimal bytes, one hex byte and one decimal byte,
    ''' which are the columns ListViewRec_MouseClick and the txtRec/cmbRec handlers use. Record j
    ''' starts at start + 8*j, so with start 15 the second record begins at 23. It returns the last
    ''' field's text, or an empty string when mLen is 0.
    ''' </summary>
    Public Function MapValueToRec(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim mstrings As String = ""
        Dim i As Integer = start
        Dim strs As String = ""
        ListViewRec.Items.Clear()
        For j As Integer = 0 To mLen - 1
            ListViewRec.Items.Add((j + 1).ToString)
            mstrings = ""
            strs = myHex(rbuf(i + 3))
            mstrings = mstrings + strs
            strs = myHex(rbuf(i + 2))
            mstrings = mstrings + strs
            strs = myHex(rbuf(i + 1))
            mstrings = mstrings + strs
            mstrings = mstrings + myHex(rbuf(i))
            i = i + 4
            ' Trim removes the leading space that Str adds, so a value of 5 is stored as "5".
            ListViewRec.Items(j).SubItems.Add(Trim(mstrings))
            mstrings = Str(rbuf(i))
            ListViewRec.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            mstrings = Str(rbuf(i))
            ListViewRec.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            mstrings = myHex(rbuf(i))
            ListViewRec.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            mstrings = Str(rbuf(i))
            ListViewRec.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
        Next
        Return mstrings
    End Function
    ''' <summary>
    ''' Clears the send list and adds one row per 11-byte record: the hex ID, two decimal bytes, a
    ''' hex byte with "1" put in front, two more decimal bytes, and a 16-bit little-endian value.
    ''' Subitems 1 to 7 line up with the columns that ListViewSend_MouseClick and the
    ''' txtSend/cmbSend handlers read and write. With start 15 the second record begins at 26.
    ''' </summary>
    Public Function MapValueToSend(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim mstrings As String = ""
        Dim i As Integer = start
        Dim strs As String = ""
        ListViewSend.Items.Clear()
        For j As Integer = 0 To mLen - 1
            ListViewSend.Items.Add((j + 1).ToString)
            mstrings = ""
            strs = myHex(rbuf(i + 3))
            mstrings = mstrings + strs
            strs = myHex(rbuf(i + 2))
            mstrings = mstrings + strs
            strs = myHex(rbuf(i + 1))
            mstrings = mstrings + strs
            mstrings = mstrings + myHex(rbuf(i))
            i = i + 4
            ListViewSend.Items(j).SubItems.Add(Trim(mstrings))
            mstrings = Str(rbuf(i))
            ListViewSend.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            mstrings = Str(rbuf(i))
            ListViewSend.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            mstrings = "1" + myHex(rbuf(i))
            ListViewSend.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            mstrings = Str(rbuf(i))
            ListViewSend.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            mstrings = Str(rbuf(i))
            ListViewSend.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 1
            ' The low byte comes first: 64 00 gives 100.
            mstrings = Str(rbuf(i + 1) * 256 + rbuf(i))
            ListViewSend.Items(j).SubItems.Add(Trim(mstrings))
            i = i + 2
        Next
        Return mstrings
    End Function

    ''' <summary>
    ''' Fills the send editors from the single selected row. The three combo boxes take the row text
    ''' as a SelectedIndex, relying on implicit string-to-integer conversion, which is why their
    ''' columns hold index numbers. Each assignment raises that editor's change handler, which
    ''' writes the same value back into the row.
    ''' </summary>
    Private Sub ListViewSend_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListViewSend.MouseClick
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        If x_box.Count > 1 Then Exit Sub
        For Each x_item In x_box
            labSendGroup.Text = x_item.SubItems.Item(0).Text
            txtSendID.Text = x_item.SubItems.Item(1).Text
            cmbSendFormat.SelectedIndex = x_item.SubItems.Item(2).Text
            cmbSendType.SelectedIndex = x_item.SubItems.Item(3).Text
            txtSendAddr.Text = x_item.SubItems.Item(4).Text
            txtSendLen.Text = x_item.SubItems.Item(5).Text
            cmbSendTrace.SelectedIndex = x_item.SubItems.Item(6).Text
            txtSendTimer.Text = x_item.SubItems.Item(7).Text

        Next

    End Sub

    Private Sub ListViewSend_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewSend.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Fills the receive editors from the single selected row in the same way, using subitems 1 to
    ''' 5.
    ''' </summary>
    Private Sub ListViewRec_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ListViewRec.MouseClick
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        Dim x_item As ListViewItem
        If x_box.Count > 1 Then Exit Sub
        For Each x_item In x_box
            labRecGroup.Text = x_item.SubItems.Item(0).Text
            txtRecID.Text = x_item.SubItems.Item(1).Text
            cmbRecFormat.SelectedIndex = x_item.SubItems.Item(2).Text
            cmbRecType.SelectedIndex = x_item.SubItems.Item(3).Text
            txtRecAddr.Text = x_item.SubItems.Item(4).Text
            txtRecLen.Text = x_item.SubItems.Item(5).Text


        Next
    End Sub

    Private Sub ListViewRec_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewRec.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' Copies the editor's text into column 1 of every selected send row. A row gets UpdateColor
    ''' only when the text actually changed, so filling the editor from a click does not mark the
    ''' row. A marked row keeps its colour until an upload rebuilds the list.
    ''' </summary>
    Private Sub txtSendID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendID.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(1).Text
            x_item.SubItems.Item(1).Text = txtSendID.Text
            If lasttext <> x_item.SubItems.Item(1).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next

    End Sub

    ''' <summary>
    ''' Stores the selected index as text. When the combo has no selection, SelectedIndex is -1, so
    ''' "-1" is written.
    ''' </summary>
    Private Sub cmbSendFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendFormat.SelectedIndexChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(2).Text
            x_item.SubItems.Item(2).Text = cmbSendFormat.SelectedIndex
            If lasttext <> x_item.SubItems.Item(2).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 3 receives the index number, not the "1"-prefixed text that MapValueToSend put there.
    ''' A row first edited here is therefore always marked.
    ''' </summary>
    Private Sub cmbSendType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendType.SelectedIndexChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(3).Text
            x_item.SubItems.Item(3).Text = cmbSendType.SelectedIndex
            If lasttext <> x_item.SubItems.Item(3).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 4 mirrors txtSendAddr using the same copy-and-mark pattern.
    ''' </summary>
    Private Sub txtSendAddr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendAddr.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(4).Text
            x_item.SubItems.Item(4).Text = txtSendAddr.Text
            If lasttext <> x_item.SubItems.Item(4).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 5 mirrors txtSendLen using the same pattern.
    ''' </summary>
    Private Sub txtSendLen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendLen.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(5).Text
            x_item.SubItems.Item(5).Text = txtSendLen.Text
            If lasttext <> x_item.SubItems.Item(5).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 6 stores the trace combo's index as text; -1 means no selection.
    ''' </summary>
    Private Sub cmbSendTrace_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSendTrace.SelectedIndexChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(6).Text
            x_item.SubItems.Item(6).Text = cmbSendTrace.SelectedIndex
            If lasttext <> x_item.SubItems.Item(6).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 7 mirrors txtSendTimer, the column MapValueToSend fills from the 16-bit value.
    ''' </summary>
    Private Sub txtSendTimer_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSendTimer.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewSend.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(7).Text
            x_item.SubItems.Item(7).Text = txtSendTimer.Text
            If lasttext <> x_item.SubItems.Item(7).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' The receive handlers repeat the send pattern on ListViewRec's selected rows, starting with
    ''' the ID in column 1.
    ''' </summary>
    Private Sub txtRecID_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecID.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(1).Text
            x_item.SubItems.Item(1).Text = txtRecID.Text
            If lasttext <> x_item.SubItems.Item(1).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 2 stores the format combo's index as text.
    ''' </summary>
    Private Sub cmbRecFormat_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRecFormat.SelectedIndexChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(2).Text
            x_item.SubItems.Item(2).Text = cmbRecFormat.SelectedIndex
            If lasttext <> x_item.SubItems.Item(2).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 3 stores an index number, while MapValueToRec filled it with a hex byte. The row is
    ''' marked whenever the two texts differ.
    ''' </summary>
    Private Sub cmbRecType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRecType.SelectedIndexChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(3).Text
            x_item.SubItems.Item(3).Text = cmbRecType.SelectedIndex
            If lasttext <> x_item.SubItems.Item(3).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 4 mirrors txtRecAddr.
    ''' </summary>
    Private Sub txtRecAddr_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecAddr.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(4).Text
            x_item.SubItems.Item(4).Text = txtRecAddr.Text
            If lasttext <> x_item.SubItems.Item(4).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Column 5 mirrors txtRecLen, the last receive column.
    ''' </summary>
    Private Sub txtRecLen_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecLen.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewRec.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(5).Text
            x_item.SubItems.Item(5).Text = txtRecLen.Text
            If lasttext <> x_item.SubItems.Item(5).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the edited value into column 1 of every selected communication row and marks rows
    ''' whose text changed. That column is what doWithUpload fills and ListViewComm_MouseClick
    ''' reads.
    ''' </summary>
    Private Sub txtComEdit_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtComEdit.TextChanged
        Dim x_box As ListView.SelectedListViewItemCollection = ListViewComm.SelectedItems
        Dim x_item As ListViewItem
        Dim lasttext As String
        For Each x_item In x_box
            lasttext = x_item.SubItems.Item(1).Text
            x_item.SubItems.Item(1).Text = txtComEdit.Text
            If lasttext <> x_item.SubItems.Item(1).Text Then
                x_item.BackColor = UpdateColor
            End If
        Next

    End Sub

End Class
