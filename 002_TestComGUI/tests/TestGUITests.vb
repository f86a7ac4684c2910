Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports TEFII_NET.constants
Imports TEFII_NET.resource
Imports Xunit

''' <summary>
''' The window on the X display of DISPLAY (Xvfb in .ci/run).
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

    Private Shared ReadOnly SHIPPED_RESOURCES As String = IConstants.getResourcePath()

    Private Shared Function copyOfTheResourceFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        My.Computer.FileSystem.CopyDirectory(SHIPPED_RESOURCES, folder)
        Return folder
    End Function

    ''' <summary>
    ''' Started as a user starts it; its port box is read with xdotool and xclip. The second start
    ''' is on a machine whose registry (an empty folder for Mono's) has no TEFII_NET key.
    ''' </summary>
    <Fact>
    Public Sub WindowShowsThePortNameOfTheResourceFolderGivenAsItsArgument()
        Dim folder As String = copyOfTheResourceFolder()
        File.WriteAllText(Path.Combine(folder, "serialParam.ini"),
            File.ReadAllText(Path.Combine(folder, "serialParam.ini")).Replace("portName = COM1", "portName = /dev/ttyTEST"))
        Dim emptyRegistry As String = Directory.CreateDirectory(Path.Combine(folder, "registry")).FullName

        For Each registry As String In {Nothing, emptyRegistry}
            Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppContext.BaseDirectory, "TestComGUI.exe") & """ """ & folder & """")
            info.UseShellExecute = False
            info.WorkingDirectory = emptyRegistry
            If registry IsNot Nothing Then info.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
            Dim window As Process = Process.Start(info)
            Try
                Dim id As String = run("timeout", "30 xdotool search --sync --onlyvisible --name ""Prueba de Puerto Serial""").Split(ControlChars.Lf)(0)
                run("xdotool", "windowfocus --sync " & id & " key --window " & id & " ctrl+a ctrl+c")
                Threading.Thread.Sleep(500)
                Assert.Equal("/dev/ttyTEST", run("xclip", "-o -selection clipboard"))
            Finally
                window.Kill()
                window.WaitForExit()
            End Try
        Next
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Opened in this process; the test plays the terminal on a socat line. Its Load takes this
    ''' process's command line as the resource folder, so the folder is set again after it.
    ''' </summary>
    <Fact>
    Public Sub TestButtonShowsTheFrameOfTheTerminalAndKeepsTheTypedPort()
        Dim folder As String = copyOfTheResourceFolder()
        IConstants.setResourcePath(folder)
        TEFSerialParameters.getInstance()
        Using line As New SerialLine(), window As New TestComGUI.TestGUI()
            window.Show()
            IConstants.setResourcePath(folder)
            window.Controls("tbTestGuiCom").Text = line.Pos
            Threading.Tasks.Task.Delay(500).ContinueWith(Sub(t) line.Terminal.Write(New Byte() {2, 0, 2, 65, 66, 3, 0 Xor 2 Xor 65 Xor 66 Xor 3}, 0, 7))
            CType(window.Controls("btTestGuiStart"), Button).PerformClick()
            Assert.Equal("El dispositivo esta listo para usarse: 41 42 ", window.Controls("lbTestGuiStatus").Text)
            Assert.Contains("portName = " & line.Pos, File.ReadAllText(Path.Combine(folder, "serialParam.ini")))
        End Using
        Application.DoEvents()
        Directory.Delete(folder, True)
    End Sub

End Class
