' Simulates a transaction device with no real port: writes are only copied into memory, and reads
' replay four stored replies in a fixed order. sendMessage frames the payload with buildMessage,
' records the frame through writeSerial, takes the device's answer to be an immediate ACK, and
' then pulls the next stored reply through receiveRequest and receiveArray. msgIndex is the only
' state that moves between calls: open rewinds it to zero and each successful receive advances it
' by one. Retry counts and trace output come from the shared TEFSerialParameters instance.
Imports TEFII_NET.constants
Imports TEFII_NET.exception
Imports TEFII_NET.resource
Imports TEFII_NET.trx
Imports System.IO.Ports
Imports System.Threading

Namespace device

Public Class DummyCierreDevice
    Implements ITEFTrxDevice

#Region "CONSTANT AND VARIABLE DEFINITION"

    ''' <summary>
    ''' First reply in the replay sequence; receiveArray returns these bytes unchanged.
    ''' </summary>
    Private Shared MSG01 As Byte() = _
        {54, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 50, 48, 48, 48, 48, 48, 28, _
         48, 49, 0, 6, 52, 53, 51, 51, 54, 54, 28, _
         52, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 48, 28, _
         52, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 28, _
         56, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 28, _
         52, 50, 0, 10, 48, 48, 49, 32, 32, 32, 32, 32, 32, 32, 28, _
         52, 51, 0, 6, 48, 48, 48, 50, 52, 52, 28, _
         52, 52, 0, 6, 48, 48, 48, 51, 56, 50, 28, _
         52, 53, 0, 8, 48, 48, 48, 48, 56, 51, 55, 54, 28, _
         52, 54, 0, 6, 49, 53, 48, 53, 48, 54, 28, _
         52, 55, 0, 4, 49, 48, 51, 53, 28, _
         52, 56, 0, 2, 48, 48, 28, _
         52, 57, 0, 10, 86, 73, 83, 65, 32, 67, 82, 32, 66, 32, 28, _
         53, 48, 0, 2, 67, 82, 28, _
         53, 49, 0, 2, 48, 49, 28, _
         53, 52, 0, 4, 52, 54, 50, 55, 28, _
         55, 53, 0, 6, 52, 48, 48, 53, 53, 56, 28, _
         55, 54, 0, 4, 49, 50, 49, 53, 28, _
         55, 55, 0, 23, 48, 49, 48, 51, 55, 51, 52, 52, 55, _
         32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 28, _
         55, 56, 0, 23, 67, 65, 76, 76, 69, 32, 50, 50, 32, 78, 111, 46, 32, 50, 49, 45, 50, 50, _
         32, 32, 32, 32, 32, 28, _
         55, 57, 0, 2, 48, 48, 28, _
         57, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49}

    Private Shared MSG02 As Byte() = _
        {54, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 50, 48, 48, 48, 48, 48, 28, _
         48, 49, 0, 6, 54, 56, 50, 56, 49, 54, 28, _
         52, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 48, 28, _
         52, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 28, _
         56, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 28, _
         52, 50, 0, 10, 48, 48, 49, 32, 32, 32, 32, 32, 32, 32, 28, _
         52, 51, 0, 6, 48, 48, 48, 50, 52, 54, 28, _
         52, 52, 0, 6, 48, 48, 48, 51, 56, 52, 28, _
         52, 53, 0, 8, 48, 48, 48, 48, 56, 51, 55, 54, 28, _
         52, 54, 0, 6, 49, 53, 48, 53, 48, 54, 28, _
         52, 55, 0, 4, 49, 48, 51, 54, 28, _
         52, 56, 0, 2, 48, 48, 28, _
         52, 57, 0, 10, 86, 73, 83, 65, 32, 67, 82, 32, 66, 32, 28, _
         53, 48, 0, 2, 67, 82, 28, _
         53, 49, 0, 2, 48, 49, 28, _
         53, 52, 0, 4, 52, 54, 50, 55, 28, _
         55, 53, 0, 6, 52, 48, 48, 53, 53, 56, 28, _
         55, 54, 0, 4, 49, 50, 49, 53, 28, _
         55, 55, 0, 23, 48, 49, 48, 51, 55, 51, 52, 52, 55, _
         32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 28, _
         55, 56, 0, 23, 67, 65, 76, 76, 69, 32, 50, 50, 32, 78, 111, 46, 32, 50, 49, 45, 50, 50, _
         32, 32, 32, 32, 32, 28, _
         55, 57, 0, 2, 48, 48, 28, _
         57, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49}

    Private Shared MSG03 As Byte() = _
        {54, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 50, 48, 48, 48, 48, 48, 28, _
         48, 49, 0, 6, 52, 55, 50, 53, 53, 50, 28, _
         52, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 49, 49, 48, 48, 48, 28, _
         52, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 49, 51, 55, 57, 28, _
         56, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 56, 54, 50, 49, 28, _
         52, 50, 0, 10, 48, 48, 49, 32, 32, 32, 32, 32, 32, 32, 28, _
         52, 51, 0, 6, 48, 48, 48, 50, 52, 56, 28, _
         52, 52, 0, 6, 48, 48, 48, 51, 56, 54, 28, _
         52, 53, 0, 8, 48, 48, 48, 48, 56, 51, 55, 54, 28, _
         52, 54, 0, 6, 49, 53, 48, 53, 48, 54, 28, _
         52, 55, 0, 4, 49, 48, 53, 56, 28, _
         52, 56, 0, 2, 48, 48, 28, _
         52, 57, 0, 10, 80, 97, 103, 111, 32, 77, 111, 118, 105, 108, 28, _
         53, 48, 0, 2, 32, 32, 28, _
         53, 49, 0, 2, 48, 48, 28, _
         53, 52, 0, 4, 52, 49, 50, 49, 28, _
         55, 53, 0, 6, 52, 57, 56, 53, 51, 51, 28, _
         55, 54, 0, 4, 48, 48, 48, 48, 28, _
         55, 55, 0, 23, 48, 49, 48, 51, 55, 51, 52, 52, 55, _
         32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 28, _
         55, 56, 0, 23, 67, 65, 76, 76, 69, 32, 50, 50, 32, 78, 111, 46, 32, 50, 49, 45, 50, 50, _
         32, 32, 32, 32, 32, 28, _
         55, 57, 0, 2, 48, 48, 28, _
         57, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49}

    Private Shared MSG04 As Byte() = _
        {54, 48, 48, 48, 48, 48, 48, 48, 48, 48, 49, 50, 48, 48, 48, 48, 48, 28, _
         48, 49, 0, 6, 50, 52, 50, 54, 56, 51, 28, _
         52, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 49, 48, 48, 48, 48, 28, _
         52, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 49, 51, 55, 57, 28, _
         56, 48, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 56, 54, 50, 49, 28, _
         52, 50, 0, 10, 48, 48, 49, 32, 32, 32, 32, 32, 32, 32, 28, _
         52, 51, 0, 6, 48, 48, 48, 50, 52, 57, 28, _
         52, 52, 0, 6, 48, 48, 48, 51, 56, 55, 28, _
         52, 53, 0, 8, 48, 48, 48, 48, 56, 51, 55, 54, 28, _
         52, 54, 0, 6, 49, 53, 48, 53, 48, 54, 28, _
         52, 55, 0, 4, 49, 48, 53, 57, 28, _
         52, 56, 0, 2, 48, 48, 28, _
         52, 57, 0, 10, 86, 73, 83, 65, 32, 67, 82, 32, 66, 32, 28, _
         53, 48, 0, 2, 67, 82, 28, _
         53, 49, 0, 2, 48, 49, 28, _
         53, 52, 0, 4, 52, 54, 50, 55, 28, _
         55, 53, 0, 6, 52, 48, 48, 53, 53, 56, 28, _
         55, 54, 0, 4, 49, 50, 49, 53, 28, _
         55, 55, 0, 23, 48, 49, 48, 51, 55, 51, 52, 52, 55, _
         32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 32, 28, _
         55, 56, 0, 23, 67, 65, 76, 76, 69, 32, 50, 50, 32, 78, 111, 46, 32, 50, 49, 45, 50, 50, _
         32, 32, 32, 32, 32, 28, _
         55, 57, 0, 2, 48, 48, 28, _
         57, 49, 0, 12, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48, 48}

    ''' <summary>
    ''' The order of this table is the order in which receiveArray hands out replies, and it is
    ''' shared by every instance of the class.
    ''' </summary>
    Private Shared MSGFULL As Byte()() = {MSG01, MSG02, MSG03, MSG04}

    ''' <summary>
    ''' Framing bytes used by buildMessage and by the single-byte acknowledgement writes.
    ''' </summary>
    Private Const BYTE_STX As Byte = &H2
    Private Const BYTE_ETX As Byte = &H3
    Private Const BYTE_ACK As Byte = &H6
    Private Const BYTE_NACK As Byte = &H15
    ''' <summary>
    ''' Single-byte buffers, so that ACK and NACK can go through writeSerial like any other frame.
    ''' </summary>
    Private Shared ARRAY_ACK As Byte() = {BYTE_ACK}
    Private Shared ARRAY_NACK As Byte() = {BYTE_NACK}

    ''' <summary>
    ''' Copy of the most recent write; each writeSerial call replaces it, so only the last frame or
    ''' control byte is kept.
    ''' </summary>
    Private lastOutputMessage As Byte()

    Private lastInputMessage As Byte()

    ''' <summary>
    ''' Index in MSGFULL of the next reply to return; an Int32 field starts at zero even if open is
    ''' never called.
    ''' </summary>
    Private msgIndex As Int32

#End Region

#Region "METHODS AND FUNCTIONS"

    ''' <summary>
    ''' No resources are held, so closing leaves msgIndex and the last captured write unchanged.
    ''' </summary>
    Public Sub close() Implements ITEFTrxDevice.close
    End Sub
    ''' <summary>
    ''' Rewinds the replay so the next receive returns MSG01 again.
    ''' </summary>
    Public Sub open() Implements ITEFTrxDevice.open
        msgIndex = 0
    End Sub

    ''' <summary>
    ''' Builds a trace string of space-separated hex values for pLen bytes starting at pOffset.
    ''' </summary>
    Public Function ByteArrayToHexa(ByRef pArray As Byte(), ByVal pOffset As Int32, ByVal pLen As Int32) As String
        Dim lI As Int32
        Dim lMsg As String = ""
        ' The end is clamped to the last element, so an oversized pLen stops at the array end, and
        ' an offset past the end gives an empty string.
        For lI = pOffset To Math.Min(pOffset + pLen - 1, pArray.Length - 1)
            ' Hex does not pad, so the bytes &H2 and &HAB give "2 AB ".
            lMsg = lMsg & Hex(pArray(lI)) & " "
        Next
        Return lMsg
    End Function

    Public Sub traceMessage(ByVal pMessage As Byte(), ByVal pOffset As Int32, ByVal pLen As Int32, ByVal pType As String)
        ' Nothing is formatted unless tracing is switched on in the shared parameters.
        If TEFSerialParameters.getInstance().isTraceActive() Then Console.WriteLine(pType + ":" + ByteArrayToHexa(pMessage, pOffset, pLen))
    End Sub

    ''' <summary>
    ''' Stands in for a port write: pLen bytes from pOffset are traced and copied into
    ''' lastOutputMessage, and nothing else is sent.
    ''' </summary>
    Public Sub writeSerial(ByRef pMessage As Byte(), ByVal pOffset As Int32, ByVal pLen As Int32)

        traceMessage(pMessage, pOffset, pLen, "SEND")
        Dim lI As Int32
        ' An upper bound of pLen - 1 gives exactly pLen elements; a pLen of 0 gives an empty
        ' array, and the loop does not run.
        lastOutputMessage = New Byte(pLen - 1) {}
        For lI = 1 To pLen
            lastOutputMessage(lI - 1) = pMessage(pOffset + lI - 1)
        Next
    End Sub

    Public Sub acceptsMessage() Implements ITEFTrxDevice.acceptsMessage
        ' STEP 4.
        ' ACK byte is sent to the device, sending that the Tef received the message on time
        writeSerial(ARRAY_ACK, 0, 1)
    End Sub

    Public Sub refusesMessage() Implements ITEFTrxDevice.refusesMessage
        ' STEP 4.
        ' NACK byte is sent to the device
        Dim lI As Int32
        ' The NACK is repeated once per configured retry, 200 ms apart, so 3 retries take about
        ' 600 ms; a count of zero or less writes nothing.
        For lI = 1 To TEFSerialParameters.getInstance().getSerialRetries()
            writeSerial(ARRAY_NACK, 0, 1)
            System.Threading.Thread.Sleep(200)
        Next
    End Sub

    ''' <summary>
    ''' method that sends the abort command to the device can only, be called after an acceptMessage
    ''' statement is executed.</summary>
    Public Sub abortOperation() Implements ITEFTrxDevice.abortOperation
        Dim lAbortByte As Byte = TEFSerialParameters.getInstance().getAbortCommandByte()
        ' Byte is unsigned, so this test means "non-zero"; a zero abort byte falls back to the
        ' NACK sequence of refusesMessage.
        If lAbortByte > 0 Then
            writeSerial(New Byte(0) {lAbortByte}, 0, 1)
        Else
            refusesMessage()
        End If
    End Sub

    ''' <summary>
    ''' Main method for receiving messages from the simulated device.
    ''' 
    ''' Each call returns the next recorded message. If reading fails, a NACK byte is sent
    ''' and the read is retried up to the number of configured retries.
    ''' A TimeoutException is passed on to the caller.</summary>
    Public Function receiveRequest() As Byte() Implements ITEFTrxDevice.receiveRequest

        Dim lSuccess As Boolean = False
        Dim lIRetries As Int32 = 0
        Dim lResult As Byte() = Nothing
        ' With zero or fewer retries the loop never runs and the method throws the receive error
        ' at once.
        Dim lIMaxRetries As Int32 = TEFSerialParameters.getInstance.getSerialRetries()

        Do While Not lSuccess And lIRetries < lIMaxRetries
            Try
                lResult = receiveArray()
                lSuccess = True
            Catch lEx As System.Exception
                If TypeOf lEx Is TimeoutException Then
                    'there is no other way that continue waiting for a message
                    Throw lEx
                Else
                    ' A failed read uses one attempt and records a NACK. Because receiveArray
                    ' fails before advancing msgIndex, each retry reads the same slot again.
                    lIRetries = lIRetries + 1
                    ' STEP 6.
                    ' NACK byte is sent to the device, error in checksum has been detected
                    writeSerial(ARRAY_NACK, 0, 1)
                End If
            End Try
        Loop
        If lSuccess Then
            Return lResult
        Else
            Throw New TEFException(IConstants.ERRORCODE_RECEIVE_ERROR)
        End If
    End Function

    Private Function receiveArray() As Byte()
        ' Returns the stored array itself rather than a copy. Once all four replies are used, the
        ' index is 4, the lookup raises IndexOutOfRangeException before the increment, and every
        ' later read fails the same way until open is called.
        receiveArray = MSGFULL(msgIndex)
        msgIndex = msgIndex + 1
        traceMessage(receiveArray, 0, receiveArray.Length, "RECV")
    End Function

    ''' <summary>
    ''' This method performs the main write/read activity on the simulated device.
    ''' The method writes one message to the device and takes an ACK as the answer,
    ''' then reads the response with receiveRequest.
    ''' The msg is sent again until a ACK is read or the number of configured retries is reached
    ''' </summary>
    Public Function sendMessage(ByRef pMessage As Byte()) As Byte() Implements ITEFTrxDevice.sendMessage

        ' The frame is built once and the same buffer is written again on every attempt.
        Dim lOutputBuffer As Byte() = buildMessage(pMessage)
        Dim lResult As Byte() = Nothing
        Dim lSuccess As Boolean = False
        Dim lIRetries As Int32 = 0
        ' Each failed attempt, whether from a thrown exception or a non-ACK answer, uses one of
        ' these retries; with zero or fewer the send error is raised without writing anything.
        Dim lIMaxRetries As Int32 = TEFSerialParameters.getInstance().getSerialRetries()
        Dim lIShortTimeout As Int32 = TEFSerialParameters.getInstance().getSerialShortTimeout()
        Dim lILongTimeout As Int32 = TEFSerialParameters.getInstance().getSerialLongTimeout()
        Do While Not lSuccess And lIRetries < lIMaxRetries
            Try
                ' STEP 1.
                ' send the array to the device
                writeSerial(lOutputBuffer, 0, lOutputBuffer.Length())
                ' STEP 2.
                ' the first byte answered by the device is taken as an ACK 0x06
                Dim lAByte As Byte = BYTE_ACK
                ' The ACK is traced as received even though nothing was read, so trace output
                ' looks like that of a real exchange.
                traceMessage(New Byte(0) {lAByte}, 0, 1, "RECV")
                If lAByte = BYTE_ACK Then
                    ' A receive error or a TimeoutException from receiveRequest leaves lSuccess
                    ' False and goes to the catch block below.
                    lResult = receiveRequest()
                    lSuccess = True
                Else
                    lIRetries = lIRetries + 1
                End If
            Catch lEx As System.Exception
                If TypeOf lEx Is TimeoutException Then
                    'there is no other way that continue waiting for a message
                    Throw lEx
                Else
                    ' Any exception other than TimeoutException uses one attempt, and the next
                    ' pass writes the whole frame again before reading.
                    lIRetries = lIRetries + 1
                End If
            End Try
        Loop
        ' after trying for the number of retries, if it has not be successfull, throw an exception
        If lSuccess Then
            Return lResult
        Else
            ' The caller sees the send error code even when the failure came from receiveRequest.
            Throw New TEFException(IConstants.ERRORCODE_SEND_ERROR)
        End If
    End Function

    ''' <summary>
    ''' method which converts the array sent to the array in the wire
    ''' </summary>
    Private Function buildMessage(ByRef pData As Byte()) As Byte()
        ' Wire layout: STX, two length bytes, the data, ETX, then an XOR check byte.
        Dim lBuffer As Byte()
        ' ReDim takes the upper bound, so the buffer holds pData.Length + 5 bytes; empty data
        ' gives a 5-byte frame.
        ReDim lBuffer(pData.Length + 4)
        lBuffer(0) = BYTE_STX
        ' Str adds a leading space for the sign, which Trim removes, and the decimal digits are
        ' then parsed as hex. A length of 12 becomes &H12 (18) and 300 becomes &H300 (768), so
        ' each decimal digit takes one nibble.
        Dim lILongitud As Int32 = Int32.Parse(Str(pData.Length).Trim(), System.Globalization.NumberStyles.AllowHexSpecifier)
        ' High and low bytes of that value: 768 gives 3 and 0, and 18 gives 0 and &H12. The high
        ' byte stays within 255 only for lengths up to 9999.
        lBuffer(1) = lILongitud \ 256
        lBuffer(2) = lILongitud Mod 256

        ' The check byte covers the length bytes, the data and ETX, but not STX.
        Dim lILrc As Byte = lBuffer(1) Xor lBuffer(2)
        Dim lII As Int32
        For lII = 0 To pData.Length - 1
            lBuffer(lII + 3) = pData(lII)
            lILrc = lILrc Xor pData(lII)
        Next
        lBuffer(lBuffer.Length() - 2) = BYTE_ETX
        ' Example: data {&H41} gives length bytes 0 and 1, so the check runs 0 Xor 1 = 1, Xor &H41
        ' = &H40, Xor &H3 = &H43, and the frame is 02 00 01 41 03 43.
        lILrc = lILrc Xor BYTE_ETX

        lBuffer(lBuffer.Length() - 1) = lILrc
        Return lBuffer

    End Function

#End Region

End Class

End Namespace
