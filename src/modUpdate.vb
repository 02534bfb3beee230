''' <summary>
''' Runs the main CPU firmware update. The embedded Intel HEX image is cut into fixed-size pages,
''' the application flash sectors are erased, and each page is written and then read back into a
''' parallel buffer for comparison. Update_MainCPU drives these steps in order and returns False at
''' the first one that fails. Each phase resets the progress bar to 0, sets block style and a phase
''' message, and calls DoEvents for every sector or page.
''' </summary>
Module modUpdate

    Public Function Update_MainCPU() As Boolean
        Dim strMcuData() As String = Nothing
        Dim tWriteData() As modDefine.T_DATA = Nothing
        Dim tReadData() As modDefine.T_DATA = Nothing

        'MAINCPU情報切出
        On Error GoTo ERR_SUB

        Dim cnt As Integer
        tReadData = Nothing
        'apl読み出し
        If ReadResource(TYPE_MAIN_CPU, strMcuData) <> True Then
            GoTo ERR_SUB
        End If

        'ファイルからデータ作成(HEXデータから)
        ReDim tWriteData(0)
        ReDim tWriteData(0).data(MAIN_CPU_PAGE_SIZE - 1)

        If makeMainCpuData_Hex(strMcuData, tWriteData) <> True Then
            GoTo ERR_SUB
        End If

        '読み出しデータ作成
        '書き込み指令時のTバッファをそのまま使用
        ReDim tReadData(UBound(tWriteData))

        For cnt = 0 To UBound(tReadData)
            ReDim tReadData(cnt).data(MAIN_CPU_PAGE_SIZE - 1)
            tReadData(cnt).address = tWriteData(cnt).address
        Next

        'データ詰め
        For cnt = 0 To UBound(tWriteData)
            tReadData(cnt).address = tWriteData(cnt).address
        Next

        '消去
        If eraseMainCpuAplArea() = False Then
            GoTo ERR_SUB
        End If

        'フラッシュセクタへの書き込み
        If writeMainCpuAplArea(tWriteData) = False Then
            GoTo ERR_SUB
        End If

        'フラッシュセクタデータの読み出し
        If readMainCpuAplArea(tReadData) = False Then
            GoTo ERR_SUB
        End If

        'ベリファイ
        If verifyData(TYPE_MAIN_CPU, tWriteData, tReadData) = False Then
            GoTo ERR_SUB
        End If
        Update_MainCPU = True
        Exit Function

ERR_SUB:

        Update_MainCPU = False

    End Function


    ''' <summary>
    ''' Parses Intel HEX lines into page-sized slots of ptData, appending a slot each time a page
    ''' fills; a line that cannot be parsed makes the whole call return False.
    ''' </summary>
    Private Function makeMainCpuData_Hex(ByVal strFile() As String, _
                                     ByRef ptData() As modDefine.T_DATA) As Object
        Dim record As Short
        Dim data() As Short
        Dim strTmp As String
        Dim addrSegment As Integer
        Dim addrOffset As ULong
        Dim byteCount As Integer
        Dim writePostion As Integer
        Dim maxWritable As Integer

        Dim wordCnt As Integer

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer

        On Error GoTo ERR_SUB

        'HEX--EXE情報からデータ作成
        ReDim data(MAIN_CPU_PAGE_SIZE - 1)
        ' Bytes of the first page that no record fills keep the erased value, as on later pages.
        For k = 0 To UBound(data)
            data(k) = &HFFS
        Next

        ' This is the top index of the caller's first page array, and it is reused to size every
        ' slot appended later.
        maxWritable = UBound(ptData(ptData.Length - 1).data)

        ptData(0).size = MAIN_CPU_PAGE_SIZE
        For i = 0 To strFile.Length - 1
            strTmp = strFile(i)
            ' Fields are read at fixed Intel HEX columns: the byte count at 2, the address at 4,
            ' the record type at 8 and the data from 10.
            record = CInt("&H" & Mid(strTmp, 8, 2))

            Select Case record
                Case &H4S
                    'Start--Address
                    addrSegment = CInt("&H" & Mid(strTmp, 10, 4))
                    writePostion = 0
                    addrOffset = 0
                Case &H0S
                    byteCount = CInt("&H" & Mid(strTmp, 2, 2))
                    addrOffset = CInt("&H" & Mid(strTmp, 4, 4))

                    ' Only records whose start address lies in the application range are kept, and
                    ' a record starting inside the range is copied whole.
                    If addrSegment * &H10000 + addrOffset >= APL_START_ADDRESS_BC_DWX1 And _
                       addrSegment * &H10000 + addrOffset <= APL_END_ADDRESS_BC_DWX1 Then
                        ' Masking with the page size minus one gives the position within the page
                        ' only when the size is a power of two; for example, with a page size of
                        ' 256, offset 0x1234 lands at 0x34.
                        writePostion = CInt("&H" & Mid(strTmp, 4, 4)) And (MAIN_CPU_PAGE_SIZE - 1)
                        For wordCnt = 0 To byteCount - 1
                            data(writePostion) = CInt("&H" & Mid(strTmp, 10 + wordCnt * 2, 2))

                            writePostion = writePostion + 1
                            If writePostion = MAIN_CPU_PAGE_SIZE Then
                                ' 書き込みアドレス
                                j = (addrSegment * &H10000 + addrOffset) - (MAIN_CPU_PAGE_SIZE - 1)
                                'データ書き込み
                                ptData(ptData.Length - 1).address = j
                                For k = 0 To UBound(data)
                                    ptData(ptData.Length - 1).data(k) = data(k)
                                    data(k) = &HFFS
                                Next
                                'データバッファを１ページ分シフト
                                ReDim Preserve ptData(ptData.Length)
                                ReDim Preserve ptData(ptData.Length - 1).data(maxWritable)

                                ptData(ptData.Length - 1).size = MAIN_CPU_PAGE_SIZE
                                writePostion = 0
                            End If
                            addrOffset = addrOffset + 1
                        Next
                    End If
                Case &H1S
                    'アドレスをページの先頭にする
                    j = (addrSegment * &H10000 + addrOffset) - writePostion
                    'データ書き込み
                    ptData(ptData.Length - 1).address = j
                    For m = 0 To UBound(data)
                        ptData(ptData.Length - 1).data(m) = data(m)
                    Next
                    writePostion = 0
            End Select
        Next

        makeMainCpuData_Hex = True
        Exit Function

ERR_SUB:
        makeMainCpuData_Hex = False
    End Function


    Private Function eraseMainCpuAplArea() As Boolean

        Dim sectorNum_fst As Byte
        Dim sectorNum_lst As Byte
        Dim sectorNum As Integer

        On Error GoTo ERR_SUB

        ' Sector numbers are held as Byte, so both sector constants must lie in 0 to 255.
        sectorNum_fst = START_SECTOR_AREA
        sectorNum_lst = END_SECTOR_AREA

        SetProgressBarValue(0)
        ControlBarStyleProgressBar(STYLE_BLOCKS)
        PutProgressBarMsg(UPDATE_MSG_TYPE_MAIN_CPU & vbCrLf & UPDATE_MSG_ERASE)

        For sectorNum = sectorNum_fst To sectorNum_lst
            My.Application.DoEvents()

            If CmdMainCpuFlashSectorErase(sectorNum) = False Then
                GoTo ERR_SUB
            End If

            ' Progress is the position from the first to the last sector, for example with sectors
            ' 2 to 6, sector 4 gives 50.
            SetProgressBarValue( _
                CInt((sectorNum - sectorNum_fst) / (sectorNum_lst - sectorNum_fst) * 100))
        Next

        eraseMainCpuAplArea = True
        Exit Function

ERR_SUB:
        eraseMainCpuAplArea = False

    End Function

    Private Function writeMainCpuAplArea(ByVal tWriteData() As modDefine.T_DATA) As Boolean
        Dim cnt As Integer


        On Error GoTo ERR_SUB
        SetProgressBarValue(0)
        ControlBarStyleProgressBar(STYLE_BLOCKS)
        PutProgressBarMsg(UPDATE_MSG_TYPE_MAIN_CPU & vbCrLf & UPDATE_MSG_WRITE)

        For cnt = 0 To UBound(tWriteData)
            My.Application.DoEvents()

            If CmdMainCpuFlashPageWrite(tWriteData(cnt)) = False Then
                GoTo ERR_SUB
            End If

            ' Progress is the index over the last index, for example with 5 pages (UBound 4),
            ' index 2 gives 50.
            SetProgressBarValue( _
                  CInt((cnt / UBound(tWriteData)) * 100))
        Next

        writeMainCpuAplArea = True
        Exit Function

ERR_SUB:
        writeMainCpuAplArea = False
    End Function

    Private Function readMainCpuAplArea(ByRef ptReadData() As modDefine.T_DATA) As Boolean

        On Error GoTo ERR_SUB

        Dim cnt As Integer
        SetProgressBarValue(0)
        ControlBarStyleProgressBar(STYLE_BLOCKS)
        PutProgressBarMsg(UPDATE_MSG_TYPE_MAIN_CPU & vbCrLf & UPDATE_MSG_READ)

        For cnt = 0 To UBound(ptReadData)
            My.Application.DoEvents()

            ' Each read fills the slot in place, because the array is passed ByRef and its
            ' elements are updated directly.
            If CmdMainCpuFlashPageRead(ptReadData(cnt)) = False Then
                GoTo ERR_SUB
            End If

            SetProgressBarValue( _
                  CInt((cnt / UBound(ptReadData)) * 100))
        Next

        readMainCpuAplArea = True
        Exit Function

ERR_SUB:
        readMainCpuAplArea = False
    End Function

    Private Function verifyData(ByVal type As Short, _
                                ByVal tWriteData() As modDefine.T_DATA, _
                                ByVal tReadData() As modDefine.T_DATA) As Boolean
        Dim cntPage As Integer
        Dim cntData As Integer
        Dim strMsg As String

        strMsg = ""

        On Error GoTo ERR_SUB

        ' Only TYPE_MAIN_CPU is handled. Any other type returns False.
        Select Case type

            Case TYPE_MAIN_CPU
                strMsg = UPDATE_MSG_TYPE_MAIN_CPU

                SetProgressBarValue(0)
                ControlBarStyleProgressBar(STYLE_BLOCKS)
                PutProgressBarMsg(strMsg & vbCrLf & UPDATE_MSG_VERIFY)

                For cntPage = 0 To UBound(tWriteData)
                    My.Application.DoEvents()

                    ' Pages are paired by index, and a differing address fails before any data is
                    ' compared.
                    If tWriteData(cntPage).address <> tReadData(cntPage).address Then
                        GoTo ERR_SUB
                    End If

                    ' The byte count comes from the read page's size field, so a page whose size
                    ' is 0 has no bytes compared.
                    For cntData = 0 To tReadData(cntPage).size - 1
                        If tWriteData(cntPage).data(cntData) <> tReadData(cntPage).data(cntData) Then
                            GoTo ERR_SUB
                        End If
                    Next

                    SetProgressBarValue( _
                          CInt((cntPage / UBound(tWriteData)) * 100))
                Next

                'ベリファイ成功
                verifyData = True
                Exit Function

        End Select

ERR_SUB:
        ' A mismatch, a raised error or any type other than TYPE_MAIN_CPU ends here with False,
        ' and the progress bar keeps its last value.
        verifyData = False
    End Function
End Module
