Imports System.Diagnostics
Imports System.IO
Imports System.IO.Ports

''' <summary>
''' A serial line for the tests: two pseudo-terminals linked by socat. Pos is the port name for the
''' program; the test plays the terminal on Terminal. Opening them needs stubs/ptymodem.so preloaded.
''' </summary>
Public Class SerialLine
    Implements IDisposable

    Public ReadOnly Pos As String
    Public ReadOnly Terminal As SerialPort
    Private ReadOnly socat As Process

    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Pos = Path.Combine(folder, "pos")
        Dim terminalName As String = Path.Combine(folder, "terminal")
        socat = Process.Start("socat", "pty,raw,echo=0,link=" & Pos & " pty,raw,echo=0,link=" & terminalName)
        While Not (File.Exists(Pos) AndAlso File.Exists(terminalName))
            Threading.Thread.Sleep(50)
        End While
        Terminal = New SerialPort(terminalName)
        Terminal.ReadTimeout = 5000
        Terminal.Open()
    End Sub

    Public Function read(ByVal pCount As Integer) As Byte()
        Dim bytes(pCount - 1) As Byte
        For index As Integer = 0 To pCount - 1
            bytes(index) = CByte(Terminal.ReadByte())
        Next
        Return bytes
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Terminal.Close()
        socat.Kill()
    End Sub

End Class
