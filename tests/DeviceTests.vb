''' <summary>Write and Apl Version against the device stand-in on 127.0.0.1.</summary>
Public Class DeviceTests

    ''' <summary>
    ''' Checks the form is back at rest after a job: Write and Exit shown and enabled, both version
    ''' items enabled, the address box editable and the progress bar hidden. Passing Nothing leaves
    ''' the address box as it is, and the asserts run on the form's thread, where the controls live.
    ''' </summary>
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
        ' Counting first keeps lines logged by earlier tests out of the checks below.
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

    Private Shared Sub AssertMessage140(ByVal messages As List(Of String))
        Assert.Single(messages)
        Assert.StartsWith("Please identify connection", messages(0))
        AssertUsable()
    End Sub

    <Fact>
    Public Sub Write_with_no_device_shows_message_140()
        AssertMessage140(Ui.Run("127.000.000.002", Sub() MainForm.BtnWrite.PerformClick()))
    End Sub

    <Fact>
    Public Sub Apl_Version_reads_version_and_date_code()
        Dim messages = Ui.Run("127.000.000.001", Sub() MainForm.AplVersionToolStripMenuItem.PerformClick())
        Assert.Equal("1.10", MainCpuVersion)
        Assert.Equal("20090901", MainCpuDetailVersion)
        ' The stand-in's reply carries its 4 address bytes: 7 header, 4 data and 2 checksum bytes.
        Assert.Equal(13, UdpRcvSize)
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

    ''' <summary>
    ''' Answers the first connection request that comes to address with result at byte 3 and the
    ''' address as data, as a device would; the test's own listeners stand for its other links.
    ''' </summary>
    Private Shared Function AnswerConnectionRequest(ByVal address As IPAddress, ByVal result As Byte) As UdpClient
        Dim udp As New UdpClient(New IPEndPoint(address, 51013))
        Dim t As New Thread(Sub()
                                Try
                                    Dim sender As New IPEndPoint(IPAddress.Any, 0)
                                    Dim request() As Byte = udp.Receive(sender)
                                    ' Kind, sequence and channel are copied from the request, the
                                    ' command comes back at byte 4, and the big-endian data length
                                    ' is 4, the IPv4 address bytes.
                                    Dim reply As New List(Of Byte) From {request(0), request(1), request(2), result, request(4), 0, 4}
                                    reply.AddRange(address.GetAddressBytes())
                                    reply.AddRange({0, 0})
                                    udp.Send(reply.ToArray(), reply.Count, sender)
                                Catch ex As Exception
                                    ' Closed by the test before a request came.
                                End Try
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return udp
    End Function

    <Fact>
    Public Sub Apl_Version_ends_when_the_connection_request_is_refused()
        Using AnswerConnectionRequest(IPAddress.Parse("127.0.0.3"), &H4E)
            AssertMessage140(Ui.Run("127.000.000.003", Sub() MainForm.AplVersionToolStripMenuItem.PerformClick()))
        End Using
    End Sub

    <Fact>
    Public Sub Apl_Version_ends_when_the_application_link_never_answers()
        Dim address As IPAddress = IPAddress.Parse("127.0.0.4")
        ' Takes the connection but never reads or answers.
        Dim silent As New TcpListener(address, 51003)
        ' Although nothing accepts, the started listener's backlog still completes the TCP
        ' connect, so the program waits on a link that sends nothing.
        silent.Start()
        Try
            Using AnswerConnectionRequest(address, &H41)
                AssertMessage140(Ui.Run("127.000.000.004", Sub() MainForm.AplVersionToolStripMenuItem.PerformClick()))
            End Using
        Finally
            silent.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Write_ends_when_the_device_closes_in_the_middle_of_a_reply()
        Dim boot As New TcpListener(IPAddress.Parse("127.0.0.5"), 50006)
        boot.Start()
        Dim t As New Thread(Sub()
                                Using client As TcpClient = boot.AcceptTcpClient()
                                    Dim reader As New IO.BinaryReader(client.GetStream())
                                    ' Reads one request frame as BootReply does: a 4-byte header,
                                    ' then as many bytes as the big-endian count in its bytes 2
                                    ' and 3.
                                    Dim head() As Byte = reader.ReadBytes(4)
                                    reader.ReadBytes(head(2) * 256 + head(3))
                                    ' A header that promises 3 more bytes, then the connection closes.
                                    client.GetStream().Write({head(0), head(1), 0, 3}, 0, 4)
                                End Using
                            End Sub)
        t.IsBackground = True
        t.Start()
        Try
            Dim messages = Ui.Run("127.000.000.005", Sub() MainForm.BtnWrite.PerformClick())
            Assert.Single(messages)
            Assert.StartsWith("An error occurred during update", messages(0))
        Finally
            boot.Stop()
        End Try
        AssertUsable()
    End Sub
End Class
