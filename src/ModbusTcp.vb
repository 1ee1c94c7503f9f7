' Polls a Modbus TCP server from a background thread and turns its register values into text.
' AddMapTable fills two block tables, one for function codes 3 and 4 and one for code 33. Each
' cycle of Run_Thread sends one request per block through SendData, then drains SendStr as write
' requests, and it reconnects after a 2 second pause whenever the socket is down. Replies arrive
' on the asynchronous DoRead callback, which appends "id,value;" pairs to InputValue and raises
' the recOK, recOutOK or rec16OutOK flag that the sending loop is polling. Each request waits for
' its flag before the next one is sent, and a timeout closes the socket so that a reconnect
' follows.
Imports System.Threading
Imports System.Math
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.VisualBasic.Conversion
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Strings
Imports Microsoft.VisualBasic
Public Class ModbusTcp

    ''' <summary>
    ''' One contiguous block to read. FC is the function code, and for codes 3 and 4 ModbusAddr is
    ''' the first register and len the count; code 33 sends each register of mModbusAddr instead.
    ''' AddrID and mModbusAddr are used from index 1 to len, and index 0 is left unused.
    ''' </summary>
    Private Structure Map '地址映射
        Dim FC As Byte '功能码
        Dim mModbusAddr() As Integer
        Dim ModbusAddr As Integer '对应Modbus地址
        Dim len As Integer '连续地址长度
        Dim AddrID() As Integer '地址标识
    End Structure
    Private Const READ_BUFFER_SIZE As Integer = 1000 '最大的缓冲区字节数
    Public client As TcpClient
    ''' <summary>
    ''' Filled by the asynchronous read. It holds 1001 bytes, of which BeginRead is given 1000, and
    ''' DoRead parses each read from offset 0, taking the function code from byte 7.
    ''' </summary>
    Dim readBuffer(READ_BUFFER_SIZE) As Byte '缓冲区
    Dim recBuf As String
    ''' <summary>
    ''' Reply flags set by DoRead on the callback thread and polled by ReadModbus and WriteModbus:
    ''' recOK for reads, recOutOK for code 6 writes and rec16OutOK for code 16 writes. Each one is
    ''' cleared just before its request is sent.
    ''' </summary>
    Dim recOK As Boolean
    Dim recOutOK As Boolean
    Dim rec16OutOK As Boolean
    ''' <summary>
    ''' Receives "id,value;" pairs from every read reply; this class only appends to it.
    ''' </summary>
    Public InputValue As String
    Public mFault As String
    ''' <summary>
    ''' Pending writes as "address,value;" pairs, for example "100,1;101,2;". WriteModbus takes the
    ''' whole string and empties it before sending.
    ''' </summary>
    Public SendStr As String

    Private mIPAddress As String
    Private mPort As Integer
    Private mReConnect As Boolean
    Private runThread As System.Threading.Thread '运行线程

    Private mapTableLen As Integer
    ''' <summary>
    ''' Blocks for codes 3 and 4, with mapTableLen counting the entries in use; mapTable33 and
    ''' mapTableLen33 hold the code 33 blocks the same way.
    ''' </summary>
    Private mapTable(10) As Map
    Private mapTableLen33 As Integer
    Private mapTable33(10) As Map

    ''' <summary>
    ''' Copy of the current block's AddrID list and its length, set before each request so that
    ''' DoRead can label the values in the reply; mapAddr33 and mapLen33 do the same for code 33.
    ''' </summary>
    Private mapAddr() As Integer
    Private mapLen As Integer
    Private mapAddr33() As Integer
    Private mapLen33 As Integer


    ''' <summary>
    ''' Only stores settings and creates an unconnected TcpClient, so Run_Thread sees Connected as
    ''' False on its first pass and calls Connect itself.
    ''' </summary>
    Public Sub New(ByVal m_strServerIP As String, ByVal m_ServerPort As Integer, ByVal reConnect As Boolean)
        mIPAddress = m_strServerIP
        mPort = m_ServerPort
        mReConnect = reConnect
        mapLen = 0
        mapTableLen = 0
        mapLen33 = 0
        mapTableLen33 = 0
        recOK = False
        recOutOK = False
        recBuf = ""
        mFault = ""
        SendStr = ""
        client = New TcpClient
    End Sub
    ''' <summary>
    ''' Runs the poll loop on a background thread, which does not keep the process alive on exit;
    ''' always returns True.
    ''' </summary>
    Public Function StartUSR() As Boolean
        runThread = New System.Threading.Thread(AddressOf Run_Thread)
        runThread.IsBackground = True
        runThread.Start()
        Return True
    End Function
    ''' <summary>
    ''' Endless loop: while connected it does one full read pass and then one write pass; otherwise
    ''' it waits 2 seconds and tries to connect. Closing the socket anywhere in this class leads
    ''' back to the reconnect branch.
    ''' </summary>
    Private Sub Run_Thread()
        While (True)
            Thread.Sleep(10)
            If client.Client.Connected = True Then
                ReadModbus()
                WriteModbus()
            Else
                Thread.Sleep(2000)
                Connect()

            End If
        End While
    End Sub
    '新增映射表，每调用一次增加一个连续的映射表数据
    Public Sub AddMapTable(ByVal mNew As Boolean, ByVal fc As Byte, ByVal modbusAddr As Integer, ByVal len As Integer, ByVal mModbusAddr() As Integer, ByVal addrId() As Integer)
        ' Codes 3 and 4 share one table and 33 has its own; any other code is ignored. With mNew
        ' True the table restarts at entry 0, so a table is built by passing True for the first
        ' block and False for the rest. addrId and mModbusAddr are read from index 1 to len.
        Select Case fc
            Case 3 To 4
                If mNew = True Then mapTableLen = 0
                mapTable(mapTableLen).ModbusAddr = modbusAddr '对应Modbus地址
                mapTable(mapTableLen).len = len '连续地址长度
                mapTable(mapTableLen).FC = fc '功能码
                ' ReDim to len gives indices 0 to len; the loop fills 1 to len, which matches how
                ' ReadModbus and DoRead index them.
                ReDim mapTable(mapTableLen).AddrID(len) '地址标识
                ReDim mapTable(mapTableLen).mModbusAddr(len)
                For i As Integer = 1 To len
                    mapTable(mapTableLen).AddrID(i) = addrId(i)
                    mapTable(mapTableLen).mModbusAddr(i) = mModbusAddr(i)
                Next
                mapTableLen = mapTableLen + 1 '表长度增加
            Case 33
                If mNew = True Then mapTableLen33 = 0
                mapTable33(mapTableLen33).ModbusAddr = modbusAddr '对应Modbus地址
                mapTable33(mapTableLen33).len = len '连续地址长度
                mapTable33(mapTableLen33).FC = fc '功能码
                ReDim mapTable33(mapTableLen33).AddrID(len) '地址标识
                ReDim mapTable33(mapTableLen33).mModbusAddr(len)
                For i As Integer = 1 To len
                    mapTable33(mapTableLen33).AddrID(i) = addrId(i)
                    mapTable33(mapTableLen33).mModbusAddr(i) = mModbusAddr(i)
                Next
                mapTableLen33 = mapTableLen33 + 1 '表长度增加
        End Select
    End Sub

    ''' <summary>
    ''' The TcpClient constructor connects before returning, and the loop then waits up to 2 seconds
    ''' for Connected. Only a connected client starts the first BeginRead; after that, DoRead starts
    ''' each later read itself.
    ''' </summary>
    Public Function Connect() As Boolean
        Dim ip As System.Net.IPAddress = System.Net.IPAddress.Parse(mIPAddress)
        Dim iep As New IPEndPoint(ip, mPort)

        Try
            client = New System.Net.Sockets.TcpClient(mIPAddress, mPort) '定义一个Tcp客户端，同时连接服务器
            Dim t As System.TimeSpan, t1 As Date = Now
            Do
                t = Now - t1
                If t.TotalMilliseconds > 2000 Or client.Client.Connected = True Then Exit Do
                Thread.Sleep(10)
            Loop


            If client.Client.Connected = True Then '等待网络连接上
                '--开始异步的读取
                client.GetStream.BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Any failure to create or connect lands here and returns False; Run_Thread retries
            ' after its next 2 second pause.
            mFault = "Connect:Tcp Create Connect Fault" + mIPAddress
            Return False
        End Try

    End Function
    '读modbus
    Private Sub ReadModbus()
        ' Sends one request per mapped block and waits for DoRead to flag the reply before moving
        ' on. Replies are matched only by this order, since every request carries transaction id
        ' 0.
        Dim i, j As Integer
        Dim zBuf(255) As Byte
        Dim t1, t2 As Date
        Dim t, t11 As TimeSpan
        For i = 0 To mapTableLen - 1
            ' MBAP header: transaction and protocol ids 0, length 6 (unit id, function code, two
            ' address bytes, two count bytes) and unit id 0. Address and count follow high byte
            ' first, so address 300 gives bytes 1 and 44.
            zBuf(0) = 0
            zBuf(1) = 0
            zBuf(2) = 0
            zBuf(3) = 0
            zBuf(4) = 0
            zBuf(5) = 6
            zBuf(6) = 0
            zBuf(7) = mapTable(i).FC '发送功能码
            zBuf(8) = mapTable(i).ModbusAddr \ 256 '发送MOdbus地址
            zBuf(9) = mapTable(i).ModbusAddr Mod 256
            zBuf(10) = mapTable(i).len \ 256 '发送数据长度
            zBuf(11) = mapTable(i).len Mod 256
            recOK = False
            ' The label list is copied before sending because the reply can arrive on the callback
            ' thread as soon as the request is written.
            mapLen = mapTable(i).len
            ReDim mapAddr(mapLen)
            For j = 1 To mapLen
                mapAddr(j) = mapTable(i).AddrID(j)
            Next
            If SendData(zBuf, 0, 12) = True Then
                t1 = Now
                Do
                    Thread.Sleep(9)
                    t11 = Now - t1
                    If recOK = True Then Exit Do
                    ' After 10 seconds without a reply the socket is closed. Later sends in this
                    ' pass then return False, and Run_Thread goes on to reconnect.
                    If t11.TotalMilliseconds > 10000 Then
                        mFault = "ReadModbus:Connect Over Time"
                        client.Client.Close()
                        Exit Do
                    End If
                Loop
            Else
                mFault = "ReadModbus:Tcp SendData Fault"
            End If
        Next
        For i = 0 To mapTableLen33 - 1
            zBuf(0) = 0
            zBuf(1) = 0
            zBuf(2) = 0
            zBuf(3) = 0
            zBuf(4) = 0
            zBuf(6) = 0
            zBuf(7) = 33 '发送功能码
            ' Code 33 lists each register explicitly: byte 8 is the byte count, and two bytes per
            ' address follow from byte 9. For len 3 that is byte count 6, header length 9 and 15
            ' bytes sent in all, which is zBuf(5) + 6.
            zBuf(8) = mapTable33(i).len * 2 '发送MOdbus地址
            zBuf(5) = zBuf(8) + 3
            For j = 0 To mapTable33(i).len - 1
                zBuf(2 * j + 9) = mapTable33(i).mModbusAddr(j + 1) \ 256
                zBuf(2 * j + 10) = mapTable33(i).mModbusAddr(j + 1) Mod 256
            Next
            recOK = False
            mapLen33 = mapTable33(i).len
            ReDim mapAddr33(mapLen33)
            For j = 1 To mapLen33
                mapAddr33(j) = mapTable33(i).AddrID(j)
            Next
            If SendData(zBuf, 0, zBuf(5) + 6) = True Then
                t2 = Now
                Do
                    Thread.Sleep(9)
                    t = Now - t2
                    If recOK = True Then Exit Do
                    ' This request waits 5 seconds instead of 10.
                    If t.TotalMilliseconds > 5000 Then
                        mFault = "ReadModbus:Connect Over Time"
                        client.Client.Close()
                        Exit Do
                    End If
                Loop
            Else
                mFault = "ReadModbus:Tcp SendData Fault"
            End If
        Next
    End Sub
    '写modbus
    Private Sub WriteModbus()

        ' Groups entries with consecutive addresses into one code 16 write and sends any lone
        ' entry as a code 6 write. For "100,1;101,2;105,7;" it sends code 16 at 100 with values 1
        ' and 2, then code 6 at 105 with value 7; the empty text after the last semicolon is
        ' skipped.
        Dim zBuf() As Byte
        Dim modbusAddr As Integer = 0
        Dim value(50) As Integer
        Dim valueLen As Integer = 0
        ' IndexOf > 0 requires a semicolon after the first character. SendStr is cleared at once,
        ' so text added while this pass runs waits for the next cycle.
        If SendStr.IndexOf(";") > 0 Then
            Dim s1, ss() As String
            s1 = SendStr
            SendStr = ""
            ss = Split(s1, ";")
            Dim i, j As Integer
            For i = 0 To UBound(ss)
                If ss(i) <> "" Then
                    Dim s2() As String
                    s2 = Split(ss(i), ",")

                    ' Only the first entry of a run sets the start address and value(0); each
                    ' later entry was already added when the entry before it looked ahead.
                    If valueLen = 0 Then
                        modbusAddr = Val(s2(0))
                        value(valueLen) = Val(s2(1))
                    End If
                    ' Looks ahead to the next entry. After the last semicolon that entry is empty,
                    ' Val gives 0, and the run ends.
                    If i < UBound(ss) Then
                        Dim s3() As String
                        s3 = Split(ss(i + 1), ",")
                        ' If the next entry's address is one higher, it joins the run, unless the
                        ' run already holds the 51 entries that value has room for.
                        If Val(s3(0)) = Val(s2(0)) + 1 And valueLen < 50 Then
                            valueLen = valueLen + 1
                            value(valueLen) = Val(s3(1))
                        Else
                            If valueLen > 0 Then '执行16指令
                                Dim t2 As Date, t11 As TimeSpan
                                ReDim zBuf(12 + (valueLen + 1) * 2 + 1)
                                zBuf(0) = 0
                                zBuf(1) = 0
                                zBuf(2) = 0
                                zBuf(3) = 0
                                zBuf(4) = 0
                                zBuf(6) = 0
                                ' Code 16 frame for n = valueLen + 1 registers: header length 7 +
                                ' 2n counts unit id, function code, address, count and byte count,
                                ' and 13 + 2n bytes are sent. For n = 2 that is length 11 and 17
                                ' bytes.
                                zBuf(5) = 7 + (valueLen + 1) * 2
                                zBuf(7) = 16
                                zBuf(8) = modbusAddr \ 256
                                zBuf(9) = modbusAddr Mod 256
                                zBuf(10) = (valueLen + 1) \ 256
                                zBuf(11) = (valueLen + 1) Mod 256
                                zBuf(12) = (valueLen + 1) * 2
                                For j = 0 To valueLen
                                    ' Each value goes high byte first after masking to 16 bits, so
                                    ' -1 is sent as 255, 255 and 70000 as 17, 112.
                                    zBuf(13 + j * 2) = (value(j) And &HFFFF) \ 256
                                    zBuf(13 + j * 2 + 1) = value(j) And &HFF



                                Next
                                rec16OutOK = False
                                If SendData(zBuf, 0, 13 + (valueLen + 1) * 2) = True Then
                                    t2 = Now
                                    Do
                                        Thread.Sleep(9)
                                        t11 = Now - t2
                                        If rec16OutOK = True Then Exit Do
                                        If t11.TotalMilliseconds > 4000 Then
                                            mFault = "WriteModbus:Connect Over Time"
                                            client.Client.Close()
                                            Exit Do
                                        End If
                                    Loop


                                Else
                                    mFault = "writeModbus:Tcp SendData Fault"
                                End If
                                ' Clearing the run lets the next entry start a new one.
                                valueLen = 0
                                modbusAddr = 0

                            Else '执行06指令


                                Dim t2 As Date, t11 As TimeSpan
                                ReDim zBuf(12)


                                zBuf(0) = 0
                                zBuf(1) = 0
                                zBuf(2) = 0
                                zBuf(3) = 0
                                zBuf(4) = 0
                                zBuf(6) = 0
                                ' Code 6 frame: length 6 and 12 bytes sent, with address and value
                                ' taken straight from this entry.
                                zBuf(5) = 6

                                zBuf(7) = 6
                                zBuf(8) = Val(s2(0)) \ 256
                                zBuf(9) = Val(s2(0)) Mod 256
                                zBuf(10) = (Val(s2(1)) And &HFFFF) \ 256
                                zBuf(11) = Val(s2(1)) And &HFF

                                recOutOK = False
                                If SendData(zBuf, 0, 12) = True Then
                                    t2 = Now
                                    Do
                                        Thread.Sleep(9)
                                        t11 = Now - t2
                                        If recOutOK = True Then Exit Do
                                        If t11.TotalMilliseconds > 4000 Then
                                            mFault = "WriteModbus:Connect Over Time"
                                            client.Client.Close()
                                            Exit Do
                                        End If
                                    Loop


                                Else
                                    mFault = "writeModbus:Tcp SendData Fault"
                                End If
                            End If
                        End If
                    Else
                        ' Last entry, with nothing to look ahead to: a pending run is flushed as
                        ' code 16, otherwise this entry is written alone as code 6. This branch is
                        ' reached only when SendStr does not end with a semicolon.
                        If valueLen > 0 Then '执行16指令
                            Dim t2 As Date, t11 As TimeSpan
                            ReDim zBuf(12 + (valueLen + 1) * 2 + 1)
                            zBuf(0) = 0
                            zBuf(1) = 0
                            zBuf(2) = 0
                            zBuf(3) = 0
                            zBuf(4) = 0
                            zBuf(6) = 0
                            zBuf(5) = 7 + (valueLen + 1) * 2
                            zBuf(7) = 16
                            zBuf(8) = modbusAddr \ 256
                            zBuf(9) = modbusAddr Mod 256
                            zBuf(10) = (valueLen + 1) \ 256
                            zBuf(11) = (valueLen + 1) Mod 256
                            zBuf(12) = (valueLen + 1) * 2
                            For j = 0 To valueLen
                                zBuf(13 + j * 2) = (value(j) And &HFFFF) \ 256
                                zBuf(13 + j * 2 + 1) = value(j) And &HFF

                            Next
                            rec16OutOK = False
                            If SendData(zBuf, 0, 13 + (valueLen + 1) * 2) = True Then
                                t2 = Now
                                Do
                                    Thread.Sleep(9)
                                    t11 = Now - t2
                                    If rec16OutOK = True Then Exit Do
                                    If t11.TotalMilliseconds > 4000 Then
                                        mFault = "WriteModbus:Connect Over Time"
                                        client.Client.Close()
                                        Exit Do
                                    End If
                                Loop


                            Else
                                mFault = "writeModbus:Tcp SendData Fault"
                            End If
                            valueLen = 0
                            modbusAddr = 0

                        Else
                            Dim t2 As Date, t11 As TimeSpan
                            ReDim zBuf(12)


                            zBuf(0) = 0
                            zBuf(1) = 0
                            zBuf(2) = 0
                            zBuf(3) = 0
                            zBuf(4) = 0
                            zBuf(6) = 0
                            zBuf(5) = 6

                            zBuf(7) = 6
                            zBuf(8) = Val(s2(0)) \ 256
                            zBuf(9) = Val(s2(0)) Mod 256
                            zBuf(10) = (Val(s2(1)) And &HFFFF) \ 256
                            zBuf(11) = Val(s2(1)) And &HFF


                            recOutOK = False
                            If SendData(zBuf, 0, 12) = True Then
                                t2 = Now
                                Do
                                    Thread.Sleep(9)
                                    t11 = Now - t2
                                    If recOutOK = True Then Exit Do

                                    If t11.TotalMilliseconds > 4000 Then
                                        mFault = "WriteModbus:Connect Over Time"
                                        client.Client.Close()
                                        Exit Do
                                    End If
                                Loop


                            Else
                                mFault = "writeModbus:Tcp SendData Fault"
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Callback for each asynchronous read. It decodes byte 7 as the function code, sets the flag
    ''' the sending loop waits on and starts the next read. A read of zero bytes ends the chain
    ''' without a new BeginRead.
    ''' </summary>
    Private Sub DoRead(ByVal ar As IAsyncResult)
        Dim bytesread As Integer
        Try
            '--需要访问套接字，加上锁
            SyncLock client.GetStream
                bytesread = client.GetStream.EndRead(ar)
            End SyncLock

            If bytesread > 0 Then '有数据进来
                Dim i As Integer

                recBuf = ""


                Select Case readBuffer(7)

                    Case 3 To 4
                        ' Values are kept only when the byte count in byte 8 matches the block
                        ' length; otherwise recOK is still set and nothing is added. Register i is
                        ' bytes 9 + 2i and 10 + 2i, high byte first, so bytes 1 and 2 give 258.
                        If mapLen = (readBuffer(8) \ 2) Then
                            For i = 0 To mapLen - 1
                                recBuf = recBuf + mapAddr(i + 1).ToString + "," + ((readBuffer(2 * i + 9) * 256 + readBuffer(2 * i + 10))).ToString + ";"

                            Next
                        End If
                        InputValue = InputValue + recBuf
                        recOK = True
                    Case 33
                        If mapLen33 = (readBuffer(8) \ 2) Then
                            For i = 0 To mapLen33 - 1

                                recBuf = recBuf + mapAddr33(i + 1).ToString + "," + ((readBuffer(2 * i + 9) * 256 + readBuffer(2 * i + 10))).ToString + ";"

                            Next
                        End If
                        InputValue = InputValue + recBuf
                        recOK = True

                    Case 6
                        recOutOK = True
                    ' Codes 131, 132, 134 and 144 are 3, 4, 6 and 16 with the high bit set, which
                    ' Modbus uses for exception replies. They leave the wait flag False, so the
                    ' sender runs out its timeout and closes the socket.
                    Case 134
                        recOK = False
                    Case 131
                        recOK = False
                    Case 16
                        rec16OutOK = True
                    Case 144
                        rec16OutOK = False
                    Case 132
                        recOK = False
                    Case Else
                        recOK = False
                End Select
                '--开始下一次读取
                client.GetStream.BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)
            End If
        Catch ex As Exception
            ' Any error in the read, including one on a closed socket, ends the read chain and
            ' closes the socket so that Run_Thread reconnects.
            mFault = "DoRead:Tcp Connect Fault"
            client.Client.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes under the same lock that DoRead takes around EndRead. Returns False without setting
    ''' mFault when the socket is not connected, and closes the socket when the write throws.
    ''' </summary>
    Private Function SendData(ByVal sendBytes() As Byte, ByVal mStart As Integer, ByVal mLen As Integer) As Boolean
        If (client.Client.Connected) Then
            Try
                SyncLock client.GetStream
                    client.GetStream.Write(sendBytes, mStart, mLen)
                End SyncLock
                Return True
            Catch ex As Exception
                mFault = "SendDataTcp SendData Fault"
                client.Client.Close()
                Return False
            End Try
        End If
        Return False
    End Function
    Public Sub Close()
        ' Closing only the socket leaves Run_Thread running, so a started poller connects again
        ' after 2 seconds.
        client.Client.Close()
    End Sub


End Class
