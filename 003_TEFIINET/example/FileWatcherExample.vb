Imports TEFII_NET.file
Imports TEFII_NET.filewatcher

''' <summary>
''' Example of the file-drop integration: answers each request file dropped in the folder that
''' fwatch.ini names, printing every step of the watcher.
''' </summary>
Module FileWatcherExample

    Private Class ConsoleListener
        Implements IFileEventListener

        Public Sub notifyFileEvent(ByVal pFile As String, ByVal pStep As Integer, ByVal pEx As System.Exception) Implements IFileEventListener.notifyFileEvent
            Console.WriteLine(FileWatcher.STEP_FILE_ARRAY(pStep) & ": " & pFile)
        End Sub
    End Class

    Sub Main()
        Dim listener As IFileEventListener = New ConsoleListener()
        Call New TEFFileWatcher(listener).startService()
    End Sub

End Module
