Imports System.Drawing
Imports System.Text

''' <summary>
''' The jobs of frmModbus that need no device: the window is up unconnected, and a .cfg file
''' opened with 打开参数文件 fills the tree and the lists.
''' </summary>
Public Class OfflineJobTests
    Implements IDisposable

    Private Const Sample As String = "[Setting]" & vbCrLf & "IP=192.168.0.10" & vbCrLf & "Subnet Mask=255.255.255.0" & vbCrLf &
        "GateWay=192.168.0.1" & vbCrLf & "CAN Baudrate=500000" & vbCrLf &
        "[Receive CAN]" & vbCrLf & "NUM=2" & vbCrLf & "0=12A,0,0,1F,8" & vbCrLf & "1=12B,1,0,20,4" & vbCrLf &
        "[Trasmit CAN]" & vbCrLf & "NUM=1" & vbCrLf & "0=1F2022,1,1,1A5,2,1,10000" & vbCrLf

    Private ReadOnly answers As New Answers()
    Private ReadOnly form As frmModbus
    Private ReadOnly files As New List(Of String)

    Public Sub New()
        form = ShowMain("127.0.0.1")
        Assert.Equal({"Device Connect Fault"}, answers.Messages)
        answers.Messages.Clear()
        OpenFile(form, NewFile(Sample))
    End Sub

    Private Function NewFile(ByVal text As String) As String
        Dim name As String = Path.Combine(Path.GetTempPath(), "ecc-" & Guid.NewGuid().ToString() & ".cfg")
        If text IsNot Nothing Then File.WriteAllText(name, text)
        files.Add(name)
        Return name
    End Function

    Private Sub OpenFile(ByVal f As frmModbus, ByVal name As String)
        answers.Files.Enqueue(name)
        f.btnOpen.PerformClick()
    End Sub

    <Fact>
    Public Sub ChoosingANodeShowsItsListAndEditor()
        Dim lists As Control() = {form.ListViewComm, form.ListViewRec, form.ListViewSend}
        Dim panels As Control() = {form.panelComm, form.panelRec, form.panelSend}
        Dim nodes As String() = {"Communication Setting", "Recieve CAN", "Transmit CAN"}
        For n As Integer = 0 To 2
            ChooseNode(form, nodes(n))
            Assert.Equal(nodes(n), form.labItems.Text)
            Assert.Equal({n}, Enumerable.Range(0, 3).Where(Function(i) lists(i).Visible))
            Assert.Equal({n}, Enumerable.Range(0, 3).Where(Function(i) panels(i).Visible))
        Next
    End Sub

    <Fact>
    Public Sub ClickingARowFillsTheEditorsAndEditingMarksTheRow()
        ChooseNode(form, "Communication Setting")
        ClickRow(form.ListViewComm, 1)
        Assert.Equal({"Subnet Mask", "255.255.255.0"}, {form.labComName.Text, form.txtComEdit.Text})
        form.txtComEdit.Text = "255.255.0.0"
        Assert.Equal("255.255.0.0", form.ListViewComm.Items(1).SubItems(1).Text)
        Assert.Equal(Color.Red, form.ListViewComm.Items(1).BackColor)

        ChooseNode(form, "Recieve CAN")
        ClickRow(form.ListViewRec, 1)
        Assert.Equal({"12B", "1", "0", "20", "4"}, {form.txtRecID.Text, CStr(form.cmbRecFormat.SelectedIndex), CStr(form.cmbRecType.SelectedIndex), form.txtRecAddr.Text, form.txtRecLen.Text})
        Assert.NotEqual(Color.Red, form.ListViewRec.Items(1).BackColor)
        form.cmbRecType.SelectedIndex = 1
        Assert.Equal("12B,1,1,20,4", Rows(form.ListViewRec)(1))
        Assert.Equal(Color.Red, form.ListViewRec.Items(1).BackColor)

        ChooseNode(form, "Transmit CAN")
        ClickRow(form.ListViewSend, 0)
        Assert.Equal({"1F2022", "1", "1", "1A5", "2", "1", "10000"}, {form.txtSendID.Text, CStr(form.cmbSendFormat.SelectedIndex), CStr(form.cmbSendType.SelectedIndex), form.txtSendAddr.Text, form.txtSendLen.Text, CStr(form.cmbSendTrace.SelectedIndex), form.txtSendTimer.Text})
        form.txtSendLen.Text = "8"
        form.cmbSendTrace.SelectedIndex = 0
        Assert.Equal("1F2022,1,1,1A5,8,0,10000", Rows(form.ListViewSend)(0))
        Assert.Equal(Color.Red, form.ListViewSend.Items(0).BackColor)

        ' Clicking with two rows selected changes neither row.
        form.btnSendAdd.PerformClick()
        ClickRow(form.ListViewSend, 0, 1)
        Assert.Equal({"1F2022,1,1,1A5,8,0,10000", "0,0,0,100,0,0,0"}, Rows(form.ListViewSend))
    End Sub

    <Fact>
    Public Sub AddAppendsDefaultRowsUpTo32AndDeleteRemovesTheSelected()
        ChooseNode(form, "Recieve CAN")
        For i As Integer = 1 To 31
            form.Button1.PerformClick()
        Next
        Assert.Equal(32, form.ListViewRec.Items.Count)
        Assert.Equal("0,0,0,0,0", Rows(form.ListViewRec)(31))
        form.ListViewRec.Items(0).Selected = True
        form.ListViewRec.Items(5).Selected = True
        form.btnRecDelete.PerformClick()
        Assert.Equal(30, form.ListViewRec.Items.Count)
        Assert.Equal("12B,1,0,20,4", Rows(form.ListViewRec)(0))

        ChooseNode(form, "Transmit CAN")
        For i As Integer = 1 To 32
            form.btnSendAdd.PerformClick()
        Next
        Assert.Equal(32, form.ListViewSend.Items.Count)
        Assert.Equal("0,0,0,100,0,0,0", Rows(form.ListViewSend)(1))
        form.ListViewSend.Items(0).Selected = True
        form.btnSendDelete.PerformClick()
        Assert.Equal(31, form.ListViewSend.Items.Count)
        Assert.Equal("0,0,0,100,0,0,0", Rows(form.ListViewSend)(0))
    End Sub

    <Fact>
    Public Sub SaveAsWritesTheCfgThatOpenReadsBack()
        Assert.Equal({"192.168.0.10", "Communication Setting", "Recieve CAN", "Transmit CAN"},
                     {form.TreeViewDevices.Nodes(0).Text}.Concat(form.TreeViewDevices.Nodes(0).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text)))
        ChooseNode(form, "Communication Setting")
        ClickRow(form.ListViewComm, 3)
        form.txtComEdit.Text = "250000"
        Dim saved As String = NewFile(Nothing)
        answers.Files.Enqueue(saved)

        form.btnSaveAs.PerformClick()

        Assert.Equal({"Save As Success!"}, answers.Messages)
        Dim text As String = File.ReadAllText(saved, Encoding.GetEncoding("gb2312"))
        Assert.Equal({"[Setting]", "[Receive CAN]", "[Trasmit CAN]"}, text.Split({vbCrLf}, StringSplitOptions.None).Where(Function(l) l.StartsWith("[")))
        Dim again As frmModbus = ShowMain("127.0.0.1")
        OpenFile(again, saved)
        Assert.Equal(1, again.TreeViewDevices.Nodes.Count)
        Assert.Equal(3, again.TreeViewDevices.Nodes(0).Nodes.Count)
        Assert.Equal(Rows(form.ListViewComm), Rows(again.ListViewComm))
        Assert.Equal("250000", again.ListViewComm.Items(3).SubItems(1).Text)
        Assert.Equal(Rows(form.ListViewRec), Rows(again.ListViewRec))
        Assert.Equal(Rows(form.ListViewSend), Rows(again.ListViewSend))
    End Sub

    <Fact>
    Public Sub SaveAsBeforeUpLoadOrOpenSavesEmptySettings()
        Dim fresh As frmModbus = ShowMain("127.0.0.1")
        Dim saved As String = NewFile(Nothing)
        answers.Files.Enqueue(saved)

        fresh.btnSaveAs.PerformClick()

        Assert.Equal({"Device Connect Fault", "Save As Success!"}, answers.Messages)
        Assert.StartsWith("[Setting]" & vbCrLf & "IP= " & vbCrLf & "Subnet Mask= " & vbCrLf, File.ReadAllText(saved))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answers.Dispose()
        For Each name As String In files
            File.Delete(name)
        Next
    End Sub
End Class
