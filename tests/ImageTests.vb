''' <summary>The bundled image and the paging rule that Write rests on.</summary>
Public Class ImageTests

    ''' <summary>
    ''' Reads the bundled image on the form's thread, where Update_MainCPU reads it: ReadResource pumps
    ''' that thread's messages.
    ''' </summary>
    Private Shared Function ReadImage(ByVal type As Integer, ByRef lines() As String) As Boolean
        Dim read As Boolean
        Dim result() As String = lines
        Ui.Run(Nothing, Sub() read = ReadResource(type, result))
        lines = result
        Return read
    End Function

    ''' <summary>The pages that Update_MainCPU makes from the bundled image.</summary>
    Friend Shared Function MakePages() As T_DATA()
        Dim lines() As String = Nothing
        Assert.True(ReadImage(0, lines))
        Dim pages(0) As T_DATA
        ReDim pages(0).data(1023)
        Dim args() As Object = {lines, pages}
        Dim make As MethodInfo = GetType(FrmMain).Assembly.GetType("BC_DWX1_Updater_for_User.modUpdate") _
            .GetMethod("makeMainCpuData_Hex", BindingFlags.NonPublic Or BindingFlags.Static)
        Assert.Equal(True, make.Invoke(Nothing, args))
        Return CType(args(1), T_DATA())
    End Function

    <Fact>
    Public Sub ReadResource_gives_one_record_a_line()
        Dim lines() As String = Nothing
        Assert.True(ReadImage(0, lines))
        Assert.Equal(134, lines.Length)
        Assert.Equal(":020000040002F8", lines(0))
        Assert.Equal(":10000000000102030405060708090A0B0C0D0E0F78", lines(1))
        Assert.Equal(":00000001FF", lines(133))
        Assert.False(ReadImage(1, lines))
    End Sub

    <Fact>
    Public Sub Image_becomes_pages_of_1024_bytes()
        Dim pages() As T_DATA = MakePages()
        Assert.Equal({&H20000L, &H20400L, &H20800L}, pages.Select(Function(p) p.address))
        For Each page As T_DATA In pages
            Assert.Equal(1024, page.size)
            For i As Integer = 0 To 1023
                Dim offset As Integer = CInt(page.address - &H20000) + i
                ' The image holds offset Mod 251 for 2112 bytes; the rest of its last page stays &HFF.
                Assert.Equal(If(offset < 2112, CByte(offset Mod 251), CByte(&HFF)), page.data(i))
            Next
        Next
    End Sub
End Class
