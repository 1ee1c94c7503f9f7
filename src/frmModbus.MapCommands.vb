' Builds fixed-layout configuration frames, sends them to a device over the form's TCP client, and
' turns the device's replies into text in the form's boxes. Each request starts with a 12-byte
' header that spells CONFIG_GET or CONFIG_SET followed by two zero bytes, then a subcommand byte
' at index 12: 1 for the address settings, 2 and 3 for the two map tables. The read handlers clear
' RecOK, send, and then block in a 9 ms polling loop until RecOK turns True; after that they parse
' the shared readBuffer, which must start with CONFIG_ACK. Map text from a box or a file is packed
' into bytes by GetMapValue or GetMapValue2 and turned back into text by MapValueToStr or
' MapValueToStr2, so a file can be previewed in the same byte layout it is sent in.
Partial Public Class frmModbus

    '与设备的连接Tcp

    Private Sub GetIP()
        '查询IP
        Dim tdata(100) As Byte
        '命令头
        tdata(0) = Asc("C") : tdata(1) = Asc("O") : tdata(2) = Asc("N") : tdata(3) = Asc("F") : tdata(4) = Asc("I") : tdata(5) = Asc("G") : tdata(6) = Asc("_") : tdata(7) = Asc("G") : tdata(8) = Asc("E") : tdata(9) = Asc("T") : tdata(10) = 0 : tdata(11) = 0
        ' Subcommand 1 asks for the address settings; the request is only the 12-byte header plus
        ' this byte, so 13 bytes are sent.
        tdata(12) = &H1
        ' RecOK is cleared before sending so that a flag left True by an earlier reply cannot end
        ' the wait below before this reply arrives.
        RecOK = False
        SendData(tdata, 0, 13)

        Dim t As DateTime
        t = Now

        While 1 = 1
            ' Polls every 9 ms. After 4000 ms without RecOK the socket is closed and nothing is
            ' parsed.
            System.Threading.Thread.Sleep(9)

            Dim ss As TimeSpan
            ss = Now - t

            If RecOK Then
                Exit While
            End If

            If ss.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Sub
            End If
        End While

        '处理收到的数据
        Dim sh, sm, sg As String
        Dim mBaud As Long
        Dim j As Short
        '消息头
        Dim mStr As String
        mStr = ""
        ' Only the first ten reply bytes are compared; bytes 10 and 11 are not checked.
        For j = 0 To 9
            mStr = mStr & Chr(readBuffer(j))
        Next
        Dim pp As Integer
        pp = 0
        sh = "" : sm = "" : sg = "" : mBaud = 0
        ' Any other reply header leaves the four text boxes untouched.
        If mStr = "CONFIG_ACK" Then
            Select Case readBuffer(12)
                Case &H1 '查询 格式 CONFIG_MAP 0x01 TYPE(0x5) TYPE_ID(0x3 IP地址,0x4 子网掩码,0x5 网关,0x6 CAN的速率 ) Data(4) [0x5+1]
                    ' pp starts one short of the first entry because the loop adds 1 before each
                    ' read, so the first tag read is readBuffer(14). Each entry is the tag 5, a
                    ' type byte and four data bytes; after an entry pp sits on its last data byte,
                    ' and the next pass steps onto the following tag.
                    pp = 13
                    While 1 = 1
                        pp = pp + 1
                        Select Case readBuffer(pp)
                            Case &H5
                                pp = pp + 1 '后面还有字节数 3
                                Select Case readBuffer(pp)
                                    Case 3 'IP
                                        pp = pp + 1
                                        ' Str puts a leading space before each non-negative
                                        ' number, so bytes C0 A8 01 0A give " 192. 168. 1. 10";
                                        ' Val in btnSetBase skips those spaces when the text is
                                        ' sent back.
                                        sh = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 4 '子网掩码
                                        pp = pp + 1
                                        sm = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 5 '网关
                                        pp = pp + 1
                                        sg = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 6 '获取、CAN的速率
                                        pp = pp + 1
                                        ' The four rate bytes are little-endian and are combined
                                        ' from the highest byte down: 20 A1 07 00 gives 0x7A120.
                                        ' The type-6 entry ends the loop, so entries after it are
                                        ' never read.
                                        mBaud = readBuffer(pp + 3)
                                        mBaud = mBaud * 256 + readBuffer(pp + 2)
                                        mBaud = mBaud * 256 + readBuffer(pp + 1)
                                        mBaud = mBaud * 256 + readBuffer(pp)
                                        pp = pp + 3
                                        Exit While
                                End Select
                        End Select
                    End While

                Case &H2 '设置 格式 CONFIG_MAP 0x02 RETURN(0/1)
                    Dim ret As Integer
                    ' Subcommands 2 and 3 read only the status byte at index 14, so a reply of
                    ' that kind blanks the three address boxes and shows 0 for the rate.
                    ret = readBuffer(14)
                Case &H3 '下载 格式 CONFIG_MAP 0x02 RETURN(0/1) 
                    Dim ret As Integer
                    ret = readBuffer(14)
            End Select

            txtIP.Text = sh
            txtMask.Text = sm
            txtGateWay.Text = sg
            ' Hex writes the rate as unpadded hex digits, e.g. 0x7A120 as "7A120"; btnSetBase
            ' reads the box back as hex.
            txtCanBaud.Text = Hex(mBaud)
        End If
    End Sub

    Private Sub frmModbus_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        PanelFirst.Dock = DockStyle.Fill
        ' A new TcpClient is created on every load and replaces whatever mTcp held before; GetIP
        ' and the read handlers close its socket on a timeout.
        mTcp = New System.Net.Sockets.TcpClient()

        Panel12.Dock = DockStyle.Fill
        Panel7.Dock = DockStyle.Fill

        '进入到界面自动连接到设置盒
        ConnectDevice(gDeviceIP)
    End Sub

    Private Sub btnSetBase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetBase.Click
        ' Frame built here: the 12-byte CONFIG_SET header, subcommand 1 at index 12, a zero at 13,
        ' then four 6-byte entries (tag 5, type byte, four data bytes) for types 3, 4, 5 and 6 at
        ' indices 14, 20, 26 and 32.
        Dim tdata(200) As Byte
        '命令头
        tdata(0) = Asc("C") : tdata(1) = Asc("O") : tdata(2) = Asc("N") : tdata(3) = Asc("F") : tdata(4) = Asc("I") : tdata(5) = Asc("G") : tdata(6) = Asc("_") : tdata(7) = Asc("S") : tdata(8) = Asc("E") : tdata(9) = Asc("T") : tdata(10) = 0 : tdata(11) = 0
        tdata(12) = &H1

        'Data(1)
        tdata(13) = 0
        Dim curpos As Short
        curpos = 0
        'IP
        curpos = 13
        ' curpos holds the index of the byte just before each entry, so the tag lands at curpos +
        ' 1 and the data at curpos + 3 to curpos + 6.
        tdata(curpos + 1) = &H5
        tdata(curpos + 2) = &H3
        Dim sArr() As String
        Dim mstr As String
        Dim i, j, l As Integer
        Try
            mstr = txtIP.Text
            ' Only the first four parts are used, so any text after a fourth dot is ignored.
            sArr = mstr.Split(".")
            For i = 0 To 3
                ' Needs four dot-separated parts, each from 0 to 255. Fewer parts or a larger value
                ' throws here, and the Catch below reports a data error.
                tdata(curpos + 3 + i) = Val(sArr(i))
            Next
            ' Adding 6 moves curpos onto this entry's last data byte, which is the byte just
            ' before the next entry.
            curpos = curpos + 6
            'MASK
            tdata(curpos + 1) = &H5
            tdata(curpos + 2) = &H4
            mstr = txtMask.Text
            sArr = mstr.Split(".")
            For j = 0 To 3
                tdata(curpos + 3 + j) = Val(sArr(j))
            Next
            curpos = curpos + 6
            'GateWay 网关
            tdata(curpos + 1) = &H5
            tdata(curpos + 2) = &H5
            mstr = txtGateWay.Text
            sArr = mstr.Split(".")
            For i = 0 To 3
                tdata(curpos + 3 + i) = Val(sArr(i))
            Next
            curpos = curpos + 6
            'CAN的速度
            tdata(curpos + 1) = &H5
            tdata(curpos + 2) = &H6
            Dim mbaud As ULong
            ' The box holds the rate in hex, as GetIP shows it.
            mbaud = HexToDec(txtCanBaud.Text)
            For l = 0 To 3
                ' The bytes go low first, the order GetIP reads them in: 0x7A120 becomes 20, A1,
                ' 07, 00. The integer division runs before Mod, so each pass keeps one byte of the
                ' shifted value.
                tdata(curpos + 3 + l) = mbaud \ (256 ^ l) Mod 256
            Next
        Catch ex As Exception
            MsgBox("读取数据错误!")
            Exit Sub
        End Try
        ' After the last entry curpos is 37, the index of the final data byte, so 38 bytes
        ' (indices 0 to 37) are sent.
        curpos = curpos + 6

        SendData(tdata, 0, curpos + 1)
    End Sub

    Private Sub btnSetRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetRec.Click
        ' The buffer has room for the header plus the largest map GetMapValue accepts: 13 + 1 + 32
        ' × 8 = 270 bytes.
        Dim tdata(340) As Byte
        '命令头
        tdata(0) = Asc("C") : tdata(1) = Asc("O") : tdata(2) = Asc("N") : tdata(3) = Asc("F") : tdata(4) = Asc("I") : tdata(5) = Asc("G") : tdata(6) = Asc("_") : tdata(7) = Asc("S") : tdata(8) = Asc("E") : tdata(9) = Asc("T") : tdata(10) = 0 : tdata(11) = 0
        tdata(12) = &H2 '下载MAP 格式 CONFIG_MAP 0x02 RETURN(0/1)

        'Data(1)
        Dim curpos As Integer
        curpos = 0
        ' GetMapValue writes the line count at index 13 and 8 bytes per line after it, and returns
        ' the number of bytes it wrote, or 0 for any bad line.
        curpos = GetMapValue(txtRecMap.Text, tdata, 13)
        If curpos = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub
        End If

        ' 13 + curpos covers the header plus exactly the bytes GetMapValue wrote; two lines give
        ' 13 + 17 = 30 bytes.
        SendData(tdata, 0, 13 + curpos)
    End Sub


    Private Sub btnSetSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetSend.Click

        ' Sized for the largest map GetMapValue2 accepts: 13 + 1 + 32 × 10 = 334 bytes.
        Dim tdata(372) As Byte
        '命令头
        tdata(0) = Asc("C") : tdata(1) = Asc("O") : tdata(2) = Asc("N") : tdata(3) = Asc("F") : tdata(4) = Asc("I") : tdata(5) = Asc("G") : tdata(6) = Asc("_") : tdata(7) = Asc("S") : tdata(8) = Asc("E") : tdata(9) = Asc("T") : tdata(10) = 0 : tdata(11) = 0
        tdata(12) = &H3 '下载MAP 格式 CONFIG_MAP 0x02 RETURN(0/1)

        'Data(1)
        Dim curpos As Integer
        curpos = 0
        ' GetMapValue2 packs 10 bytes per line after the count byte, so its return value is 1 + 10
        ' × lines.
        curpos = GetMapValue2(txtRecMap.Text, tdata, 13)
        If curpos = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub
        End If

        SendData(tdata, 0, 13 + curpos)
    End Sub

    Private Sub btnReadRec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadRec.Click
        '查询MAP
        Dim tdata(100) As Byte
        '命令头
        tdata(0) = Asc("C") : tdata(1) = Asc("O") : tdata(2) = Asc("N") : tdata(3) = Asc("F") : tdata(4) = Asc("I") : tdata(5) = Asc("G") : tdata(6) = Asc("_") : tdata(7) = Asc("G") : tdata(8) = Asc("E") : tdata(9) = Asc("T") : tdata(10) = 0 : tdata(11) = 0
        ' Subcommand 2 asks for the map in the 8-byte record layout; the wait below is the same
        ' 4000 ms poll as in GetIP.
        tdata(12) = &H2
        RecOK = False
        SendData(tdata, 0, 13)

        Dim t As DateTime
        t = Now

        While 1 = 1
            System.Threading.Thread.Sleep(9)

            Dim ss As TimeSpan
            ss = Now - t

            If RecOK Then
                Exit While
            End If

            If ss.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Sub
            End If
        End While

        '处理收到的数据
        Dim sh, sm, sg As String
        Dim mBaud As Long
        Dim j As Short
        '消息头
        Dim mStr As String
        mStr = ""
        For j = 0 To 9
            mStr = mStr & Chr(readBuffer(j))
        Next
        Dim pp As Integer
        pp = 0
        sh = "" : sm = "" : sg = "" : mBaud = 0
        If mStr = "CONFIG_ACK" Then
            Select Case readBuffer(12)
                Case &H1 '查询 格式 CONFIG_MAP 0x01 TYPE(0x5) TYPE_ID(0x3 IP地址,0x4 子网掩码,0x5 网关,0x6 CAN的速率 ) Data(4) [0x5+1]
                    pp = 13
                    While 1 = 1
                        pp = pp + 1
                        Select Case readBuffer(pp)
                            Case &H5
                                pp = pp + 1 '后面还有字节数 3
                                Select Case readBuffer(pp)
                                    Case 3 'IP
                                        pp = pp + 1
                                        sh = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 4 '子网掩码
                                        pp = pp + 1
                                        sm = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 5 '网关
                                        pp = pp + 1
                                        sg = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 6 '获取、CAN的速率
                                        pp = pp + 1
                                        mBaud = readBuffer(pp + 3)
                                        mBaud = mBaud * 256 + readBuffer(pp + 2)
                                        mBaud = mBaud * 256 + readBuffer(pp + 1)
                                        mBaud = mBaud * 256 + readBuffer(pp)
                                        pp = pp + 3
                                        Exit While
                                End Select
                        End Select
                    End While

                Case &H2 '设置 格式 CONFIG_MAP 0x02 RETURN(0/1)
                    Dim ret As Integer
                    ret = readBuffer(14)
                    ' The reply carries the record count at index 14 and the 8-byte records from
                    ' index 15, the layout MapValueToStr reads; a count of 2 reads bytes 15 to 30.
                    txtRecMap.Text = MapValueToStr(ret, readBuffer, 15)
                    Exit Select
                Case &H3 '下载 格式 CONFIG_MAP 0x02 RETURN(0/1) 
                    Dim ret As Integer
                    ret = readBuffer(14)
                    Exit Select
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Turns mLen eight-byte records, starting at start, into one text line each. The ID comes
    ''' first in hex, highest byte first, with leading zero bytes left out, followed by four bytes
    ''' in decimal. Bytes 2A 01 00 00 05 0A 08 00 give "012A, 5, 10, 8, 0".
    ''' </summary>
    Public Function MapValueToStr(ByVal mLen As Integer, ByVal rbuf() As Byte, ByVal start As Short) As String
        Dim mStart As Integer
        Dim retStr As String
        retStr = ""

        Dim curStr As String
        curStr = ""

        mStart = start

        Dim i As Integer
        For i = 0 To mLen - 1
            ' The ID is written from its highest byte (offset 3) down to offset 0. A byte is
            ' dropped only while it and every byte above it are zero, so zero bytes in the middle
            ' stay: 2A 00 00 01 gives "0100002A", and an all-zero ID still gives "00".
            curStr = myHex(rbuf(mStart + 3))
            If curStr <> "00" Then
                retStr = retStr & curStr
            End If
            curStr = myHex(rbuf(mStart + 2))
            If curStr <> "00" Or rbuf(mStart + 3) <> 0 Then
                retStr = retStr & curStr
            End If
            curStr = myHex(rbuf(mStart + 1))
            If curStr <> "00" Or rbuf(mStart + 3) <> 0 Or rbuf(mStart + 2) <> 0 Then
                retStr = retStr & curStr
            End If
            retStr = retStr & myHex(rbuf(mStart)) + ","
            ' mStart skips the four ID bytes to reach the four one-byte fields, and each of them
            ' is written in decimal with the leading space that Str adds.
            mStart = mStart + 4
            retStr = retStr + Str(rbuf(mStart)) + ","
            mStart = mStart + 1
            retStr = retStr + Str(rbuf(mStart)) + ","
            mStart = mStart + 1
            retStr = retStr + Str(rbuf(mStart)) + ","
            mStart = mStart + 1
            retStr = retStr + Str(rbuf(mStart))
            ' Lines are joined with CRLF and the last line gets none; an mLen of 0 returns an
            ' empty string.
            If i < mLen - 1 Then
                retStr = retStr + vbCrLf
            End If
            ' Each record moves mStart forward by 8 in total.
            mStart = mStart + 1
        Next

        MapValueToStr = retStr
    End Function

    Private Sub btnReadSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReadSend.Click
        '查询MAP
        Dim tdata(100) As Byte
        '命令头
        tdata(0) = Asc("C") : tdata(1) = Asc("O") : tdata(2) = Asc("N") : tdata(3) = Asc("F") : tdata(4) = Asc("I") : tdata(5) = Asc("G") : tdata(6) = Asc("_") : tdata(7) = Asc("G") : tdata(8) = Asc("E") : tdata(9) = Asc("T") : tdata(10) = 0 : tdata(11) = 0
        ' Subcommand 3 asks for the second map table, which uses the 10-byte record layout.
        tdata(12) = &H3
        RecOK = False
        SendData(tdata, 0, 13)

        Dim t As DateTime
        t = Now

        While 1 = 1
            System.Threading.Thread.Sleep(9)

            Dim ss As TimeSpan
            ss = Now - t

            If RecOK Then
                Exit While
            End If

            If ss.TotalMilliseconds > 4000 Then
                mTcp.Client.Close()
                Exit Sub
            End If
        End While

        '处理收到的数据
        Dim sh, sm, sg As String
        Dim mBaud As Long
        Dim j As Short
        '消息头
        Dim mStr As String
        mStr = ""
        For j = 0 To 9
            mStr = mStr & Chr(readBuffer(j))
        Next
        Dim pp As Integer
        pp = 0
        sh = "" : sm = "" : sg = "" : mBaud = 0
        If mStr = "CONFIG_ACK" Then
            Select Case readBuffer(12)
                Case &H1 '查询 格式 CONFIG_MAP 0x01 TYPE(0x5) TYPE_ID(0x3 IP地址,0x4 子网掩码,0x5 网关,0x6 CAN的速率 ) Data(4) [0x5+1]
                    pp = 13
                    While 1 = 1
                        pp = pp + 1
                        Select Case readBuffer(pp)
                            Case &H5
                                pp = pp + 1 '后面还有字节数 3
                                Select Case readBuffer(pp)
                                    Case 3 'IP
                                        pp = pp + 1
                                        sh = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 4 '子网掩码
                                        pp = pp + 1
                                        sm = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 5 '网关
                                        pp = pp + 1
                                        sg = Str(readBuffer(pp)) + "." + Str(readBuffer(pp + 1)) + "." + Str(readBuffer(pp + 2)) + "." + Str(readBuffer(pp + 3))
                                        pp = pp + 3
                                    Case 6 '获取、CAN的速率
                                        pp = pp + 1
                                        mBaud = readBuffer(pp + 3)
                                        mBaud = mBaud * 256 + readBuffer(pp + 2)
                                        mBaud = mBaud * 256 + readBuffer(pp + 1)
                                        mBaud = mBaud * 256 + readBuffer(pp)
                                        pp = pp + 3
                                        Exit While
                                End Select
                        End Select
                    End While

                Case &H2 '设置 格式 CONFIG_MAP 0x02 RETURN(0/1)
                    Dim ret As Integer
                    ret = readBuffer(14)
                    Exit Select
                Case &H3 '下载 格式 CONFIG_MAP 0x02 RETURN=0/1 LEN DATA()
                    Dim ret As Integer
                    ret = readBuffer(14)

                    ' The reply's record count at index 14 and its records from index 15 are
                    ' handed to MapValueToStr2.
                    txtRecMap.Text = MapValueToStr2(ret, readBuffer, 15)
                    Exit Select
            End Select
        End If
    End Sub

    Private Sub btnOpen1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen1.Click
        ' The dialog opens in the program's folder. RestoreDirectory sets the process's current
        ' directory back after the dialog closes, and the empty FileName leaves no preset name.
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            labFileName.Text = OpenFileDialog1.FileName
            ' downMap reads the path from labFileName, so the label has to be set before the call.
            downMap()
        End If
    End Sub

    Public Sub downMap()
        Dim mStrFile As String
        Dim reNum As Integer
        ' The file is packed from index 0 here, so the count byte is tdata(0) and the records
        ' start at 1.
        Dim tdata(1000) As Byte '上传MAP
        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub
        End If
        If System.IO.File.Exists(labFileName.Text) = False Then
            MsgBox("文件不存在")
            Exit Sub
        End If

        mStrFile = ReadFile(labFileName.Text)

        reNum = GetMapValue(mStrFile, tdata, 0)

        If reNum = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub
        End If

        ' The file is only previewed, not sent. Its text passes through the byte form and back, so
        ' the box shows the packed values; for example, an ID written 0000012A shows as 012A.
        txtRecMap.Text = MapValueToStr(tdata(0), tdata, 1)
    End Sub

    Public Function ReadFile(ByVal mfile As String) As String
        Dim mstrTemp As String
        mstrTemp = ""

        Dim sr As System.IO.StreamReader
        ' The whole file is read into one string, and GetMapValue or GetMapValue2 splits it into
        ' lines.
        sr = New System.IO.StreamReader(mfile)
        mstrTemp = sr.ReadToEnd()
        sr.Close()

        ReadFile = mstrTemp
    End Function

    ''' <summary>
    ''' Packs map text into mBuf from index start: a count byte, then 8 bytes for each line of five
    ''' comma-separated fields. Returns the number of bytes written, or 0 when there are more than
    ''' 32 lines or any line fails a check or a conversion.
    ''' </summary>
    Public Function GetMapValue(ByVal strTemp As String, ByRef mBuf() As Byte, ByVal start As Short)
        Dim num As Integer
        Dim curpos As Integer
        curpos = start

        Dim rwTmp() As String
        Dim tmp1() As String

        Dim tmpNum As UInt32
        '把回车做分隔符
        rwTmp = strTemp.TrimEnd(vbCr, vbLf).Split(vbLf)
        num = rwTmp.Length
        ' More than 32 lines is rejected before anything is written to mBuf.
        If rwTmp.Length > 32 Then '超过设定的数
            GetMapValue = 0
            Exit Function
        End If
        '将行数写入
        mBuf(curpos) = rwTmp.Length
        Try
            Dim mii As Integer
            For mii = 0 To rwTmp.Length - 1
                ' Files are split on LF only, so the CR left by CRLF line ends is cut here. An
                ' empty line makes Substring get -1 and throw, and the Catch returns 0. Line
                ' breaks at the end of the text are trimmed before the split, so a final line
                ' break adds no empty line.
                If rwTmp(mii).Substring(rwTmp(mii).Length - 1) = vbCr Then
                    rwTmp(mii) = rwTmp(mii).Substring(0, rwTmp(mii).Length - 1)
                End If
            Next
            curpos = curpos + 1

            Dim i As Integer
            For i = 0 To num - 1
                '判断第一个逗号之前为12,13,21,22,11,当大于8位的时候 前8位是ID
                If rwTmp(i).Length < 8 Then
                    GetMapValue = 0
                    Exit Function
                End If
                '判断放 的时候用逗号分隔
                tmp1 = rwTmp(i).Split(",")
                If tmp1.Length <> 5 Then
                    GetMapValue = 0
                    Exit Function
                End If
                '放ID
                tmpNum = Convert.ToUInt32(tmp1(0), 16)
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '22
                tmpNum = tmpNum \ 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '20
                tmpNum = tmpNum \ 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '1F
                tmpNum = tmpNum \ 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '2A

                '放CAN口
                tmpNum = Val(tmp1(1))
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放发送间隔
                tmpNum = Val(tmp1(2))
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放数据长度
                tmpNum = Convert.ToUInt16(tmp1(3), 16)
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放效验和
                tmpNum = Val(tmp1(4))
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

            Next
        Catch ex As Exception
            GetMapValue = 0
            Exit Function
        End Try
        ' curpos ends one past the last byte written, so the result is the count byte plus 8 per
        ' line: two lines from start 13 end at 30 and return 17.
        GetMapValue = curpos - start
    End Function

    ''' <summary>
    ''' Gives two-digit uppercase hex for a byte: 10 gives "0A" and 255 gives "FF".
    ''' </summary>
    Public Function myHex(ByVal v As Byte) As String
        Dim mStr As String
        mStr = Hex(v)
        If mStr.Length = 1 Then mStr = "0" + mStr
        myHex = mStr
    End Function

    Private Sub btnOpen2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpen2.Click
        OpenFileDialog1.InitialDirectory = Application.StartupPath
        OpenFileDialog1.Filter = "All files (*.*)|*.*"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.RestoreDirectory = True
        OpenFileDialog1.FileName = ""

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            labFileName.Text = OpenFileDialog1.FileName
            downMap2()
        End If
    End Sub

    Public Sub downMap2()
        Dim mStrFile As String
        Dim reNum As Integer
        Dim tdata(1000) As Byte '上传MAP
        If labFileName.Text = "" Then
            MsgBox("文件名不能为空!")
            Exit Sub
        End If
        If System.IO.File.Exists(labFileName.Text) = False Then
            MsgBox("文件不存在")
            Exit Sub
        End If

        mStrFile = ReadFile(labFileName.Text)

        ' Same flow as downMap, but with GetMapValue2's 10-byte records, shown through
        ' MapValueToStr2.
        reNum = GetMapValue2(mStrFile, tdata, 0)

        If reNum = 0 Then
            MsgBox("读取数据错误!")
            Exit Sub
        End If

        txtRecMap.Text = MapValueToStr2(tdata(0), tdata, 1)
    End Sub

    ''' <summary>
    ''' Works like GetMapValue but takes seven fields per line and writes 10 bytes per record: 4 ID
    ''' bytes, four one-byte fields and a two-byte count. Returns 1 + 10 per line, or 0 on any
    ''' rejected line.
    ''' </summary>
    Public Function GetMapValue2(ByVal strTemp As String, ByRef mBuf() As Byte, ByVal start As Short)
        Dim num As Integer
        Dim curpos As Integer
        curpos = start

        Dim rwTmp() As String
        Dim tmp1() As String

        Dim tmpNum As UInt32
        '把回车做分隔符
        rwTmp = strTemp.TrimEnd(vbCr, vbLf).Split(vbLf)
        num = rwTmp.Length
        If rwTmp.Length > 32 Then '超过设定的数
            GetMapValue2 = 0
            Exit Function
        End If
        '将行数写入
        mBuf(curpos) = rwTmp.Length
        Try
            Dim mii As Integer
            For mii = 0 To rwTmp.Length - 1
                If rwTmp(mii).Substring(rwTmp(mii).Length - 1) = vbCr Then
                    rwTmp(mii) = rwTmp(mii).Substring(0, rwTmp(mii).Length - 1)
                End If
            Next
            curpos = curpos + 1

            Dim i As Integer
            For i = 0 To num - 1
                '判断第一个逗号之前为12,13,21,22,11,当大于8位的时候 前8位是ID
                If rwTmp(i).Length <= 10 Then
                    GetMapValue2 = 0
                    Exit Function
                End If
                '判断放 的时候用逗号分隔
                tmp1 = rwTmp(i).Split(",")
                If tmp1.Length <> 7 Then
                    GetMapValue2 = 0
                    Exit Function
                End If
                '放ID
                tmpNum = Convert.ToUInt32(tmp1(0), 16)
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '22
                tmpNum = tmpNum \ 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '20
                tmpNum = tmpNum \ 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '1F
                tmpNum = tmpNum \ 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1 '2A

                '放CAN口
                tmpNum = Val(tmp1(1))
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放发送间隔
                tmpNum = Val(tmp1(2))
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放IP相对CAN ID
                tmpNum = Convert.ToUInt16(tmp1(3), 16)
                ' This hex field is stored minus 100 hex, so "12C" becomes 2C. A value below 100
                ' hex gives a negative result that cannot be stored in the unsigned tmpNum, so it
                ' throws and the Catch returns 0.
                tmpNum = tmpNum - 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放数据起始字节
                tmpNum = Val(tmp1(4))
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放起始映射的帧
                tmpNum = Val(tmp1(5))
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                '放映射的帧数量
                tmpNum = Val(tmp1(6))
                ' The last field takes two bytes, low first: 300 is stored as 2C 01.
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

                tmpNum = tmpNum \ 256
                mBuf(curpos) = tmpNum Mod 256
                curpos = curpos + 1

            Next
        Catch ex As Exception
            GetMapValue2 = 0
            Exit Function
        End Try
        ' Two lines from start 13 end at curpos 34, which returns 21.
        GetMapValue2 = curpos - start
    End Function
End Class
