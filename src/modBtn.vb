' Runs the update started from the main form's write button. It locks the inputs and checks and
' zero-fills the IP address, then connects, switches the target into self-programming mode, runs
' Update_MainCPU and asks for a reboot. Each step reports failure as FALSE_, which jumps to the
' Err label. That label restores the menus, text box, progress bar and buttons, and shows
' whichever message number was set last.
Imports BC_DWX1_Updater_for_User.modDefine
Imports BC_DWX1_Updater_for_User.modTcpCommand_Anki
Imports BC_DWX1_Updater_for_User.modCommand
Imports BC_DWX1_Updater_for_User.modUpdate

Module modBtn

    Public Sub Btn_Update_Job()
        ' A runtime error that jumps to Err before a step sets the number shows the update error.
        Dim intMsgBoxNum As Integer = MSG_ERR_UPDATE
        On Error GoTo Err
        '-------------------------------------
        '--- Initaialize
        Call ControlReadOnlyTextBox(True)
        Call ControlEnabledToolStripMenu(TRUE_, FALSE_)

        Call FrmMain.LblIp.Focus()
        ' An invalid address stops here before any network access.
        If CheckIPAddress(FrmMain.MaskedTxtIp.Text) = True Then
            FrmMain.MaskedTxtIp.Text = ZeroFillStrIp(FrmMain.MaskedTxtIp.Text)
        Else
            intMsgBoxNum = MSG_ERR_IPADDRESS
            GoTo Err
        End If
        ' Buttons are hidden rather than disabled during the run, and every exit path shows both
        ' of them again.
        Call ControlVisibleBtn(FALSE_, FALSE_)

        '-------------------------------------------------------
        '--- TCP Connect and upadte
        Call PutProgressBarMsg(UPDATE_MSG_TCP_CONECT)
        Call ControlBarStyleProgressBar(STYLE_MARQUEE)
        Call ControlVisibleProgressBar(TRUE_)

#If (VERIFY_MAIN_CPU = 0) Then
            ' Compiled in only when the conditional-compilation constant VERIFY_MAIN_CPU is 0;
            ' otherwise the sub goes straight to the success path and shows MSG_COMPLETE without
            ' touching the network.
            If ConnectTarget() = FALSE_ Then
                Call ControlVisibleBtn(TRUE_, TRUE_)
                Call ControlVisibleProgressBar(FALSE_)
                intMsgBoxNum = MSG_ERR_TARGET
                GoTo Err
            End If
            ' Order matters: BootEntryJob closes and reopens the connection after the mode switch,
            ' so Update_MainCPU runs on the new connection, and RebootJob then leaves it closed.
            If BootEntryJob(FORM_TYPE_MAIN) = FALSE_ Then
                intMsgBoxNum = MSG_ERR_UPDATE
                GoTo Err
            End If
            If Update_MainCPU() = FALSE_ Then
                intMsgBoxNum = MSG_ERR_UPDATE
                GoTo Err
            End If
            If RebootJob(FORM_TYPE_MAIN) = FALSE_ Then
                intMsgBoxNum = MSG_ERR_UPDATE
                GoTo Err
            End If

#End If
        '------------------------------------------------------
        '--- 正常終了　後処理
        Call PutProgressBarMsg("")
        Call ControlVisibleProgressBar(FALSE_)
        Call ControlVisibleBtn(TRUE_, TRUE_)

        Call SubMsg(MSG_COMPLETE)
        Call ControlEnabledToolStripMenu(TRUE_, TRUE_)
        Call ControlReadOnlyTextBox(FALSE_)
        Exit Sub
' Also reached by any runtime error through On Error, in which case intMsgBoxNum keeps the last
' value set before the error.
Err:
        '------------------------------------------------------
        '-- エラー発生　後処理
        Call ControlEnabledToolStripMenu(TRUE_, TRUE_)
        Call ControlReadOnlyTextBox(FALSE_)
        Call PutProgressBarMsg("")
        Call ControlVisibleProgressBar(FALSE_)
        Call ControlVisibleBtn(TRUE_, TRUE_)
        Call SubMsg(intMsgBoxNum)
    End Sub

    ''' <summary>
    ''' Sends the enter-self-program command on the open connection, closes it, waits WAIT_3SEC
    ''' through SoftWait and connects again. The first failing step returns FALSE_ and leaves the
    ''' connection as that step left it.
    ''' </summary>
    Public Function BootEntryJob(ByVal intFormType As Integer) As Boolean
        On Error GoTo Err

        Call ControlVisibleBtn(FALSE_, FALSE_)
        Call ControlVisibleProgressBar(TRUE_)
        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_MARQUEE)
        Call PutProgressBarMsg(UPDATE_MSG_ENTER_BOOT)

        If CmdMainCpuEnterSelfProgram() = FALSE_ Then
            GoTo Err
        End If
        If DisconnectTarget() = FALSE_ Then
            GoTo Err
        End If
        Call SoftWait(WAIT_3SEC)
        Call PutProgressBarMsg(UPDATE_MSG_TCP_CONECT)
        Call ControlBarStyleProgressBar(STYLE_MARQUEE)
        If ConnectTarget() = FALSE_ Then
            GoTo Err
        End If

        Return TRUE_
Err:
        '------------------------------------------------------
        '-- エラー発生　後処理
        Return FALSE_

    End Function

    ''' <summary>
    ''' Unlike BootEntryJob it does not reconnect, so any command sent after it needs ConnectTarget
    ''' first.
    ''' </summary>
    Public Function RebootJob(ByVal intFormType As Integer) As Boolean
        On Error GoTo Err

        Call ControlVisibleBtn(FALSE_, FALSE_)
        Call ControlVisibleProgressBar(TRUE_)
        Call SetProgressBarValue(0)
        Call ControlBarStyleProgressBar(STYLE_MARQUEE)
        Call PutProgressBarMsg(UPDATE_MSG_RESET)

        If CmdMainCpuRebootRequest() = FALSE_ Then
            GoTo Err
        End If
        If DisconnectTarget() = FALSE_ Then
            GoTo Err
        End If

        Call SoftWait(WAIT_3SEC)
        Return TRUE_
Err:
        '------------------------------------------------------
        '-- エラー発生　後処理
        Return FALSE_

    End Function

    ''' <summary>
    ''' End stops the whole process once the form has been closed.
    ''' </summary>
    Public Sub Btn_Exit_Job()
        Call FrmMain.Close()
        End
    End Sub

    Public Sub InitBtn()
        FrmMain.BtnWrite.Enabled = TRUE_
        FrmMain.BtnExit.Enabled = TRUE_
    End Sub

    Public Sub ControlEnabledBtn(ByVal bWrite As Boolean, ByVal bExit As Boolean)
        FrmMain.BtnWrite.Enabled = bWrite
        FrmMain.BtnExit.Enabled = bExit
    End Sub

    ''' <summary>
    ''' Sets Visible, whereas ControlEnabledBtn sets Enabled; the update flow in this module uses
    ''' only this one.
    ''' </summary>
    Public Sub ControlVisibleBtn(ByVal bWrite As Boolean, ByVal bExit As Boolean)
        FrmMain.BtnWrite.Visible = bWrite
        FrmMain.BtnExit.Visible = bExit
    End Sub

End Module
