' Stand-in for the network device that the updater talks to; the real device can't be had here.
' It serves the three links the updater uses on one address: the boot loader on TCP 50006, the
' application on TCP 51003 and the connection request on UDP 51013, keeps a 1 MiB flash in a file,
' and prints one line for each request it handles.
'   mono DeviceStandIn.exe [address] [flash file] [version] [date code]

Public Class DeviceStandIn
    Public Const BOOT_PORT As Integer = 50006
    Public Const APL_PORT As Integer = 51003
    Public Const UDP_PORT As Integer = 51013
    Public Const FLASH_SIZE As Integer = &H100000
    Public Const SECTOR_SIZE As Integer = &H1000
    Public Const PAGE_SIZE As Integer = 1024
    Private Const ACK As Byte = &H41
    Private Const NAK As Byte = &H4E

    Public ReadOnly Flash() As Byte
    ''' <summary>One line for each request handled, as printed.</summary>
    Public ReadOnly Received As New List(Of String)

    Private ReadOnly address As IPAddress
    Private ReadOnly flashFile As String
    Private ReadOnly version As String
    Private ReadOnly dateCode As String
    Private bootListener As TcpListener
    Private aplListener As TcpListener
    Private udp As UdpClient

    Public Shared Sub Main(ByVal args() As String)
        Dim device As New DeviceStandIn(IPAddress.Parse(Arg(args, 0, "127.0.0.1")), Arg(args, 1, "flash.bin"),
                                        Arg(args, 2, "1.10"), Arg(args, 3, "20090901"))
        device.Start()
        Console.WriteLine("Device stand-in on " & device.address.ToString() & ", flash in " & device.flashFile)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Private Shared Function Arg(ByVal args() As String, ByVal index As Integer, ByVal fallback As String) As String
        If args.Length > index Then Return args(index)
        Return fallback
    End Function

    Public Sub New(ByVal address As IPAddress, ByVal flashFile As String, ByVal version As String, ByVal dateCode As String)
        Me.address = address
        Me.flashFile = flashFile
        Me.version = version
        Me.dateCode = dateCode
        If File.Exists(flashFile) Then
            Flash = File.ReadAllBytes(flashFile)
        Else
            Flash = New Byte(FLASH_SIZE - 1) {}
            For i As Integer = 0 To FLASH_SIZE - 1
                Flash(i) = &HFF
            Next
            File.WriteAllBytes(flashFile, Flash)
        End If
    End Sub

    Public Sub Start()
        bootListener = Listen(BOOT_PORT)
        aplListener = Listen(APL_PORT)
        udp = New UdpClient(New IPEndPoint(address, UDP_PORT))
        Run(Sub() Serve(bootListener, AddressOf BootReply))
        Run(Sub() Serve(aplListener, AddressOf AplReply))
        Run(AddressOf ServeUdp)
    End Sub

    Private Function Listen(ByVal port As Integer) As TcpListener
        Dim listener As New TcpListener(address, port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Return listener
    End Function

    Private Shared Sub Run(ByVal work As ThreadStart)
        Dim t As New Thread(work)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub Log(ByVal line As String)
        SyncLock Received
            Received.Add(line)
        End SyncLock
        Console.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Serves one connection at a time until the client closes it, then takes the next. The reply
    ''' function reads one request from the stream and returns the reply frame.
    ''' </summary>
    Private Sub Serve(ByVal listener As TcpListener, ByVal reply As Func(Of Stream, Byte()))
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Dim stream As NetworkStream = client.GetStream()
                    Do
                        Dim frame() As Byte = reply(stream)
                        stream.Write(frame, 0, frame.Length)
                    Loop
                Catch ex As IOException
                    ' The client closed the connection (EndOfStreamException is an IOException).
                End Try
            End Using
        Loop
    End Sub

    Private Shared Function ReadBytes(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(data, done, count - done)
            If n = 0 Then Throw New EndOfStreamException()
            done += n
        End While
        Return data
    End Function

    ''' <summary>
    ''' Boot loader frame: kind, sequence, big-endian count of the bytes after the first 4, target,
    ''' command, payload. The reply repeats kind, sequence, target and command, then ACK or NAK.
    ''' </summary>
    Private Function BootReply(ByVal stream As Stream) As Byte()
        Dim head() As Byte = ReadBytes(stream, 4)
        Dim body() As Byte = ReadBytes(stream, head(2) * 256 + head(3))
        Dim command As Byte = body(1)
        Dim result As Byte = ACK
        Dim data() As Byte = New Byte() {}
        Select Case command
            Case 0
                Dim sector As Integer = body(2)
                For a As Integer = sector * SECTOR_SIZE To sector * SECTOR_SIZE + SECTOR_SIZE - 1
                    Flash(a) = &HFF
                Next
                Log("erase sector &H" & Hex(sector))
            Case 1
                Dim addr As Integer = BigEndian(body, 2, 4)
                For i As Integer = 6 To body.Length - 1
                    Flash(addr + i - 6) = Flash(addr + i - 6) And body(i)
                Next
                Log("write page &H" & Hex(addr))
            Case 2
                Dim addr As Integer = BigEndian(body, 2, 4)
                data = New Byte(PAGE_SIZE - 1) {}
                Array.Copy(Flash, addr, data, 0, PAGE_SIZE)
                Log("read page &H" & Hex(addr))
            Case 5
                File.WriteAllBytes(flashFile, Flash)
                Log("reboot request")
            Case 6
                Log("enter self-program")
            Case Else
                result = NAK
                Log("unknown boot command &H" & Hex(command))
        End Select
        Dim frame(6 + data.Length) As Byte
        frame(0) = head(0)
        frame(1) = head(1)
        frame(2) = CByte((3 + data.Length) \ 256)
        frame(3) = CByte((3 + data.Length) Mod 256)
        frame(4) = body(0)
        frame(5) = command
        frame(6) = result
        data.CopyTo(frame, 7)
        Return frame
    End Function

    Private Shared Function BigEndian(ByVal data() As Byte, ByVal start As Integer, ByVal count As Integer) As Integer
        Dim value As Integer = 0
        For i As Integer = start To start + count - 1
            value = value * 256 + data(i)
        Next
        Return value
    End Function

    ''' <summary>
    ''' Application frame: kind, sequence, channel, read/write, command, big-endian data length,
    ''' data, then the two's complement of the 16-bit sum of the bytes before it.
    ''' </summary>
    Private Function AplReply(ByVal stream As Stream) As Byte()
        Dim head() As Byte = ReadBytes(stream, 7)
        Dim rest() As Byte = ReadBytes(stream, head(5) * 256 + head(6) + 2)
        Dim request(head.Length + rest.Length - 1) As Byte
        head.CopyTo(request, 0)
        rest.CopyTo(request, head.Length)
        Dim command As Byte = head(4)
        Dim answer As String = ""
        Dim result As Byte = ACK
        If CheckSum(request, request.Length - 2) <> BigEndian(request, request.Length - 2, 2) Then
            result = NAK
            Log("application command &H" & Hex(command) & ": wrong checksum")
        ElseIf command = &H2 Then
            answer = version
            Log("version")
        ElseIf command = &H73 Then
            answer = dateCode
            Log("date code")
        Else
            result = NAK
            Log("unknown application command &H" & Hex(command))
        End If
        Return AplFrame(head, result, Text.Encoding.ASCII.GetBytes(answer))
    End Function

    Private Shared Function AplFrame(ByVal head() As Byte, ByVal result As Byte, ByVal data() As Byte) As Byte()
        Dim frame(8 + data.Length) As Byte
        frame(0) = head(0)
        frame(1) = head(1)
        frame(2) = head(2)
        frame(3) = result
        frame(4) = head(4)
        frame(5) = CByte(data.Length \ 256)
        frame(6) = CByte(data.Length Mod 256)
        data.CopyTo(frame, 7)
        Dim sum As Integer = CheckSum(frame, frame.Length - 2)
        frame(frame.Length - 2) = CByte(sum \ 256)
        frame(frame.Length - 1) = CByte(sum Mod 256)
        Return frame
    End Function

    Private Shared Function CheckSum(ByVal data() As Byte, ByVal count As Integer) As Integer
        Dim sum As Integer = 0
        For i As Integer = 0 To count - 1
            sum += data(i)
        Next
        Return (&H10000 - (sum And &HFFFF)) And &HFFFF
    End Function

    ''' <summary>
    ''' Answers a connection request (&amp;HB at byte 4) with ACK and this stand-in's IPv4 address,
    ''' sent back to the sender's address and port.
    ''' </summary>
    Private Sub ServeUdp()
        Do
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Dim request() As Byte = udp.Receive(sender)
            If request.Length < 7 Then Continue Do
            Dim reply() As Byte
            If request(4) = &HB Then
                Log("connection request from " & sender.ToString())
                reply = AplFrame(request, ACK, address.GetAddressBytes())
            Else
                Log("unknown connection command &H" & Hex(request(4)))
                reply = AplFrame(request, NAK, New Byte() {})
            End If
            udp.Send(reply, reply.Length, sender)
        Loop
    End Sub
End Class
