' Loads text lines either from a file on disk or from an embedded resource. Each function returns
' its lines through a ByRef array and reports success as a Boolean, and any runtime error turns
' into False.
Imports System.IO

Module modFile

    Public Function ReadFile(ByVal type As Integer, _
                             ByVal strFilePath As String, _
                             ByRef pStrFile() As String) As Boolean
        On Error GoTo ERR_SUB

        ' ReadAllLines splits the text on line breaks itself, and the type argument is not used.
        pStrFile = File.ReadAllLines(strFilePath)

        ReadFile = True
        Exit Function

ERR_SUB:
        ReadFile = False
    End Function

    ''' <summary>
    ''' Only TYPE_MAIN_CPU maps to the bundled main CPU image. Any other type returns False and leaves
    ''' pStrResource as it was.
    ''' </summary>
    Public Function ReadResource(ByVal type As Integer, _
                               ByRef pStrResource() As String)
        Dim tmpResource As String
        Dim bApl As Boolean
        Dim lSize As Long

        tmpResource = ""
        bApl = False

        On Error GoTo ERR_SUB

        Select Case type
            Case TYPE_MAIN_CPU
                tmpResource = My.Resources.Resource1.BC_DWX1_CPU_V1_10_200909A
                bApl = True
            Case Else
                bApl = False
        End Select

        If bApl = True Then
            ' DoEvents between the steps lets the form keep repainting while a large resource is
            ' split.
            My.Application.DoEvents()
            pStrResource = Split(tmpResource, vbCrLf)

            My.Application.DoEvents()
            lSize = UBound(pStrResource)

            My.Application.DoEvents()
            ' The last element is always dropped, for example "A" & vbCrLf & "B" & vbCrLf splits
            ' into three elements with UBound 2, and only indexes 0 to 1 are kept.
            ReDim Preserve pStrResource(lSize - 1)

            My.Application.DoEvents()
        End If

        ReadResource = bApl

        Exit Function

ERR_SUB:
        ReadResource = False
    End Function

End Module
