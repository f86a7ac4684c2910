Imports TEFII_NET.constants

Namespace resource
	''' <summary>
	''' Fields sent to the terminal for each function, read from functionReqFields.ini
	''' (function = fields).
	''' </summary>
	Public Class TEFFunctionRequestedFields
		Inherits ResourceManager

		Private Shared instance As TEFFunctionRequestedFields

		Public Sub New()
			MyBase.New(IConstants.SOURCE_FUNCTION_REQUESTED_FIELDS)
		End Sub

		Public Shared Function getInstance() As TEFFunctionRequestedFields
			If instance Is Nothing Then instance = New TEFFunctionRequestedFields
			Return instance
		End Function

		Public Function getRequestedFields(ByVal pFunction As String) As ArrayList
			Return getFieldList(pFunction)
		End Function

	End Class

End Namespace
