''' <summary>
''' Wraps the update progress bar on the main form. The helpers hide it at startup, toggle its
''' visibility, set its value and map the style constants onto ProgressBarStyle.
''' </summary>
Module modProgressBar
    Public Sub InitProgressBar()
        FrmMain.PrgBarUpdate.Visible = False
    End Sub

    Public Sub ControlVisibleProgressBar(ByVal bVisible As Boolean)
        FrmMain.PrgBarUpdate.Visible = bVisible
    End Sub

    Public Sub SetProgressBarValue(ByVal val As Integer)
        ' The control raises an exception for a value outside its Minimum to Maximum range, and
        ' the update module passes percentages from 0 to 100.
        FrmMain.PrgBarUpdate.Value = val
    End Sub
    ''' <summary>
    ''' Any other value leaves the style as it is.
    ''' </summary>
    Public Sub ControlBarStyleProgressBar(ByVal style As Integer)
        Select Case style
            Case STYLE_BLOCKS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Blocks
            Case STYLE_CONTINUOUTS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Continuous
            Case STYLE_MARQUEE
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Marquee
        End Select
    End Sub
End Module
