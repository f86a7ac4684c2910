Imports TEFII_NET.file
Imports TEFII_NET.resource
Imports TEFII_NET.trx
Imports System.IO

Namespace filewatcher
    ''' <summary>
    ''' For each file event, this reads one request line, asks for an authorization and writes it to
    ''' the configured output file.
    ''' </summary>
    Public Class TEFFileWatcher
        Inherits file.FileWatcher

#Region "Constructors"

        ''' <summary>
        ''' watchfilePath: filewatch_path parameter located in config file
        ''' watchfileFilename: filewatch_filename parameter located in config file
        ''' fileAuthorization: fileout_filename parameter located in config file
        ''' </summary>
        Public Sub New(ByRef pListener As IFileEventListener)
            MyBase.New(TEFFileWatcherParameters.getInstance().getFilewatchPath(), TEFFileWatcherParameters.getInstance().getFilewatchFilename(), pListener)
        End Sub

#End Region

#Region "Methods"

        Public Overrides Sub notifyEvent(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)
            Dim tempfile As String
            ' The request is read from a temporary copy, and that copy is deleted after reading.
            tempfile = Microsoft.VisualBasic.FileIO.FileSystem.GetTempFileName()

            Dim reader As StreamReader = Nothing
            Dim textReader As TextReader = Nothing
            Dim writer As StreamWriter = Nothing

            Dim inputTran As String = Nothing
            Dim cAuthorization As String = Nothing
            Dim readError As System.Exception = Nothing

            Try
                Console.WriteLine("Trying to copy " & e.FullPath & " to " & tempfile)

                System.IO.File.Copy(e.FullPath, tempfile, True)
                ' A copy taken before the writer has written the request is empty.
                If New FileInfo(tempfile).Length = 0 Then Throw New IOException("Empty copy of " & e.FullPath)
            Catch ex As System.Exception
                Console.WriteLine("Copy failed. Retrying...")
                ' There is only one retry, a second later, as the writer may still hold the file or
                ' not have written it yet. A second failure deletes the temporary file and
                ' propagates out of the handler.
                System.Threading.Thread.Sleep(1000)
                Try
                    System.IO.File.Copy(e.FullPath, tempfile, True)
                Catch
                    System.IO.File.Delete(tempfile)
                    Throw
                End Try
            End Try

            Try
                reader = New StreamReader(tempfile)
                textReader = TextReader.Synchronized(reader)

                ' Only the first line of the request file is used.
                inputTran = textReader.ReadLine()
            Catch exc As System.Exception
                Console.WriteLine(exc)
                Console.WriteLine(exc.Message)
                Console.WriteLine(exc.StackTrace)
                readError = exc
            End Try

            If Not textReader Is Nothing Then
                textReader.Close()
            End If

            If Not reader Is Nothing Then
                reader.Close()
            End If
            System.IO.File.Delete(tempfile)

            ' A read failure is raised after the cleanup, so the watcher reports an error and keeps
            ' the request.
            If readError IsNot Nothing Then Throw readError

            ' Nothing is written when the file was empty.
            If Not (inputTran Is Nothing) Then
                Dim TransMgr As New TEFTransactionManager()
                cAuthorization = TransMgr.getTEFAuthorization(inputTran)

                Dim filename As String
                filename = Path.Combine(TEFFileWatcherParameters.getInstance().getFileoutPath(), TEFFileWatcherParameters.getInstance().getFileoutFilaname())

                ' StreamWriter replaces any previous output file content.
                writer = New StreamWriter(filename)

                writer.Write(cAuthorization)
                writer.Close()

            End If

        End Sub

#End Region

    End Class
End Namespace
