Module modToolStrip
    Public Sub InitToolStrip()
        FrmMain.GUIVersionToolStripMenuItem.Enabled = True
        FrmMain.AplVersionToolStripMenuItem.Enabled = True
    End Sub

    Public Sub ControlEnabledToolStripMenu(ByVal bGuiVer As Boolean, _
                                           ByVal bAplVer As Boolean)
        FrmMain.GUIVersionToolStripMenuItem.Enabled = bGuiVer
        FrmMain.AplVersionToolStripMenuItem.Enabled = bAplVer
    End Sub

    Public Sub Tl_Gui_Version_Job()
        'GUI Version --> SubMsgのみ
        modMsg.SubMsg(MSG_GUI_VERSION)
    End Sub

    ''' <summary>
    ''' Reads the version and the date code from the main CPU: UDP connect request, TCP connect, two
    ''' TCP reads, then TCP disconnect, also when a read fails. Controls are unlocked on both the
    ''' success path and the error path.
    ''' </summary>
    Public Sub Tl_Apl_Version_Job()
        'Apl Version --> Attach or Execute
        Dim pDataIp(3) As Byte
        Dim tmpRet As Integer

        ' Only the first 4 bytes of the version buffer and the first 8 of the date code buffer
        ' become text below.
        Dim pDataSysVer(8) As Byte
        Dim pDataMainCpuDetailVer(9) As Byte

        Dim btCnt As Integer

        On Error GoTo ERR_SUB


        ' Locks the IP field, the buttons and the Apl Version menu. The DoEvents calls in the
        ' commands would otherwise let a second request start while this one runs.
        modTextBox.ControlReadOnlyTextBox(True)
        modBtn.ControlEnabledBtn(False, False)    'ボタン制御
        '--(Vers.1.01)-- Start -----------------------.
        ControlEnabledToolStripMenu(True, False)
        '--(Vers.1.01)-- End -------------------------.
        FrmMain.LblIp.Focus()

        ' Code 128 reports a malformed or out-of-range address before any traffic is sent.
        If CheckIPAddress(FrmMain.MaskedTxtIp.Text) = False Then
            '入力データエラー
            tmpRet = MSG_ERR_IPADDRESS
            GoTo ERR_SUB
        End If
        'UDPコネクション確立
        '(UDP)接続要求
        If CmdUdpConnectionRequest(PACKET_WRITE, pDataIp) = False Then
            '通信エラー:CmdUdpConnectionRequest
            tmpRet = MSG_ERR_TARGET
            GoTo ERR_SUB
        End If
        'UDP ACKを受信→TCP接続要求
        If ConnectTarget_APL() = False Then
            '通信エラー:ConnectTarget_APL
            tmpRet = MSG_ERR_TARGET
            GoTo ERR_SUB
        End If
        'TCPコネクション確立
        'MAIN CPU システムバージョン読み出し
        If CmdTcpSystemVersion(PACKET_READ, pDataSysVer) = False Then
            '通信エラー:CmdTcpSystemVersion
            tmpRet = MSG_ERR_TARGET
            DisconnectTarget_APL()
            GoTo ERR_SUB
        End If

        'MAIN CPU 日付コード読み出し
        If CmdTcpMainCpuDetailVersion(PACKET_READ, pDataMainCpuDetailVer) = False Then
            '通信エラー:CmdTcpMainCpuDetailVersion
            tmpRet = MSG_ERR_TARGET
            DisconnectTarget_APL()
            GoTo ERR_SUB
        End If

        'TCP切断
        '切断要求後（ACKは受信しない）

        If DisconnectTarget_APL() = False Then
            '通信エラー:DisconnectTarget_APL
            tmpRet = MSG_ERR_TARGET
            GoTo ERR_SUB
        End If

        'TCPコネクション切断

        '読み出した内容を格納
        MainCpuVersion = ""
        For btCnt = 0 To 3
            ' Each byte becomes one character through its character code.
            MainCpuVersion = MainCpuVersion & Chr(pDataSysVer(btCnt))
        Next

        '日付コード
        MainCpuDetailVersion = ""
        For btCnt = 0 To 7
            MainCpuDetailVersion = MainCpuDetailVersion & Chr(pDataMainCpuDetailVer(btCnt))
        Next

        modTextBox.ControlReadOnlyTextBox(False)
        modBtn.ControlEnabledBtn(True, True)    'ボタン制御
        '--(Vers.1.01)-- Start -----------------------.
        ControlEnabledToolStripMenu(True, True)
        '--(Vers.1.01)-- End -------------------------.
        modMsg.SubMsg(MSG_APL_VERSION)
        Exit Sub

' Every failure path comes here, so the form is never left locked.
ERR_SUB:
        modTextBox.ControlReadOnlyTextBox(False)
        modBtn.ControlEnabledBtn(True, True)    'ボタン制御
        '--(Vers.1.01)-- Start -----------------------.
        ControlEnabledToolStripMenu(True, True)
        '--(Vers.1.01)-- End -------------------------.
        modMsg.SubMsg(tmpRet)
    End Sub

    ''' <summary>
    ''' Buttons and the progress bar are restored only when RebootJob succeeds. On failure, code 141
    ''' is shown and the controls stay as they are.
    ''' </summary>
    Public Sub Tl_Return_Job()
        Dim tmpRet As Integer

        On Error GoTo ERR_SUB

        If RebootJob(FORM_TYPE_MAIN) = False Then
            tmpRet = MSG_ERR_UPDATE
            GoTo ERR_SUB
        End If

        modBtn.ControlVisibleBtn(True, True)
        modBtn.ControlEnabledBtn(True, True)
        ControlVisibleProgressBar(False)
        PutProgressBarMsg("")

        Exit Sub
ERR_SUB:
        'エラーメッセージ表示
        SubMsg(tmpRet)
    End Sub

End Module
