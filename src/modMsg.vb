''' <summary>
''' Builds and shows a modal message box for a numeric message code, choosing the text and icon
''' style for each code and using the main form's caption as the title. Each message is complete in
''' itself except the application-version message, which is assembled from two version values held
''' elsewhere.
''' </summary>
Module modMsg

    ''' <summary>
    ''' Shows the message box for a code and returns False only if building or showing it raises.
    ''' </summary>
    Public Function SubMsg(ByVal intMsg As Integer) As Boolean
        Dim strTmpMsg As String
        Dim style As MsgBoxStyle
        Dim strTitle As String

        strTmpMsg = ""

        ' The handler is set after the text is cleared, so it covers reading the form caption,
        ' building the text and showing the box.
        On Error GoTo ERR_SUB

        strTitle = FrmMain.Text

        Select Case intMsg

            ' This code and MSG_GUI_DETAIL_VERSION open with the same first line; the detail
            ' message adds two more lines, separated by blank lines.
            Case MSG_GUI_VERSION
                strTmpMsg = "GALDALIA-DWX1 Version 1.10 Updater"
                style = MsgBoxStyle.OkOnly

            Case MSG_APL_VERSION
                ' This message reads MainCpuVersion and MainCpuDetailVersion, so they must be filled
                ' first, as Tl_Apl_Version_Job does.
                strTmpMsg = strTmpMsg & "Version:  " & MainCpuVersion
                ' Each field is followed by two line breaks, so a blank line separates the fields
                ' and the text ends with a trailing blank line.
                strTmpMsg = strTmpMsg & vbCrLf & vbCrLf
                strTmpMsg = strTmpMsg & "Datecode:  " & MainCpuDetailVersion
                strTmpMsg = strTmpMsg & vbCrLf & vbCrLf
                style = MsgBoxStyle.OkOnly

            Case MSG_COMPLETE
                strTmpMsg = "Firmware of GALDALIA-DWX1 was updated to 1.10. "
                strTmpMsg = strTmpMsg & vbCrLf & "Please confirm a version of GALDALIA-DWX1 from Apl Version of the Version menu."
                ' Error codes use the Critical icon, while both version codes use OkOnly, which
                ' shows no icon.
                style = MsgBoxStyle.Information

            Case MSG_ERR_IPADDRESS
                strTmpMsg = "Please confirm GALDALIA-DWX1 which you input."
                style = MsgBoxStyle.Critical

            Case MSG_ERR_TARGET
                strTmpMsg = "Please identify connection between GALDALIA-DWX1 and PC."
                strTmpMsg = strTmpMsg & vbCrLf & "Or please confirm whether IP address of GALDALIA-DWX1 accords with IP address which you input."
                strTmpMsg = strTmpMsg & vbCrLf & "Or after rebooting GALDALIA-DWX1, please update it again."
                style = MsgBoxStyle.Critical

            Case MSG_ERR_UPDATE
                strTmpMsg = "An error occurred during update. After rebooting GALDALIA-DWX1, please update it again."
                style = MsgBoxStyle.Critical

            Case MSG_ERR_BOOT
                strTmpMsg = "GALDALIA-DWX1 may work in Boot Mode. "
                strTmpMsg = strTmpMsg & vbCrLf & "Please try it again after update was completed."
                style = MsgBoxStyle.Critical

            Case MSG_GUI_DETAIL_VERSION
                strTmpMsg = "GALDALIA-DWX1 Version 1.10 Updater" & vbCrLf & vbCrLf
                strTmpMsg = strTmpMsg & "GUI Version: 1.00" & vbCrLf & vbCrLf
                strTmpMsg = strTmpMsg & "Date: 200909A"
                style = MsgBoxStyle.OkOnly

        End Select

        ' For a code not listed, the message stays empty and style keeps its default value,
        ' OkOnly.
        MsgBox(strTmpMsg, style, strTitle)

        ' MsgBox's return value is ignored, so True only means the box was shown and closed, not
        ' which button was pressed.
        SubMsg = True
        Exit Function

' Reached only through On Error, so the box may never have appeared, and the error details are
' dropped here.
ERR_SUB:
        SubMsg = False
    End Function
End Module
