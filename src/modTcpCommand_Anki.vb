' Builds application-level read requests and sends them over modEthernet_Anki's TCP connection.
' Each frame holds the packet kind, sequence number, channel, read/write flag, command, big-endian
' data length, data and a two-byte checksum. Only reads are built. On a reply whose byte 3 equals
' CMD_ACK, the data from index 7 is copied to the caller, and this module's own seqNo, separate
' from modCommand's, advances and wraps at 255.
Imports BC_DWX1_Updater_for_User.modEthernet_Anki
Imports BC_DWX1_Updater_for_User.modDefine

Module modTcpCommand_Anki


    Private Const CMD_ACK As Byte = &H41
    Private Const CMD_NAK As Byte = &H4E
    Private seqNo As Integer

    Private Function incSeqNo_Anki(ByVal seq As Integer) As Integer

        If (seq = 255) Then
            seq = 0
        Else
            seq = seq + 1
        End If
        Return seq
    End Function

    ''' <summary>
    ''' Returns the 16-bit two's complement of the byte sum, so the sum plus the result is 0 modulo
    ''' &amp;H10000: a sum of &amp;H0120 gives &amp;HFEE0, and a sum of 0 gives 0.
    ''' </summary>
    Private Function calc_check_sum(ByVal data() As Byte, ByVal size As Integer) As UInt16
        Dim sum As UInt16
        Dim ret As UInt16
        Dim index As Integer

        sum = 0
        ret = 0
        ' The bound is inclusive: callers pass Length - 2 = 9 for the 11-element array, so bytes 0
        ' to 9 are summed while bytes 8 and 9 are still 0.
        For index = 0 To size
            sum = sum + data(index)
        Next

        ret = (&H10000 - (sum And &HFFFF) And &HFFFF)
        calc_check_sum = ret

    End Function

    Public Function CmdTcpSystemVersion(ByVal rw As Byte, ByRef pData() As Byte) As Boolean
        Dim rcvData(1280) As Byte
        Dim sndData(10) As Byte
        Dim rcvSize As Integer
        Dim sndSize As Integer
        Dim checksum As UInt16
        Dim index As Integer

        On Error GoTo Err

        Select Case rw
            Case PACKET_READ
                '--- Set Cmmand Data 
                ReDim sndData(10)

                ' sndSize is 10, so bytes 0 to 9 go out and the length field is 10 - 9 = 1, the
                ' single DATA_DUMMY byte.
                sndSize = UBound(sndData)
                sndData(0) = PACKET_KIND_BC_DWX1_GUI
                sndData(1) = seqNo
                sndData(2) = PACKET_CH
                sndData(3) = rw
                sndData(4) = CMD_SYSTEM_VERSION
                sndData(5) = ((sndSize - 9) \ BYTE_256)
                sndData(6) = ((sndSize - 9) Mod BYTE_256)
                Select Case rw
                    Case PACKET_READ
                        '--- set data
                        sndData(7) = DATA_DUMMY
                        '--- Calcurate Check sum
                        checksum = calc_check_sum(sndData, (sndData.Length - 2))
                        ' The checksum goes high byte first into bytes 8 and 9.
                        sndData(8) = (checksum \ BYTE_256) And &HFF
                        sndData(9) = (checksum Mod BYTE_256) And &HFF
                    Case PACKET_WRITE
                        GoTo Err

                End Select

                ' The ACK sits at byte 3 in this framing, not at byte 6 as in modCommand.
                If (TcpSendPacket_APL(sndData, sndSize, rcvData, rcvSize) <> False) AndAlso _
                    (rcvData(3) = CMD_ACK) Then

                    Select Case rw
                        Case PACKET_READ
                            ' Copies exactly UBound(pData) + 1 bytes from index 7 whatever the
                            ' reply length says, so the caller sizes pData beforehand.
                            For index = 0 To UBound(pData)
                                pData(index) = rcvData(7 + index)
                            Next
                    End Select

                    seqNo = incSeqNo_Anki(seqNo)
                    Return TRUE_
                End If
        End Select
' Reached for PACKET_WRITE, any other rw value, a failed send, a non-ACK reply or a runtime error.
Err:
        Return FALSE_

    End Function

    ''' <summary>
    ''' Same frame as CmdTcpSystemVersion except for the packet kind and command byte; both share
    ''' one seqNo.
    ''' </summary>
    Public Function CmdTcpMainCpuDetailVersion(ByVal rw As Byte, ByRef pData() As Byte) As Boolean
        Dim rcvData(1280) As Byte
        Dim sndData(10) As Byte
        Dim rcvSize As Integer
        Dim sndSize As Integer
        Dim checksum As UInt16
        Dim index As Integer

        On Error GoTo Err

        Select Case rw
            Case PACKET_READ
                '--- Set Cmmand Data 
                ReDim sndData(10)

                sndSize = UBound(sndData)
                sndData(0) = PACKET_KIND_BC_DWX1_PRODUCTION
                sndData(1) = seqNo
                sndData(2) = PACKET_CH
                sndData(3) = rw
                sndData(4) = CMD_MAIN_CPU_DETAIL_VERSION
                sndData(5) = ((sndSize - 9) \ BYTE_256)
                sndData(6) = ((sndSize - 9) Mod BYTE_256)
                Select Case rw
                    Case PACKET_READ
                        '--- set data
                        sndData(7) = DATA_DUMMY
                        '--- Calcurate Check sum
                        checksum = calc_check_sum(sndData, (sndData.Length - 2))
                        sndData(8) = (checksum \ BYTE_256) And &HFF
                        sndData(9) = (checksum Mod BYTE_256) And &HFF
                    Case PACKET_WRITE
                        GoTo Err

                End Select

                If (TcpSendPacket_APL(sndData, sndSize, rcvData, rcvSize) <> False) AndAlso _
                    (rcvData(3) = CMD_ACK) Then

                    Select Case rw
                        Case PACKET_READ
                            For index = 0 To UBound(pData)
                                pData(index) = rcvData(7 + index)
                            Next
                    End Select

                    seqNo = incSeqNo_Anki(seqNo)
                    Return TRUE_
                End If
        End Select
Err:
        Return FALSE_

    End Function

End Module
