Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the program's modal boxes from a timer on the test's thread, as a user would: message
''' boxes with OK (their texts are kept), file dialogs with the next path in Files (Nothing
''' cancels), dlgConnect through Connect (Nothing cancels). Opened runs once, when a frmModbus is
''' up and no modal box is open.
''' </summary>
Friend Class Answers
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public ReadOnly Files As New Queue(Of String)
    Public Connect As Action(Of dlgConnect)
    Public Opened As Action(Of frmModbus)
    Private ReadOnly handled As New HashSet(Of Form)
    Private WithEvents timer As New Timer With {.Interval = 50}

    Public Sub New()
        timer.Start()
    End Sub

    Private Sub timer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        Dim modal As Boolean = False
        handled.RemoveWhere(Function(f) Not f.Visible)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If Not f.Visible OrElse Not f.Modal Then Continue For
            modal = True
            If Not handled.Add(f) Then Continue For
            If TypeOf f Is dlgConnect Then
                If Connect Is Nothing Then CType(f, dlgConnect).Cancel_Button.PerformClick() Else Connect(CType(f, dlgConnect))
            ElseIf f.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.DialogResult = DialogResult.OK
            Else
                Dim path As String = Files.Dequeue()
                Dim all As Control() = Descendants(f).ToArray()
                If path IsNot Nothing Then
                    all.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                End If
                all.OfType(Of Button)().First(Function(b) b.Text = If(path Is Nothing, "Cancel", "Open") OrElse (path IsNot Nothing AndAlso b.Text = "Save")).PerformClick()
            End If
        Next
        If Not modal AndAlso Opened IsNot Nothing Then
            Dim main As frmModbus = Application.OpenForms.OfType(Of frmModbus)().FirstOrDefault(Function(f) f.Visible)
            If main IsNot Nothing Then
                Dim run As Action(Of frmModbus) = Opened
                Opened = Nothing
                run(main)
            End If
        End If
    End Sub

    Private Shared Iterator Function Descendants(ByVal c As Control) As IEnumerable(Of Control)
        For Each child As Control In c.Controls
            Yield child
            For Each d As Control In Descendants(child)
                Yield d
            Next
        Next
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            f.Dispose()
        Next
    End Sub
End Class

Friend Module Ui

    ''' <summary>
    ''' Pumps the message loop until the condition holds or the time runs out.
    ''' </summary>
    Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 15) As Boolean
        Dim deadline As Date = Now.AddSeconds(seconds)
        While Not condition()
            If Now > deadline Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Selects the rows and clicks, as the mouse does (with Ctrl for more than one row).
    ''' </summary>
    Sub ClickRow(ByVal list As ListView, ByVal ParamArray rows As Integer())
        list.SelectedItems.Clear()
        For Each row As Integer In rows
            list.Items(row).Selected = True
        Next
        GetType(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(list, {New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)})
    End Sub

    ''' <summary>
    ''' The rows of a list as text, the fields after the row number joined by commas.
    ''' </summary>
    Function Rows(ByVal list As ListView) As String()
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join(",", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Skip(1).Select(Function(s) s.Text))).ToArray()
    End Function

    ''' <summary>
    ''' Chooses the device's node of that text in the tree.
    ''' </summary>
    Sub ChooseNode(ByVal f As frmModbus, ByVal text As String)
        f.TreeViewDevices.SelectedNode = f.TreeViewDevices.Nodes(0).Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = text)
    End Sub

    ''' <summary>
    ''' Shows frmModbus as Gloable.main does, its Load connecting to gDeviceIP.
    ''' </summary>
    Function ShowMain(ByVal ip As String) As frmModbus
        gDeviceIP = ip
        Dim f As New frmModbus()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

End Module
