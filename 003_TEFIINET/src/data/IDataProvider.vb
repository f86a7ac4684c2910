' Declares the contract the transaction manager uses to turn TEF field values into byte messages
' and back. The manager calls clearData, then initializeData, formats or parses message bytes,
' fills the property collection and checks approval. It then sets field 0 to the response code,
' builds the response and calls clearData again.
Imports System.Collections
Imports System.Data

Namespace data
''' <summary style="color:White">
''' Esta clase realiza el formato de los mensajes que se van a enviar al
''' TEF haciendo el Marshal desde los objetos Properties a las tramas del
''' protocolo TEF.
''' </summary>
Public Interface IDataProvider
    Sub clearData()
    ''' <summary>
    ''' The function id comes back through pIdFunction; the manager uses it to pick headers.
    ''' </summary>
    Sub initializeData(ByRef pData As Object, ByRef pIdFunction As String)
    ''' <summary>
    ''' The manager compares the presentation header returned here with the expected one and throws
    ''' on mismatch.
    ''' </summary>
    Sub parseData(ByRef pData As Byte(), ByRef pDataRequested As ArrayList, _
                    ByRef pDataProvided As PropertyCollection, ByRef pTransportHeader As String, ByRef pPresentationHeader As String)
    Sub setField(ByVal pFieldValue As String, ByVal pIndex As Integer)
    Sub setField(ByVal pFieldValue As String, ByVal pIndex As Integer, ByVal pIteration As Integer)
    Function getField(ByVal pIndex As Integer) As String
    Function getField(ByVal pIndex As Integer, ByVal pIteration As Integer) As String
    Function isApproved() As Boolean
    Sub setAnswerMessage(ByVal pMessage As String)
    Function getAnswerMessage() As String
    Function formatFields(ByVal pTransportHeader As String, ByVal pPresentationHeader As String, _
                            ByRef pFields As ArrayList, ByVal pEmptyFields As Boolean) As Byte()
    Sub fillDataProvided(ByRef pDataProvided As PropertyCollection, ByVal pCheckCurrentData As Boolean)
    Sub fillDataProvided(ByRef pDataProvided As PropertyCollection, ByVal pCheckCurrentData As Boolean, ByVal pIteration As Integer)
    Function getResponse(ByVal pIdFunction As String) As Object
    Function getResponse(ByVal pFields As ArrayList) As Object
    Function getDefaultResponse(ByVal pResponseCode As Object) As Object
    ''' <summary>
    ''' The manager loops while this returns true, starting at iteration 0 and receiving one more
    ''' message per pass.
    ''' </summary>
    Function isMsgToBeContinue(ByVal pIteration As Integer) As Boolean
End Interface
End Namespace
