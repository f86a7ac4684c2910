Imports TEFII_NET.constants

Namespace resource
	''' <summary>
	''' Client message layout of each function, read from functionsFields.ini: function.input lists
	''' the fields of the request after the function id, function.output the fields of the answer,
	''' and function.echo = true puts the function id first in the answer.
	''' </summary>
	Public Class TEFFunctionsFields
		Inherits ResourceManager

		Private Shared instance As TEFFunctionsFields

		Public Sub New()
			MyBase.New(IConstants.SOURCE_FUNCTIONS_FIELDS)
		End Sub

		Public Shared Function getInstance() As TEFFunctionsFields
			If instance Is Nothing Then instance = New TEFFunctionsFields
			Return instance
		End Function

		Public Function getInputFields(ByVal pFunction As String) As ArrayList
			Return getFieldList(pFunction & ".input")
		End Function

		Public Function getOutputFields(ByVal pFunction As String) As ArrayList
			Return getFieldList(pFunction & ".output")
		End Function

		Public Function getEchoFields(ByVal pFunction As String) As String
			Return getAttribute(pFunction & ".echo") & ""
		End Function

	End Class

End Namespace
