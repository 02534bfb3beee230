''' <summary>
''' Sets the default target IP in the masked box and toggles its read-only state.
''' </summary>
Module modTextBox
    Public Sub InitTextBox()
        FrmMain.MaskedTxtIp.Text = "192.168.000.007"
    End Sub

    Public Sub ControlReadOnlyTextBox(ByVal bIp As Boolean)
        FrmMain.MaskedTxtIp.ReadOnly = bIp
    End Sub
End Module
