''' <summary>
''' Shared helpers for the updater cover the masked IP text, scanning the package folder, comparing
''' bytes, waiting on a timer and detecting a second running copy. The IP functions read the masked
''' text as four three-character fields at positions 1, 5, 9 and 13. SoftWait polls the wait counter
''' kept in the timer module, which only advances while JobTimer is being called.
''' </summary>
Module modSub
    Private tReadFilePath As T_FILE_PATH
    Private chPlanFilePath(0) As String

    Public Function CheckIPAddress(ByVal strIP As String) As Boolean
        Dim d1 As Integer
        Dim d2 As Integer
        Dim d3 As Integer
        Dim d4 As Integer

        Dim tmpstr As String

        On Error GoTo ERR_SUB

        'マスクしているので、3桁ずつ取得
        tmpstr = strIP
        d1 = CInt(Mid(tmpstr, 1, 3))
        d2 = CInt(Mid(tmpstr, 5, 3))
        d3 = CInt(Mid(tmpstr, 9, 3))
        d4 = CInt(Mid(tmpstr, 13, 3))

        ' Exit Function here returns the default value False.
        If d1 > 255 Then Exit Function
        If d2 > 255 Then Exit Function
        If d3 > 255 Then Exit Function
        If d4 > 255 Then Exit Function

        CheckIPAddress = True
        Exit Function

ERR_SUB:

    End Function

    Public Function CheckFilePath(ByVal strFilePath As String) As Boolean

        On Error GoTo ERR_SUB

        ' Only an empty path is rejected; whether the folder exists is not checked here.
        If strFilePath = "" Then
            Exit Function
        End If

        CheckFilePath = True
        Exit Function

ERR_SUB:

    End Function

    Public Function CheckPackage(ByVal strFilePath As String, _
                                 ByRef ptFileName As modDefine.T_FILE_PATH) _
                                 As Boolean
        Dim strFileName As String
        Dim lCount As Integer
        Dim lInstr As Integer

        lCount = 0
        lInstr = 0
        strFileName = ""

        On Error GoTo ERR_SUB

        ' Dir$ with a pattern starts a listing, and the bare Dir$() in the loop returns each next
        ' name until an empty string ends it.
        strFileName = Dir$(strFilePath & "\*.*")

        Do While strFileName <> ""
            ' Matching ignores case, and a name containing both fragments counts only as the main
            ' CPU file; each duplicate match still adds to the count and overwrites the stored
            ' path.
            lInstr = InStr(1, strFileName, TargetInfo.strMainCpu, CompareMethod.Text)
            If lInstr <> 0 Then
                ptFileName.mainCpu = strFilePath & "\" & strFileName
                lCount = lCount + 1
            Else
                lInstr = InStr(1, strFileName, TargetInfo.strRmCpu, CompareMethod.Text)
                If lInstr <> 0 Then
                    ptFileName.rmCpu = strFilePath & "\" & strFileName
                    lCount = lCount + 1
                End If
            End If
            strFileName = Dir$()
        Loop

        ' The count must equal the expected file count exactly, so with two expected files, three
        ' matching names fail.
        If lCount = modDefine.TargetInfo.intFileNum Then
            CheckPackage = True
            Exit Function
        End If

        Exit Function

ERR_SUB:

    End Function

    Public Function GetReadFilePath() As T_FILE_PATH
        GetReadFilePath = tReadFilePath
    End Function

    Public Sub SetReadFilePath(ByVal tFilePath As T_FILE_PATH)
        tReadFilePath = tFilePath
    End Sub
    Public Function TrimStrIp(ByVal strIP As String) As String
        Dim tmpstr As String
        Dim d1 As String
        Dim d2 As String
        Dim d3 As String
        Dim d4 As String

        TrimStrIp = ""
        tmpstr = ""

        'マスクしているので、3桁ずつ取得
        d1 = Mid(strIP, 1, 3)
        d2 = Mid(strIP, 5, 3)
        d3 = Mid(strIP, 9, 3)
        d4 = Mid(strIP, 13, 3)

        '0パディングを解除する
        d1 = CStr(CInt(d1))
        d2 = CStr(CInt(d2))
        d3 = CStr(CInt(d3))
        d4 = CStr(CInt(d4))

        tmpstr = d1 & "." & d2 & "." & d3 & "." & d4
        TrimStrIp = tmpstr

    End Function

    Public Function ZeroFillStrIp(ByVal strIP As String) As String
        Dim tmpstr As String

        Dim d1 As String
        Dim d2 As String
        Dim d3 As String
        Dim d4 As String

        ZeroFillStrIp = ""
        tmpstr = ""

        'マスクしているので、3桁ずつ取得
        d1 = Mid(strIP, 1, 3)
        d2 = Mid(strIP, 5, 3)
        d3 = Mid(strIP, 9, 3)
        d4 = Mid(strIP, 13, 3)

        '文字列IP→整数IP
        Dim Z1 As Integer
        Dim Z2 As Integer
        Dim Z3 As Integer
        Dim Z4 As Integer

        ' Parsing and then formatting with D3 pads each field back to three digits, for example
        ' "7" becomes "007".
        Z1 = CInt(d1)
        Z2 = CInt(d2)
        Z3 = CInt(d3)
        Z4 = CInt(d4)

        ''下の桁から"0"へ
        d1 = Z1.ToString("D3")
        d2 = Z2.ToString("D3")
        d3 = Z3.ToString("D3")
        d4 = Z4.ToString("D3")

        'ワーク変数に格納
        tmpstr = d1 & "." & d2 & "." & d3 & "." & d4

        '関数値に返す
        ZeroFillStrIp = tmpstr

    End Function

    Public Sub InitForm()
        Dim strTmpMsg As String

        strTmpMsg = TargetInfo.strTarget & " Updater(Version.1.10)"
        FrmMain.Text = strTmpMsg
    End Sub

    Public Function VbMemCmp(ByVal data1() As Byte, _
                             ByVal data2() As Byte, _
                             ByVal len As Integer) As Boolean
        Dim ret As Boolean

        ret = False

        On Error GoTo ERR_SUB

        Dim cnt As Integer
        ' Only the first len bytes are compared; len 0 returns True, and an index past either
        ' array's end raises, which returns False.
        For cnt = 0 To len - 1
            If data1(cnt) <> data2(cnt) Then
                'ベリファイエラー有り
                Exit Function
            End If
        Next
        ret = True

        Return ret

ERR_SUB:
    End Function

    Public Sub SoftWait(ByVal waitSec As Integer)
        Dim wait As Integer
        ' The shared counter is reset and then polled with DoEvents so that timer ticks keep being
        ' processed, and waitSec is measured in those ticks.
        ClrTimWait()
        Do
            My.Application.DoEvents()
            wait = GetTimWait()
            If wait >= waitSec Then Exit Do
        Loop
    End Sub


    Public Function PrevInstance() As Boolean
        Dim MyProNm As String
        Dim MyCnt As Integer
        Dim ret As Boolean

        MyProNm = Process.GetCurrentProcess.ProcessName
        ret = False

        '同名プロセス数が２以上なら起動済み
        MyCnt = Process.GetProcessesByName(MyProNm).Length
        If MyCnt > 1 Then
            ret = True
        End If
        PrevInstance = ret

    End Function
End Module
