' Opens a TCP connection to a device, keeps an asynchronous read loop running on it, and writes
' byte blocks to it. Connect must succeed first, since it posts the first BeginRead and each
' DoRead callback posts the next. DoRead raises the RecOK and appRecOK flags from the leading
' bytes of the shared readBuffer, and SendData writes under the same stream lock that DoRead
' takes.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Partial Public Class frmModbus

    Public Function Connect(ByVal mip As String) As Boolean

        Dim tout As TimeSpan

        mIPAddress = mip

        Try
            ' A mistyped address throws here and gives False.
            IPAddress.Parse(mIPAddress)

            ' The TcpClient constructor already connects, so the loop below only polls Connected
            ' for up to 1000 ms while DoEvents keeps the form responsive.
            mTcp = New TcpClient(mIPAddress, mPort)
            Dim mStart As DateTime = Now
            While True
                tout = Now - mStart
                If tout.TotalMilliseconds > 1000 Or mTcp.Client.Connected = True Then
                    Exit While
                End If
                Thread.Sleep(1)
                Application.DoEvents()
            End While
            If mTcp.Client.Connected = True Then
                ' Starts the read chain; without it DoRead never runs and no flags are raised.
                mTcp.GetStream.BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)
                Connect = True
            Else
                Connect = False
            End If

        Catch ex As Exception
            Connect = False
        End Try

    End Function

    Private Sub DoRead(ByVal ar As IAsyncResult)

        Dim bytesRead As Integer
        Dim mStr As String = ""
        Try
            SyncLock mTcp.GetStream

                bytesRead = mTcp.GetStream.EndRead(ar)
            End SyncLock

            ' Zero bytes means the peer closed, so no new read is posted and the chain ends.
            If bytesRead > 0 Then

                mStr = ""
                ' Always reads ten bytes whatever bytesRead is, so bytes left from an earlier
                ' packet can join the comparison.
                For i As Integer = 0 To 9
                    mStr &= Chr(readBuffer(i))
                Next
                If mStr = "CONFIG_ACK" Then
                    RecOK = True
                End If

                '0x10 0x00 0x00 0x08
                If readBuffer(0) = &H10 And readBuffer(3) = 8 And bytesRead >= 13 Then
                    RecOK = True
                End If

                '应用程序返回升，可以发下一包
                If readBuffer(0) = &HA Or readBuffer(0) = &H8A Then
                    appRecOK = True
                End If

                mTcp.GetStream.BeginRead(readBuffer, 0, READ_BUFFER_SIZE, AddressOf DoRead, Nothing)

            End If

        Catch Ex As Exception
            ' Closing here makes later SendData calls see a disconnected socket and return False.
            mTcp.Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when the socket is not connected.
    ''' </summary>
    Private Function SendData(ByVal sendBytes() As Byte, ByVal mStart As Integer, ByVal mLen As Integer) As Boolean
        ' Reset on every call, even when the send then fails.
        connectTime = 0
        If mTcp.Client.Connected Then
            Try
                SyncLock mTcp.GetStream
                    mTcp.GetStream.Write(sendBytes, mStart, mLen)
                End SyncLock
                Return True
            Catch e As Exception
                ' The modal box blocks the calling thread until dismissed.
                MsgBox(e.ToString)
                mTcp.Client.Close()
                Return False
            End Try
        Else
            MsgBox("tcp close")
            Return False
        End If
    End Function

End Class
