' Holds the declarations for a Windows Forms window: the control fields for send and receive
' settings, a progress bar and status strips, plus the state for a TCP connection. The constructor
' builds the controls through InitializeComponent, and Dispose releases the component container.
' The connection state is a client, a port, a reusable byte buffer, several flags, a counter and
' two serial strings, all starting empty, false or zero.
Imports System.Threading.Thread
Imports System.Net.Sockets
Imports System.Threading

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmModbus
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent runs first so the WithEvents control fields are assigned before any
    ''' handler or caller reads them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally ensures MyBase.Dispose still runs even if disposing the component container
        ' throws.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing True); during
            ' finalization, other managed objects may already be collected, so they are left
            ' alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handlers attach through Handles clauses, and assigning a new control to one
    ''' of these fields moves those handlers to the new instance.
    ''' </summary>
    Friend WithEvents cmbSendType As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmbSendFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtSendAddr As System.Windows.Forms.TextBox
    Friend WithEvents txtSendLen As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmbSendTrace As System.Windows.Forms.ComboBox
    Friend WithEvents txtRecAddr As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbRecType As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cmbRecFormat As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtRecID As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtRecLen As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtSendTimer As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents labSendGroup As System.Windows.Forms.Label
    Friend WithEvents labRecGroup As System.Windows.Forms.Label
    Friend WithEvents btnSendAdd As System.Windows.Forms.Button
    Friend WithEvents btnSendDelete As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnRecDelete As System.Windows.Forms.Button
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handlers can update controls
    ''' directly.
    ''' </summary>
    Friend WithEvents TimerConnect As System.Windows.Forms.Timer
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents StatusStrip2 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents PanelModbus As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents Splitter2 As System.Windows.Forms.Splitter
    Friend WithEvents PanelModbusTop As System.Windows.Forms.Panel
    Friend WithEvents PanelFirst As System.Windows.Forms.Panel
    Friend WithEvents PanelDownPro As System.Windows.Forms.Panel
    Friend WithEvents btnOpenFile As System.Windows.Forms.Button
    Friend WithEvents labProcess As System.Windows.Forms.Label
    Friend WithEvents labSn As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents btnDownApp As System.Windows.Forms.Button
    Friend WithEvents Panel5 As System.Windows.Forms.Panel
    Friend WithEvents Label15 As System.Windows.Forms.Label

    Public mTcp As TcpClient
    Dim mIPAddress As String
    ''' <summary>
    ''' Int16 holds at most 32767, so the 22080 default fits, but a port above 32767 could not be
    ''' stored here.
    ''' </summary>
    Dim mPort As Int16 = 22080     '端口号

    ''' <summary>
    ''' A VB array bound is the upper index, so the buffer has READ_BUFFER_SIZE + 1 bytes; a size of
    ''' 1024 would give 1025 elements.
    ''' </summary>
    Dim readBuffer(READ_BUFFER_SIZE) As Byte    '为接收数据准备的缓冲    

    Dim RecOK As Boolean = False
    Dim appRecOK As Boolean = False
    Dim isConnect As Boolean = False
    Dim UpdateColor As Color = Color.Red
    Dim connectTime As Integer = 0
    ''' <summary>
    ''' Both serial strings start empty rather than Nothing, so comparisons and concatenation work
    ''' on them before any value is set.
    ''' </summary>
    Dim mdeviceSn As String = ""
    Dim deviceSn As String = ""
End Class
