''' <summary>
''' The start: Gloable.main shows dlgConnect, then frmModbus connected to the device.
''' </summary>
Public Class StartTests
    Implements IDisposable

    Private ReadOnly answers As New Answers()

    Public Sub New()
        gDeviceType = Nothing
    End Sub

    Private Sub Choose(ByVal deviceType As Integer, ByVal ip As String)
        answers.Connect = Sub(d)
                              d.cmbDeviceType.SelectedIndex = deviceType
                              d.txtIP.Text = ip
                              d.OK_Button.PerformClick()
                          End Sub
    End Sub

    <Fact>
    Public Sub MainOpensTheFormConnectedToTheDevice()
        EtherCanDevice.Start()
        Choose(0, "127.0.0.1")
        Dim tree As New List(Of String)
        answers.Opened = Sub(f)
                             For Each n As TreeNode In f.TreeViewDevices.Nodes
                                 tree.Add(n.Text)
                                 tree.AddRange(n.Nodes.Cast(Of TreeNode)().Select(Function(c) c.Text))
                             Next
                             f.Close()
                         End Sub
        Gloable.main()
        Assert.Equal({"127.0.0.1", "Communication Setting", "Recieve CAN", "Transmit CAN"}, tree)
        Assert.Empty(answers.Messages)
    End Sub

    <Fact>
    Public Sub StartMistakes()
        ' No device type chosen: a message and no form.
        Choose(-1, "127.0.0.1")
        Dim opened As Boolean = False
        answers.Opened = Sub(f)
                             opened = True
                             f.Close()
                         End Sub
        Gloable.main()
        Assert.Equal({"Please select device!"}, answers.Messages)
        Assert.False(opened)

        ' No device listening: the form opens unconnected after the message.
        Choose(0, "127.0.0.1")
        Dim nodes As Integer = -1
        Dim countNodes As Action(Of frmModbus) = Sub(f)
                                                     nodes = f.TreeViewDevices.Nodes.Count
                                                     f.Close()
                                                 End Sub
        answers.Opened = countNodes
        Gloable.main()
        Assert.Equal({"Please select device!", "Device Connect Fault"}, answers.Messages)
        Assert.Equal(0, nodes)

        ' A mistyped address: the same.
        Choose(0, "127.0.0.l")
        nodes = -1
        answers.Opened = countNodes
        Gloable.main()
        Assert.Equal({"Please select device!", "Device Connect Fault", "Device Connect Fault"}, answers.Messages)
        Assert.Equal(0, nodes)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answers.Dispose()
        EtherCanDevice.Stop()
    End Sub
End Class
