''' <summary>
''' Runs all form work on one thread that owns the program's default FrmMain and its message loop,
''' closes each message box that a job shows and hands back their texts. The device stand-in runs
''' in this process on 127.0.0.1.
''' </summary>
Friend Module Ui
    Public ReadOnly MainForm As FrmMain = StartForm()
    Public ReadOnly Device As DeviceStandIn.DeviceStandIn = StartDevice()

    Private Function StartForm() As FrmMain
        Dim shown As New ManualResetEvent(False)
        Dim created As FrmMain = Nothing
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    created = BC_DWX1_Updater_for_User.My.MyProject.Forms.FrmMain
                                    AddHandler created.Shown, Sub() shown.Set()
                                    Application.Run(created)
                                Catch ex As Exception
                                    failure = ex
                                    shown.Set()
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        shown.WaitOne()
        If failure IsNot Nothing Then Throw New InvalidOperationException("The form's thread failed", failure)
        Return created
    End Function

    Private Function StartDevice() As DeviceStandIn.DeviceStandIn
        Dim device As New DeviceStandIn.DeviceStandIn(Net.IPAddress.Loopback, IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()), "1.10", "20090901")
        device.Start()
        Return device
    End Function

    ''' <summary>
    ''' Runs work on the form's thread with ip in IP Address, puts the address back, and returns
    ''' the texts of the message boxes shown meanwhile, in order.
    ''' </summary>
    Public Function Run(ByVal ip As String, ByVal work As Action) As List(Of String)
        Dim messages As New List(Of String)
        Dim job As Action = Sub()
                                Dim before As String = MainForm.MaskedTxtIp.Text
                                Dim closer As New Windows.Forms.Timer With {.Interval = 100}
                                AddHandler closer.Tick, Sub() CloseMessageBoxes(messages)
                                closer.Start()
                                Try
                                    If ip IsNot Nothing Then MainForm.MaskedTxtIp.Text = ip
                                    work()
                                Finally
                                    closer.Dispose()
                                    MainForm.MaskedTxtIp.Text = before
                                End Try
                            End Sub
        Dim done As IAsyncResult = MainForm.BeginInvoke(job)
        ' A job that never ends fails its test instead of holding up the run.
        If Not done.AsyncWaitHandle.WaitOne(TimeSpan.FromMinutes(1)) Then Throw New TimeoutException("The job did not end")
        MainForm.EndInvoke(done)
        Return messages
    End Function

    Private Sub CloseMessageBoxes(ByVal messages As List(Of String))
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                messages.Add(CStr(text.GetValue(box)))
                box.Close()
            End If
        Next
    End Sub

    ''' <summary>Raises a protected On... event method of a control, as Windows Forms would.</summary>
    Public Sub Raise(ByVal target As Control, ByVal method As String, ByVal e As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {e})
    End Sub
End Module
