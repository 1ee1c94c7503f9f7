Imports System.Reflection
Imports System.Threading

''' <summary>
''' The Modbus TCP client class, used as a caller uses it, against the stand-in's Modbus side.
''' </summary>
Public Class ModbusTcpTests
    Implements IDisposable

    Private client As ModbusTcp

    ''' <summary>
    ''' The loop that StartUSR starts never ends by itself; the test stops it.
    ''' </summary>
    Private Sub StopLoop()
        RunThread().Abort()
        client.Close()
    End Sub

    Private Function RunThread() As Thread
        Return CType(GetType(ModbusTcp).GetField("runThread", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(client), Thread)
    End Function

    <Fact>
    Public Sub ReadsTheMappedRegistersAndWritesSendStr()
        EtherCanDevice.Start()
        EtherCanDevice.Registers(100) = 11
        EtherCanDevice.Registers(101) = 12
        EtherCanDevice.Registers(102) = 300
        EtherCanDevice.Registers(200) = 21
        EtherCanDevice.Registers(7) = 22
        client = New ModbusTcp("127.0.0.1", EtherCanDevice.ModbusPort, True)
        client.AddMapTable(True, 3, 100, 3, {0, 0, 0, 0}, {0, 1, 2, 3})
        client.AddMapTable(True, 33, 0, 2, {0, 200, 7}, {0, 4, 5})
        client.StartUSR()
        ' The loop does not keep a program that has called Close from ending.
        Assert.True(RunThread().IsBackground)

        Assert.True(WaitFor(Function() If(client.InputValue, "").Contains("4,21;5,22;")))
        Assert.Contains("1,11;2,12;3,300;", client.InputValue)

        client.SendStr = "10,1;11,2;12,-1;20,3;"
        Assert.True(WaitFor(Function() EtherCanDevice.Registers(20) = 3))
        Assert.Equal(New UShort() {1, 2, 65535}, EtherCanDevice.Registers.Skip(10).Take(3))

        ' A run of more registers than one write holds (51).
        client.SendStr = String.Concat(Enumerable.Range(300, 60).Select(Function(a) a & "," & a & ";"))
        Assert.True(WaitFor(Function() EtherCanDevice.Registers(359) = 359))
        Assert.Equal(Enumerable.Range(300, 60).Select(Function(a) CUShort(a)), EtherCanDevice.Registers.Skip(300).Take(60))
        Assert.Equal("", client.mFault)
    End Sub

    <Fact>
    Public Sub NoServerLeavesAConnectFault()
        client = New ModbusTcp("127.0.0.1", 5020, True)
        client.StartUSR()
        Assert.True(WaitFor(Function() client.mFault <> ""))
        Assert.Equal("Connect:Tcp Create Connect Fault127.0.0.1", client.mFault)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopLoop()
        EtherCanDevice.Stop()
    End Sub
End Class
