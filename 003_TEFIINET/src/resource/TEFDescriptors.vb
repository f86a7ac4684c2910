Imports TEFII_NET.constants

Namespace resource
	''' <summary>
	''' Texts of the answer and error codes, read from messages.ini (code = text).
	''' </summary>
	Public Class TEFDescriptors
		Inherits ResourceManager

		Private Shared instance As TEFDescriptors

		Public Sub New()
			MyBase.New(IConstants.SOURCE_DESCRIPTORS)
		End Sub

		Public Shared Function getInstance() As TEFDescriptors
			If instance Is Nothing Then instance = New TEFDescriptors
			Return instance
		End Function

		Public Function getDescriptor(ByVal pCode As Integer) As String
			Return getAttribute(CStr(pCode))
		End Function

	End Class

End Namespace
