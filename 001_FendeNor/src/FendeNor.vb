''' <summary>
''' Launches ixnerel.exe from the current directory with this program's arguments, each quoted and
''' space-joined; if the file is missing there, a critical message box is shown and nothing runs.
''' </summary>
Module FendeNor
    Private Const QUIET_FILENAME As String = "quiet.exe"
    Private Const IXNEREL_FILENAME As String = "ixnerel.exe"

    <STAThread()> _
    Sub Main()
        Dim I As Integer
        Dim cArgs As String
        ' The path is built from the current directory, not this program's folder, so a shortcut's
        ' start-in setting decides which file runs.
        Dim Cmd As String = Environment.CurrentDirectory & "\" & IXNEREL_FILENAME
        Dim Params() As String

        If Not FileExists(Cmd) Then
            MsgBox("Error: """ & IXNEREL_FILENAME & """ not found in current directory """ & Environment.CurrentDirectory & """." & vbCrLf & vbCrLf & _
                            "This may be because you do not have " & QUIET_FILENAME & " in the same folder as " & IXNEREL_FILENAME & " or you may" & vbCrLf & "not have the current directory set as the same as " & IXNEREL_FILENAME & " in the Windows shortcut or task." & vbCrLf, MsgBoxStyle.Critical)
            Exit Sub
        End If

        Params = Environment.GetCommandLineArgs()
        ' Index 0 holds this program's own path, so forwarding starts at 1.
        For I = 1 To UpBound(Params, 1)
            ' Each argument is quoted, so one that holds spaces reaches the child whole.
            cArgs = cArgs & VBQUOTE & Params(I) & VBQUOTE & " "
        Next I
        ' Trim drops the space left after the last argument.
        cArgs = Trim(cArgs)

        RunProgramFile(Cmd, cArgs, False)
    End Sub

End Module
