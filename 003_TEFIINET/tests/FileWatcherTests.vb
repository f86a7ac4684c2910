Imports System.IO
Imports TEFII_NET.file
Imports TEFII_NET.filewatcher
Imports TEFII_NET.resource
Imports Xunit

''' <summary>
''' The file-drop integration, started as the library's example starts it, on a folder of the test.
''' </summary>
Public Class FileWatcherTests
    Implements IFileEventListener

    Private ReadOnly steps As New Concurrent.ConcurrentQueue(Of String)

    Public Sub notifyFileEvent(ByVal pFile As String, ByVal pStep As Integer, ByVal pEx As System.Exception) Implements IFileEventListener.notifyFileEvent
        steps.Enqueue(FileWatcher.STEP_FILE_ARRAY(pStep))
    End Sub

    ''' <summary>
    ''' Waits up to 10 s for the request to be taken and its answer written, and reads the answer.
    ''' </summary>
    Private Shared Function answerOnceTaken(ByVal pRequest As String, ByVal pAnswer As String) As String
        For wait As Integer = 1 To 100
            If Not File.Exists(pRequest) AndAlso File.Exists(pAnswer) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return File.ReadAllText(pAnswer)
    End Function

    <Fact>
    Public Sub RequestFileDroppedGetsItsAnswerWrittenAndIsDeletedThenTheServiceStops()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        For Each setting As String In {"filewatch_path", "fileout_path"}
            TEFFileWatcherParameters.getInstance().setAttribute(setting, folder)
        Next
        TEFDrivers.getInstance().setAttribute("device", "device.DummyDevice")
        Dim listener As IFileEventListener = Me
        Dim watcher As New TEFFileWatcher(listener)
        Dim service As New Threading.Thread(AddressOf watcher.startService)
        service.IsBackground = True
        service.Start()
        For wait As Integer = 1 To 100
            If steps.Contains("Waiting") Then Exit For
            Threading.Thread.Sleep(100)
        Next

        Dim request As String = Path.Combine(folder, "tefii_request.txt")
        File.WriteAllText(request, TransactionTests.SALE)
        Dim answer As String = Path.Combine(folder, "tefii_response.txt")
        Assert.Equal(TransactionTests.APPROVED_SALE, answerOnceTaken(request, answer))
        Assert.False(File.Exists(request))
        Assert.Equal(New String() {"Waiting", "Detected", "Processed"}, steps.Distinct().ToArray())

        ' A writer that moves its request in and still holds it when it is detected: the copy is
        ' tried again later.
        File.Delete(answer)
        Dim written As String = Path.GetTempFileName()
        Using writer As New StreamWriter(New FileStream(written, FileMode.Create, FileAccess.Write, FileShare.None))
            writer.Write(TransactionTests.SALE)
            File.Move(written, request)
            Threading.Thread.Sleep(300)
        End Using
        Assert.Equal(TransactionTests.APPROVED_SALE, answerOnceTaken(request, answer))

        ' A writer that creates the request in the folder and writes it a little later: the copy
        ' taken before it wrote is empty, and is taken again.
        File.Delete(answer)
        Using writer As New StreamWriter(request)
            Threading.Thread.Sleep(300)
            writer.Write(TransactionTests.SALE)
        End Using
        Assert.Equal(TransactionTests.APPROVED_SALE, answerOnceTaken(request, answer))
        Assert.DoesNotContain("Error", steps)

        ' A writer that still holds its request when the copy is retried: the watcher reports an
        ' error and keeps the request.
        Using writer As New FileStream(request, FileMode.Create, FileAccess.Write, FileShare.None)
            For wait As Integer = 1 To 50
                If steps.Contains("Error") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Threading.Thread.Sleep(300)
        End Using
        Assert.Contains("Error", steps)
        Assert.True(File.Exists(request))
        File.Delete(request)

        Dim stopping As New Threading.Thread(AddressOf watcher.stopService)
        stopping.Start()
        Assert.True(stopping.Join(5000), "stopService did not return")
    End Sub

End Class
