' Tests serial communication by opening the configured device, reading one request and reporting
' how far it got. testSerialComm tracks progress in a stage counter, which drives the cleanup and
' is returned with the received bytes in a SerialTest.
Imports TEFII_NET.resource
Imports TEFII_NET.trx
Imports System.IO.Ports

Namespace device
	Public Class SerialTest

#Region "Properties"

		Private returnCode As Integer
		Private returnMessage As String

#End Region

#Region "Methods"

		Public Function getReturnCode() As Integer
			Return returnCode
		End Function

		Public Sub setReturnCode(ByVal pCode As Integer)
			returnCode = pCode
		End Sub

		Public Function getReturnMessage() As String
			Return Me.returnMessage
		End Function

		Public Sub setReturnMessage(ByVal pMessage As String)
			returnMessage = pMessage
		End Sub

#End Region

	End Class

	Public Class SerialTesting

#Region "Methods"

		Public Sub updateSerialPortName(ByVal pName As String)
			TEFSerialParameters.getInstance().setSerialPortName(pName)
			TEFSerialParameters.getInstance().writePropertiesToFile()
		End Sub

		Public Function testSerialComm() As SerialTest
			' The stages are -1 with no device, 0 with a device, 1 once open and 2 after a read.
			' Exceptions are swallowed, so this stage is the test result.
			Dim scode As Integer = -1
			Dim smessage As String = ""
			Dim test_ As New SerialTest()

			Dim comPort As ITEFTrxDevice = Nothing

			Try
				comPort = TEFDrivers.getInstance().getDevice()
				scode = scode + 1

				comPort.open()
				scode = scode + 1

				Dim bytes() As Byte

				bytes = comPort.receiveRequest()

				Dim i As Integer
				Dim [sbyte] As String

				For i = 0 To bytes.Length - 1
					' Each byte becomes two upper-case hex digits and a space; for example, 10
					' gives "0A ".
					[sbyte] = Microsoft.VisualBasic.Right$("00" + Hex(bytes(i)), 2)
					smessage += [sbyte] + " "
				Next
				scode = scode + 1
			Catch ex As System.Exception

			Finally
				' Only an opened port is closed, and a message that was read is refused first.
				' Errors here are shown in a message box, not returned.
				If Not comPort Is Nothing And scode > 0 Then
					Try
						If scode = 2 Then
							comPort.refusesMessage()
						End If
						comPort.close()

					Catch ex As System.Exception
						MsgBox(ex.Message, MsgBoxStyle.OkOnly, "Error")
					End Try

				End If
			End Try

			test_.setReturnCode(scode)
			test_.setReturnMessage(smessage)
			Return test_

		End Function

		Public Function updateResource() As Integer
			TEFSerialParameters.getInstance().writePropertiesToFile()
			Return 0

		End Function
#End Region

	End Class

End Namespace
