Imports TEFII_NET.constants

Namespace resource
	''' <summary>
	''' Length and type of each message field, read from fields.ini (field = length,type). Type N is
	''' numeric and filled with zeros on the left; any other type is filled with spaces on the right.
	''' The key comprob lists the fields the check-last transaction asks for.
	''' </summary>
	Public Class TEFFields
		Inherits ResourceManager

		Private Shared instance As TEFFields

		Public Sub New()
			MyBase.New(IConstants.SOURCE_FIELDS)
		End Sub

		Public Shared Function getInstance() As TEFFields
			If instance Is Nothing Then instance = New TEFFields
			Return instance
		End Function

		''' <summary>
		''' An unknown field has length 0.
		''' </summary>
		Public Function getFieldLen(ByVal pField As Integer) As Integer
			Dim definition As String = getAttribute(CStr(pField))
			If definition Is Nothing Then Return 0
			Return CInt(definition.Split(","c)(0))
		End Function

		''' <summary>
		''' Makes the value exactly the field's length, cutting it when it is longer.
		''' </summary>
		Public Sub formatField(ByRef pValue As String, ByVal pField As Integer)
			Dim definition As String = getAttribute(CStr(pField))
			Dim len As Integer = getFieldLen(pField)
			If pValue Is Nothing Then pValue = ""
			If definition IsNot Nothing AndAlso definition.EndsWith("N") Then
				pValue = Right(pValue.Trim.PadLeft(len, "0"c), len)
			Else
				pValue = Left(pValue.PadRight(len), len)
			End If
		End Sub

		Public Function getComprobFields() As ArrayList
			Return getFieldList("comprob")
		End Function

	End Class

End Namespace
