' Talks to the device over a serial port using framed messages: STX, a two-byte length, the
' payload, ETX, and an LRC that XORs the length bytes, the payload and ETX. sendMessage frames a
' payload with buildMessage, writes it, and waits for a single ACK byte. It then switches to the
' long timeout and reads the reply through receiveRequest, which relies on receiveArray to check
' the frame. Single ACK and NACK bytes are sent separately through acceptsMessage and
' refusesMessage. open must run before any read or write, because every method uses the shared
' port that open assigns and close clears.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.IO.Ports


Namespace device

    '*****************************************************************************************
    '* Create a object to manage the COMUNICATION protocol
    '*****************************************************************************************
    Public Class CommonSerialDevice
        Implements trx.ITEFTrxDevice

        '*****************************************************************************************
        '* Define the BYTES used
        '*****************************************************************************************

        Private Const BYTE_STX As Byte = 2
        Private Const BYTE_ETX As Byte = 3
        Private Const BYTE_ACK As Byte = 6
        Private Const BYTE_NACK As Byte = 21

        ''' <summary>
        ''' Reusable one-byte buffers so that ACK and NACK can be written without allocating.
        ''' </summary>
        Private Shared ARRAY_ACK() As Byte = {BYTE_ACK}
        Private Shared ARRAY_NACK() As Byte = {BYTE_NACK}

        '*****************************************************************************************
        '* Manage the serial port of the computer
        '*****************************************************************************************
        Private serialPort As System.IO.Ports.SerialPort

        ''' <summary>
        ''' Clearing the field lets open call close unconditionally, and makes a second close do
        ''' nothing.
        ''' </summary>
        Public Sub close() Implements trx.ITEFTrxDevice.close
            If serialPort IsNot Nothing Then
                serialPort.Close()
                serialPort = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Reopens from the serial parameters and starts with the short read timeout. sendMessage
        ''' later switches between short and long.
        ''' </summary>
        Public Sub open() Implements trx.ITEFTrxDevice.open
            close()
            Dim serialParameters As resource.TEFSerialParameters = resource.TEFSerialParameters.getInstance
            serialPort = My.Computer.Ports.OpenSerialPort(serialParameters.getSerialPortName())
            With serialPort
                .BaudRate = serialParameters.getSerialBaudRate()
                .Parity = serialParameters.getSerialParity()
                .DataBits = serialParameters.getSerialDataBits()
                .StopBits = serialParameters.getSerialStopBits()
                .ReadTimeout = serialParameters.getSerialShortTimeout()
            End With
        End Sub

        ''' <summary>
        ''' Writes each byte as unpadded hex followed by a space, so 5 becomes "5 ". The end is
        ''' clamped to the array length.
        ''' </summary>
        Public Function ByteArrayToHexa(ByRef pArray() As Byte, ByVal pOffset As Integer, ByVal pLen As Integer) As String
            Dim result As String = ""
            For i As Integer = pOffset To System.Math.Min(pOffset + pLen - 1, pArray.Length - 1)
                result = result & Hex(pArray(i)) & " "
            Next
            Return result
        End Function

        ''' <summary>
        ''' Output goes to the console only when tracing is enabled in the serial parameters.
        ''' </summary>
        Public Sub traceMessage(ByVal pMessage() As Byte, ByVal pOffset As Integer, ByVal pLen As Integer, ByVal pType As String)
            If resource.TEFSerialParameters.getInstance.isTraceActive() Then
                Console.WriteLine(pType & ":" & ByteArrayToHexa(pMessage, pOffset, pLen))
            End If
        End Sub

        Public Sub writeSerial(ByRef pMessage() As Byte, ByVal pOffset As Integer, ByVal pLen As Integer)
            traceMessage(pMessage, pOffset, pLen, "SEND")
            serialPort.Write(pMessage, pOffset, pLen)
        End Sub

        ''' <summary>
        ''' Sends a single ACK. receiveRequest does not acknowledge a good frame by itself.
        ''' </summary>
        Public Sub acceptsMessage() Implements trx.ITEFTrxDevice.acceptsMessage
            writeSerial(ARRAY_ACK, 0, 1)
        End Sub
        ''' <summary>
        ''' Sends the NACK byte once per configured retry, 200 ms apart, so a retry count of 3
        ''' blocks for about 600 ms.
        ''' </summary>
        Public Sub refusesMessage() Implements trx.ITEFTrxDevice.refusesMessage
            Dim serialRetrayMessageTime As Integer = resource.TEFSerialParameters.getInstance.getSerialRetries()

            For index As Integer = 1 To serialRetrayMessageTime
                writeSerial(ARRAY_NACK, 0, 1)
                Thread.Sleep(200)
            Next

        End Sub
        ''' <summary>
        ''' The abort byte is a Byte, so the NACK branch is taken only when it is zero. Otherwise
        ''' that byte is sent alone.
        ''' </summary>
        Public Sub abortOperation() Implements trx.ITEFTrxDevice.abortOperation
            Dim serialAbortCommandByte As Byte = resource.TEFSerialParameters.getInstance.getAbortCommandByte
            If serialAbortCommandByte <= 0 Then
                refusesMessage()
            Else
                writeSerial(New Byte() {serialAbortCommandByte}, 0, 1)
            End If
        End Sub

        '*****************************************************************************************
        '* Receive a Response from TEF
        '*****************************************************************************************
        Public Function receiveRequest() As Byte() Implements trx.ITEFTrxDevice.receiveRequest
            '*****************************************************************************************
            '* Only read a limit of times
            '*****************************************************************************************
            Dim outData() As Byte = Nothing
            ' Tries receiveArray up to getSerialRetries times. A framing or LRC error sends NACK
            ' and tries again, and if every try fails the receive-error TEFException is thrown. A
            ' retry count of zero throws without reading.
            Dim outDataRecv As Boolean = False
            Dim serialRetrayMessageIndex As Integer = 0
            Dim serialRetrayMessageTime As Integer = resource.TEFSerialParameters.getInstance.getSerialRetries()
            While Not outDataRecv And serialRetrayMessageIndex < serialRetrayMessageTime
                '*************************************************************************************
                '* By each interval try to read
                '*************************************************************************************
                Try
                    outData = receiveArray()
                    outDataRecv = True

                Catch outExc As System.Exception
                    ' A timeout is rethrown at once instead of being retried, so callers see
                    ' TimeoutException directly.
                    If TypeOf outExc Is System.TimeoutException Then
                        ' time out is an accetable reply, the TEF b1 does not reply if there is not
                        ' other message to send
                        Throw outExc
                    Else
                        serialRetrayMessageIndex += 1
                        writeSerial(ARRAY_NACK, 0, 1)
                    End If
                End Try
            End While

            '*****************************************************************************
            '* Lastly, if there were a error, throw an exception
            '*****************************************************************************
            If outDataRecv Then
                Return outData
            Else
                Throw New exception.TEFException(constants.IConstants.ERRORCODE_RECEIVE_ERROR)
            End If

        End Function

        ''' <summary>
        ''' Reads one frame and returns only its payload. It throws the invalid-format TEFException
        ''' when the ETX is missing or the LRC does not match.
        ''' </summary>
        Private Function receiveArray() As Byte()
            Dim outData As Byte()
            Dim nextByte As Byte = 0
            '******************************************************
            '* it needs to read until STX byte to assure the start of the message
            '******************************************************
            While Not nextByte = BYTE_STX
                ' Bytes before STX are discarded. Each ReadByte can raise TimeoutException under
                ' the current ReadTimeout.
                nextByte = CByte(serialPort.ReadByte())
            End While
            '******************************************************
            '* Read the Len of the message (2 bytes)
            '******************************************************
            Dim pkgHigh As Byte = CByte(serialPort.ReadByte())
            Dim pkgLow As Byte = CByte(serialPort.ReadByte())
            Dim pkgCalculated As Byte
            Dim pkgLenHighStr As String = Right("00" & Hex(pkgHigh), 2)
            Dim pkgLenLowStr As String = Right("00" & Hex(pkgLow), 2)
            ' The length bytes are decimal digits in hex form: bytes 0x01 and 0x05 become "01" and
            ' "05", then "0105", which Val reads as 105.
            Dim pkgLen As Integer = CInt(Val(pkgLenHighStr & pkgLenLowStr))
            outData = New Byte(pkgLen - 1) {}
            ' STX is left out of the LRC. The XOR starts from the two length bytes.
            pkgCalculated = pkgHigh Xor pkgLow
            '******************************************************
            '* Next receive the Content Bytes
            '******************************************************
            For index As Integer = 0 To pkgLen - 1
                outData(index) = CType(serialPort.ReadByte(), Byte)
                pkgCalculated = pkgCalculated Xor outData(index)
            Next
            traceMessage(outData, 0, outData.Length, "RECV")
            '******************************************************
            '* Next receive the END Byte
            '******************************************************
            nextByte = CByte(serialPort.ReadByte())
            ' ETX is checked before it is folded into the LRC, matching the order in buildMessage.
            If Not nextByte = BYTE_ETX Then
                Throw New exception.TEFException(constants.IConstants.ERRORCODE_FORMATO_MENSAJE_NO_VALIDO)
            End If
            pkgCalculated = pkgCalculated Xor nextByte
            '******************************************************
            '* Next receive and check the LRC
            '******************************************************
            nextByte = CByte(serialPort.ReadByte())
            If Not nextByte = pkgCalculated Then
                Throw New exception.TEFException(constants.IConstants.ERRORCODE_FORMATO_MENSAJE_NO_VALIDO)
            End If

            Return outData
        End Function


        '*****************************************************************************************
        '* Send a request to the media
        '*****************************************************************************************
        Public Function sendMessage(ByRef pMessage() As Byte) As Byte() Implements trx.ITEFTrxDevice.sendMessage
            '*******************************************************
            '* First build the message
            '*******************************************************
            Dim serialMessage As Byte() = buildMessage(pMessage)
            Dim outData() As Byte = Nothing
            Dim serialTimeout As Integer
            Dim serialActivityTimeout As Integer

            ' Each retry resends the whole frame. A reply other than ACK, or any exception other
            ' than a timeout, uses up one retry, and running out throws the send-error
            ' TEFException.
            Dim outDataSent As Boolean = False
            Dim serialRetrayMessageIndex As Integer = 0
            Dim serialRetrayMessageTime As Integer = resource.TEFSerialParameters.getInstance.getSerialRetries()
            serialTimeout = resource.TEFSerialParameters.getInstance.getSerialShortTimeout()
            serialActivityTimeout = resource.TEFSerialParameters.getInstance.getSerialLongTimeout()

            '*******************************************************
            '* Only read a limit of times
            '*******************************************************
            While Not outDataSent And serialRetrayMessageIndex < serialRetrayMessageTime
                '*****************************************************
                '* By each interval try to read
                '*****************************************************
                Try
                    Dim auxByte As Byte

                    '**************************************
                    '* First send the message
                    '**************************************
                    serialPort.ReadTimeout = serialTimeout
                    ' The short timeout covers only the wait for the ACK byte.
                    writeSerial(serialMessage, 0, serialMessage.Length)
                    '**************************************
                    '* After receive a ACK, read for
                    '**************************************
                    auxByte = CType(serialPort.ReadByte(), Byte)
                    traceMessage(New Byte() {auxByte}, 0, 1, "RECV")

                    ' Only ACK moves on to reading the reply. Any other byte, such as NACK, leads
                    ' to a resend.
                    If auxByte = BYTE_ACK Then
                        '**************************************
                        '* Assign the timeout to the message
                        '**************************************
                        serialPort.ReadTimeout = serialActivityTimeout
                        ' The long timeout stays in effect after this call returns, until the next
                        ' sendMessage or open resets it.
                        outData = receiveRequest()
                        outDataSent = True
                    Else
                        serialRetrayMessageIndex += 1
                    End If
                Catch outExc As System.Exception
                    If TypeOf outExc Is System.TimeoutException Then
                        ' time out is an accetable reply, the TEF b1 does not reply if there is not
                        ' other message to send
                        Throw outExc
                    Else
                        serialRetrayMessageIndex += 1
                    End If

                End Try
            End While
            If outDataSent Then
                Return outData
            Else
                Throw New exception.TEFException(constants.IConstants.ERRORCODE_SEND_ERROR)
            End If
        End Function

        ''' <summary>
        ''' Frame layout for an n-byte payload: STX at 0, length at 1 and 2, payload at 3 to n+2,
        ''' ETX at n+3, and LRC at n+4, so the array holds n+5 bytes.
        ''' </summary>
        Private Function buildMessage(ByRef pData() As Byte) As Byte()
            Dim outData() As Byte
            Dim intData As Integer
            '**************************************
            '* Create the output array
            '**************************************
            ReDim outData(pData.Length + 4)
            '**************************************
            '* First add the STX
            '**************************************
            outData(0) = BYTE_STX
            '**************************************
            '* Secondly add the length of the message
            '**************************************
            intData = Integer.Parse(Str(pData.Length()).Trim(), Globalization.NumberStyles.AllowHexSpecifier)
            ' The decimal digits of the length are parsed as hex so that each byte holds two
            ' digits. For n = 105, "105" parsed as hex is 261, giving bytes 1 and 5. Lengths up to
            ' 9999 fit in two bytes.
            outData(1) = CType(intData \ 256, Byte)
            outData(2) = CType(intData Mod 256, Byte)
            '**************************************
            '* Next interate over the message getting the data
            '**************************************
            Dim lrc As Byte = outData(1) Xor outData(2)
            ' The LRC accumulates the length bytes and every payload byte, the same order that
            ' receiveArray checks.
            For index As Integer = 0 To pData.Length() - 1
                outData(index + 3) = pData(index)
                lrc = lrc Xor pData(index)
            Next
            '**************************************
            '* The message body must end with the ETX
            '**************************************
            outData(outData.Length - 2) = BYTE_ETX
            ' ETX is included in the LRC, and the result becomes the last byte.
            lrc = lrc Xor BYTE_ETX
            '**************************************
            '* Lastly write the LRC
            '**************************************
            outData(outData.Length - 1) = lrc
            Return outData
        End Function

    End Class
End Namespace
