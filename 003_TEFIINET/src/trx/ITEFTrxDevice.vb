Namespace trx
''' <summary>
''' Callers use it in this order: open, then send or receive, then accept or refuse each received
''' message, then close. close is also called after failures.
''' </summary>
Public Interface ITEFTrxDevice
                                        'Realiza las operaciones de inicialización del dispositivo.
    Sub open()                          'Habilita el canal de comunicación entre el TEF
                                        'y la aplicación que hace de integración.
    Function receiveRequest() As Byte() 'El TEF se queda a la espera de recibir una
                                        'petición por parte de la aplicación.
    Function sendMessage(ByRef pMessage As Byte()) As Byte() 'El TEF envía mensaje con la orden que realiza el
                                        'TEF hacía la aplicación.
    Sub acceptsMessage()                'El TEF pasa el mensaje recibido como válido.
    ''' <summary>
    ''' Called only for a received message that has not been accepted yet. Exceptions from it are
    ''' ignored.
    ''' </summary>
    Sub refusesMessage()                'El TEF pasa el mensaje que ha recibido como
                                        'erróneo.
    Sub abortOperation()                'Aborta la operación actual del TEF, por parte
                                        'de la aplicación que hace de integración
    Sub close()                         'Rutinas de cierre del dispositivo. Por ej.,
                                        'Cerrar puerto COM

End Interface
End Namespace
