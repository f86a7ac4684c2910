' Holds the protocol, error and answer codes used across the program, and works out the folder of
' the .ini resource files. getResourcePath finds that folder once, from the registry or the fixed
' default, creates it if it is missing and caches it in realSourcePath. The SOURCE_* paths are
' built from it when the type is first used and rebuilt by setResourcePath. Shared fields are set
' in textual order, so ABSOLUTE_PATH and realSourcePath must stay above the SOURCE_* fields: if
' they were moved below, realSourcePath's own initializer would wipe the cached value and
' ABSOLUTE_PATH would still be Nothing when first read.
Namespace constants
Public Class IConstants
    Public Const CHECK_LAST_TRX_FUNCTION As String = "00"
    Public Const GETPAN_FUNCTION_ID As String = "GETPAN"
    Public Const SOURCE_PATH As String = "resource"
    Public Const TEF_PATH As String = "TEF_PATH"
    ''' <summary>
    ''' Error codes handed to TEFException; DummyDevice raises 1 when its receive retries run out
    ''' and 2 when its send retries run out.
    ''' </summary>
    Public Const ERRORCODE_NOERROR As Integer = 0
    Public Const ERRORCODE_RECEIVE_ERROR As Integer = 1
    Public Const ERRORCODE_SEND_ERROR As Integer = 2
    Public Const ERRORCODE_FUNCION_NO_CORRESPONDE As Integer = 9
    Public Const ERRORCODE_CAMPO_NO_CORRESPONDE As Integer = 10
    Public Const ERRORCODE_FORMATO_MENSAJE_NO_VALIDO As Integer = 11
    Public Const ERRORCODE_ACCION_CANCELADA_POR_USUARIO As Integer = 12

    ''' <summary>
    ''' Shared rather than Const, but the SOURCE_* initializers already call getResourcePath, so a
    ''' new value here only takes effect after the cache is cleared with setResourcePath(Nothing).
    ''' </summary>
    Public Shared ABSOLUTE_PATH As String = "C:\TEFII_NET"
    Public Const ANSWER_TYPE_APPROVED As String = "00"
    Public Const ANSWER_TYPE_REJECTED_ONLINE As String = "02"
    Public Const ANSWER_TYPE_TIMEOUT As String = "03"
    Public Const ANSWER_TYPE_REJECTED_OFFLINE As String = "05"
    Public Const ANSWER_TYPE_REJECTED_WRONGMSG As String = "06"
    Public Const ANSWER_TYPE_REJECTED_UNKNOWN_ERROR As String = "99"

    Public Const ID_ANSWER_CODE = 48

    Private Shared realSourcePath As String = Nothing 'setear cuando arranca si es nothing

    Public Shared SOURCE_DESCRIPTORS As String = FileIO.FileSystem.CombinePath(getResourcePath(), "messages.ini")
    Public Shared SOURCE_FIELDS As String = FileIO.FileSystem.CombinePath(getResourcePath(), "fields.ini")
    Public Shared SOURCE_FUNCTIONS As String = FileIO.FileSystem.CombinePath(getResourcePath(), "functions.ini")
    Public Shared SOURCE_FUNCTIONS_FIELDS As String = FileIO.FileSystem.CombinePath(getResourcePath(), "functionsFields.ini")
    Public Shared SOURCE_SERIAL_PARAM As String = FileIO.FileSystem.CombinePath(getResourcePath(), "serialParam.ini")
    Public Shared SOURCE_DRIVERS As String = FileIO.FileSystem.CombinePath(getResourcePath(), "drivers.ini")
    Public Shared SOURCE_FILEWATCH As String = FileIO.FileSystem.CombinePath(getResourcePath(), "fwatch.ini")
    Public Shared SOURCE_FUNCTION_REQUESTED_FIELDS As String = FileIO.FileSystem.CombinePath(getResourcePath(), "functionReqFields.ini")

    ''' <summary>
    ''' location_ becomes the resource folder itself: no "resource" subfolder is appended and the
    ''' folder is not created. Passing Nothing clears the cache, so the calls below look up the
    ''' registry again.
    ''' </summary>
    Public Shared Sub setResourcePath(ByVal location_ As String)
        realSourcePath = location_

        SOURCE_DESCRIPTORS = FileIO.FileSystem.CombinePath(getResourcePath(), "messages.ini")
        SOURCE_FIELDS = FileIO.FileSystem.CombinePath(getResourcePath(), "fields.ini")
        SOURCE_FUNCTIONS = FileIO.FileSystem.CombinePath(getResourcePath(), "functions.ini")
        SOURCE_FUNCTIONS_FIELDS = FileIO.FileSystem.CombinePath(getResourcePath(), "functionsFields.ini")
        SOURCE_SERIAL_PARAM = FileIO.FileSystem.CombinePath(getResourcePath(), "serialParam.ini")
        SOURCE_DRIVERS = FileIO.FileSystem.CombinePath(getResourcePath(), "drivers.ini")
        SOURCE_FILEWATCH = FileIO.FileSystem.CombinePath(getResourcePath(), "fwatch.ini")
        SOURCE_FUNCTION_REQUESTED_FIELDS = FileIO.FileSystem.CombinePath(getResourcePath(), "functionReqFields.ini")
    End Sub

    Public Shared Function getResourcePath() As String
        If realSourcePath Is Nothing Then
            Dim location_ As String = ABSOLUTE_PATH
            ' The Wow6432Node key is tried first and then the native one. If neither exists, or it
            ' has no tefIINetPath value, ABSOLUTE_PATH is used.
            Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Wow6432Node\TEFII_NET", False)
            If key Is Nothing Then
                key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\TEFII_NET", False)
            End If
            If key IsNot Nothing Then
                location_ = CStr(key.GetValue("tefIINetPath", ABSOLUTE_PATH))
                key.Close()
            End If
            My.Application.Log.WriteEntry("location_ = " & location_, TraceEventType.Information)
            ' For example, a tefIINetPath of D:\Tef gives D:\Tef\resource, and with no key the
            ' result is C:\TEFII_NET\resource.
            realSourcePath = FileIO.FileSystem.CombinePath(location_, SOURCE_PATH)

            If (Not FileIO.FileSystem.DirectoryExists(realSourcePath)) Then
                FileIO.FileSystem.CreateDirectory(realSourcePath)
            End If
        End If
        Return realSourcePath
    End Function


End Class
End Namespace
