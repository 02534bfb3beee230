''' <summary>
''' Keeps a general wait counter and a UDP receive counter, each wrapping to 0 after 60000. JobTimer
''' advances both counters, and InitTimer starts the form timer at a one-second interval.
''' </summary>
Module modTimer

    Private timWait As Integer
    Private timUdpRcv As Integer

    Public Sub InitTimer()
        FrmMain.TimWait.Interval = 1000
        FrmMain.TimWait.Enabled = True
    End Sub

    Public Sub JobTimer()
        If timWait = 60000 Then
            timWait = 0
        Else
            timWait = timWait + 1
        End If

        If timUdpRcv = 60000 Then
            timUdpRcv = 0
        Else
            timUdpRcv = timUdpRcv + 1
        End If
    End Sub

    Public Sub ClrTimWait()
        timWait = 0
    End Sub

    Public Function GetTimWait() As Integer
        GetTimWait = timWait
    End Function

    Public Sub ClrTimUdpRcv()
        timUdpRcv = 0
    End Sub

    Public Function GetTimUdpRcv() As Integer
        GetTimUdpRcv = timUdpRcv
    End Function

End Module
