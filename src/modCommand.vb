''' <summary>
''' Builds the main CPU's flash and control commands and sends them over modEthernet's TCP
''' connection. Every frame holds the kind, the sequence number, a two-byte big-endian length of
''' what follows the 4-byte header, the target and the command, then any parameters. A command
''' succeeds only when SendEthernetPacket returns true and reply byte 6 equals CMD_ACK. Only then
''' does the shared seqNo advance, so a failed command leaves it unchanged. Runtime errors and any
''' other reply both end in returning False.
''' </summary>
Module modCommand

    Private Const CMD_ACK As Byte = &H41
    Private Const CMD_NAK As Byte = &H4E
    Private seqNo As Integer

    ''' <summary>
    ''' Counts 0 to 255 and wraps, keeping the sequence byte in range: 254 gives 255, and 255 gives
    ''' 0.
    ''' </summary>
    Private Function incSeqNo(ByVal seq As Integer) As Integer
        If (seq = 255) Then
            seq = 0
        Else
            seq = seq + 1
        End If
        Return seq
    End Function
    Public Function CmdMainCpuFlashSectorErase(ByVal sectorArea As Byte) As Boolean
        Dim sndData(7) As Byte
        Dim rcvData(1280) As Byte
        Dim sndSize As Integer
        Dim rcvSize As Integer

        On Error GoTo Err
        ' UBound is 7, so bytes 0 to 6 are sent and sndData(7) is left out. The length field is 7
        ' - 4 = 3, covering target, command and sector byte.
        sndSize = UBound(sndData)

        sndData(0) = PACKET_KIND
        sndData(1) = seqNo
        sndData(2) = CByte((sndSize - 4) \ &H100)
        sndData(3) = CByte((sndSize - 4) Mod &H100)
        sndData(4) = TARGET_MAIN_CPU
        sndData(5) = CMD_MAIN_CPU_FLASH_SECTOR_ERASE
        sndData(6) = sectorArea

        If (SendEthernetPacket(sndData, sndSize, rcvData, rcvSize) <> False) AndAlso (rcvData(6) = CMD_ACK) Then
            seqNo = incSeqNo(seqNo)
            Return True
        End If

Err:
        Return False
   End Function

    Public Function CmdMainCpuFlashPageWrite(ByVal tWriteData As T_DATA) As Boolean
        Dim rcvData(1280) As Byte
        Dim sndData() As Byte
        Dim rcvSize As Integer
        Dim page_addr As Long
        Dim data_size As Integer
        Dim i As Integer

        On Error GoTo Err
        page_addr = tWriteData.address
        ' Ten fixed bytes precede the data. A size of 1024 gives data_size 1034 and a length field
        ' of 1030, and ReDim makes indices 0 to 1034, of which 1034 bytes are sent.
        data_size = (tWriteData.size + 10)
        ReDim sndData(data_size)

        sndData(0) = PACKET_KIND
        sndData(1) = seqNo
        sndData(2) = CByte((data_size - 4) \ &H100)
        sndData(3) = CByte((data_size - 4) Mod &H100)
        sndData(4) = TARGET_MAIN_CPU
        sndData(5) = CMD_MAIN_CPU_FLASH_PAGE_WRITE
        ' Big-endian split of the address: &H20400 gives 00, 02, 04, 00. CByte raises an error,
        ' and so returns False, for an address of &H100000000 or more.
        sndData(6) = CByte(page_addr \ &H1000000)
        page_addr = (page_addr Mod &H1000000)
        sndData(7) = CByte(page_addr \ &H10000)
        page_addr = (page_addr Mod &H10000)
        sndData(8) = CByte(page_addr \ &H100)
        sndData(9) = CByte(page_addr Mod &H100)

        ' tWriteData.data must hold at least size bytes, or the index error returns False.
        For i = 0 To tWriteData.size - 1
            sndData(10 + i) = tWriteData.data(i)
        Next

        If (SendEthernetPacket(sndData, data_size, rcvData, rcvSize) <> False) AndAlso (rcvData(6) = CMD_ACK) Then
            seqNo = incSeqNo(seqNo)
            Return True
        End If
