Module modUdpCommand_Anki

    Private Const CMD_ACK As Byte = &H41
    Private Const CMD_NAK As Byte = &H4E
    ''' <summary>
    ''' Wraps from 255 to 0 and advances only after an ACK, so a failed request resends the same
    ''' number.
    ''' </summary>
    Private seqNo As Integer

    Public UdpRcvSize As Integer
    Public UdpRcvData(1280) As Byte
    Public UdpRcvState As Integer    'UDP受信状態
    Public Const UDP_UNI_RCV_IDLE = 0 'ユニキャスト受信完了
    Public Const UDP_UNI_PEND_RCV = 1 'ユニキャスト受信待ち

    Private Function incSeqNo_Anki(ByVal seq As Integer) As Integer
        If seq = 255 Then
            seq = 0
        Else
            seq = seq + 1
        End If
        incSeqNo_Anki = seq
    End Function

    ''' <summary>
    ''' Sends the request and waits for UdpRcvState to return to idle with ACK in byte 3. It then
    ''' copies reply bytes from index 7 onward, as many as pDataDetail holds; any other reply fails.
    ''' </summary>
    Public Function CmdUdpConnectionRequest(ByVal rw As Byte, ByRef pDataDetail() As Byte) As Boolean
        Const cmdSize = 11
        Dim ret As Boolean
        Dim cnt As Integer
        Dim cmdDetail() As Byte
        ReDim cmdDetail(cmdSize - 1)
        Dim rcvData(1280) As Byte
        Dim rcvSize As Integer
        On Error GoTo ERR_SUB

        Dim cmdLen As Integer
        ' This is the upper bound, 10, not the element count of 11, and it is the length passed to
        ' the send.
        cmdLen = UBound(cmdDetail)

        cmdDetail(0) = PACKET_KIND_BC_DWX1_GUI
        cmdDetail(1) = seqNo
        'ADR : CPU No（上位4bit）、Route No（下位4bit）→0固定
        cmdDetail(2) = PACKET_CH
        cmdDetail(3) = rw
        'CMND 
        cmdDetail(4) = CMD_CONNECTION_REQUEST
        ' (10 - 9) = 1, so bytes 5 and 6 carry 0 and 1 as the high and low bytes.
        cmdDetail(5) = (cmdLen - 9) \ BYTE_256
        cmdDetail(6) = (cmdLen - 9) Mod BYTE_256
        'SID : 255を固定で送る
        cmdDetail(7) = DATA_DUMMY
        'これにしとけば見分けつく
        cmdDetail(8) = CHECK_SUM_DUMMY
        cmdDetail(9) = CHECK_SUM_DUMMY

        If UdpSendPacketUnicast_APL(cmdDetail, cmdLen, rcvData, rcvSize) Then

            '受信完了を待つ --
ReceiveWait:
            Select Case UdpRcvState
                Case UDP_UNI_PEND_RCV
                    My.Application.DoEvents()
                    ' Gives up once timUdpRcv reaches 3 while a receive is still pending.
                    If GetTimUdpRcv() >= 3 Then
                        ret = False
                        GoTo EXIT_SUB
                    End If
                Case UDP_UNI_RCV_IDLE
                    If UdpRcvData(3) = CMD_ACK Then
                        'ACK成功
                        For cnt = 0 To UBound(pDataDetail)
                            pDataDetail(cnt) = UdpRcvData(7 + cnt)
                        Next
                        'シーケンスNo＋１
                        seqNo = incSeqNo_Anki(seqNo)
                        ret = True
                        GoTo EXIT_SUB
                    End If
                    ' A reply without ACK, such as a NAK, ends the request.
                    ret = False
                    GoTo EXIT_SUB
            End Select

            GoTo ReceiveWait
            '-----------------

        End If

EXIT_SUB:
        CmdUdpConnectionRequest = ret
        ' Zeroing the buffer keeps this reply's ACK byte from satisfying the next request.
        clearUdpRcvBuff()
        Exit Function
ERR_SUB:
        CmdUdpConnectionRequest = False
        'バッファクリア
        clearUdpRcvBuff()

    End Function

    Private Sub clearUdpRcvBuff()
        Dim cnt As Integer
        'Udp受信Buffクリア
        For cnt = 0 To UBound(UdpRcvData)
            UdpRcvData(cnt) = 0
        Next
    End Sub
End Module
