Imports System.Diagnostics
Imports System.IO
Imports TEFII_NET.constants
Imports Xunit

''' <summary>
''' Starts the window as a user does, on the X display of DISPLAY (Xvfb in .ci/run), and reads its
''' port box with xdotool and xclip.
''' </summary>
Public Class TestGUITests

    Private Shared Function run(ByVal pCommand As String, ByVal pArguments As String) As String
        Dim info As New ProcessStartInfo(pCommand, pArguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using process As Process = Process.Start(info)
            Dim output As String = process.StandardOutput.ReadToEnd()
            process.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    <Fact>
    Public Sub WindowShowsThePortNameOfTheResourceFolderGivenAsItsArgument()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        My.Computer.FileSystem.CopyDirectory(IConstants.getResourcePath(), folder)
        File.WriteAllText(Path.Combine(folder, "serialParam.ini"),
            File.ReadAllText(Path.Combine(folder, "serialParam.ini")).Replace("portName = COM1", "portName = /dev/ttyTEST"))

        Dim window As Process = Process.Start("mono", """" & Path.Combine(AppContext.BaseDirectory, "TestComGUI.exe") & """ """ & folder & """")
        Try
            Dim id As String = run("timeout", "30 xdotool search --sync --name ""Prueba de Puerto Serial""").Split(ControlChars.Lf)(0)
            run("xdotool", "windowfocus --sync " & id & " key --window " & id & " ctrl+a ctrl+c")
            Threading.Thread.Sleep(500)
            Assert.Equal("/dev/ttyTEST", run("xclip", "-o -selection clipboard"))
        Finally
            window.Kill()
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
