' A stand-in for the Modbus-TCP-to-CAN gateway device, not the device itself: it keeps the
' device's state in memory and answers EtherCanConfig's configuration frames (port 22080) and
' Modbus TCP frames (port ModbusPort) from that state. It has no CAN side.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module EtherCanDevice

    Public Const ConfigPort As Integer = 22080

    ' Settings, from App.config; the defaults stand when a key is missing.
    Public Address As String
    Public ModbusPort As Integer
    Public SerialNumber As String
    Public Mode As Byte
    Public ImageFile As String

    ' The device's state.
    Public IP, Mask, GateWay As Byte()
    Public CanBaud As UInteger
    Public ReceiveTable As List(Of Byte())
    Public TransmitTable As List(Of Byte())
    Public Image As MemoryStream
    Public Registers(65535) As UShort

    Private ReadOnly stateLock As New Object
    Private ReadOnly listeners As New List(Of TcpListener)
    Private ReadOnly clients As New List(Of TcpClient)

    Sub Main()
        Start()
        Console.WriteLine("EtherCanDevice stand-in: configuration on {0}:{1}, Modbus TCP on {0}:{2}", Address, ConfigPort, ModbusPort)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Reads the settings, sets the state as a new device has it and starts listening.
    ''' </summary>
    Public Sub Start()
        Address = Setting("Address", "127.0.0.1")
        ModbusPort = CInt(Setting("ModbusPort", "5020"))
        SerialNumber = Setting("SerialNumber", "EC000000001")
        Mode = CByte(Setting("Mode", "1"))
        ImageFile = Path.GetFullPath(Setting("ImageFile", "image.bin"))
        SyncLock stateLock
            IP = New Byte() {192, 168, 0, 10}
            Mask = New Byte() {255, 255, 255, 0}
            GateWay = New Byte() {192, 168, 0, 1}
            CanBaud = 500000
            ReceiveTable = New List(Of Byte())
            TransmitTable = New List(Of Byte())
            Image = New MemoryStream
            Array.Clear(Registers, 0, Registers.Length)
        End SyncLock
        Listen(ConfigPort, AddressOf ConfigFrameLength, AddressOf AnswerConfig)
        Listen(ModbusPort, AddressOf ModbusFrameLength, AddressOf AnswerModbus)
    End Sub

    ''' <summary>
    ''' The device goes away: listeners and open connections are closed.
    ''' </summary>
    Public Sub [Stop]()
        SyncLock listeners
            For Each l As TcpListener In listeners
                l.Stop()
            Next
            listeners.Clear()
            For Each c As TcpClient In clients
                c.Close()
            Next
            clients.Clear()
        End SyncLock
    End Sub

    Private Function Setting(ByVal key As String, ByVal defaultValue As String) As String
        Dim v As String = ConfigurationManager.AppSettings(key)
        If String.IsNullOrEmpty(v) Then Return defaultValue
        Return v
    End Function

    Private Sub Listen(ByVal port As Integer, ByVal frameLength As Func(Of Byte(), Integer, Integer), ByVal answer As Func(Of Byte(), Byte()))
        Dim listener As New TcpListener(IPAddress.Parse(Address), port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        SyncLock listeners
            listeners.Add(listener)
        End SyncLock
        Dim accept As New Thread(Sub()
                                     Try
                                         Do
                                             Dim client As TcpClient = listener.AcceptTcpClient()
                                             SyncLock listeners
                                                 clients.Add(client)
                                             End SyncLock
                                             Dim worker As New Thread(Sub() Serve(client, frameLength, answer))
                                             worker.IsBackground = True
                                             worker.Start()
                                         Loop
                                     Catch ex As Exception
                                         ' The listener was stopped.
                                     End Try
                                 End Sub)
        accept.IsBackground = True
        accept.Start()
    End Sub

    ''' <summary>
    ''' One TCP read may hold several frames or part of one, so frames are cut by their layout.
    ''' </summary>
    Private Sub Serve(ByVal client As TcpClient, ByVal frameLength As Func(Of Byte(), Integer, Integer), ByVal answer As Func(Of Byte(), Byte()))
        Dim buf(4095) As Byte
        Dim count As Integer = 0
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim n As Integer = stream.Read(buf, count, buf.Length - count)
                If n = 0 Then Exit Do
                count += n
                Do
                    Dim length As Integer = frameLength(buf, count)
                    If length = 0 OrElse length > count Then Exit Do
                    Dim frame(length - 1) As Byte
                    Array.Copy(buf, frame, length)
                    Array.Copy(buf, length, buf, 0, count - length)
                    count -= length
                    Dim reply As Byte()
                    SyncLock stateLock
                        reply = answer(frame)
                    End SyncLock
                    If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
                Loop
            Loop
        Catch ex As Exception
            ' The connection was closed.
        End Try
        client.Close()
    End Sub

    ''' <summary>
    ''' The length of the configuration frame at the start of buf, or 0 while too few bytes are
    ''' there to tell.
    ''' </summary>
    Private Function ConfigFrameLength(ByVal buf As Byte(), ByVal count As Integer) As Integer
        Select Case buf(0)
            Case Asc("C")
                If count < 13 Then Return 0
                If Encoding.ASCII.GetString(buf, 0, 10) = "CONFIG_GET" Then Return 13
                If buf(12) = 1 Then Return 38
                If count < 14 Then Return 0
                If buf(12) = 2 Then Return 14 + 8 * buf(13)
                Return 14 + 11 * buf(13)
            Case 10
                If count < 2 Then Return 0
                If buf(1) = 2 Then Return 133
                Return 10
            Case &H10
                Return 13
        End Select
        ' A byte that starts no frame is dropped.
        Return 1
    End Function

    Private Function AnswerConfig(ByVal f As Byte()) As Byte()
        Dim reply As New List(Of Byte)
        Select Case f(0)
            Case Asc("C")
                reply.AddRange(Encoding.ASCII.GetBytes("CONFIG_ACK"))
                reply.AddRange({0, 0, f(12)})
                Dim cmd As Byte = f(12)
                If Encoding.ASCII.GetString(f, 0, 10) = "CONFIG_GET" Then
                    Select Case cmd
                        Case 1
                            reply.Add(0)
                            Dim values As Byte()() = {IP, Mask, GateWay, BitConverter.GetBytes(CanBaud)}
                            For t As Integer = 0 To 3
                                reply.AddRange({5, CByte(t + 3)})
                                reply.AddRange(values(t))
                            Next
                        Case 2, 3
                            Dim table As List(Of Byte()) = If(cmd = 2, ReceiveTable, TransmitTable)
                            reply.Add(1)
                            reply.Add(CByte(table.Count))
                            For Each rec As Byte() In table
                                reply.AddRange(rec)
                            Next
                        Case Else
                            ' The keep-alive (4) is taken and not answered.
                            Return Nothing
                    End Select
                Else
                    Select Case cmd
                        Case 1
                            For p As Integer = 14 To 32 Step 6
                                Dim value As Byte() = {f(p + 2), f(p + 3), f(p + 4), f(p + 5)}
                                Select Case f(p + 1)
                                    Case 3 : IP = value
                                    Case 4 : Mask = value
                                    Case 5 : GateWay = value
                                    Case 6 : CanBaud = BitConverter.ToUInt32(value, 0)
                                End Select
                            Next
                        Case 2, 3
                            Dim size As Integer = If(cmd = 2, 8, 11)
                            Dim table As New List(Of Byte())
                            For r As Integer = 0 To f(13) - 1
                                Dim rec(size - 1) As Byte
                                Array.Copy(f, 14 + r * size, rec, 0, size)
                                table.Add(rec)
                            Next
                            If cmd = 2 Then ReceiveTable = table Else TransmitTable = table
                    End Select
                    reply.Add(1)
                End If
            Case 10
                Select Case f(1)
                    Case 4
                        reply.AddRange({10, 4, 0, 0, 0})
                        reply.AddRange(Encoding.ASCII.GetBytes(SerialNumber))
                    Case 1
                        Image = New MemoryStream
                        reply.AddRange({10, 1, 0, 0, 0, 0, 0, 0, 0, 0})
                    Case 2
                        Image.Position = f(2) + f(3) * 256
                        Image.Write(f, 5, f(4))
                        Return Nothing
                    Case 3
                        reply.AddRange(f)
                        If Image.Length = f(2) + f(3) * 256 Then
                            File.WriteAllBytes(ImageFile, Image.ToArray())
                        Else
                            reply(0) = &H8A
                        End If
                End Select
            Case &H10
                reply.AddRange(f)
                reply(6) = Mode
        End Select
        Return reply.ToArray()
    End Function

    Private Function ModbusFrameLength(ByVal buf As Byte(), ByVal count As Integer) As Integer
        If count < 6 Then Return 0
        Return 6 + buf(4) * 256 + buf(5)
    End Function

    ''' <summary>
    ''' Function codes 3 and 4 read count registers from an address, 33 reads the registers at a
    ''' list of addresses, 6 writes one register and 16 writes several; any other code gets the
    ''' exception answer.
    ''' </summary>
    Private Function AnswerModbus(ByVal f As Byte()) As Byte()
        Dim pdu As New List(Of Byte)
        Dim fc As Byte = f(7)
        Dim address As Integer = f(8) * 256 + f(9)
        Select Case fc
            Case 3, 4, 33
                Dim addresses As New List(Of Integer)
                If fc = 33 Then
                    For i As Integer = 0 To f(8) \ 2 - 1
                        addresses.Add(f(9 + 2 * i) * 256 + f(10 + 2 * i))
                    Next
                Else
                    For i As Integer = 0 To f(10) * 256 + f(11) - 1
                        addresses.Add(address + i)
                    Next
                End If
                pdu.AddRange({fc, CByte(addresses.Count * 2)})
                ' Addresses and counts are not checked here. A read past register 65535 throws,
                ' and Serve then closes the connection. The Modbus TCP standard instead answers a
                ' bad address with exception code 2 and a count outside 1 to 125 with exception
                ' code 3.
                For Each a As Integer In addresses
                    pdu.AddRange({CByte(Registers(a) \ 256), CByte(Registers(a) Mod 256)})
                Next
            Case 6
                Registers(address) = f(10) * 256 + f(11)
                Return f
            Case 16
                ' Nothing is checked here either. The standard answers a write of more than 123
                ' registers, or one whose byte count in f(12) does not match, with exception code
                ' 3. Here, a write past the last register or past the end of the frame throws, and
                ' the connection is closed.
                For i As Integer = 0 To f(10) * 256 + f(11) - 1
                    Registers(address + i) = f(13 + 2 * i) * 256 + f(14 + 2 * i)
                Next
                pdu.AddRange({fc, f(8), f(9), f(10), f(11)})
            Case Else
                pdu.AddRange({CByte(fc Or &H80), 1})
        End Select
        Dim reply As New List(Of Byte)({f(0), f(1), f(2), f(3), CByte((pdu.Count + 1) \ 256), CByte((pdu.Count + 1) Mod 256), f(6)})
        reply.AddRange(pdu)
        Return reply.ToArray()
    End Function

End Module
