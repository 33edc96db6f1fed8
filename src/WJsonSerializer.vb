Imports com.TheSilentGroup.Fluorine
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' JSON to and from ASObject for the web service: objects become ASObject, arrays become arrays.
''' Empty or unreadable text gives Nothing.
''' </summary>
Public Class WJsonSerializer

    Public Function SerializeASObject(value As ASObject) As String
        Return JsonConvert.SerializeObject(value)
    End Function

    ''' <summary>
    ''' A document whose top level is valid JSON but not an object, such as [1,2], still parses, but
    ''' TryCast turns the resulting array into Nothing.
    ''' </summary>
    Public Function DeserializeObject(value As String) As ASObject
        Try
            Return TryCast(fromToken(JToken.Parse(value)), ASObject)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirror case: an object text such as {"a":1} gives an ASObject, which is not an Array, so
    ''' Nothing; a JSON array comes back as an Object() of converted elements.
    ''' </summary>
    Public Function DeserializeArray(value As String) As Array
        Try
            Return TryCast(fromToken(JToken.Parse(value)), Array)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Recursive walk: {"n":1,"l":[true,null]} gives an ASObject whose n is the JValue's Long 1 and
    ''' whose l is an Object() holding True and Nothing.
    ''' </summary>
    Private Function fromToken(token As JToken) As Object
        Select Case token.Type
            Case JTokenType.Object
                Dim obj As New ASObject
                For Each p As JProperty In DirectCast(token, JObject).Properties()
                    obj(p.Name) = fromToken(p.Value)
                Next
                Return obj
            Case JTokenType.Array
                Return DirectCast(token, JArray).Select(Function(t) fromToken(t)).ToArray()
            Case JTokenType.Null, JTokenType.Undefined
                Return Nothing
            Case Else
                Return DirectCast(token, JValue).Value
        End Select
    End Function

End Class
