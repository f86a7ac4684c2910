' Keeps a transaction's numbered fields in memory and converts them to and from a flat byte
' message. Each field number holds a base value in one hashtable and, optionally, a list of
' numbered repeats ("iterations") in a second table. parseData fills caller-supplied collections
' from a received message: fields that carry data go to one collection, and zero-length fields go
' to a list of requested field numbers. fillDataProvided merges those collections into the stored
' values, either overwriting them or demanding that they match. formatFields writes the header
' strings plus the chosen fields back out in the same layout that parseData reads.
Option Strict On
Option Explicit On

Namespace data

    ''' <summary>
    ''' Abstract base class: subclasses supply initialization and response building through the four
    ''' MustOverride members, and can store raw values through add.
    ''' </summary>
    Public MustInherit Class CommonDataProvider
        Implements IDataProvider

        'Common Fields
        Private fullData As System.Data.PropertyCollection
        ''' <summary>
        ''' additionalData maps a field number to an ArrayList whose slot i-1 holds iteration i.
        ''' fullData maps a field number to its iteration-0 string, and that is also the value
        ''' formatFields writes.
        ''' </summary>
        Private additionalData As System.Data.PropertyCollection
        ''' <summary>
        ''' Holds the descriptor for the no-error code until setAnswerMessage replaces it.
        ''' </summary>
        Private answerMessage As String = resource.TEFDescriptors.getInstance.getDescriptor(constants.IConstants.ERRORCODE_NOERROR)

        Public Sub New()
            fullData = New System.Data.PropertyCollection
            additionalData = New System.Data.PropertyCollection
        End Sub

        Public Sub clearData() Implements IDataProvider.clearData
            If fullData IsNot Nothing Then fullData.Clear()
            If additionalData IsNot Nothing Then additionalData.Clear()
        End Sub

        ''' <summary>
        ''' Runs formatField first and then stores the value. PropertyCollection is a Hashtable, and
        ''' its Add throws on a duplicate key, so any existing entry is removed before adding.
        ''' </summary>
        Public Sub setField(ByVal pFieldValue As String, ByVal pIndex As Integer) Implements IDataProvider.setField
            resource.TEFFields.getInstance.formatField(pFieldValue, pIndex)
            If getField(pIndex) IsNot Nothing Then
                removeField(pIndex, 0)
            End If
            fullData.Add(pIndex, pFieldValue)
        End Sub

        ''' <summary>
        ''' An iteration of zero or less targets fullData. A positive iteration empties that list
        ''' entry, so every later iteration of the field keeps its place. It throws when the
        ''' iteration is beyond the list.
        ''' </summary>
        Public Sub removeField(ByVal pIndex As Integer, ByVal pIteration As Integer)
            ' Iteration zero or less goes to fullData, matching how setField and getField route
            ' iteration 0.
            If pIteration <= 0 Then
                fullData.Remove(pIndex)
            Else
                Dim providedFields As ArrayList = CType(additionalData(pIndex), ArrayList)
                ' If the field has no iteration list, nothing happens.
                If providedFields IsNot Nothing Then
                    providedFields(pIteration - 1) = Nothing
                End If
            End If

        End Sub

        ''' <summary>
        ''' Positive iterations are 1-based slots in the field's list. The list is created on first
        ''' use and padded with Nothing so that slot pIteration-1 exists.
        ''' </summary>
        Public Sub setField(ByVal pFieldValue As String, ByVal pIndex As Integer, ByVal pIteration As Integer) Implements IDataProvider.setField
            If pIteration <= 0 Then
                setField(pFieldValue, pIndex)
            Else
                resource.TEFFields.getInstance.formatField(pFieldValue, pIndex)
                'get current providedFields
                Dim providedFields As ArrayList = CType(additionalData(pIndex), ArrayList)
                If providedFields Is Nothing Then
                    providedFields = New ArrayList
                    additionalData.Add(pIndex, providedFields)
                End If
                'fill with nothing until pIteration
                If pIteration - 1 >= providedFields.Count Then
                    ' The list is padded up to pIteration entries. For example, with Count 1 and
                    ' pIteration 3, the condition 2 >= 1 holds and the loop adds 2 entries, giving
                    ' Count 3, and then slot 2 is assigned.
                    For i As Integer = 1 To pIteration - providedFields.Count
                        providedFields.Add(Nothing)
                    Next
                End If
                'set value
                providedFields(pIteration - 1) = pFieldValue
            End If
        End Sub

        ''' <summary>
        ''' The Hashtable indexer yields Nothing for an absent key, so callers get Nothing rather
        ''' than an exception.
        ''' </summary>
        Public Function getField(ByVal pIndex As Integer) As String Implements IDataProvider.getField
            Return CType(fullData(pIndex), String)
        End Function

        Public Function getField(ByVal pIndex As Integer, ByVal pIteration As Integer) As String Implements IDataProvider.getField
            If pIteration <= 0 Then
                Return getField(pIndex)
            Else
                'get current providedFields
                Dim providedFields As ArrayList = CType(additionalData(pIndex), ArrayList)
                Dim value As String = Nothing
                ' Reading a positive iteration also registers an empty list for the field as a
                ' side effect.
                If providedFields Is Nothing Then
                    providedFields = New ArrayList
                    additionalData.Add(pIndex, providedFields)
                End If
                'get the value
                If providedFields.Count > pIteration - 1 Then
                    value = CType(providedFields(pIteration - 1), String)
                End If
                ' Positive iterations never return Nothing. A missing or cleared slot comes back
                ' as "", which is what fillDataProvided's iteration branch tests for.
                If value Is Nothing Then
                    Return ""
                Else
                    Return value
                End If

            End If
        End Function

        Public Function isApproved() As Boolean Implements IDataProvider.isApproved
            ' Approval depends only on the answer-code field. An absent field gives False, and the
            ' comparison uses Object.Equals, so no type conversion is applied.
            Dim responseCode As Object = getField(constants.IConstants.ID_ANSWER_CODE)
            If responseCode Is Nothing Then
                Return False
            Else
                If responseCode.Equals(constants.IConstants.ANSWER_TYPE_APPROVED) Then
                    Return True
                End If
            End If

            Return False

        End Function

        Public Sub setAnswerMessage(ByVal pMessage As String) Implements IDataProvider.setAnswerMessage
            answerMessage = pMessage
        End Sub

        Public Function getAnswerMessage() As String Implements IDataProvider.getAnswerMessage
            Return answerMessage
        End Function

        ''' <summary>
        ''' Merges keys from pDataProvided into fullData. An absent key is added. An existing key is
        ''' replaced when pCheckCurrentData is False. When it is True, an unequal value throws the
        ''' field-mismatch TEFException, which can leave earlier keys already merged.
        ''' </summary>
        Public Sub fillDataProvided(ByRef pDataProvided As System.Data.PropertyCollection, ByVal pCheckCurrentData As Boolean) Implements IDataProvider.fillDataProvided
            Dim enumerator As IEnumerator = pDataProvided.Keys.GetEnumerator
            Dim key As Object
            Dim newValue As Object
            Dim oldValue As Object
            enumerator.Reset()
            While enumerator.MoveNext()
                key = enumerator.Current
                newValue = pDataProvided(key)
                oldValue = fullData(key)
                If oldValue Is Nothing Then
                    fullData.Add(key, newValue)
                Else
                    If Not pCheckCurrentData Then
                        fullData.Remove(key)
                        fullData.Add(key, newValue)
                    Else
                        If Not newValue.Equals(oldValue) Then
                            Throw New exception.TEFException(constants.IConstants.ERRORCODE_CAMPO_NO_CORRESPONDE)
                        End If
                    End If
                End If
            End While
        End Sub
        ''' <summary>
        ''' Works the same way as the two-argument form but on one iteration slot. Keys must be
        ''' Integer and values String. Because getField returns "" for an empty slot, the Nothing
        ''' test never succeeds and the "" test does the work.
        ''' </summary>
        Public Sub fillDataProvided(ByRef pDataProvided As System.Data.PropertyCollection, ByVal pCheckCurrentData As Boolean, ByVal pIteration As Integer) Implements IDataProvider.fillDataProvided
            If pIteration <= 0 Then
                fillDataProvided(pDataProvided, pCheckCurrentData)
            Else
                If pDataProvided IsNot Nothing Then
                    Dim enumerator As IEnumerator = pDataProvided.Keys.GetEnumerator
                    Dim key As Integer
                    Dim newValue As String
                    Dim oldValue As String
                    enumerator.Reset()
                    While enumerator.MoveNext()
                        key = CType(enumerator.Current, Integer)
                        newValue = CType(pDataProvided(key), String)
                        oldValue = getField(key, pIteration)
                        If (oldValue Is Nothing) Or oldValue.Equals("") Then
                            setField(newValue, key, pIteration)
                        Else
                            If Not pCheckCurrentData Then
                                removeField(key, pIteration)
                                setField(newValue, key, pIteration)
                            Else
                                If Not newValue.Equals(oldValue) Then
                                    Throw New exception.TEFException(constants.IConstants.ERRORCODE_CAMPO_NO_CORRESPONDE)
                                End If
                            End If
                        End If
                    End While
                End If
            End If


        End Sub


        ''' <summary>
        ''' Builds a byte message: the two headers' characters, then for each field number in
        ''' pFields a separator byte 28, two ASCII digits, two length bytes and the data. With
        ''' pEmptyFields each field is written with length 0 and no data, which parseData reads back
        ''' as a request.
        ''' </summary>
        Public Function formatFields(ByVal pTransportHeader As String, ByVal pPresentationHeader As String, ByRef pFields As ArrayList, ByVal pEmptyFields As Boolean) As Byte() Implements IDataProvider.formatFields
            Dim fullLen As Integer
            Dim formatedFields As String
            Dim hdrLen As Integer
            Dim pointerFields As System.Collections.IEnumerator = Nothing
            Dim key As Object
            Dim fieldLen As Integer

            '*************************************************
            '* Calculate the EMPTY Array Len
            '*************************************************
            formatedFields = pTransportHeader & pPresentationHeader
            hdrLen = formatedFields.Length()
            fullLen = hdrLen
            If pFields IsNot Nothing Then
                pointerFields = pFields.GetEnumerator()
                pointerFields.Reset()
                While pointerFields.MoveNext
                    key = pointerFields.Current
                    ' The buffer is sized from getFieldLen, so every stored value written later
                    ' must be no longer than that length to fit in the array. IIf evaluates both
                    ' branches, so getFieldLen runs even for empty fields.
                    fieldLen = CType(IIf(pEmptyFields, 0, resource.TEFFields.getInstance.getFieldLen(CInt(key))), Integer)
                    ' The 5 covers the separator, two id digits and two length bytes.
                    fullLen = fullLen + 5 + fieldLen
                End While
            End If

            '*************************************************
            '* Builds the fieldArray And assign the PresentationHeader And TransportHeader
            '*************************************************
            Dim returnData() As Byte = New Byte((fullLen - 1)) {}
            Dim index As Integer = 0
            While index < hdrLen
                ' Each header character becomes one byte through Asc, so its code must fit in 0 to
                ' 255.
                returnData(index) = CType(Asc(Mid(formatedFields, index + 1, 1)), Byte)
                index += 1
            End While

            '*************************************************
            '* Next manage the fields pointerFields
            '*************************************************
            If pointerFields IsNot Nothing Then
                pointerFields.Reset()
                While pointerFields.MoveNext()
                    Dim fieldNumber As Integer = CType(pointerFields.Current, Integer)
                    ' A field number absent from fullData comes out as Nothing and is written as a
                    ' zero-length field.
                    Dim fieldData As String = CType(IIf(pEmptyFields, "", fullData(fieldNumber)), String)
                    If fieldData Is Nothing Then
                        fieldData = ""
                        If Not pEmptyFields Then
                            resource.TEFFields.getInstance.formatField(fieldData, fieldNumber)
                        End If
                    End If
                    '*FieldLen, Right justified with "0" filling
                    Dim strLen As String = Replace(RSet(Str(fieldData.Length), 4), " ", "0")
                    ' strLen turns the data length into four digits, so 105 gives Str " 105" and
                    ' then "0105", and 0 gives "0000". strIndex keeps two digits, so field 5 gives
                    ' "05" and field 91 gives "91".
                    Dim strIndex As String = Right("00" & fieldNumber, 2)

                    '*Assigns the Field IDentifier to the output array
                    returnData(index) = 28
                    ' The record layout is byte 28 at index, id digits at index+1 and index+2,
                    ' length at index+3 and index+4, and data from index+5.
                    returnData(index + 1) = CType(Asc(Left(strIndex, 1)), Byte)
                    returnData(index + 2) = CType(Asc(Right(strIndex, 1)), Byte)

                    '*Assigns the Field Len to the output array
                    returnData(index + 3) = CType(Val(Left(strLen, 2)), Byte)
                    ' Each length byte carries two decimal digits as a number rather than as
                    ' characters. For length 105, "01" becomes byte 1 and "05" becomes byte 5, the
                    ' pairing that parseData reverses.
                    returnData(index + 4) = CType(Val(Right(strLen, 2)), Byte)

                    '*Assigns the Field Data to the output array
                    Dim dataIndex As Integer = 1
                    While dataIndex <= fieldData.Length
                        ' dataIndex starts at 1, so the first data byte lands at index+5.
                        returnData(index + 4 + dataIndex) = CType(Asc(Mid(fieldData, dataIndex, 1)), Byte)
                        dataIndex += 1
                    End While

                    '* Get the next Index field
                    index += 5 + fieldData.Length
                End While
            End If

            '* Return the array with data
            Return returnData
        End Function

        ''' <summary>
        ''' Raw insert for subclasses with no formatField call. A duplicate key throws.
        ''' </summary>
        Protected Sub add(ByRef pKey As Object, ByRef pValue As Object)
            fullData.Add(pKey, pValue)
        End Sub

        ''' <summary>
        ''' Reads the layout that formatFields writes. The ByRef collections are cleared or created
        ''' so that they hold only this message's fields.
        ''' </summary>
        Public Sub parseData(ByRef pData() As Byte, ByRef pDataRequested As ArrayList, ByRef pDataProvided As PropertyCollection, ByRef pTransportHeader As String, ByRef pPresentationHeader As String) Implements IDataProvider.parseData
            Dim index As Integer
            Dim itemLen As Integer
            Dim itemField As Integer
            Dim itemData As String
            Dim sourceData As String
            Dim dataIndex As Integer
            Try
                If pDataRequested IsNot Nothing Then
                    pDataRequested.Clear()
                Else
                    pDataRequested = New ArrayList
                End If
                If pDataProvided IsNot Nothing Then
                    pDataProvided.Clear()
                Else
                    pDataProvided = New PropertyCollection
                End If

                'server the transport And presentation header
                sourceData = ""

                index = 0
                ' The first 17 bytes are the headers: 10 transport characters followed by 7
                ' presentation characters.
                While index <= 16
                    sourceData = sourceData & Chr(pData(index))
                    index += 1
                End While
                pTransportHeader = Left(sourceData, 10)
                pPresentationHeader = Mid(sourceData, 11, 7)
                'Loop through the pData And assign the values to the FieldCollection
                index = 18
                ' Byte 17 is the first field's separator, so parsing starts at the id digits at
                ' 18. Each record is read as id (index, index+1), length (index+2, index+3) and
                ' data from index+4.
                While index < pData.Length
                    ' Two ASCII digits go through Val, so "05" gives 5, and non-digit bytes yield
                    ' 0.
                    itemField = CInt(Val(CStr(Chr(pData(index))) & CStr(Chr(pData(index + 1)))))
                    ' Each length byte holds two decimal digits, so bytes 1 and 5 read as 105.
                    itemLen = CInt(pData(index + 2)) * 100 + pData(index + 3)
                    itemData = ""
                    If itemLen > 0 Then
                        For dataIndex = 1 To itemLen
                            itemData = itemData & Chr(pData(index + 3 + dataIndex))
                        Next
                        pDataProvided.Add(itemField, itemData)
                    Else
                        pDataRequested.Add(itemField)
                    End If
                    ' Advancing by 5 plus the length skips id, length and data, plus the next
                    ' separator, so the index lands on the next id digits.
                    index = index + 5 + itemLen
                End While
            Catch thrownExc As System.Exception
                Console.WriteLine(thrownExc.Message)
                Console.WriteLine(thrownExc.GetType())
                Console.WriteLine(thrownExc.StackTrace)
                ' Any failure, including truncated data that runs past the array, is printed to
                ' the console and rethrown as the invalid-format TEFException with the cause
                ' attached.
                Throw New exception.TEFException(constants.IConstants.ERRORCODE_FORMATO_MENSAJE_NO_VALIDO, thrownExc)
            End Try
        End Sub

        ''' <summary>
        ''' Message initialization and response building are left to each subclass.
        ''' </summary>
        Public MustOverride Sub initializeData(ByRef pData As System.Object, ByRef pIdFunction As String) Implements IDataProvider.initializeData
        Public MustOverride Function getResponse(ByVal pIdFunction As String) As Object Implements IDataProvider.getResponse
        Public MustOverride Function getResponse(ByVal pFields As System.Collections.ArrayList) As Object Implements IDataProvider.getResponse
        Public MustOverride Function getDefaultResponse(ByVal pResponseCode As Object) As Object Implements IDataProvider.getDefaultResponse

        ''' <summary>
        ''' Treats field 91 of the given iteration equal to 1 as "more to follow". A missing field
        ''' (Nothing at iteration 0, "" otherwise) or non-numeric text makes Integer.Parse throw,
        ''' and the catch turns that into False.
        ''' </summary>
        Public Function isMsgToBeContinue(ByVal pIteration As Integer) As Boolean Implements IDataProvider.isMsgToBeContinue
            Try
                If Integer.Parse(getField(91, pIteration)) = 1 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As System.Exception
                Return False
            End Try
        End Function


    End Class

End Namespace
