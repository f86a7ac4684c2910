Imports TEFII_NET.constants

Namespace resource
	''' <summary>
	''' Headers and integration scheme of each function, read from functions.ini. The key
	''' transportHeader holds the transport header; function.header the presentation header, whose
	''' last character is the number of printers; function.scheme the integration scheme; and a
	''' presentation header received from the terminal as key names the function it answers.
	''' </summary>
	Public Class TEFFunctions
		Inherits ResourceManager

		Private Shared instance As TEFFunctions

		Public Sub New()
			MyBase.New(IConstants.SOURCE_FUNCTIONS)
		End Sub

		Public Shared Function getInstance() As TEFFunctions
			If instance Is Nothing Then instance = New TEFFunctions
			Return instance
		End Function

		Public Function getTransportHeader() As String
			Return getAttribute("transportHeader")
		End Function

		Public Function getPresentationHeader(ByVal pFunction As String, ByVal pPrinters As Integer) As String
			Dim header As String = getAttribute(pFunction & ".header")
			Return Left(header, Len(header) - 1) & pPrinters
		End Function

		Public Function getIntegrationScheme(ByVal pFunction As String) As Integer
			Return CInt(getAttribute(pFunction & ".scheme"))
		End Function

		Public Function getFunctionByHeader(ByVal pHeader As String) As String
			Return getAttribute(pHeader)
		End Function

	End Class

End Namespace
