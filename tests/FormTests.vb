<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Start, the two version messages of the form itself, and the address rules.</summary>
Public Class FormTests

    <Fact>
    Public Sub Start_runs_the_Init_steps()
        Dim title As String = Nothing, ip As String = Nothing, progress As String = Nothing
        ' Starting at True lets the assert below fail if the job never ran to set it.
        Dim barVisible As Boolean = True
        Ui.Run(Nothing, Sub()
                            title = MainForm.Text
                            ip = MainForm.MaskedTxtIp.Text
                            barVisible = MainForm.PrgBarUpdate.Visible
                            progress = MainForm.LblProgress.Text
                        End Sub)
        Assert.Equal(STR_TARGET & " Updater(Version.1.10)", title)
        ' With Nothing passed, Run leaves the address box alone, so this is the text Init left or
        ' that Run put back after other tests.
        Assert.Equal("192.168.000.007", ip)
        Assert.False(barVisible)
        Assert.Equal("", progress)
    End Sub

    <Fact>
    Public Sub Gui_Version_shows_message_0()
        Dim messages = Ui.Run(Nothing, Sub() MainForm.GUIVersionToolStripMenuItem.PerformClick())
        Assert.Equal({STR_TARGET & " Version 1.10 Updater"}, messages)
    End Sub

    <Fact>
    Public Sub Ctrl_double_click_shows_message_10_once()
        Dim messages = Ui.Run(Nothing, Sub()
                                           Raise(MainForm, "OnKeyDown", New KeyEventArgs(Keys.ControlKey Or Keys.Control))
                                           Raise(MainForm.LblProgress, "OnDoubleClick", EventArgs.Empty)
                                           ' The second double click must add no message box.
                                           Raise(MainForm.LblProgress, "OnDoubleClick", EventArgs.Empty)
                                       End Sub)
        Assert.Single(messages)
        Assert.Contains("GUI Version: 1.00", messages(0))
    End Sub

    <Fact>
    Public Sub Address_rules()
        Assert.True(CheckIPAddress("192.168.000.007"))
        ' 256 is past one octet's range, and an all-blank octet is rejected too.
        Assert.False(CheckIPAddress("192.168.256.007"))
        Assert.False(CheckIPAddress("192.168.   .007"))
        ' Each space-padded octet becomes three digits with leading zeros, so "10 " gives "010"
        ' and "0  " gives "000"; TrimStrIp goes back the other way.
        Assert.Equal("010.000.000.001", ZeroFillStrIp("10 .0  .0  .1  "))
        Assert.Equal("127.0.0.1", TrimStrIp("127.000.000.001"))
    End Sub
End Class
