Imports System.Net
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports BC_DWX1_Updater_for_User.modUdpCommand_Anki
Imports BC_DWX1_Updater_for_User.modTimer

''' <summary>
''' Application-side link: TCP on port 51003 and UDP on 51013, kept apart from the boot-loader
''' connection in modEthernet.
''' </summary>
Module modEthernet_Anki

    Private objNetStream_Anki As NetworkStream
    Private objTcpClient_Anki As TcpClient
    Private objUdpEndPoint_Anki As IPEndPoint
    Public S As UDPState

    Private Const GET_RCV_SIZE_APL As Integer = 7
    Private Const DEST_PORT_FOR_TCP As Integer = 51003
    Private Const DEST_PORT_FOR_UDP As Integer = 51013

    ''' <summary>
    ''' No ping first; a failed connect shows the exception text and returns FALSE_.
    ''' </summary>
    Public Function ConnectTarget_APL() As Boolean
        Dim destIPaddress As IPAddress
        Dim address As String
        Dim port As Integer

        port = DEST_PORT_FOR_TCP
        address = TrimStrIp(FrmMain.MaskedTxtIp.Text)
        destIPaddress = System.Net.IPAddress.Parse(address)

        objTcpClient_Anki = New TcpClient
        Try
            objTcpClient_Anki.Connect(destIPaddress, port)
        Catch ex As Exception
            MsgBox(ex.Message)
            objTcpClient_Anki.Close()
            GoTo Err
        End Try

        Return TRUE_
Err:
        Return FALSE_

    End Function

    Public Function DisconnectTarget_APL() As Boolean
        With objTcpClient_Anki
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
    ''' Reply frame: a 7-byte header whose bytes 5-6 give the big-endian data length, then 2
    ''' checksum bytes not counted in it. A length of 1 gives readSize 3 and pRcvSize 10.
    ''' </summary>
    Public Function TcpSendPacket_APL(ByVal sndData() As Byte, ByVal sndSize As Integer, ByRef pRcvData() As Byte, ByRef pRcvSize As Integer) As Boolean

        Dim rcvSize, rcvTotalSize As Integer
        Dim readSize As Integer
        Dim state As Integer

        state = 0
        rcvTotalSize = 0

        With objTcpClient_Anki
            Try
                objNetStream_Anki = .GetStream
                With objNetStream_Anki
                    .Write(sndData, 0, sndSize)

                    Call ClrTimWait()
                    Do
                        ' Reads only while DataAvailable is true, so the loop keeps polling, and
                        ' pumping the form's messages, until a whole frame has arrived, an exception
                        ' ends it or TCP_RCV_TIMEOUT has passed (timWait counts seconds).
                        Call My.Application.DoEvents()
                        If GetTimWait() >= TCP_RCV_TIMEOUT \ 1000 Then
                            GoTo Err
                        End If
                        If .DataAvailable Then
                            Select Case state
                                Case 0
                                    ' A header split across segments is gathered over several reads.
                                    rcvSize = .Read(pRcvData, rcvTotalSize, GET_RCV_SIZE_APL - rcvTotalSize)
                                    rcvTotalSize = rcvTotalSize + rcvSize
                                    If (rcvTotalSize = GET_RCV_SIZE_APL) Then
                                        readSize = pRcvData(5) * &H100 + pRcvData(6) + CHECK_SUM_SIZE
                                        If (GET_RCV_SIZE_APL + readSize > pRcvData.Length) Then
                                            GoTo Err
                                        End If
                                        rcvTotalSize = 0
                                        state = 1
                                    End If

                                Case 1
                                    rcvSize = .Read(pRcvData, GET_RCV_SIZE_APL + rcvTotalSize, readSize - rcvTotalSize)
                                    rcvTotalSize = rcvTotalSize + rcvSize
                                    If rcvTotalSize = readSize Then
                                        pRcvSize = GET_RCV_SIZE_APL + readSize
                                        Exit Do
                                    End If
                            End Select
                        End If
                    Loop

                End With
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
    ''' The reply is not returned through pRcvData or pRcvSize: it arrives later in receivecallback,
    ''' and the caller must wait for UdpRcvState to return to UDP_UNI_RCV_IDLE. Each call closes the
    ''' previous UdpClient and replaces S with a new one.
    ''' </summary>
    Public Function UdpSendPacketUnicast_APL(ByVal sndData() As Byte, ByVal sndSize As Integer, _
    ByRef pRcvData() As Byte, ByRef pRcvSize As Integer) As Boolean
        Dim ret As Boolean = TRUE_
        Dim address As String
        Dim destIPaddress As IPAddress
        Dim port As Integer

        If S IsNot Nothing AndAlso S.u IsNot Nothing Then S.u.Close()
        S = New UDPState()
        port = DEST_PORT_FOR_UDP
        address = TrimStrIp(FrmMain.MaskedTxtIp.Text)
        destIPaddress = System.Net.IPAddress.Parse(address)
        S.e = New IPEndPoint(destIPaddress, port)
        S.u = New UdpClient()

        '-----------------------------------------
        '--- UDP Send packet
        With S.u
            Try
                .Send(sndData, sndSize, S.e)

            Catch ex As Exception
                MsgBox(ex.Message)
                ret = FALSE_
            End Try
        End With

        '-----------------------------------------
        '--- UDP Receive Packet
        If (ret = TRUE_) Then
            With S.u
                Try
                    Call ClrTimUdpRcv()
                    ' Set before BeginReceive so this line cannot overwrite the callback's reset
                    ' to 0.
                    UdpRcvState = UDP_UNI_PEND_RCV
                    ' Send bound the client to a local port; the reply must come back to that port
                    ' to be received.
                    .BeginReceive(New System.AsyncCallback(AddressOf receivecallback), S)
                Catch ex As Exception
                    MsgBox(ex.Message)
                    ret = FALSE_
                End Try
            End With
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, not the UI thread. EndReceive stores the sender into e.
    ''' A failed receive leaves UdpRcvState at UDP_UNI_PEND_RCV, so the waiter gives up at its
    ''' timeout.
    ''' </summary>
    Private Sub receivecallback(ByVal AR As System.IAsyncResult)
        Dim rcvData() As Byte
        Dim u As UdpClient = CType(AR.AsyncState, UDPState).u
        Dim e As IPEndPoint = CType(AR.AsyncState, UDPState).e
        Dim index As Integer

        Try
            rcvData = u.EndReceive(AR, e)
        Catch ex As Exception
            ' For example a port-unreachable reply to the send, or the client closed by the next send.
            Exit Sub
        End Try
        UdpRcvSize = rcvData(5) * &H100 + rcvData(6) + CHECK_SUM_SIZE + GET_RCV_SIZE_APL
        ' UdpRcvData must hold at least as many bytes as the datagram.
        For index = 0 To UBound(rcvData)
            UdpRcvData(index) = rcvData(index)
        Next
        ' Cleared last, after the copy, so a poller that sees 0 finds the data complete.
        UdpRcvState = UDP_UNI_RCV_IDLE
 
    End Sub

End Module

''' <summary>
''' Carries client and endpoint to the receive callback through AsyncState.
''' </summary>
Public Class UDPState
    Public e As IPEndPoint
    Public u As UdpClient
End Class
