Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq

''' <summary>Owner of the json.net dependency for the licensing library.
''' Parses JSON into plain .NET structures — case-insensitive dictionaries
''' with List(Of Object) arrays and primitives (String, Long, Double,
''' Boolean) — so the rest of the library touches no json.net surface.</summary>
Public NotInheritable Class LicenseJson
    Private Sub New()
    End Sub

    Public Shared Function ToObject(ByVal json As String) As Object
        ' JToken.Parse throws on malformed JSON, so callers must catch it.
        Return FromToken(JToken.Parse(json))
    End Function

    Public Shared Function ToDict(ByVal json As String) As IDictionary(Of String, Object)
        ' Returns Nothing when the top-level value is an array or a primitive rather than an
        ' object.
        Return TryCast(ToObject(json), IDictionary(Of String, Object))
    End Function

    Private Shared Function FromToken(ByVal token As JToken) As Object
        Select Case token.Type
            Case JTokenType.Object
                ' Keys are assigned rather than added, so keys that differ only in case
                ' collapse into one, and the later property wins.
                Dim d As New Dictionary(Of String, Object)(System.StringComparer.OrdinalIgnoreCase)
                For Each p As JProperty In DirectCast(token, JObject).Properties()
                    d(p.Name) = FromToken(p.Value)
                Next
                Return d
            Case JTokenType.Array
                Dim list As New List(Of Object)()
                For Each item As JToken In DirectCast(token, JArray)
                    list.Add(FromToken(item))
                Next
                Return list
            Case JTokenType.Integer
                ' All JSON integers become Long and all other numbers become Double, so
                ' callers must convert them rather than cast to Integer.
                Return token.Value(Of Long)()
            Case JTokenType.Float
                Return token.Value(Of Double)()
            Case JTokenType.Boolean
                Return token.Value(Of Boolean)()
            ' JSON null maps to Nothing, so a key that is present can still hold Nothing.
            Case JTokenType.Null, JTokenType.Undefined, JTokenType.None
                Return Nothing
            Case Else
                ' The remaining token types, strings among them, are returned as their String
                ' value.
                Return token.Value(Of String)()
        End Select
    End Function
End Class
