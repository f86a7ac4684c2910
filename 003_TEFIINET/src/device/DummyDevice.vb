' Stands in for the terminal device without touching a serial port: each write is traced and kept
' as lastOutputMessage, and each read returns one of two fixed replies chosen by the length of the
' last write. sendMessage frames the payload with buildMessage, writes it, treats the answer as an
' ACK and goes on to receiveRequest, which reads through receiveArray and NACKs failed reads.
' Retry counts, the trace switch and the abort byte come from the TEFSerialParameters singleton. A
' read needs an earlier write, because receiveArray looks at lastOutputMessage.
Namespace device
Public Class DummyDevice
    Implements trx.ITEFTrxDevice

    ''' <summary>
    ''' These are canned replies. receiveArray returns these shared arrays themselves, so a caller
    ''' that changes a returned reply changes every later one.
    ''' </summary>
    Private Shared MSG01 As Byte() = New Byte(64) {54, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 48, 48, 48, 32, 32, 48,
        28, 57, 53, 0, 19,
        52, 48, 48, 53, 53, 56, 48, 48, 48, 48, 48, 51, 52, 54, 50, 55, 32, 32, 32,
        28, 57, 54, 0, 19,
        48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48}
    Private Shared MSG02 As Byte() = New Byte(295) {54, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 50, 48, 48, 48, 48, 48,
        28, 48, 49, 0, 6, 57, 48, 52, 56, 55, 57,
        28, 52, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 49, 48, 48, 48, 48,
        28, 52, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 49, 51, 55, 57,
        28, 56, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 56, 54, 50, 49,
        28, 52, 51, 0, 6, 48, 48, 48, 48, 48, 55,
        28, 52, 52, 0, 6, 48, 48, 48, 48, 54, 51,
        28, 52, 53, 0, 8, 48, 48, 48, 66, 48, 56, 49, 50,
        28, 52, 54, 0, 6, 49, 51, 48, 51, 50, 55,
        28, 52, 55, 0, 4, 49, 50, 49, 48,
        28, 52, 56, 0, 2, 48, 48,
        28, 52, 57, 0, 10, 86, 73, 83, 65, 32, 32, 32, 32, 32, 32,
        28, 53, 48, 0, 2, 69, 76,
        28, 53, 49, 0, 2, 48, 48,
        28, 53, 52, 0, 4, 51, 57, 55, 51,
        28, 55, 53, 0, 6, 52, 48, 48, 53, 53, 56,
        28, 55, 54, 0, 4, 49, 53, 49, 50,
        28, 55, 55, 0, 23, 48, 49, 50, 50, 54, 54, 52, 53, 56, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32,
        28, 55, 56, 0, 23, 65, 86, 69, 32, 65, 77, 69, 82, 73, 67, 65, 83, 32, 51, 54, 45, 51, 55, 32, 32, 32, 32, 32,
        28, 55, 57, 0, 2, 48, 48,
        28, 56, 53, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48,
        28, 56, 54, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48}


    Private Const BYTE_STX As Byte = &H2
    Private Const BYTE_ETX As Byte = &H3
    Private Const BYTE_ACK As Byte = &H6
    Private Const BYTE_NACK As Byte = &H15
    Private Shared ARRAY_ACK As Byte() = New Byte() {BYTE_ACK}
    Private Shared ARRAY_NACK As Byte() = New Byte() {BYTE_NACK}

    Private lastOutputMessage As Byte()
    Private lastInputMessage As Byte()

    Public Sub close() Implements trx.ITEFTrxDevice.close

    End Sub

    Public Sub open() Implements trx.ITEFTrxDevice.open

    End Sub

    ''' <summary>
    ''' Hex adds no padding, so 2 prints as "2" and 28 as "1C", each followed by a space. The end
    ''' index is clamped to the array, and pLen 0 gives an empty string.
    ''' </summary>
    Function ByteArrayToHexa(ByRef pArray As Byte(), ByVal pOffset As Integer, ByVal pLen As Integer) As String
        Dim s = ""
        For cont = pOffset To Math.Min(pOffset + pLen - 1, pArray.Length - 1)
            s = s & Hex(pArray(cont)) & " "
        Next
        Return s
    End Function

    Sub traceMessage(ByVal pMessage As Byte(), ByVal pOffset As Integer, ByVal pLen As Integer, ByVal pType As String)
        If resource.TEFSerialParameters.getInstance.isTraceActive Then
            Console.WriteLine(pType & ":" & ByteArrayToHexa(pMessage, pOffset, pLen))
        End If
    End Sub

    Sub writeSerial(ByRef pMessage As Byte(), ByVal pOffset As Integer, ByVal pLen As Integer)
        traceMessage(pMessage, pOffset, pLen, "SEND")
        ' Each write replaces the previous copy. pLen 0 makes an empty array, and a range reaching
        ' past pMessage throws IndexOutOfRangeException.
        lastOutputMessage = New Byte(pLen - 1) {}
        For f = 1 To pLen
            lastOutputMessage(f - 1) = pMessage(pOffset + f - 1)
        Next
    End Sub


    Public Sub acceptsMessage() Implements trx.ITEFTrxDevice.acceptsMessage
        writeSerial(ARRAY_ACK, 0, 1)
    End Sub

    Public Sub refusesMessage() Implements trx.ITEFTrxDevice.refusesMessage
        ' Sends one NACK per configured retry, 200 ms apart, and with zero retries nothing is
        ' sent. Only the last NACK is left in lastOutputMessage.
        For cont = 1 To resource.TEFSerialParameters.getInstance.getSerialRetries
            writeSerial(ARRAY_NACK, 0, 1)
            Threading.Thread.Sleep(200)
        Next
    End Sub

    Public Sub abortOperation() Implements trx.ITEFTrxDevice.abortOperation
        Dim cancelByte = resource.TEFSerialParameters.getInstance.getAbortCommandByte
        ' When the abort byte is not positive, the device is refused with the NACK burst instead.
        If cancelByte <= 0 Then
            refusesMessage()
        Else
            writeSerial(New Byte() {cancelByte}, 0, 1)
        End If

    End Sub

    Public Function receiveRequest() As Byte() Implements trx.ITEFTrxDevice.receiveRequest
        Dim r As Byte() = Nothing
        Dim recvCampo As Boolean = False
        Dim contCampo = 0
        Dim serialRetries = resource.TEFSerialParameters.getInstance.getSerialRetries

        ' If nothing was written yet, receiveArray throws on the Nothing lastOutputMessage, and
        ' the NACK written here leaves a 1-byte output, so the next pass returns MSG02. With zero
        ' retries the loop never runs and RECEIVE_ERROR is raised.
        While (Not recvCampo And contCampo < serialRetries)
            Try
                r = receiveArray()
                recvCampo = True
            Catch te As TimeoutException
                ' A timeout is passed straight up instead of using up a retry.
                Throw te
            Catch ex As System.Exception
                contCampo += 1
                writeSerial(ARRAY_NACK, 0, 1)
            End Try

        End While

        If recvCampo Then
            Return r
        Else
            Throw New exception.TEFException(constants.IConstants.ERRORCODE_RECEIVE_ERROR)
        End If

    End Function

    Private Function receiveArray() As Byte()
        Dim ret As Byte()
        ' buildMessage adds 5 bytes, so only a 17-byte payload gives a 22-byte frame and MSG01.
        ' Any other frame length, including the single ACK or NACK byte, gives MSG02.
        If lastOutputMessage.Length = 22 Then
            ret = MSG01
        Else
            ret = MSG02
        End If

        traceMessage(ret, 0, ret.Length, "RECV")

        Return ret
    End Function

    Public Function sendMessage(ByRef pMessage As Byte()) As Byte() Implements trx.ITEFTrxDevice.sendMessage
        Dim arrayMsg = buildMessage(pMessage)
        Dim r As Byte() = Nothing
        Dim recv As Boolean = False
        Dim cont = 0

        Dim timeoutShort As Integer
        Dim timeoutLong As Integer

        Dim serialRetries = resource.TEFSerialParameters.getInstance.getSerialRetries
        timeoutShort = resource.TEFSerialParameters.getInstance.getSerialShortTimeout
        timeoutLong = resource.TEFSerialParameters.getInstance.getSerialLongTimeout
        While (Not recv And cont < serialRetries)
            Try
                writeSerial(arrayMsg, 0, arrayMsg.Length)

                ' The reply byte is fixed to ACK, so each pass goes on to receiveRequest. The loop
                ' repeats only when the write or the read throws something other than
                ' TimeoutException.
                Dim caracter As Byte = BYTE_ACK
                traceMessage(New Byte() {caracter}, 0, 1, "RECV")
                If caracter = BYTE_ACK Then
                    r = receiveRequest()
                    recv = True
                Else
                    cont = cont + 1
                End If
            Catch te As TimeoutException
                Throw te
            Catch ex As System.Exception
                cont += 1
            End Try
        End While

        If recv Then
            Return r
        Else
            Throw New exception.TEFException(constants.IConstants.ERRORCODE_SEND_ERROR)
        End If

    End Function

    Private Function buildMessage(ByRef pData As Byte()) As Byte()
        Dim arrayMsg() As Byte = New Byte(pData.Length + 4) {}
        arrayMsg(0) = BYTE_STX
        ' Str gives the decimal length with a leading space, and after Trim its digits are read as
        ' hexadecimal. A 17-byte payload gives &H17 = 23, sent as bytes 0 and 23, and 300 gives
        ' &H300, sent as 3 and 0. At 10000 bytes or more, len \ 256 goes above 255 and CByte
        ' throws OverflowException.
        Dim len As Integer = Int32.Parse(Str(pData.Length).Trim, Globalization.NumberStyles.AllowHexSpecifier)
        arrayMsg(1) = CByte(len \ 256)
        arrayMsg(2) = CByte(len Mod 256)
        ' The LRC is the XOR of both length bytes, the payload and ETX, but not STX. For payload
        ' {&H41} it is 0 Xor 1 Xor &H41 Xor 3 = &H43.
        Dim lrc = arrayMsg(1) Xor arrayMsg(2)

        For i As Integer = 0 To pData.Length - 1
            arrayMsg(i + 3) = pData(i)
            lrc = lrc Xor pData(i)
        Next

        arrayMsg(arrayMsg.Length - 2) = BYTE_ETX
        lrc = lrc Xor BYTE_ETX
        arrayMsg(arrayMsg.Length - 1) = lrc

        Return arrayMsg
    End Function

End Class
End Namespace
