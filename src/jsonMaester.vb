' Reads the manifest for Nitrix.getInfo; Json.NET takes its single quotes and trailing commas.
Public Class jsonMaester
    Private ReadOnly obj As JObject

    Public Sub New(ByVal text As String)
        Me.New(JObject.Parse(text))
    End Sub

    Friend Sub New(ByVal obj As JObject)
        Me.obj = obj
    End Sub

    Public Function GetProperty(ByVal name As String) As JSONValue
        Return New JSONValue(obj(name))
    End Function
End Class

' Value is a jsonMaester for an object, a list of JSONValue for an array, else the plain value.
Public Class JSONValue
    Public ReadOnly Value As Object

    Friend Sub New(ByVal token As JToken)
        Select Case token.Type
            Case JTokenType.Object
                Value = New jsonMaester(CType(token, JObject))
            Case JTokenType.Array
                Value = token.Select(Function(t) New JSONValue(t)).ToList()
            Case Else
                Value = CType(token, JValue).Value
        End Select
    End Sub
End Class
