''' <summary>
''' Small helpers that clear, set and show or hide the progress label on the main form; visibility
''' takes an Integer, so any nonzero value shows it.
''' </summary>
Module modLbl
    Public Sub InitLbl()
        FrmMain.LblProgress.Text = ""
    End Sub

    Public Sub PutProgressBarMsg(ByVal strMsg As String)
        FrmMain.LblProgress.Text = strMsg
    End Sub
    Public Sub ControlVisibleProgressBarLabel(ByVal bVisible As Integer)
        FrmMain.LblProgress.Visible = bVisible
    End Sub
End Module
