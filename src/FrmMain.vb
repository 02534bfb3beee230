''' <summary>
''' Routes the form's events to routines defined outside this class. A Ctrl-key state decides
''' whether double-clicking the progress label shows the detailed version message. On load, the form
''' runs the init routines in sequence unless PrevInstance returns True, in which case it closes.
''' Disposal ends the process.
''' </summary>
Public Class FrmMain
    ''' <summary>
    ''' Zero means Ctrl is not held and one means a Ctrl KeyDown was seen; only the Ctrl
    ''' KeyDown/KeyUp handlers and the label double-click change it.
    ''' </summary>
    Private keyState As Integer = 0
    Private Sub FrmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Select Case keyState
            Case 0
                If e.KeyCode = Keys.ControlKey Then keyState = 1
            Case Else

        End Select
    End Sub
    Private Sub FrmMain_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Select Case keyState
            Case 1
                If e.KeyCode = Keys.ControlKey Then keyState = 0
            Case Else

        End Select
    End Sub
    Private Sub LblProgress_DoubleClick(sender As Object, e As EventArgs) Handles LblProgress.DoubleClick
        Select Case keyState
            Case 1
                ' Resetting before the message means a further double-click shows the detail only
                ' after another Ctrl KeyDown.
                keyState = 0
                SubMsg(MSG_GUI_DETAIL_VERSION)
            Case Else
        End Select
    End Sub

    Private Sub BtnWrite_Click(sender As Object, e As EventArgs) Handles BtnWrite.Click
        Btn_Update_Job()
    End Sub
    Private Sub BtnExit_Click(sender As Object, e As EventArgs) Handles BtnExit.Click
        Btn_Exit_Job()
    End Sub
    Private Sub GUIVersionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GUIVersionToolStripMenuItem.Click
        SubMsg(MSG_GUI_VERSION)
    End Sub
    Private Sub TimWait_Tick(sender As Object, e As EventArgs) Handles TimWait.Tick
        JobTimer()
    End Sub
    Private Sub AplVersionToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AplVersionToolStripMenuItem.Click
        Tl_Apl_Version_Job()
    End Sub
    Private Sub FrmMain_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Ends here instead of calling Btn_Exit_Job, whose FrmMain would be a new default instance
        ' while this one is being disposed.
        End
    End Sub
    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' When PrevInstance returns True, none of the init routines run before Close.
        If (PrevInstance() = False) Then
            InitDefine()
            InitForm()
            InitBtn()
            InitTextBox()
            InitProgressBar()
            InitLbl()
            InitToolStrip()
            InitTimer()
        Else
            Me.Close()
        End If
    End Sub
End Class
