' Stand-in for the card terminal, for trying the serial line where no terminal is at hand. It opens
' the terminal's end of the line and plays a script, one step a line, printing what it sees:
'   receive                    wait for a frame from the POS, answer ACK (NACK when its LRC is wrong)
'                              and print its headers and fields
'   send T|P|nn=data|nn=|...   send a frame with transport header T, presentation header P and the
'                              fields (an empty one is requested), then print the byte that comes back
'   pause ms                   wait
' Lines starting with # are skipped. Nothing is answered unless the script says so.
' Usage: mono TerminalStandIn.exe <port> <script>
Imports System.IO.Ports

Module Terminal

    Private Const STX As Byte = 2, ETX As Byte = 3, ACK As Byte = 6, NACK As Byte = 21
    Private Const WAIT As Integer = 60000

    Private port As SerialPort

    Sub Main(ByVal args As String())
        port = New SerialPort(args(0))
        port.Open()
        port.ReadTimeout = WAIT
        Console.WriteLine("playing " & args(1) & " on " & args(0))
        For Each line As String In IO.File.ReadAllLines(args(1))
            Dim words As String() = line.TrimStart.Split(New Char() {" "c}, 2)
            Select Case words(0)
                Case "receive" : receive()
                Case "send" : send(words(1))
                Case "pause" : Threading.Thread.Sleep(CInt(words(1)))
            End Select
        Next
        port.Close()
    End Sub

    Private Function byteName(ByVal pByte As Integer) As String
        Select Case pByte
            Case ACK : Return "ACK"
            Case NACK : Return "NACK"
            Case Else : Return "byte " & pByte
        End Select
    End Function

    ' Lengths travel as decimal digits in the nibbles of two bytes: 123 is 01 23.
    Private Function bcd(ByVal pByte As Integer) As Integer
        Return (pByte \ 16) * 10 + pByte Mod 16
    End Function

    Private Sub receive()
        Try
            Dim nextByte As Integer = port.ReadByte()
            While nextByte <> STX
                Console.WriteLine("received " & byteName(nextByte))
                nextByte = port.ReadByte()
            End While
            Dim high As Integer = port.ReadByte(), low As Integer = port.ReadByte()
            Dim body(bcd(high) * 100 + bcd(low) - 1) As Byte
            Dim lrc As Integer = high Xor low Xor ETX
            For index As Integer = 0 To body.Length - 1
                body(index) = CByte(port.ReadByte())
                lrc = lrc Xor body(index)
            Next
            Dim etxByte As Integer = port.ReadByte(), lrcByte As Integer = port.ReadByte()
            Dim good As Boolean = etxByte = ETX And lrcByte = lrc
            port.Write(New Byte() {If(good, ACK, NACK)}, 0, 1)
            Console.WriteLine("received frame " & If(good, "(ACK sent)", "with a wrong LRC (NACK sent)"))
            Dim content As String = Text.Encoding.ASCII.GetString(body)
            Console.WriteLine("  headers " & Left(content, 10) & "|" & Mid(content, 11, 7))
            Dim position As Integer = 17
            While position + 4 < body.Length
                Dim fieldLen As Integer = body(position + 3) * 100 + body(position + 4)
                Dim data As String = Mid(content, position + 6, fieldLen)
                Console.WriteLine("  field " & Mid(content, position + 2, 2) & If(fieldLen = 0, " requested", " = " & data))
                position += 5 + fieldLen
            End While
        Catch ex As TimeoutException
            Console.WriteLine("no frame in time")
        End Try
    End Sub

    Private Sub send(ByVal pText As String)
        Dim parts As String() = pText.Split("|"c)
        Dim body As New List(Of Byte)(Text.Encoding.ASCII.GetBytes(parts(0) & parts(1)))
        For Each field As String In parts.Skip(2)
            Dim data As String = field.Substring(field.IndexOf("="c) + 1)
            body.Add(28)
            body.AddRange(Text.Encoding.ASCII.GetBytes(Right("00" & field.Substring(0, field.IndexOf("="c)), 2)))
            body.Add(CByte(data.Length \ 100))
            body.Add(CByte(data.Length Mod 100))
            body.AddRange(Text.Encoding.ASCII.GetBytes(data))
        Next
        Dim frame As New List(Of Byte) From {STX, CByte((body.Count \ 1000) * 16 + (body.Count \ 100) Mod 10), CByte(((body.Count \ 10) Mod 10) * 16 + body.Count Mod 10)}
        frame.AddRange(body)
        frame.Add(ETX)
        Dim lrc As Byte = 0
        For index As Integer = 1 To frame.Count - 1
            lrc = lrc Xor frame(index)
        Next
        frame.Add(lrc)
        port.Write(frame.ToArray(), 0, frame.Count)
        Console.WriteLine("sent frame " & parts(0) & "|" & parts(1) & " with " & (parts.Length - 2) & " fields")
        Try
            Console.WriteLine("received " & byteName(port.ReadByte()))
        Catch ex As TimeoutException
            Console.WriteLine("nothing received in time")
        End Try
    End Sub

End Module
