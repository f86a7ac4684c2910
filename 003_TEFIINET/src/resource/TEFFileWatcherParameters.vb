Imports TEFII_NET.constants

Namespace resource
	''' <summary>
	''' Folders and files of the file-drop integration, read from fwatch.ini.
	''' </summary>
	Public Class TEFFileWatcherParameters
		Inherits ResourceManager

		''' <summary>
		''' One instance is kept per process and is created on the first getInstance call.
		''' FileWatcherTests changes its settings with setAttribute, and those changes stay for
		''' later users of the same instance.
		''' </summary>
		Private Shared instance As TEFFileWatcherParameters

		Public Sub New()
			MyBase.New(IConstants.SOURCE_FILEWATCH)
		End Sub

		Public Shared Function getInstance() As TEFFileWatcherParameters
			If instance Is Nothing Then instance = New TEFFileWatcherParameters
			Return instance
		End Function

		''' <summary>
		''' FileWatcherTests points this key and fileout_path at the same temporary folder, so the
		''' request and its answer are in one folder.
		''' </summary>
		Public Function getFilewatchPath() As String
			Return getAttribute("filewatch_path")
		End Function

		Public Function getFilewatchFilename() As String
			Return getAttribute("filewatch_filename")
		End Function

		Public Function getFileoutPath() As String
			Return getAttribute("fileout_path")
		End Function

		''' <summary>
		''' This reads the key fileout_filename.
		''' </summary>
		Public Function getFileoutFilaname() As String
			Return getAttribute("fileout_filename")
		End Function

	End Class

End Namespace
