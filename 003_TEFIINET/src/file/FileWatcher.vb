' Watches one directory for newly created files, passes each file to the subclass's notifyEvent,
' deletes it once handled and reports every stage to an optional listener as a STEP_FILE_* code.
' startService blocks its calling thread until stopService, called from another thread, clears
' running; stopService then waits for active to become false. Files are handled by OnChanged
' through the watcher's Created event, while the wait loop in startService only paces the Waiting
' reports.
Imports System.IO
Imports System.Security.Permissions

Namespace file
Public MustInherit Class FileWatcher

    Public Const STEP_FILE_WAITING = 0
    Public Const STEP_FILE_DETECTED = 1
    Public Const STEP_FILE_PROCESSED = 2
    Public Const STEP_FILE_ERROR = 3
    ''' <summary>
    ''' Indexed by the STEP_FILE_* codes, so its order must match them: for example, step 2 reads
    ''' "Processed".
    ''' </summary>
    Public Shared STEP_FILE_ARRAY As String() = New String() {"Waiting", "Detected", "Processed", "Error"}

    Dim active As Boolean
    Dim running As Boolean
    Dim watcher As FileSystemWatcher
    Dim listener As IFileEventListener

    Public MustOverride Sub notifyEvent(ByVal source As Object, ByVal e As System.IO.FileSystemEventArgs)

    Sub New(ByVal pPathToWatch As String, ByVal pFileToWatch As String, ByRef pListener As IFileEventListener)

        listener = pListener

        watcher = New FileSystemWatcher()
        ' The Path setter throws ArgumentException if the directory does not exist. When
        ' pFileToWatch is Nothing, the watcher's default filter is kept.
        watcher.Path = pPathToWatch
        watcher.NotifyFilter = System.IO.NotifyFilters.FileName Or NotifyFilters.LastWrite
        If Not pFileToWatch Is Nothing Then
            watcher.Filter = pFileToWatch
        End If

        AddHandler watcher.Created, AddressOf OnChanged
    End Sub

    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
    Sub startService()
        running = True
        active = True
        ' Events stay on while the service runs, so files are caught between waits; stopService
        ' turns them off.
        watcher.EnableRaisingEvents = True
        Console.WriteLine("watching path " & watcher.Path & "...")
        Console.WriteLine()
        ' A created file ends the inner wait, so Waiting is reported again after each file as well
        ' as at start.
        While running = True
            notifyFileEvent(watcher.Path, STEP_FILE_WAITING, Nothing)
            Console.WriteLine("waiting for event...")
            ' The wait times out every second so that stopService is seen.
            While running AndAlso watcher.WaitForChanged(WatcherChangeTypes.Created, 1000).TimedOut
            End While
        End While
        ' A wait that was under way when stopService ran may have turned them back on.
        watcher.EnableRaisingEvents = False
        active = False
    End Sub

    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
    Sub stopService()
        watcher.EnableRaisingEvents = False
        running = False
        ' Returns at once if startService is not running. Otherwise it can take about two seconds:
        ' up to one for the pending wait to time out and up to one more for this poll.
        While active
            System.Threading.Thread.Sleep(1000)
        End While
    End Sub

    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
    Sub OnChanged(ByVal source As Object, ByVal e As FileSystemEventArgs)
        Console.WriteLine("onChanged " & e.FullPath)
        notifyFileEvent(e.FullPath, STEP_FILE_DETECTED, Nothing)

        Try
            notifyEvent(source, e)
            ' If notifyEvent throws, Processed is never sent. If the delete below fails, Error
            ' follows Processed, so a listener can see both for one file.
            notifyFileEvent(e.FullPath, STEP_FILE_PROCESSED, Nothing)
        Catch ex As System.Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.GetType())
            Console.WriteLine(ex.StackTrace)
            notifyFileEvent(e.FullPath, STEP_FILE_ERROR, ex)
            ' A request that could not be answered is kept.
            Return
        End Try

        Try
            Console.WriteLine("deleting " & e.FullPath)
            FileIO.FileSystem.DeleteFile(e.FullPath)
        Catch ex As System.Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.GetType())
            Console.WriteLine(ex.StackTrace)
            notifyFileEvent(e.FullPath, STEP_FILE_ERROR, ex)
        End Try
    End Sub

    Private Sub notifyFileEvent(ByVal pFile As String, ByVal pStep As Integer, ByRef pEx As System.Exception)
        ' The listener is optional, and with none the steps are dropped.
        If Not listener Is Nothing Then
            listener.notifyFileEvent(pFile, pStep, pEx)
        End If
    End Sub


End Class
End Namespace
