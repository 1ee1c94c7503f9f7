Public Class dlgConnect

    ''' <summary>
    ''' The device's IP address as typed, handed on when OK is pressed.
    ''' </summary>
    Public ipAddress As String = ""

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ipAddress = txtIP.Text
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

End Class