Err:
        Return False
    End Function

    Public Function CmdMainCpuFlashPageRead(ByRef ptReadeData As T_DATA) As Boolean
        Dim sndData(10) As Byte
        Dim rcvData(1280) As Byte
        Dim rcvSize As Integer
        Dim page_addr As Long
        Dim sndSize As Integer
        Dim i As Integer

        On Error GoTo Err
        page_addr = ptReadeData.address
        ' Ten bytes are sent with a length field of 6: target, command and four address bytes.
        sndSize = UBound(sndData)

        sndData(0) = PACKET_KIND
        sndData(1) = seqNo
        sndData(2) = CByte((sndSize - 4) \ &H100)
        sndData(3) = CByte((sndSize - 4) Mod &H100)
        sndData(4) = TARGET_MAIN_CPU
        sndData(5) = CMD_MAIN_CPU_FLASH_PAGE_READ
        sndData(6) = CByte(page_addr \ &H1000000)
        page_addr = (page_addr Mod &H1000000)
        sndData(7) = CByte(page_addr \ &H10000)
        page_addr = (page_addr Mod &H10000)
        sndData(8) = CByte(page_addr \ &H100)
        sndData(9) = CByte(page_addr Mod &H100)

        If (SendEthernetPacket(sndData, sndSize, rcvData, rcvSize) <> False) AndAlso (rcvData(6) = CMD_ACK) Then
            'データチェックサムを避けて、読み出しデータを取得
            ptReadeData.size = rcvSize - 7
            For i = 0 To ptReadeData.size - 1
                ptReadeData.data(i) = rcvData(7 + i)
            Next
            seqNo = incSeqNo(seqNo)
            Return True
        End If

Err:
        Return False
    End Function

    ''' <summary>
    ''' Reboot and enter-self-program frames are six bytes with a length field of 2, holding only
    ''' target and command.
    ''' </summary>
    Public Function CmdMainCpuRebootRequest() As Boolean
        Dim sndData(6) As Byte
        Dim rcvData(1280) As Byte
        Dim sndSize As Integer
        Dim rcvSize As Integer

        On Error GoTo Err
        sndSize = UBound(sndData)

        sndData(0) = PACKET_KIND
        sndData(1) = seqNo
        sndData(2) = CByte((sndSize - 4) \ &H100)
        sndData(3) = CByte((sndSize - 4) Mod &H100)
        sndData(4) = TARGET_MAIN_CPU
        sndData(5) = CMD_MAIN_CPU_REBOOT_REQUEST

        If (SendEthernetPacket(sndData, sndSize, rcvData, rcvSize) <> False) AndAlso (rcvData(6) = CMD_ACK) Then
            seqNo = incSeqNo(seqNo)
            Return True
        End If
Err:
        Return False
    End Function

    Public Function CmdMainCpuEnterSelfProgram() As Boolean
        Dim sndData(6) As Byte
        Dim rcvData(1280) As Byte
        Dim sndSize As Integer
        Dim rcvSize As Integer

        On Error GoTo Err
        sndSize = UBound(sndData)

        sndData(0) = PACKET_KIND
        sndData(1) = seqNo
        sndData(2) = CByte((sndSize - 4) \ &H100)
        sndData(3) = CByte((sndSize - 4) Mod &H100)
        sndData(4) = TARGET_MAIN_CPU
        sndData(5) = CMD_MAIN_CPU_ENTER_SELF_PROGRAM

        If (SendEthernetPacket(sndData, sndSize, rcvData, rcvSize) <> False) AndAlso (rcvData(6) = CMD_ACK) Then
            seqNo = incSeqNo(seqNo)
            Return True
        End If
Err:
        Return False
    End Function
End Module
