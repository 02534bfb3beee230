' Keeps the one TCP connection to the main CPU and moves frames over it for modCommand.
' ConnectTarget must run first: it reads the address from the main form, waits for a ping reply
' and connects. SendEthernetPacket writes a frame and reads back a 4-byte header plus the number
' of bytes that header's bytes 2 and 3 announce. DisconnectTarget closes the client, after which
' ConnectTarget is needed again.
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation

Module modEthernet

    Private objNetStream As NetworkStream
    Private objTcpClient As TcpClient

    ''' <summary>
    ''' Length of a reply header; its bytes 2 and 3 hold the big-endian count of bytes after it.
    ''' </summary>
    Private Const GET_RCV_SIZE As Integer = 4

    ''' <summary>
    ''' Pings with a 500 ms timeout before each TCP connect to port 50006, and closes and replaces
    ''' the TcpClient field on every call. An exception from Ping or Connect ends at once without retry.
    ''' </summary>
    Public Function ConnectTarget() As Boolean
        Dim index As Integer
        Dim port As Integer
        Dim destIPaddress As IPAddress
        Dim ping As New Ping
        Dim pingReply As PingReply
        Dim address As String

        address = TrimStrIp(FrmMain.MaskedTxtIp.Text)
        destIPaddress = System.Net.IPAddress.Parse(address)
        port = 50006

        If objTcpClient IsNot Nothing Then objTcpClient.Close()
        objTcpClient = New TcpClient
        Do
            Call My.Application.DoEvents()

            ' Pingによる死活確認
            With objTcpClient
                Try
                    pingReply = ping.Send(destIPaddress, 500) ' ピンを送信
                    If pingReply.Status = IPStatus.Success Then
                        .Connect(destIPaddress, port)
                        Exit Do
                    Else
                        ' index starts at 0 and is tested before it grows, so up to
                        ' MAX_CONNECT_CNT + 1 = 6 failed pings are tried, WAIT_2SEC apart, before
                        ' FALSE_ is returned.
                        If (index >= MAX_CONNECT_CNT) Then
                            GoTo Err
                        End If
                        index = index + 1
                        Call SoftWait(WAIT_2SEC)
                    End If
                Catch ex As Exception
                    GoTo Err
                End Try
            End With
        Loop
        Return TRUE_
Err:
        Return FALSE_

    End Function

    ''' <summary>
    ''' Only closes the client; a close error is shown in a message box before FALSE_ is returned.
    ''' </summary>
    Public Function DisconnectTarget() As Boolean
        With objTcpClient
            Try
                .Close()
            Catch ex As Exception
                MsgBox(ex.Message)
                GoTo Err
            End Try
        End With
        Return TRUE_
Err:
        Return FALSE_

    End Function

    ''' <summary>
    ''' この関数ではエラーは発生しない
    ''' 他の処理で、コネクション断を検知する
    ''' </summary>
    ''' <remarks></remarks>
    Public Function IsConnect() As Boolean
        On Error GoTo Err

        ' Connected reports the state of the last socket operation, so it can stay True after the
        ' peer has gone. A Nothing client makes the error path return FALSE_.
        Return objTcpClient.Connected
Err:
        Return FALSE_
    End Function

    ''' <summary>
    ''' Fills pRcvData with the 4-byte header and then, from index 4, the readSize bytes it
    ''' announces, and sets pRcvSize to 4 + readSize; header bytes 2 and 3 of 00 03 give 7. Read
    ''' timeouts after TCP_RCV_TIMEOUT ms surface as exceptions and return FALSE_.
    ''' </summary>
    Public Function SendEthernetPacket(ByVal sndData() As Byte, ByVal sndSize As Integer, ByRef pRcvData() As Byte, ByRef pRcvSize As Integer) As Boolean

        Dim rcvSize, rcvTotalSize As Integer
        Dim readSize As Integer
        Dim state As Integer

        state = 0
        rcvTotalSize = 0

        objTcpClient.SendTimeout = TCP_SEND_TIMEOUT
        objTcpClient.ReceiveTimeout = TCP_RCV_TIMEOUT

        With objTcpClient
            Try
                objNetStream = .GetStream
                With objNetStream
                    .Write(sndData, 0, sndSize)

                    Do
                        Call My.Application.DoEvents()

                        Select Case state
                            Case 0
                                ' A header split across segments is gathered over several reads.
                                rcvSize = .Read(pRcvData, rcvTotalSize, GET_RCV_SIZE - rcvTotalSize)
                                rcvTotalSize = rcvTotalSize + rcvSize
                                If (rcvTotalSize = GET_RCV_SIZE) Then
                                    readSize = pRcvData(2) * &H100 + pRcvData(3)
                                    ' Refuses a length that would overrun the buffer; with the
                                    ' 1281-byte buffers in modCommand the largest accepted length
                                    ' is 1277.
                                    If (GET_RCV_SIZE + readSize > pRcvData.Length) Then
                                        GoTo Err
                                    End If
                                    rcvTotalSize = 0
                                    state = 1
                                End If

                            Case 1
                                ' A zero length ends here at once: Read for 0 bytes returns 0, the
                                ' total already equals readSize, and Exit Do runs before the
                                ' zero-read check.
                                rcvSize = .Read(pRcvData, GET_RCV_SIZE + rcvTotalSize, readSize - rcvTotalSize)
                                rcvTotalSize = rcvTotalSize + rcvSize
                                If rcvTotalSize = readSize Then
                                    pRcvSize = GET_RCV_SIZE + readSize
                                    Exit Do
                                End If
                        End Select
                        ' Read gives 0 only once the peer has closed the connection, so no more
                        ' bytes will come.
                        If rcvSize = 0 Then GoTo Err

                  Loop

                End With
            Catch ex As Exception
                GoTo Err
            End Try
        End With
        Return TRUE_
Err:
        Return FALSE_
    End Function
End Module
