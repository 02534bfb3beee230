Module modMsg

    ''' <summary>
    ''' Shows the message box for a code and returns False only if building or showing it raises.
    ''' </summary>
    Public Function SubMsg(ByVal intMsg As Integer) As Boolean
        Dim strTmpMsg As String
        Dim style As MsgBoxStyle
        Dim strTitle As String

        strTmpMsg = ""

        On Error GoTo ERR_SUB

        strTitle = FrmMain.Text

        Select Case intMsg

            Case 0
                strTmpMsg = "GALDALIA-DWX1 Version 1.10 Updater"
                style = MsgBoxStyle.OkOnly

            Case 5
                ' Code 5 reads MainCpuVersion and MainCpuDetailVersion, so they must be filled
                ' first, as Tl_Apl_Version_Job does.
                strTmpMsg = strTmpMsg & "Version:  " & MainCpuVersion
                strTmpMsg = strTmpMsg & vbCrLf & vbCrLf
                strTmpMsg = strTmpMsg & "Datecode:  " & MainCpuDetailVersion
                strTmpMsg = strTmpMsg & vbCrLf & vbCrLf
                style = MsgBoxStyle.OkOnly

            Case 1
                strTmpMsg = "Firmware of GALDALIA-DWX1 was updated to 1.10. "
                strTmpMsg = strTmpMsg & vbCrLf & "Please confirm a version of GALDALIA-DWX1 from Apl Version of the Version menu."
                style = MsgBoxStyle.Information

            ' Codes 128, 140 and 141 are the tmpRet values set by the jobs in modToolStrip.
            Case 128
                strTmpMsg = "Please confirm GALDALIA-DWX1 which you input."
                style = MsgBoxStyle.Critical

            Case 140
                strTmpMsg = "Please identify connection between GALDALIA-DWX1 and PC."
                strTmpMsg = strTmpMsg & vbCrLf & "Or please confirm whether IP address of GALDALIA-DWX1 accords with IP address which you input."
                strTmpMsg = strTmpMsg & vbCrLf & "Or after rebooting GALDALIA-DWX1, please update it again."
                style = MsgBoxStyle.Critical

            Case 141
                strTmpMsg = "An error occurred during update. After rebooting GALDALIA-DWX1, please update it again."
                style = MsgBoxStyle.Critical

            Case 142
                strTmpMsg = "GALDALIA-DWX1 may work in Boot Mode. "
                strTmpMsg = strTmpMsg & vbCrLf & "Please try it again after update was completed."
                style = MsgBoxStyle.Critical

            Case 10
                strTmpMsg = "GALDALIA-DWX1 Version 1.10 Updater" & vbCrLf & vbCrLf
                strTmpMsg = strTmpMsg & "GUI Version: 1.00" & vbCrLf & vbCrLf
                strTmpMsg = strTmpMsg & "Date: 200909A"
                style = MsgBoxStyle.OkOnly

        End Select

        ' For a code not listed, the message stays empty and style keeps its default value,
        ' OkOnly.
        MsgBox(strTmpMsg, style, strTitle)

        SubMsg = True
        Exit Function

ERR_SUB:
        SubMsg = False
    End Function
End Module
