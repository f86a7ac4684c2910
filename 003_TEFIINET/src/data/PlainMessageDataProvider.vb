' Parses and builds plain comma-separated TEF messages whose last token is a hexadecimal LRC: the
' XOR of every character before it, including the final comma. initializeData checks that LRC,
' takes the first token as the function id and stores the following tokens under that function's
' input field codes. Both getResponse overloads join stored field values, then the values of each
' continuation snapshot, and append a comma and the LRC. The same calculateLRC frames outgoing
' messages and checks incoming ones, so a built response passes validateLRC.
Imports TEFII_NET.constants
Imports TEFII_NET.exception
Imports System.Globalization
Imports System.Collections
Imports TEFII_NET.resource

Namespace data
    Public Class PlainMessageDataProvider
        Inherits CommonDataProvider


#Region "Methods"

        ''' <summary>
        ''' The LRC check runs before any parsing, so a message that fails it stores no fields; the
        ''' function id goes back to the caller through the ByRef pIdFunction.
        ''' </summary>
        Public Overrides Sub initializeData(ByRef pData As Object, ByRef pIdFunction As String)
            If Not validateLRC(pData) Then
                Throw New TEFException(IConstants.ERRORCODE_FORMATO_MENSAJE_NO_VALIDO)
            End If

            Dim msgTokens As String()
            Dim message As String = pData.ToString()

            msgTokens = message.Split(New Char() {","c})

            ' The first token selects which input field codes the remaining tokens are mapped to.
            pIdFunction = msgTokens(0)

            Dim fields As ArrayList = TEFFunctionsFields.getInstance().getInputFields(pIdFunction)

            If fields IsNot Nothing Then
                Dim index As IEnumerator
                Dim logical_index As Integer
                Dim field_code As Integer
                Dim token As String
                index = fields.GetEnumerator()
                logical_index = 1
                index.Reset()
                ' Tokens from index 1 are paired positionally with the field codes, stopping when
                ' either runs out. For "05,12,7,<lrc>" with input fields 3 and 9, code 3 gets "12"
                ' and code 9 gets "7".
                While (index.MoveNext() And (logical_index < msgTokens.Length))
                    field_code = index.Current()
                    token = msgTokens(logical_index)

                    TEFFields.getInstance().formatField(token, field_code)

                    add(field_code, token)

                    logical_index += 1
                End While
            End If

        End Sub


        ''' <summary>
        ''' A Nothing list yields an empty string with no LRC.
        ''' </summary>
        Public Overrides Function getResponse(ByVal fields_ As ArrayList) As [Object]
            Dim response As String = ""

            '   the list of arrayLists represent a list of fields that
            '   may have snapshots, each fields list snapshot
            '   contains the same fields but different values
            If fields_ IsNot Nothing Then

                ' get the main arrayList
                Dim index As IEnumerator
                Dim code As Integer
                Dim value As String
                Dim iteration As Integer

                index = fields_.GetEnumerator()
                index.Reset()

                ' The first value starts the string; each later one is preceded by a comma.
                While index.MoveNext()
                    code = CInt(index.Current())
                    value = getField(code)
                    If response = "" Then
                        response = value
                    Else
                        response = response + "," + value
                    End If

                End While

                iteration = 0
                ' Snapshots are numbered from 1 while isMsgToBeContinue reports more. Each
                ' snapshot repeats the same codes with that snapshot's values. Zero codes are
                ' skipped here but not in the main pass.
                While isMsgToBeContinue(iteration)
                    iteration += 1
                    index = fields_.GetEnumerator()
                    index.Reset()

                    While index.MoveNext()
                        code = CInt(index.Current())

                        If code Then

                            value = getField(code, iteration)

                            response = response + "," + value

                        End If
                    End While
                End While

                ' The LRC covers the whole text including this comma, as validateLRC expects. For
                ' "01," the XOR of '0', '1' and ',' is 0x2D, so the message becomes "01,2D".
                response = response + ","               '   we add a field separator add up the lrc code
                Dim lrc As Integer
                lrc = calculateLRC(response)
                response = response + Hex(lrc)

            End If

            Return response

        End Function

        ''' <summary>
        ''' This overload frames its message like the list overload. The codes come from the
        ''' function's configured output fields, and the function id leads when its echo setting
        ''' contains "true". Without output fields, only the id or an empty string is returned, with
        ''' no LRC.
        ''' </summary>
        Public Overrides Function getResponse(ByVal pIdFunction As String) As [Object]
            Dim response As String

            '   check if the echo flag is true, false otherwise

            Dim echo_ = TEFFunctionsFields.getInstance().getEchoFields(pIdFunction)
            response = ""

            System.Console.WriteLine("echo_: " + echo_)
            If echo_.Contains("true") Then
                response = pIdFunction
            End If

            '   we get the list of fields to be returned with the response

            Dim respfields As ArrayList
            respfields = TEFFunctionsFields.getInstance().getOutputFields(pIdFunction)
            If respfields Is Nothing Then
                Return response
            End If

            Dim index As IEnumerator
            Dim code As Integer
            Dim value As String
            Dim iteration As Integer

            index = respfields.GetEnumerator()
            index.Reset()

            While index.MoveNext()
                code = CInt(index.Current())
                value = getField(code)
                ' After an echoed id, response is already non-empty, so the first value is also
                ' comma-separated.
                If response = "" Then
                    response = value
                Else
                    response = response + "," + value
                End If

            End While

            iteration = 0
            While isMsgToBeContinue(iteration)
                iteration += 1
                index = respfields.GetEnumerator()
                index.Reset()

                While index.MoveNext()
                    code = CInt(index.Current())

                    If code Then

                        value = getField(code, iteration)

                        response = response + "," + value

                    End If
                End While
            End While

            response = response + ","           '   we add a field separator add up the lrc code
            Dim lrc As Integer
            lrc = calculateLRC(response)
            response = response + Hex(lrc)


            Return response

        End Function

        ''' <summary>
        ''' The code is returned as is, with no fields or LRC added.
        ''' </summary>
        Public Overrides Function getDefaultResponse(ByVal pResponseCode As Object) As Object
            Return pResponseCode
        End Function

        ''' <summary>
        ''' A message is accepted only when its last comma is at index 2 or later and is followed by
        ''' at least one character. The text up to and including that comma is then rechecked
        ''' against the hex number after it.
        ''' </summary>
        Public Function validateLRC(ByVal pMessage As String) As Boolean
            '   check for valid format
            Dim separator As Integer
            separator = pMessage.LastIndexOf(",")
            If (separator > 1) And (separator < (pMessage.Length - 1)) Then
                Dim message As String

                ' For "01,2D" this keeps "01," and the LRC part is "2D" (45), which matches the
                ' recalculated value.
                message = Left$(pMessage, separator + 1)
                Dim characterLRC As String
                Dim numberLRC As Integer
                characterLRC = Right(pMessage, pMessage.Length - separator - 1)

                ' parse the hexadecimal number String
                If Not Integer.TryParse(characterLRC, NumberStyles.AllowHexSpecifier, Nothing, numberLRC) Then Return False
                'compares the LRC calculated from the message with the one it carries
                Return (calculateLRC(message) = numberLRC)
            End If

            ' A message with no comma, a comma too early, or a trailing comma ends here.
            Return False

        End Function

        ''' <summary>
        ''' The result is the XOR of every character's code. pMessage must be non-empty, because Asc
        ''' raises an error on an empty string.
        ''' </summary>
        Public Function calculateLRC(ByVal pMessage As String) As Integer

            Dim lrc As Integer
            lrc = Asc(Microsoft.VisualBasic.Left$(pMessage, 1))

            Dim index As Integer

            For index = 2 To pMessage.Length
                lrc = lrc Xor Asc(Microsoft.VisualBasic.Mid$(pMessage, index, 1))
            Next

            Return lrc
        End Function

#End Region

    End Class
End Namespace
