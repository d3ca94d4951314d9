Imports System.Diagnostics

Public Class FendeNorTests
    ''' <summary>Starts FendeNor.exe under mono in the folder, with the stand-in as its proxy.</summary>
    Private Shared Function Launch(folder As String, arguments As String) As Process
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "FendeNor.exe") & """ " & arguments) With {.WorkingDirectory = folder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        info.EnvironmentVariables("http_proxy") = ProxyUrl
        Return Process.Start(info)
    End Function

    ''' <summary>A config name with a space must reach ixnerel as one argument.</summary>
    <Theory>
    <InlineData("config.xml")>
    <InlineData("my config.xml")>
    Public Sub StartsIxnerelWithItsArguments(configName As String)
        Dim config As String = NewConfig(Locations("Belgium", "Gent", "Sphinx|Studio Skoop"))
        Dim folder As String = Path.GetDirectoryName(config)
        If configName <> "config.xml" Then File.Move(config, Path.Combine(folder, configName))
        File.Copy(Path.Combine(AppContext.BaseDirectory, "ixnerel.exe"), Path.Combine(folder, "ixnerel.exe"))
        Launch(folder, """" & configName & """ /u").WaitForExit()
        Dim inactive As String = ""
        For i = 1 To 60
            Threading.Thread.Sleep(500)
            inactive = XElement.Load(Path.Combine(folder, "locations.xml"))...<Inactive>.Value
            If inactive <> "" Then Exit For
        Next
        Assert.Equal("Kinepolis Gent", inactive)
    End Sub

    <Fact>
    Public Sub ShowsTheErrorBoxWithoutIxnerel()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "fendenor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using launcher As Process = Launch(folder, "/u")
            ' The box waits for a click, so the launcher is still there and nothing was started.
            Assert.False(launcher.WaitForExit(5000))
            launcher.Kill()
        End Using
        Assert.Empty(Directory.GetFileSystemEntries(folder))
    End Sub
End Class
