' Holds the program's start-up routine and shared helpers. main shows the connection dialog,
' copies the chosen device type, IP and port number into the public fields, and runs the Modbus
' form for the one type it knows. ReadINI reads a whole text file and passes it to ReadFromString,
' which finds a bracketed section and a KEY= line, ignoring case. The other functions stand on
' their own: a Modbus CRC-16, a frame check built on it, hex and digit validators and a hex
' parser.
Imports System.Windows.Forms.Application
Imports System.Windows.Forms
Imports System.IO
Imports System.Text
Imports Microsoft.VisualBasic.FileIO.FileSystem

Module Gloable

    Public gDeviceType, gDeviceIP As String
    Public gComNum As Integer

    Private Function ReadFile(ByVal mFileName As String) As String
        Dim sR As System.IO.StreamReader
        Dim mReadStr As String
        sR = New System.IO.StreamReader(mFileName, System.Text.Encoding.Default)
        mReadStr = sR.ReadToEnd()
        sR.Close()
        Return mReadStr
    End Function

    Private Function ReadIniFile(ByVal fileName As String) As String
        If System.IO.File.Exists(fileName) = True Then
            Return ReadFile(fileName)
        End If
        Return ""
    End Function

    Public Function ReadINI(ByVal fileName As String, ByVal mItem As String, ByVal mContent As String) As String
        Dim mFileStr As String = ""
        mFileStr = ReadIniFile(fileName)
        If mFileStr <> "" Then
            Return ReadFromString(mFileStr, mItem, mContent)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Section and key match ignoring case, but the value keeps its original case. Lines are split
    ''' on LF and trimmed of spaces, CR, LF and tabs, so CRLF files work. The key must be followed
    ''' directly by "=". Example: text "[setting]" CRLF "CAN Baudrate=250" with item "Setting" and
    ''' key "can baudrate" returns "250".
    ''' </summary>
    Private Function ReadFromString(ByVal rStr As String, ByVal mItem As String, ByVal mContent As String) As String

        Dim i As Integer
        Dim pTempStr As String
        Dim tempStr As String
        Dim pItem() As String
        Dim tt As Integer
        Dim trimChr(3) As Char
        trimChr(0) = " "c
        trimChr(1) = ControlChars.Lf
        trimChr(2) = ControlChars.Cr
        trimChr(3) = ControlChars.Tab

        pTempStr = rStr

        rStr = rStr.ToUpper()
        mItem = mItem.ToUpper()

        mContent = mContent.ToUpper()

        tt = rStr.IndexOf("[" & mItem & "]")
        If tt >= 0 Then
            tempStr = pTempStr.Substring(tt)
            pItem = tempStr.Split(ControlChars.Lf)
            ' Element 0 is the header line itself, so the scan starts at 1. It stops with "" at
            ' the next line that begins with "[", so keys in later sections are never found.
            For i = 1 To UBound(pItem)
                pItem(i) = pItem(i).Trim(trimChr)
                If pItem(i).StartsWith("[") = True Then
                    Return ""
                End If
                rStr = pItem(i).ToUpper()
                If rStr.StartsWith(mContent & "=") = True Then
                    Return pItem(i).Substring(mContent.Length + 1)
                End If
            Next i
        Else
            Return ""
        End If
        Return ""
    End Function

    ''' <summary>
    ''' A cancelled dialog ends the program. With no device type, the message appears but the code
    ''' goes on, and the Select Case then runs no form. gComNum is the port index plus one, so no
    ''' selection gives 0.
    ''' </summary>
    Sub main()
        If dlgConnect.ShowDialog = Windows.Forms.DialogResult.OK Then
            If dlgConnect.cmbDeviceType.Text <> "" Then
                gDeviceType = dlgConnect.cmbDeviceType.Text
            Else
                MsgBox("Please select device!")
            End If
            gDeviceIP = dlgConnect.ipAddress
            gComNum = dlgConnect.cmbCom.SelectedIndex + 1

            Dim f As Form
            Select Case gDeviceType

                Case "Modbus/Tcp-Can"
                    f = New frmModbus()
                    Application.Run(f)
                Case Else
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Starts at 0xFFFF and XORs each byte into the low half. It then shifts the 16-bit value right
    ''' eight times, XORing 0xA001 whenever the bit shifted out was 1. The halves are separate
    ''' bytes, so tempCL carries the old high byte's bit 0 into bit 7 of the low byte. datalen is a
    ''' Byte, so at most 255 bytes are covered.
    ''' </summary>
    Public Function CRC16(ByRef indata() As Byte, ByVal datalen As Byte) As UInt16
        Dim crc_lo As Byte = &HFF
        Dim crc_hi As Byte = &HFF
        For i As Byte = 0 To datalen - 1
            crc_lo = crc_lo Xor indata(i)
            Dim j As Byte = 0
            Do
                Dim tempCL As Byte = crc_hi
                Dim tempCH As Byte = crc_lo

                crc_hi = crc_hi \ 2
                crc_lo = crc_lo \ 2

                If (tempCL And &H1) = 1 Then
                    crc_lo = crc_lo Xor &H80 '0x80
                End If

                If (tempCH And &H1) = 1 Then
                    crc_hi = crc_hi Xor &HA0 '0xA0
                    crc_lo = crc_lo Xor &H1 '0x01

                End If
                j = j + 1
            Loop Until j > 7

        Next
        CRC16 = crc_hi * &H100 + crc_lo
    End Function
    ''' <summary>
    ''' Returns 1 only when the first byte is 1, the last byte is 27, and the two bytes before the
    ''' last hold the CRC of everything before them, high byte first. For mLen 10, the CRC covers
    ''' bytes 0-6 and is read from bytes 7 and 8.
    ''' </summary>
    Public Function CHKPage(ByVal mbuf() As Byte, ByVal mLen As Integer) As Integer
        Dim mCrc As Integer = CRC16(mbuf, mLen - 3)
        If (mbuf(0) = 1) And (mbuf(mLen - 1) = 27) Then
            If mbuf(mLen - 3) * 256 + mbuf(mLen - 2) = mCrc Then
                Return 1
            Else
                Return 0
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' After trimming, this is True only for one or two characters that are each 0-9 or uppercase
    ''' A-F. Lowercase and empty text give False.
    ''' </summary>
    Public Function CHKdat(ByVal v As String) As Boolean
        Dim kh As String

        v = Trim(v)
        If v.Length = 1 Then
            If (Asc(v) >= Asc("0") And Asc(v) <= Asc("9")) Or ((Asc(v) >= Asc("A") And Asc(v) <= Asc("F"))) Then
                Return True
            End If
            Return False
        Else
            If v.Length = 2 Then
                kh = Mid(v, 1, 1)
                If (Asc(kh) >= Asc("0") And Asc(kh) <= Asc("9")) Or ((Asc(kh) >= Asc("A") And Asc(kh) <= Asc("F"))) Then
                Else
                    Return False
                End If
                kh = Mid(v, 2, 1)
                If (Asc(kh) >= Asc("0") And Asc(kh) <= Asc("9")) Or ((Asc(kh) >= Asc("A") And Asc(kh) <= Asc("F"))) Then
                    Return True
                End If
                Return False
            End If
            Return False
        End If


    End Function

    Public Function chkNum(ByVal v As String) As Boolean
        If v.Length > 0 Then
            For i As Integer = 1 To v.Length
                If Asc(Mid(v, i, 1)) < Asc("0") Or Asc(Mid(v, i, 1)) > Asc("9") Then
                    Return False
                End If
            Next
        Else
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Each digit is weighted by 16 to the power of its distance from the end, so "1F" gives 16 +
    ''' 15 = 31. Case is ignored. Any other character counts as 0 but keeps its place, so "1G" gives
    ''' 16.
    ''' </summary>
    Public Function HexToDec(ByVal value As String) As Integer
        Dim ret As Integer = 0
        Dim v As Integer
        value = value.ToUpper()
        For idx As Integer = 0 To value.Length() - 1
            v = 0
            Select Case value(idx)
                Case "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c
                    v = CType(value.Substring(idx, 1), Integer)
                Case "A"c
                    v = 10
                Case "B"c
                    v = 11
                Case "C"c
                    v = 12
                Case "D"c
                    v = 13
                Case "E"c
                    v = 14
                Case "F"c
                    v = 15
                Case Else
            End Select
            ret = CType(ret + v * Math.Pow(16, value.Length() - 1 - idx), Integer)
        Next
        Return ret
    End Function

End Module
