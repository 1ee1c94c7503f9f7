''' <summary>
''' The rules the jobs rest on: reading .cfg keys, turning table text into the device's bytes and
''' the device's records back into rows.
''' </summary>
Public Class RuleTests
    Implements IDisposable

    Private ReadOnly form As New frmModbus()

    <Fact>
    Public Sub ReadINIGivesEmptyForWhatIsMissing()
        Dim name As String = Path.GetTempFileName()
        File.WriteAllText(name, "[Setting]" & vbCrLf & "IP2=10.0.0.2" & vbCrLf & "IP=10.0.0.1" & vbCrLf & "[Receive CAN]" & vbCrLf & "NUM=1" & vbCrLf)
        Assert.Equal("10.0.0.1", ReadINI(name, "setting", "ip"))
        Assert.Equal("", ReadINI(name & ".missing", "Setting", "IP"))
        Assert.Equal("", ReadINI(name, "Trasmit CAN", "NUM"))
        Assert.Equal("", ReadINI(name, "Setting", "GateWay"))
        File.Delete(name)
    End Sub

    <Fact>
    Public Sub GetMapValueRejectsWhatItChecks()
        Dim buf(400) As Byte
        Dim line As String = "12A,0,0,1F,8"
        Assert.Equal(0, form.GetMapValue(String.Join(vbLf, Enumerable.Repeat(line, 33)), buf, 0))
        Assert.Equal(0, form.GetMapValue("1,0,0,0", buf, 0))
        Assert.Equal(0, form.GetMapValue("12A,0,0,1F,8,9", buf, 0))
        ' A final line break, as text files have, ends the last line and adds none.
        Assert.Equal(9, form.GetMapValue(line & vbCrLf, buf, 0))

        ' CRLF line ends: 1 count byte and two 8-byte records.
        Assert.Equal(17, form.GetMapValue(line & vbCrLf & "1F2022,1,2,20,4", buf, 3))
        Assert.Equal(New Byte() {2, &H2A, 1, 0, 0, 0, 0, &H1F, 8, &H22, &H20, &H1F, 0, 1, 2, &H20, 4}, buf.Skip(3).Take(17))
    End Sub

    <Fact>
    Public Sub GetMapValue2RejectsWhatItChecks()
        Dim buf(400) As Byte
        Assert.Equal(0, form.GetMapValue2(String.Join(vbLf, Enumerable.Repeat("1F2022,1,1,1A5,2,1,10", 33)), buf, 0))
        Assert.Equal(0, form.GetMapValue2("1F2022,1,1,FF,2,3,10", buf, 0))
        Assert.Equal(0, form.GetMapValue2("1,1,1,1A5,2,3", buf, 0))
        Assert.Equal(0, form.GetMapValue2("1,0,0,100", buf, 0))
        Assert.Equal(12, form.GetMapValue2("1F2022,1,1,1A5,2,3,10" & vbLf, buf, 0))
    End Sub

    <Fact>
    Public Sub MapValueToStrLeavesOutOnlyTheIDsLeadingZeroBytes()
        Dim buf As Byte() = {&HA, &H20, 0, &H10, 5, 10, 8, 0, &H2A, 1, 0, 0, 1, 2, 3, 4}
        Assert.Equal("1000200A, 5, 10, 8, 0" & vbCrLf & "012A, 1, 2, 3, 4", form.MapValueToStr(2, buf, 0))
    End Sub

    <Fact>
    Public Sub MapValueToRecAndSendReadRecordsIntoRows()
        Dim buf As Byte() = {9, 9, &H2A, 1, 0, 0, 1, 0, &H1F, 8, &H2B, 1, 0, &H80, 0, 1, 2, 3}
        form.MapValueToRec(2, buf, 2)
        Assert.Equal({"0000012A,1,0,1F,8", "8000012B,0,1,02,3"}, Rows(form.ListViewRec))

        Dim send As Byte() = {0, &H22, &H20, &H1F, 0, 1, 1, &HA5, 2, 3, &H10, &H27, 1, 0, 0, 0, 0, 0, 0, 0, 0, 1, 0}
        form.MapValueToSend(2, send, 1)
        Assert.Equal({"001F2022,1,1,1A5,2,3,10000", "00000001,0,0,100,0,0,1"}, Rows(form.ListViewSend))
        form.MapValueToSend(0, send, 1)
        Assert.Equal(0, form.ListViewSend.Items.Count)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub
End Class
