Imports System.IO.Ports
Imports TEFII_NET.constants

Namespace resource
	''' <summary>
	''' Serial line settings, read from serialParam.ini. Timeouts are in milliseconds; the abort
	''' command byte 0 means that NACKs are sent to abort.
	''' </summary>
	Public Class TEFSerialParameters
		Inherits ResourceManager

		''' <summary>
		''' The tests change portName, shortTimeout and retries on this shared instance and set them
		''' back afterwards, so every later getInstance caller sees the change.
		''' </summary>
		Private Shared instance As TEFSerialParameters

		Public Sub New()
			MyBase.New(IConstants.SOURCE_SERIAL_PARAM)
		End Sub

		Public Shared Function getInstance() As TEFSerialParameters
			If instance Is Nothing Then instance = New TEFSerialParameters
			Return instance
		End Function

		Public Function getSerialPortName() As String
			Return getAttribute("portName")
		End Function

		''' <summary>
		''' deviceOn in CommonSerialDeviceTests calls this before making a CommonSerialDevice, so
		''' that the device opens the socat line instead of the configured port.
		''' </summary>
		Public Sub setSerialPortName(ByVal pName As String)
			setAttribute("portName", pName)
		End Sub

		Public Function getSerialBaudRate() As Integer
			Return CInt(getAttribute("baudRate"))
		End Function

		''' <summary>
		''' Enum.Parse ignores case here, so none and None both give Parity.None; a name that is not
		''' in the enum throws ArgumentException.
		''' </summary>
		Public Function getSerialParity() As Parity
			Return [Enum].Parse(GetType(Parity), getAttribute("parity"), True)
		End Function

		Public Function getSerialDataBits() As Integer
			Return CInt(getAttribute("dataBits"))
		End Function

		Public Function getSerialStopBits() As StopBits
			Return [Enum].Parse(GetType(StopBits), getAttribute("stopBits"), True)
		End Function

		''' <summary>
		''' TerminalThatDoesNotAnswerGives05 lowers this to 300 so that a silent terminal times out
		''' fast.
		''' </summary>
		Public Function getSerialShortTimeout() As Integer
			Return CInt(getAttribute("shortTimeout"))
		End Function

		Public Function getSerialLongTimeout() As Integer
			Return CInt(getAttribute("longTimeout"))
		End Function

		Public Function getSerialRetries() As Integer
			Return CInt(getAttribute("retries"))
		End Function

		''' <summary>
		''' CByte accepts 0 to 255 and throws OverflowException for larger values.
		''' </summary>
		Public Function getAbortCommandByte() As Byte
			Return CByte(getAttribute("abortCommandByte"))
		End Function

		''' <summary>
		''' CBool takes True or False text; a numeric text gives True when it is not zero.
		''' </summary>
		Public Function isTraceActive() As Boolean
			Return CBool(getAttribute("trace"))
		End Function

		Public Sub writePropertiesToFile()
			writeProperties(IConstants.SOURCE_SERIAL_PARAM)
		End Sub

	End Class

End Namespace
