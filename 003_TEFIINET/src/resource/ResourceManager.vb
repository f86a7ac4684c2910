Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Data
Imports Microsoft.VisualBasic.FileIO

Namespace resource
	''' <summary>
	''' Loads and manages a <see cref="PropertyCollection"/> from a properties file
	''' </summary>
	Public Class ResourceManager

#Region "Properties"

		Private resourceData As PropertyCollection

#End Region

#Region "Constructors"

		Public Sub New(ByVal pSourceFile As String)
			loadProperties(pSourceFile)
		End Sub

#End Region

#Region "Methods"
		''' <summary>
		''' Gets a parameter value through its key
		''' </summary>
		Public Function getAttribute(ByVal pKey As Object) As Object
			' A missing key yields Nothing.
			Return resourceData(pKey)
		End Function

		''' <summary>
		''' Sets a parameter value with the given key
		''' </summary>
		Public Sub setAttribute(ByVal pKey As Object, ByVal pValue As Object)
			resourceData(pKey) = pValue
		End Sub

		''' <summary>
		''' Loads a property file and stores the properties in a <see cref="PropertyCollection"/>.
		''' </summary>
		Private Sub loadProperties(ByVal pSourceFile As String)
			resourceData = New PropertyCollection
			' Each line is split at "=", and lines starting with #, ! or // are skipped. Only the
			' first two fields are kept, so "a=b=c" stores the value "b".
			Using parser As New Microsoft.VisualBasic.FileIO.TextFieldParser(pSourceFile)
			With parser
				.SetDelimiters("=")
				.CommentTokens = New String() {"#", "!", "//"}
				While Not .EndOfData
					Dim values As String()
					values = .ReadFields()
					If values.Length >= 2 Then
						' PropertyCollection.Add throws ArgumentException on a duplicate key.
						resourceData.Add(values(0).Trim, values(1).Trim)
						notifyAdding(values(0).Trim, values(1).Trim)
					End If
				End While
			End With
			End Using
		End Sub

		''' <summary>
		''' Writes the loaded properties to a property file.
		''' </summary>
		''' <remarks>The processed properties file contains no comment or custom formatting.</remarks>
		Public Sub writeProperties(ByVal pSourceFile As String)
			Dim append As Boolean = False
			' The first line replaces the file and later lines are appended. Key order follows the
			' hash table, and an empty collection leaves the file untouched.
			For Each key As Object In resourceData.Keys
				Dim _value As String = getAttribute(key)
				Dim line As String = key & " = " & _value & vbNewLine
				My.Computer.FileSystem.WriteAllText(pSourceFile, line, append)
				append = True
			Next
		End Sub

		''' <summary>
		''' Reads a comma-separated list of field numbers; a missing key yields Nothing.
		''' </summary>
		Protected Function getFieldList(ByVal pKey As Object) As ArrayList
			Dim value As String = getAttribute(pKey)
			If value Is Nothing Then Return Nothing
			Dim fields As New ArrayList
			For Each item As String In value.Split(","c)
				If item.Trim <> "" Then fields.Add(CInt(item))
			Next
			Return fields
		End Function

        ''' <summary>
        ''' This hook runs during the base constructor, before a derived class's constructor body.
        ''' </summary>
        Protected Overridable Sub notifyAdding(ByVal pKey As String, ByVal pValue As String)
        End Sub
#End Region
	End Class

End Namespace
