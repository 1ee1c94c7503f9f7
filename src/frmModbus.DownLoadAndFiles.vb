' Lets the user edit, save, load and send the device configuration, and send a firmware image over
' the form's TCP link. btnDownLoad_Click sends up to three CONFIG_SET packets: the receive list,
' the transmit list, then the four communication settings. It clears the shared RecOK flag before
' each one and blocks in Wait until the flag turns True or four seconds pass. Settings files are
' INI-style text written by btnSaveAs_Click and read back key by key through ReadINI. Firmware
' goes as a start command, then 128-byte pages with offsets, then an end command with the total
' length; appRecOK and readBuffer are checked for the start and end replies.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Windows.Forms
Imports System.IO
Imports System.Threading

Partial Public Class frmModbus

    Private Const READ_BUFFER_SIZE As Integer = 1000 '读取数据缓冲区的大小
    Public Structure CONF
        Public IP() As Byte
        Public Mask() As Byte
    End Structure

    '等待回复超时
    Public Function Wait(ByVal V As String) As Boolean
        ' Polls every 9 ms and pumps the message loop so other handlers run while this waits.
        ' Callers must clear RecOK before sending, or a stale True returns at once. After 4000 ms
        ' it closes the socket, clears isConnect, shows V and returns False.
        Dim fTime As DateTime
        fTime = Now
        Do
            System.Threading.Thread.Sleep(9)
            Application.DoEvents()
            Dim Second As TimeSpan
            Second = Now - fTime
            If RecOK = True Then Exit Do
            If Second.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox(V)
                Return False
            End If
        Loop
        Return True
    End Function

    ''' <summary>
    ''' Each list is sent only when it has rows, and the communication settings always go last. A
    ''' timeout in Wait stops the sequence and skips the success message. When DownLoadRec or
    ''' DownLoadSend sends nothing after its own error message, the following Wait still runs and
    ''' ends at its timeout.
    ''' </summary>
    Private Sub btnDownLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownLoad.Click
        If ListViewRec.Items.Count > 0 Then
            System.Threading.Thread.Sleep(1000)
            RecOK = False
            DownLoadRec()
            If Wait("Download Data Fault..2") = False Then Exit Sub
        End If
        If ListViewSend.Items.Count > 0 Then
            System.Threading.Thread.Sleep(1000)
            RecOK = False
            DownLoadSend()
            If Wait("Download Data Fault..3") = False Then Exit Sub
        End If

        ' RecOK is cleared just before each send, so Wait only sees a flag set after this packet.
        RecOK = False
        DownLoadCom()
        If Wait("Download Data Fault..1") = False Then Exit Sub

        MsgBox("参数设置成功，请重新上电！Download data Success!")

    End Sub

    ''' <summary>
    ''' The packet starts with ten ASCII bytes CONFIG_SET, then 0, 0, 1, and a 0 at index 13. Four
    ''' 6-byte records follow from index 14, each holding 0x05, a field id (3 to 6) and four value
    ''' bytes. Ids 3 to 5 take the dotted text of settings rows 0 to 2, one byte per part; id 6
    ''' takes row 3 as a number.
    ''' </summary>
    Sub DownLoadCom()
        Dim sendOut(200) As Byte
        Dim pos As Int16 = 0
        sendOut(pos) = Asc("C")
        sendOut(pos + 1) = Asc("O")
        sendOut(pos + 2) = Asc("N")
        sendOut(pos + 3) = Asc("F")
        sendOut(pos + 4) = Asc("I")
        sendOut(pos + 5) = Asc("G")
        sendOut(pos + 6) = Asc("_")
        sendOut(pos + 7) = Asc("S")
        sendOut(pos + 8) = Asc("E")
        sendOut(pos + 9) = Asc("T")
        sendOut(pos + 10) = 0
        sendOut(pos + 11) = 0
        sendOut(pos + 12) = 1
        sendOut(pos + 13) = 0

        ' pos stays one below each record's start, so a record fills pos+1 to pos+6 and adding 6
        ' moves to the next record.
        pos = 13
        '设置包类型为0x05
        sendOut(pos + 1) = &H5
        sendOut(pos + 2) = 3
        '取数据
        ' A value without four parts, a part above 255 or no settings rows throws in this Try;
        ' then nothing is sent, as in DownLoadRec.
        Try
            Dim ipAddr As String = ListViewComm.Items(0).SubItems(1).Text
            Dim myArray() As String = ipAddr.Split(".")
            For i As Integer = 0 To 3
                sendOut(pos + 3 + i) = Val(myArray(i))
            Next
            '准备下一个数据
            pos = pos + 6


            '设置包类型为0x05
            sendOut(pos + 1) = &H5
            sendOut(pos + 2) = 4
            '取数据
            ipAddr = ListViewComm.Items(1).SubItems(1).Text
            myArray = ipAddr.Split(".")
            For i As Integer = 0 To 3
                sendOut(pos + 3 + i) = Val(myArray(i))
            Next
            '准备下一个数据
            pos = pos + 6

            '设置包类型为0x05
            sendOut(pos + 1) = &H5
            sendOut(pos + 2) = 5
            '取数据
            ipAddr = ListViewComm.Items(2).SubItems(1).Text
            myArray = ipAddr.Split(".")
            For i As Integer = 0 To 3
                sendOut(pos + 3 + i) = Val(myArray(i))
            Next
            '准备下一个数据
            pos = pos + 6

            '设置包类型为0x05
            sendOut(pos + 1) = &H5
            sendOut(pos + 2) = 6
            '取数据
            Dim mBaud As ULong = Val(ListViewComm.Items(3).SubItems(1).Text)
            ' Low byte first: 250000 is 0x0003D090 and goes out as 144, 208, 3, 0. The \ is
            ' applied before Mod.
            For i As Integer = 0 To 3
                sendOut(pos + 3 + i) = mBaud \ (256 ^ i) Mod 256
            Next
        Catch ex As Exception
            MsgBox("读取数据错误Com!")
            Exit Sub
        End Try

        ' pos is 31 after the third record and 37 after this step, so 38 bytes (indices 0-37) are
        ' sent.
        pos = pos + 6


        SendData(sendOut, 0, pos + 1)


    End Sub
    ''' <summary>
    ''' Joins columns 1-5 of each row with commas, and rows with CRLF, with none after the last row.
    ''' Column 0 holds only the row number and is left out. An empty list gives "".
    ''' </summary>
    Function listRecToStr() As String
        Dim mStr As String
        mStr = ""
        For i As Integer = 0 To ListViewRec.Items.Count - 1
            mStr = mStr & ListViewRec.Items(i).SubItems(1).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(2).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(3).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(4).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(5).Text
            If i < ListViewRec.Items.Count - 1 Then mStr = mStr + vbCrLf
        Next
        Return mStr
    End Function

    ''' <summary>
    ''' File form is "NUM=n" followed by one line per row keyed from 0, such as "0=0,0,0,0,0".
    ''' btnOpen_Click reads these keys back.
    ''' </summary>
    Function listRecToStr_S() As String
        Dim mStr As String
        ' NUM is the row count at save time, and btnOpen_Click reads exactly that many numbered
        ' keys.
        mStr = "NUM=" & ListViewRec.Items.Count.ToString() + vbCrLf
        For i As Integer = 0 To ListViewRec.Items.Count - 1
            mStr = mStr + i.ToString + "="
            mStr = mStr & ListViewRec.Items(i).SubItems(1).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(2).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(3).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(4).Text & ","
            mStr = mStr & ListViewRec.Items(i).SubItems(5).Text
            If i < ListViewRec.Items.Count - 1 Then mStr = mStr + vbCrLf
        Next
        Return mStr
    End Function
    ''' <summary>
    ''' Same layout as listRecToStr, but with columns 1-7.
    ''' </summary>
    Function listSendToStr() As String
        Dim mStr As String
        mStr = ""
        For i As Integer = 0 To ListViewSend.Items.Count - 1
            mStr = mStr & ListViewSend.Items(i).SubItems(1).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(2).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(3).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(4).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(5).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(6).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(7).Text
            If i < ListViewSend.Items.Count - 1 Then mStr = mStr + vbCrLf
        Next
        Return mStr
    End Function

    Function listSendToStr_S() As String
        Dim mStr As String
        mStr = "NUM=" & ListViewSend.Items.Count.ToString() + vbCrLf

        For i As Integer = 0 To ListViewSend.Items.Count - 1
            mStr = mStr & i.ToString + "="
            mStr = mStr & ListViewSend.Items(i).SubItems(1).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(2).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(3).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(4).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(5).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(6).Text & ","
            mStr = mStr & ListViewSend.Items(i).SubItems(7).Text
            If i < ListViewSend.Items.Count - 1 Then mStr = mStr & vbCrLf
        Next
        Return mStr
    End Function

    ''' <summary>
    ''' The header is CONFIG_SET, 0, 0, 2. GetMapValue fills from index 13, and its return value is
    ''' taken as the byte count written; 0 counts as failure, so nothing is sent.
    ''' </summary>
    Sub DownLoadRec()
        Dim sendOut(372) As Byte
        Dim pos As Int16 = 0
        sendOut(pos) = Asc("C")
        sendOut(pos + 1) = Asc("O")
        sendOut(pos + 2) = Asc("N")
        sendOut(pos + 3) = Asc("F")
        sendOut(pos + 4) = Asc("I")
        sendOut(pos + 5) = Asc("G")
        sendOut(pos + 6) = Asc("_")
        sendOut(pos + 7) = Asc("S")
        sendOut(pos + 8) = Asc("E")
        sendOut(pos + 9) = Asc("T")
        sendOut(pos + 10) = 0
        sendOut(pos + 11) = 0
        sendOut(pos + 12) = 2

        Dim dataLen As Integer = 0
        dataLen = GetMapValue(listRecToStr(), sendOut, 13)
        If dataLen = 0 Then
            MsgBox("读取数据错误Rec!")
            Exit Sub
        End If
        SendData(sendOut, 0, 13 + dataLen)
    End Sub
    ''' <summary>
    ''' Same as DownLoadRec, but with type byte 3, listSendToStr and GetMapValue2.
    ''' </summary>
    Sub DownLoadSend()
        Dim sendOut(372) As Byte
        Dim pos As Int16 = 0
        sendOut(pos) = Asc("C")
        sendOut(pos + 1) = Asc("O")
        sendOut(pos + 2) = Asc("N")
        sendOut(pos + 3) = Asc("F")
        sendOut(pos + 4) = Asc("I")
        sendOut(pos + 5) = Asc("G")
        sendOut(pos + 6) = Asc("_")
        sendOut(pos + 7) = Asc("S")
        sendOut(pos + 8) = Asc("E")
        sendOut(pos + 9) = Asc("T")
        sendOut(pos + 10) = 0
        sendOut(pos + 11) = 0
        sendOut(pos + 12) = 3

        Dim dataLen As Integer = 0
        dataLen = GetMapValue2(listSendToStr(), sendOut, 13)
        If dataLen = 0 Then
            MsgBox("读取数据错误Send!")
            Exit Sub
        End If
        SendData(sendOut, 0, 13 + dataLen)

    End Sub

    ''' <summary>
    ''' Rows are capped at 32 and numbered Count+1. The defaults put 100 in the fourth column and 0
    ''' elsewhere. Deleting a row does not renumber the rest, but only columns 1 onward are saved,
    ''' so a file loaded by btnOpen_Click is numbered from 1 again.
    ''' </summary>
    Private Sub btnSendAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendAdd.Click
        If ListViewSend.Items.Count >= 32 Then
            Exit Sub
        End If
        Dim Num As Int16 = ListViewSend.Items.Count
        ListViewSend.Items.Add((Num + 1).ToString)
        ListViewSend.Items(Num).SubItems.Add("0")
        ListViewSend.Items(Num).SubItems.Add("0")
        ListViewSend.Items(Num).SubItems.Add("0")
        ListViewSend.Items(Num).SubItems.Add("100")
        ListViewSend.Items(Num).SubItems.Add("0")
        ListViewSend.Items(Num).SubItems.Add("0")
        ListViewSend.Items(Num).SubItems.Add("0")
    End Sub

    ''' <summary>
    ''' Receive-list twin of btnSendAdd_Click: the same 32-row cap, with five zero columns.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        If ListViewRec.Items.Count >= 32 Then
            Exit Sub
        End If
        Dim Num As Int16 = ListViewRec.Items.Count
        ListViewRec.Items.Add((Num + 1).ToString)
        ListViewRec.Items(Num).SubItems.Add("0")
        ListViewRec.Items(Num).SubItems.Add("0")
        ListViewRec.Items(Num).SubItems.Add("0")
        ListViewRec.Items(Num).SubItems.Add("0")
        ListViewRec.Items(Num).SubItems.Add("0")
    End Sub

    ''' <summary>
    ''' connectTime counts ticks while connected. Nothing in this handler resets it, so from the
    ''' third connected tick on, every tick sends a 13-byte CONFIG_GET packet with type byte 4.
    ''' </summary>
    Private Sub TimerConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerConnect.Tick
        If mTcp.Client.Connected Then
            connectTime = connectTime + 1
            If connectTime >= 3 Then
                Dim sendOut(20) As Byte
                Dim pos As Int16 = 0
                sendOut(pos) = Asc("C")
                sendOut(pos + 1) = Asc("O")
                sendOut(pos + 2) = Asc("N")
                sendOut(pos + 3) = Asc("F")
                sendOut(pos + 4) = Asc("I")
                sendOut(pos + 5) = Asc("G")
                sendOut(pos + 6) = Asc("_")
                sendOut(pos + 7) = Asc("G")
                sendOut(pos + 8) = Asc("E")
                sendOut(pos + 9) = Asc("T")
                sendOut(pos + 10) = 0
                sendOut(pos + 11) = 0
                sendOut(pos + 12) = 4
                SendData(sendOut, 0, 13)
            End If
        Else
            isConnect = False
        End If


    End Sub

    ''' <summary>
    ''' btnOpen_Click and ReadINI look up these exact section and key names, including the
    ''' spelling "Trasmit CAN". Renaming one here stops saved files from loading.
    ''' </summary>
    Private Sub btnSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAs.Click
        Dim mStr As String = ""

        ' Before UpLoad or Open there are no settings rows; the file then gets them empty.
        If ListViewComm.Items.Count = 0 Then newListViewComm()
        ' Each section ends with CRLF, which also gives the line break the list strings leave off
        ' their last row.
        mStr = "[Setting]" + vbCrLf
        mStr = mStr & "IP=" + ListViewComm.Items(0).SubItems(1).Text + vbCrLf
        mStr = mStr & "Subnet Mask=" + ListViewComm.Items(1).SubItems(1).Text + vbCrLf
        mStr = mStr & "GateWay=" + ListViewComm.Items(2).SubItems(1).Text + vbCrLf
        mStr = mStr & "CAN Baudrate=" + ListViewComm.Items(3).SubItems(1).Text + vbCrLf

        mStr = mStr & "[Receive CAN]" + vbCrLf
        mStr = mStr & listRecToStr_S() + vbCrLf

        mStr = mStr & "[Trasmit CAN]" + vbCrLf
        mStr = mStr & listSendToStr_S() + vbCrLf

        SaveFileDialog1.InitialDirectory = Application.StartupPath
        SaveFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.RestoreDirectory = True
        SaveFileDialog1.FileName = ""
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Written in GB2312, overwriting any existing file.
            Dim streamWriter1 As New StreamWriter(SaveFileDialog1.FileName, False, Encoding.GetEncoding("gb2312"))
            streamWriter1.Write(mStr)
            streamWriter1.Close()
            MsgBox("Save As Success!")

        End If
    End Sub

    ''' <summary>
    ''' Each value comes from its own ReadINI call, which rereads the file every time. A missing key
    ''' gives "", and a missing or non-numeric NUM gives 0 rows.
    ''' </summary>
    Private Sub btnOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen.Click
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.cfg)|*.cfg"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim mFile As String = OpenFileDialog1.FileName
            Dim IP As String = ReadINI(mFile, "Setting", "IP")
            ' The device node is created only when the tree is empty, so an existing tree keeps
            ' its earlier title.
            If TreeViewDevices.Nodes.Count = 0 Then
                TreeViewDevices.Nodes.Add("1", IP, 1, 1)
                TreeViewDevices.Nodes("1").Nodes.Add("Communication Setting")
                TreeViewDevices.Nodes("1").Nodes.Add("Recieve CAN")
                TreeViewDevices.Nodes("1").Nodes.Add("Transmit CAN")
                TreeViewDevices.Nodes("1").ExpandAll()
            End If

            ' The next four lines assume newListViewComm leaves at least four settings rows.
            newListViewComm()
            ListViewComm.Items(0).SubItems(1).Text = IP
            ListViewComm.Items(1).SubItems(1).Text = ReadINI(mFile, "Setting", "Subnet Mask")
            ListViewComm.Items(2).SubItems(1).Text = ReadINI(mFile, "Setting", "GateWay")
            ListViewComm.Items(3).SubItems(1).Text = ReadINI(mFile, "Setting", "CAN Baudrate")
            '[Receive CAN]
            '[Trasmit CAN]
            Dim CanReclistNum As Int16 = Val(ReadINI(mFile, "Receive CAN", "NUM"))
            ListViewRec.Items.Clear()
            ' Rows are numbered from 1 and keyed from 0, as listRecToStr_S writes them. Each value
            ' is split on commas, so a missing key still adds one empty column. No 32-row cap is
            ' applied here.
            For m As Integer = 0 To CanReclistNum - 1
                ListViewRec.Items.Add((m + 1).ToString)
                Dim itemString = ReadINI(mFile, "Receive CAN", (m).ToString)
                Dim itemArray() As String = itemString.Split(",")
                For n As Int16 = 0 To itemArray.Length - 1
                    ListViewRec.Items(m).SubItems.Add(itemArray(n))
                Next

            Next
            Dim CanSendlistNum As Int16 = Val(ReadINI(mFile, "Trasmit CAN", "NUM"))
            ListViewSend.Items.Clear()
            For m As Integer = 0 To CanSendlistNum - 1
                ListViewSend.Items.Add((m + 1).ToString)
                Dim itemString = ReadINI(mFile, "Trasmit CAN", (m).ToString)
                Dim itemArray() As String = itemString.Split(",")
                For n As Int16 = 0 To itemArray.Length - 1
                    ListViewSend.Items(m).SubItems.Add(itemArray(n))
                Next

            Next
        End If
    End Sub
    ''' <summary>
    ''' Removes each selected row; the remaining rows keep their numbers.
    ''' </summary>
    Private Sub btnSendDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSendDelete.Click
        Dim selections As System.Windows.Forms.ListView.SelectedListViewItemCollection
        selections = ListViewSend.SelectedItems
        For Each item As ListViewItem In selections
            item.Remove()
        Next
    End Sub
    Private Sub btnRecDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecDelete.Click
        Dim selections As System.Windows.Forms.ListView.SelectedListViewItemCollection
        selections = ListViewRec.SelectedItems
        For Each item As ListViewItem In selections
            item.Remove()
        Next
    End Sub

    ''' <summary>
    ''' Only reads the serial number; the image itself is sent from btnOpenFile_Click.
    ''' </summary>
    Private Sub btnDownApp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDownApp.Click
        ProgressBar1.Value = 0
        PanelDownPro.Visible = True
        getSN()
    End Sub
    ''' <summary>
    ''' Sends the 10-byte command 10, 4 followed by eight zeros, then polls every 1 ms. A reply
    ''' starting 10, 4 yields the serial as 11 characters from readBuffer(5) to readBuffer(15). Any
    ''' other reply shows an error. After 4000 ms with no reply, the socket is closed and no message
    ''' is shown.
    ''' </summary>
    Sub getSN()

        Dim sendOut(300) As Byte
        sendOut(0) = 10
        sendOut(1) = 4
        sendOut(2) = 0
        sendOut(3) = 0
        sendOut(4) = 0
        sendOut(5) = 0
        sendOut(6) = 0
        sendOut(7) = 0
        sendOut(8) = 0
        sendOut(9) = 0
        appRecOK = False
        mdeviceSn = ""
        SendData(sendOut, 0, 10)
        Dim fTime As DateTime
        fTime = Now

        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
            Dim Second As TimeSpan
            Second = Now - fTime
            If appRecOK = True Then
                If (readBuffer(0) = 10 And readBuffer(1) = 4) Then
                    For i As Byte = 0 To 10
                        mdeviceSn = mdeviceSn + Chr(readBuffer(5 + i))
                    Next
                    labSn.Text = "DeviceSN:" + mdeviceSn
                Else
                    MsgBox("Get sn Fault!")
                End If

                Exit Do
            End If
            If Second.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                Exit Sub
            End If
        Loop

    End Sub

    ''' <summary>
    ''' The progress panel is hidden whatever downApp returns.
    ''' </summary>
    Private Sub btnOpenFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenFile.Click
        If downApp() = False Then
            MsgBox("down app fault")
        Else
            MsgBox("down app success")
        End If
        PanelDownPro.Visible = False
    End Sub

    ''' <summary>
    ''' Returns False with no message of its own on a cancelled dialog or an unexpected start or end
    ''' reply. Timeouts show a message and close the socket.
    ''' </summary>
    Function downApp() As Boolean
        Dim myFile() As Byte
        Dim mDataBuf(40960) As Byte
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.bin)|*.bin"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""
        Dim i As Int32
        Dim mLen As Int32
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim mFile As String = OpenFileDialog1.FileName
            ' The whole file is read into mDataBuf, which holds 40961 bytes, so a larger file
            ' makes Read throw. This limit also keeps addPage within UInt16.
            Dim mStream As FileStream = File.OpenRead(mFile)
            mLen = mStream.Length
            mStream.Read(mDataBuf, 0, mLen)
            mStream.Close()
        Else
            Return False
        End If
        ReDim myFile(300)
        myFile(0) = 10
        myFile(1) = 1
        myFile(2) = 0
        myFile(3) = 0
        myFile(4) = 0
        myFile(5) = 0
        myFile(6) = 0
        myFile(7) = 0
        myFile(8) = 0
        myFile(9) = 0
        appRecOK = False

        SendData(myFile, 0, 10)

        Dim fTime As DateTime
        fTime = Now

        Do
            System.Threading.Thread.Sleep(9)
            Application.DoEvents()
            Dim Second As TimeSpan
            Second = Now - fTime
            If appRecOK = True Then
                If (readBuffer(0) = 10 And readBuffer(1) = 1) Then

                Else
                    Return False
                End If

                Exit Do
            End If
            If Second.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("down Device app Fault!")
                Return False
            End If
        Loop

        ' Trace for a 300-byte file: mLen \ 128 is 2, so i runs 0 to 2. Pages 0 and 1 carry 128
        ' bytes, and page 2 carries 300 - 256 = 44 and sets StopFlag. For 256 bytes, page 1 has
        ' exactly 128 left, so it is marked last and the loop ends at i = 1.
        Dim addPage As UInt16 = 0
        Dim StopFlag As Byte = 0
        Dim PageLen As Byte = 128
        For i = 0 To mLen \ PageLen

            myFile(0) = 10
            myFile(1) = 2
            ' addPage is this page's byte offset in the image, low byte first.
            myFile(2) = addPage Mod 256
            myFile(3) = addPage \ 256
            If mLen - PageLen > (i * PageLen) Then
                myFile(4) = PageLen
            Else
                myFile(4) = mLen - (i) * PageLen
                StopFlag = 1
            End If
            addPage = addPage + myFile(4)
            For n As Int16 = 0 To myFile(4) - 1
                myFile(5 + n) = mDataBuf(n + (i * PageLen))
            Next
            appRecOK = False

            ' Every frame is 133 bytes: type 2, offset, length, then data. On a short last page,
            ' bytes past myFile(4) keep what the previous page left. No reply is awaited per page,
            ' only a 100 ms pause.
            SendData(myFile, 0, PageLen + 5)
            System.Threading.Thread.Sleep(100)
            Application.DoEvents()
            fTime = Now
            ' Leaving before the progress update skips the division by mLen \ PageLen, which is 0
            ' for files under 128 bytes. For 300 bytes, the bar shows 0 and then 50, and 100 at
            ' the end.
            If StopFlag = 1 Then
                Exit For
            End If
            ProgressBar1.Value = i * 100 / (mLen \ PageLen)
            labProcess.Text = ProgressBar1.Value.ToString() + "%"
        Next
        System.Threading.Thread.Sleep(1000)
        Application.DoEvents()
        myFile(0) = 10
        myFile(1) = 3
        ' The end command carries the total byte count, which after the loop equals mLen.
        myFile(2) = addPage Mod 256
        myFile(3) = addPage \ 256
        myFile(4) = 0
        myFile(5) = 0
        myFile(6) = 0
        myFile(7) = 0
        myFile(8) = 0
        myFile(9) = 0
        appRecOK = False

        SendData(myFile, 0, 10)

        fTime = Now

        Do
            System.Threading.Thread.Sleep(1)
            Application.DoEvents()
            Dim Second As TimeSpan
            Second = Now - fTime
            If appRecOK = True Then
                If (readBuffer(0) = 10 And readBuffer(1) = 3) Then

                Else
                    Return False
                End If

                Exit Do
            End If
            If Second.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                isConnect = False
                MsgBox("down app Fault!")
                Return False
            End If
        Loop
        ProgressBar1.Value = 100
        labProcess.Text = "100%"
        Return True

    End Function


End Class
