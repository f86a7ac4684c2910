Imports TEFII_NET.constants

Namespace trx
''' <summary>
''' Esta clase es el punto de entrada principal del TEF_II, y es la que realiza las acciones de mayor
''' alto nivel que se pueden realizar. Las funcionalidades que ofrece esta clase son ejecutar una transacción,
''' obtener el PAN de una tarjeta, continuar una transacción y abortar una transacción. Los DEVICEs y los Providers
''' son instanciados por la clase TEFDrivers del paquete TEFII_NET.resource. Dependiendo del comportamiento
''' necesitado por el llamador esta clase ejecutará las acciones necesarias para realizar la funcionalidad.
''' </summary>
<System.Runtime.InteropServices.Guid("386DAEA8-5061-4b2d-8F65-86FDD1F9B832")> _
Public Class TEFTransactionManager

    ''' <summary>
    ''' These values double as the codes a client can put in field 91 to switch the action. Only
    ''' values above zero are honoured there, so ACTION_FULL_TRX cannot be selected that way.
    ''' </summary>
    Public Const ACTION_FULL_TRX As Integer = 0
    Public Const ACTION_GET_PAN As Integer = 1
    Public Const ACTION_CONTINUE_TRX As Integer = 2
    Public Const ACTION_ABORT_TRX As Integer = 3

    ''' <summary>
    ''' Este lista se usa para guardar la última petición recibida del cliente, que se
    ''' utiliza en el caso de que se le haga una invocación con ACTION_GETPAN con la
    ''' finalidad de obtener el PAN.
    ''' </summary>
    ''' <remarks>
    ''' Muchos clientes no devuelven todos los campos que el TEF necesita para obtener el PAN.
    ''' </remarks>
    Private lastReceivedRequest As ArrayList


    ''' <summary>
    ''' Obtiene el PAN de la tarjeta insertada en el terminal a través de una transacción de tipo 00 (ACK)
    ''' </summary>
    ''' <param name="pData"><i>object</i> parámetro de entrada con los campos necesarios para la ejecución de 
    ''' la orden TEF solicitada.</param>
    ''' <returns><i>object</i>
    ''' Parámetros de salida de la orden TEF solicitada.
    ''' </returns>
    Public Function getPAN(ByRef pData As Object) As Object
        Return getTEFAuthorization(pData, ACTION_GET_PAN)
    End Function


    ''' <summary>
    ''' Continua la transacción que está suspendida actualmente. La transacción se suspende cada vez
    ''' que el TEF devuelve una respuestas al cliente (excepto el ACK). Cuando el cliente realiza los cambios
    ''' correspondientes, el cliente llamará a la función continueTransaction hasta que la transacción sea 
    ''' completada.
    ''' </summary>
    ''' <param name="pData"><i>object</i>parámetro de entrada con los campos necesarios para la ejecución de 
    ''' la orden TEF solicitada.</param>
    ''' <returns><i>object</i>
    ''' Parámetros de salida de la orden TEF solicitada.
    ''' </returns>
    Public Function continueTransaction(ByRef pData As Object) As Object
        Return getTEFAuthorization(pData, ACTION_CONTINUE_TRX)
    End Function


    ''' <summary>
    ''' Aborta una transacción que se está ejeutando por el TEF
    ''' </summary>
    Public Sub abortTransaction()
        ' The "00" is never parsed, because initialization is skipped for aborts. vFunction
        ' therefore stays empty.
        getTEFAuthorization("00", ACTION_ABORT_TRX)
    End Sub


    ''' <summary>
    ''' Ejecuta una orden TEF.
    ''' </summary>
    ''' <param name="pData"><i>object</i> parámetro de entrada con los campos necesarios para la ejecución de 
    ''' la orden TEF solicitada.</param>
    ''' <returns><i>object</i>
    ''' Parámetros de salida de la orden TEF solicitada.
    ''' </returns>
    Public Function getTEFAuthorization(ByRef pData As Object) As Object
        Return getTEFAuthorization(pData, ACTION_FULL_TRX)
    End Function


    ''' <summary>
    ''' Ejecuta una orden TEF.
    ''' </summary>
    ''' <param name="pData"><i>object</i> parámetro de entrada con los campos necesarios para la ejecución de 
    ''' la orden TEF solicitada.</param>
    ''' <param name="pAction"><i>int</i> Indicador de la acción que se desea realizar.
    '''	ACTION_FULL_TRX 			Indica que se desea ejecutar una transacción completa.
    '''	ACTION_GET_PAN 				Indica que solo se desea obtener el PAN de una tarjeta.
    '''	ACTION_CONTINUE_TRX 	Indica que se desea continuar con la operación que se estaba haciendo.
    ''' </param>
    ''' <returns><i>object</i>
    ''' Parámetros de salida de la orden TEF solicitada.
    ''' </returns>
    Public Function getTEFAuthorization(ByRef pData As Object, ByVal pAction As Integer) As Object
        Console.WriteLine("**********************************************")
        Console.WriteLine("TEF II .NET v. 2.26.1 2018-05-23")
        Console.WriteLine("Request:" & pData)
        Console.WriteLine("Action :" & pAction)

        ' vStep drives the error mapping in the Catch. -1 means the device is not yet open (answer
        ' "99"). 0 means it is open (NACK if needed, then "06" or "05"). 1 means the main message
        ' has been formatted (answer "03"). It is incremented only twice, so it never goes past 1.
        Dim vMsgRcvd As Byte(), vBytesToSend As Byte()
        Dim vIntegrationSchema As Integer
        ' vConfirmation is True while a message from the terminal has been received but not yet
        ' accepted. At step 0 the Catch uses it to decide whether to send a NACK. Every receive or
        ' send sets it, and every acceptsMessage clears it.
        Dim vConfirmation As Boolean = (pAction = ACTION_CONTINUE_TRX)
        Dim vRequestedFields As ArrayList = Nothing
        Dim vDataResponse As Object, vFunction As String = ""
        Dim vProvider As TEFII_NET.data.IDataProvider = Nothing, vDevice As TEFII_NET.trx.ITEFTrxDevice = Nothing
        Dim vPresentationHeader As String, vRcvdPresentationHeader As String = Nothing, vPropColl As PropertyCollection = Nothing
        Dim vStep As Integer = -1, vResponseCode As String = IConstants.ANSWER_TYPE_APPROVED
        Dim vTransportHeader As String = Nothing, vDataRcvd As ArrayList = Nothing
        Dim vNumIteration As Integer = 0

        Console.WriteLine("Executing transaction")
        Try
            Console.WriteLine("Instancing data provider")
            vProvider = resource.TEFDrivers.getInstance.getDataProvider

            Console.WriteLine("Instancing device")
            vDevice = resource.TEFDrivers.getInstance.getDevice

            vProvider.clearData()

            Console.WriteLine("Initializing data...")
            vPresentationHeader = Nothing
            'Si vienen datos del cliente y no es un aborto, se inicializan
            If (pData IsNot Nothing) And (pAction <> ACTION_ABORT_TRX) Then
                vProvider.initializeData(pData, vFunction)
                Console.WriteLine("Function = " & vFunction)
                ' Function "00" is handed over to checkLastTransaction, which opens and closes the
                ' device on its own. None of the code below runs for it.
                If vFunction.Equals(IConstants.CHECK_LAST_TRX_FUNCTION) Then 'Si es un ACK
                    Return checkLastTransaction()
                Else
                    'Comprobamos si el cliente ha cambiado la accion
                    Dim vField As String = vProvider.getField(91)
                    ' Field 91 overrides pAction. It is then blanked so the override is not
                    ' carried into the message sent to the terminal.
                    If vField IsNot Nothing And vField <> "" Then 'guarda la accion en el currentData
                        If Integer.Parse(vField) > 0 Then 'Si es un numero 
                            pAction = Integer.Parse(vField)
                            vConfirmation = (pAction = TEFTransactionManager.ACTION_CONTINUE_TRX)
                            Console.WriteLine("New Action :" & pAction)
                            vProvider.setField("", 91)
                        End If
                    End If

                    ' The printer count is 0 here, for the header that received requests are
                    ' compared against. The header actually sent is rebuilt later with the real
                    ' count.
                    vPresentationHeader = resource.TEFFunctions.getInstance.getPresentationHeader(vFunction, 0)
                    vRequestedFields = resource.TEFFunctionRequestedFields.getInstance.getRequestedFields(vFunction)
                End If

            End If

            vDevice.open()

            'A partir de ahora se empieza el contador de excepciones para el Manager de Errores de Red
            vStep = vStep + 1

            'Comprobamos si es una operación de Aborto
            If pAction = ACTION_ABORT_TRX Then
                Console.WriteLine("Aborting transaction")

                vDevice.abortOperation()
                vDevice.close()

                Console.WriteLine("Response:00")
                Console.WriteLine("**********************************************")
                Return IConstants.ANSWER_TYPE_APPROVED
            Else

                vBytesToSend = Nothing
                vIntegrationSchema = resource.TEFFunctions.getInstance.getIntegrationScheme(vFunction)

                vTransportHeader = resource.TEFFunctions.getInstance.getTransportHeader()

                ' Scheme 2 and continuations do no preliminary exchange. If the function has
                ' configured requested fields, they replace any stored request, so
                ' lastReceivedRequest is used only when there is no configuration.
                If vIntegrationSchema = 2 Or pAction = ACTION_CONTINUE_TRX Then
                    'Si se continúa la transacción, recuperamos la última petición recibida
                    If pAction = ACTION_CONTINUE_TRX And lastReceivedRequest IsNot Nothing Then
                        'En este caso, recuperar los campos que utilizamos para enviar el mensaje
                        vDataRcvd = lastReceivedRequest
                    End If

                    If vRequestedFields IsNot Nothing Then
                        vDataRcvd = vRequestedFields.Clone()
                    End If
                Else

                    ' Scheme 1 sends an empty message that the terminal fills in. Any other scheme
                    ' waits for the terminal to send the request. Either way a message is now
                    ' pending acknowledgement.
                    If vIntegrationSchema = 1 Then 'Nosotros le enviamos el mensaje al TEF

                        'Enviamos un mensaje vacío, que el TEF rellena con el resto de la trx
                        vBytesToSend = vProvider.formatFields(vTransportHeader, vPresentationHeader, New ArrayList, False)
                        'Enviamos los datos por el canal de comunicación al dispositivo, y guardamos este mensaje enviado
                        vBytesToSend = vDevice.sendMessage(vBytesToSend)

                        vConfirmation = True

                    Else
                        'Se debe recibir una esperar hasta recibir una petición.
                        vBytesToSend = vDevice.receiveRequest()

                        vConfirmation = True
                    End If
                    vProvider.parseData(vBytesToSend, vDataRcvd, vPropColl, vTransportHeader, vRcvdPresentationHeader)

                    If vRequestedFields IsNot Nothing Then 'Comprobamos que los Campos Enviados son los Campos Necesarios y Suficientes
                        vDataRcvd = vRequestedFields.Clone()
                    End If

                    ' A different header means the request belongs to another function. The
                    ' exception is raised at step 0, so the pending message is refused and the
                    ' answer is "05".
                    If Not vRcvdPresentationHeader.Equals(vPresentationHeader) Then
                        Throw New TEFII_NET.exception.TEFException(IConstants.ERRORCODE_FUNCION_NO_CORRESPONDE)
                    End If

                    'Rellenamos el PropContainer con los datos necesarios que el cliente nos ha pedido
                    vProvider.fillDataProvided(vPropColl, True)

                    If pAction = ACTION_GET_PAN Then
                        ' The fields are kept so that a later ACTION_CONTINUE_TRX can send them
                        ' again.
                        lastReceivedRequest = vDataRcvd
                        'Obtenemos los campos de salida
                        Dim vOutputFields As ArrayList = Nothing
                        ' Lookup errors are swallowed on purpose, so a missing "GETPAN"
                        ' configuration falls back to fields 0 and 95.
                        Try
                            vOutputFields = resource.TEFFunctionsFields.getInstance.getOutputFields(IConstants.GETPAN_FUNCTION_ID)
                        Catch vEx As System.Exception

                        End Try

                        Dim vOutputFieldsEmpty As Boolean = False
                        If vOutputFields Is Nothing Then
                            vOutputFieldsEmpty = True
                        ElseIf vOutputFields.Count = 0 Then
                            vOutputFieldsEmpty = True
                        End If
                        If vOutputFieldsEmpty Then
                            vOutputFields = New ArrayList
                            vOutputFields.Add(0)
                            vOutputFields.Add(95)
                        End If

                        'Es necesario cerrar el dispositivo antes de preguntar por el pan
                        vProvider.setField(IConstants.ANSWER_TYPE_APPROVED, 0)

                        vDevice.close()

                        Return vProvider.getResponse(vOutputFields)
                    Else
                        vDevice.acceptsMessage()
                        vConfirmation = False
                    End If
                End If


                ' Reached by every path that goes on to the main exchange. It stops a stale
                ' GET_PAN request from being reused by a later continuation.
                lastReceivedRequest = Nothing

                If pAction = ACTION_CONTINUE_TRX Then
                    vDevice.acceptsMessage()
                    vConfirmation = False
                End If
                Dim vNumPrinters As Integer
                vNumPrinters = 1
                ' For scheme 2 with no fields to send, the header is built with 0 printers. Every
                ' other case uses 1.
                If vIntegrationSchema = 2 Then
                    If vDataRcvd Is Nothing Then
                        vNumPrinters = 0
                    ElseIf vDataRcvd.Count = 0 Then
                        vNumPrinters = 0
                    End If
                End If

                vRcvdPresentationHeader = resource.TEFFunctions.getInstance.getPresentationHeader(vFunction, vNumPrinters)

                vBytesToSend = vProvider.formatFields(vTransportHeader, vRcvdPresentationHeader, vDataRcvd, False)

                ' From here on, any failure is reported as a communication error "03", and no NACK
                ' is sent.
                vStep = vStep + 1

                vMsgRcvd = vDevice.sendMessage(vBytesToSend)
                vConfirmation = True

                'Realizamos el parseo de la respuesta para rellenar los datos del propContainer
                vProvider.parseData(vMsgRcvd, vDataRcvd, vPropColl, vTransportHeader, vRcvdPresentationHeader)
                vProvider.fillDataProvided(vPropColl, False)

                'Comprobamos si la orden de salida es correcta
                If vProvider.isApproved = False Then
                    ' Only the code changes; the transaction data is still read and returned.
                    vResponseCode = IConstants.ANSWER_TYPE_REJECTED_ONLINE 'ERROR EN PAGO
                End If

                vDevice.acceptsMessage()

                vConfirmation = False

                ' Each extra message is received, parsed and acknowledged in turn. The iteration
                ' passed to fillDataProvided starts at 1, and the first response used iteration 0.
                While vProvider.isMsgToBeContinue(vNumIteration)
                    vNumIteration = vNumIteration + 1

                    'Si tinene que haber más respuestas, estaremos en la espera de que nos manden más respuestas
                    vMsgRcvd = vDevice.receiveRequest()
                    vConfirmation = True

                    vProvider.parseData(vMsgRcvd, vDataRcvd, vPropColl, vTransportHeader, vRcvdPresentationHeader)
                    vProvider.fillDataProvided(vPropColl, False, vNumIteration)

                    vDevice.acceptsMessage()
                    vConfirmation = False
                End While
            End If
        Catch vEx As System.Exception
            Console.WriteLine(vEx.Message)
            Console.WriteLine(vEx.GetType())
            Console.WriteLine(vEx.StackTrace)
            Select Case vStep
                Case -1
                    vResponseCode = IConstants.ANSWER_TYPE_REJECTED_UNKNOWN_ERROR
                Case 0
                    ' Si el paso es menor que cero, no tenemos que enviar un NACK.
                    ' Solo en el paso cero se envia el NACK porque quiere decir que el TEF
                    ' no ha recibido, o aprobado el mensaje anterior.

                    If vConfirmation Then
                        Try
                            vDevice.refusesMessage()
                        Catch vEx2 As System.Exception
                            'No mostramos el error al cliente porque es posible que se haya reventado el NACK porque ya se ha reventado el IACK
                        End Try
                    End If

                    'Puede ser que si el vFunction es nothing es por que nos han pasado mal los datos cuando invocamos al TEFII_API y podríamos dar un error 06.
                    If (vFunction Is Nothing) Or "".Equals(vFunction) Then
                        vResponseCode = IConstants.ANSWER_TYPE_REJECTED_WRONGMSG
                    Else
                        vResponseCode = IConstants.ANSWER_TYPE_REJECTED_OFFLINE
                    End If

                Case 1
                    vResponseCode = IConstants.ANSWER_TYPE_TIMEOUT 'ERROR EN COMUNICACIÓN

            End Select

        End Try

        ' Runs for every path except abort, GET_PAN and ACK, which close the device and return
        ' earlier. A provider or device that could not be made leaves only the code "99".
        If vDevice IsNot Nothing Then vDevice.close()
        If vProvider Is Nothing Then Return vResponseCode

        'Rellenamos el PropContainer con los datos de cierre de la transaccion
        vProvider.setField(vResponseCode, 0)

        ' Without a function code there is no response layout, so only the default response
        ' carrying the code is built.
        If ((vFunction Is Nothing) Or "".Equals(vFunction)) Then 'Puede ser que si el vFunction es nothing es por que nos han pasado mal los datos cuando invocamos al TEFII_API y podríamos dar un error 06.
            vDataResponse = vProvider.getDefaultResponse(vResponseCode)

        Else
            vDataResponse = vProvider.getResponse(vFunction)
        End If
        Console.WriteLine("Response:" & vDataResponse)
        Console.WriteLine("**********************************************")
        ' The provider is cleared only after the response has been built from it.
        vProvider.clearData()

        Return vDataResponse
    End Function


    ''' <summary>
    ''' Realiza el checkLastTransaction, para comprobar el estado con el TEF de una transacción que no se ha respondido
    ''' correctamente por parte del terminal.
    ''' </summary>
    ''' <returns>Devuelve la respuesta que contiene el estado de las trx anterior.</returns>
    Public Function checkLastTransaction() As Object
        Console.WriteLine("checkLastTransaction")
        Dim vRequestedFields As ArrayList
        Dim vDataResponse As Object, vFunction As String = ""
        Dim vProvider As TEFII_NET.data.IDataProvider = resource.TEFDrivers.getInstance.getDataProvider
        Dim vDevice As TEFII_NET.trx.ITEFTrxDevice = resource.TEFDrivers.getInstance.getDevice
        Dim vPresentationHeader As String, vPropColl As PropertyCollection
        Dim vStep As Integer = 0, vResponseCode As String = IConstants.ANSWER_TYPE_APPROVED
        Dim vTransportHeader As String = Nothing, vDataRcvd As ArrayList = Nothing

        vRequestedFields = resource.TEFFields.getInstance.getComprobFields
        vDataRcvd = Nothing
        If vRequestedFields IsNot Nothing Then
            vDataRcvd = vRequestedFields.Clone()
        End If

        vPropColl = Nothing

        vTransportHeader = resource.TEFFunctions.getInstance.getTransportHeader

        vPresentationHeader = Nothing

        Try
            vDevice.open()
            ' The check is always sent as function "00" with 0 printers. parseData overwrites
            ' vPresentationHeader with the received header, and that header identifies the real
            ' function.
            vPresentationHeader = resource.TEFFunctions.getInstance.getPresentationHeader(IConstants.CHECK_LAST_TRX_FUNCTION, 0)

            Dim vBytesToSend() As Byte = vProvider.formatFields(vTransportHeader, vPresentationHeader, vDataRcvd, True)

            ' Failures before this point answer "05"; failures after it answer "03".
            vStep = vStep + 1

            vBytesToSend = vDevice.sendMessage(vBytesToSend)

            vDevice.acceptsMessage()

            'Realizamos el parseo de la respuesta para rellenar los datos del propContainer
            vProvider.parseData(vBytesToSend, vDataRcvd, vPropColl, vTransportHeader, vPresentationHeader)


            'Obtenemos la función de la trx que se nos ha pedido en el CheckLast
            vFunction = resource.TEFFunctions.getInstance.getFunctionByHeader(vPresentationHeader)

            'Rellenamos el PropContainer con los datos necesarios que el cliente nos ha pedido
            vProvider.fillDataProvided(vPropColl, False)

            'Comprobamos si la orden de salida es correcta
            If vProvider.isApproved = False Then
                vResponseCode = IConstants.ANSWER_TYPE_REJECTED_ONLINE 'ERROR EN LA TRANSACCION
            End If
        Catch vEx As System.Exception
            Console.WriteLine(vEx.Message)
            Console.WriteLine(vEx.GetType())
            Console.WriteLine(vEx.StackTrace)

            If vStep = 0 Then
                vResponseCode = IConstants.ANSWER_TYPE_REJECTED_OFFLINE
            Else
                vResponseCode = IConstants.ANSWER_TYPE_TIMEOUT 'ERROR EN COMUNICACIÓN
            End If

        End Try
        vDevice.close()

        'Rellenamos el PropContainer con los datos de cierre de la transaccion
        vProvider.setField(vResponseCode, 0)

        If ((vFunction Is Nothing) Or "".Equals(vFunction)) Then 'Puede ser que si el vFunction es nothing es por que nos han pasado mal los datos cuando invocamos al TEFII_API y podríamos dar un error 06.
            vDataResponse = vProvider.getDefaultResponse(vResponseCode)
        Else
            vDataResponse = vProvider.getResponse(vFunction)
        End If
        Console.WriteLine("Response:" & vDataResponse)
        Return vDataResponse


    End Function


    ''' <summary>
    ''' XORs every character code and returns it in hex with no padding. For "AB": 65 Xor 66 = 3,
    ''' which returns "3", not "03". An empty string throws, because Asc needs at least one
    ''' character.
    ''' </summary>
    Public Function getHexaLRC(ByVal pMessage As String) As String

        Dim vNumSequence As Integer = Asc(Left(pMessage, 1))

        For vCont As Integer = 2 To pMessage.Length
            vNumSequence = vNumSequence Xor Asc(Mid(pMessage, vCont, 1))

        Next

        Return Hex(vNumSequence)
    End Function



End Class
End Namespace
