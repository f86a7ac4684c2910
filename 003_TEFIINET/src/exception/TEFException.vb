' An application exception with a numeric error code. Its message text is fetched from the code's
' descriptor when the exception is created, and an optional cause is kept alongside.
Imports TEFII_NET.resource

Namespace exception

	Public Class TEFException
		Inherits System.Exception

#Region "Properties"

		Private exceptionCode As Integer
		Private exceptionMessage As String
		Private cause As System.Exception

#End Region

#Region "Constructors"

		''' <summary>
		''' uses resource.TEFDescriptors to retrieve the code's descriptor
		''' </summary>
		Public Sub New(ByVal pCode As Integer)
			exceptionCode = pCode
			exceptionMessage = TEFDescriptors.getInstance().getDescriptor(pCode)
		End Sub

		Public Sub New(ByVal pCode As Integer, ByRef pCause As System.Exception)
			Me.New(pCode)
			' The cause is exposed only through getCause, not through InnerException.
			cause = pCause
		End Sub

#End Region

#Region "Methods"

		Public Overrides ReadOnly Property Message() As String
			Get
				Return exceptionMessage
			End Get
		End Property

		Public Function getCause() As System.Exception
			Return cause
		End Function

#End Region

	End Class

End Namespace
