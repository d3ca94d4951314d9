' Writes timestamped text lines to one log file. The constructor resolves the path and checks that
' the file can be created and written, and only then stores the path that AddEntry uses.
Imports System.IO
Public Class LogFile
    Implements System.IDisposable

    Private Const MAX_SIZE As Integer = 100000

    Private sFilePath As String = ""

    Public Sub New(ByVal sLogFilePath As String, Optional ByVal bOverwrite As Boolean = True)
        sLogFilePath = Common.GetAbsolutePathName(sLogFilePath)
        If Not (Common.FileExists(sLogFilePath)) Then Common.WriteTextFile(sLogFilePath, True, "")

        If Common.FileExists(sLogFilePath) Then
            If (Common.CanWriteToFile(sLogFilePath)) Then
                If bOverwrite = True Then
                    Common.WriteTextFile(sLogFilePath, True, "")
                End If
                ' sFilePath is set only on this branch; left empty, it makes AddEntry return
                ' without writing.
                sFilePath = sLogFilePath
            Else
                MsgBox("Could not write to file '" & sLogFilePath & "'!", MsgBoxStyle.Critical)
            End If
        Else
            MsgBox("Could not create file '" & sLogFilePath & "'!", MsgBoxStyle.Critical)
        End If
    End Sub

    Public Sub AddEntry(ByVal sAddEntry As String)
        If sFilePath = "" Then Exit Sub
        ' Size is checked before writing, so one entry may carry the file past 100000 bytes; after
        ' that, entries are dropped silently.
        If FileLen(sFilePath) < MAX_SIZE Then
            Common.WriteTextFile(sFilePath, False, Format(Date.Now, "yyyy-MM-dd HH.mm.ss") & " " & sAddEntry & ControlChars.CrLf)
        End If
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
    End Sub
End Class
