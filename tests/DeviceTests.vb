''' <summary>Write and Apl Version against the device stand-in on 127.0.0.1.</summary>
Public Class DeviceTests

    Private Shared Sub AssertUsable()
        Ui.Run(Nothing, Sub()
                            Assert.True(MainForm.BtnWrite.Visible AndAlso MainForm.BtnWrite.Enabled)
                            Assert.True(MainForm.BtnExit.Visible AndAlso MainForm.BtnExit.Enabled)
                            Assert.True(MainForm.AplVersionToolStripMenuItem.Enabled)
                            Assert.True(MainForm.GUIVersionToolStripMenuItem.Enabled)
                            Assert.False(MainForm.MaskedTxtIp.ReadOnly)
                            Assert.False(MainForm.PrgBarUpdate.Visible)
                        End Sub)
    End Sub

    Private Shared Function ReceivedSince(ByVal start As Integer) As List(Of String)
        SyncLock Device.Received
            Return Device.Received.Skip(start).ToList()
        End SyncLock
    End Function

    <Fact>
    Public Sub Write_puts_the_image_into_flash()
        Dim start As Integer = ReceivedSince(0).Count
        Dim messages = Ui.Run("127.000.000.001", Sub() MainForm.BtnWrite.PerformClick())
        Assert.Single(messages)
        Assert.Contains("was updated to 1.10", messages(0))
        Dim received As List(Of String) = ReceivedSince(start)
        Assert.Equal("enter self-program", received.First())
        Assert.Equal("reboot request", received.Last())
        For Each page As T_DATA In ImageTests.MakePages()
            Assert.Equal(page.data, Device.Flash.Skip(CInt(page.address)).Take(1024))
        Next
        AssertUsable()
    End Sub

    <Fact>
    Public Sub Write_with_no_device_shows_message_140()
        Dim messages = Ui.Run("127.000.000.002", Sub() MainForm.BtnWrite.PerformClick())
        Assert.Single(messages)
        Assert.StartsWith("Please identify connection", messages(0))
        AssertUsable()
    End Sub

    <Fact>
    Public Sub Apl_Version_reads_version_and_date_code()
        Dim messages = Ui.Run("127.000.000.001", Sub() MainForm.AplVersionToolStripMenuItem.PerformClick())
        Assert.Equal("1.10", MainCpuVersion)
        Assert.Equal("20090901", MainCpuDetailVersion)
        Assert.Single(messages)
        Assert.StartsWith("Version:  1.10" & vbCrLf & vbCrLf & "Datecode:  20090901", messages(0))
        AssertUsable()
    End Sub

    <Fact>
    Public Sub Apl_Version_with_a_malformed_address_sends_nothing()
        Dim start As Integer = ReceivedSince(0).Count
        Dim messages = Ui.Run("300.000.000.001", Sub() MainForm.AplVersionToolStripMenuItem.PerformClick())
        Assert.Single(messages)
        Assert.StartsWith("Please confirm", messages(0))
        Assert.Empty(ReceivedSince(start))
        AssertUsable()
    End Sub
End Class
