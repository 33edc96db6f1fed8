Imports System.Configuration
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml
Imports ITHit.WebDAV.Logger

''' <summary>
''' Small helpers used by every part: settings, blank handling, folders, XML attributes,
''' database values, the decryption of tickets and commands, and the HTTP post to the service.
''' </summary>
Public Class Utilities

    ''' <summary>
    ''' Nothing, DBNull or a value equal to blank gives defaultValue; any other value is converted
    ''' to the type of defaultValue ("" when none is given). A cookie counts as its value.
    ''' </summary>
    Public Function OverrideBlank(value As Object, Optional defaultValue As Object = "", Optional blank As Object = "") As Object
        If TypeOf value Is System.Web.HttpCookie Then value = DirectCast(value, System.Web.HttpCookie).Value
        If value Is Nothing OrElse IsDBNull(value) Then Return defaultValue
        If blank IsNot Nothing AndAlso value.ToString() = blank.ToString() Then Return defaultValue
        If defaultValue Is Nothing Then Return value
        Try
            If TypeOf defaultValue Is String Then Return value.ToString()
            Return CompilerServices.Conversions.ChangeType(value, defaultValue.GetType())
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    Public Function EndsWith(value As String, suffix As String) As String
        value = OverrideBlank(value)
        If value.EndsWith(suffix) Then Return value
        Return value & suffix
    End Function

    Public Function GetAppSetting(key As String) As String
        Return OverrideBlank(ConfigurationManager.AppSettings(key))
    End Function

    ''' <summary>
    ''' The "DORLEMEX" connection string; "" (web mode) when it is missing or empty.
    ''' </summary>
    Public Function GetConnectionString() As String
        Dim entry As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("DORLEMEX")
        If entry Is Nothing Then Return ""
        Return OverrideBlank(entry.ConnectionString)
    End Function

    Public Function FolderExists(path As String, Optional create As Boolean = False) As Boolean
        If Directory.Exists(path) Then Return True
        If create Then
            Directory.CreateDirectory(path)
            Return True
        End If
        Return False
    End Function

    Public Function XMLGetAttrValue(node As XmlNode, name As String) As String
        If node Is Nothing OrElse node.Attributes Is Nothing OrElse node.Attributes(name) Is Nothing Then Return ""
        Return node.Attributes(name).Value
    End Function

    Public Sub XMLSetAttrValue(doc As XmlDocument, element As XmlElement, name As String, value As String)
        If element.Attributes(name) Is Nothing Then element.Attributes.Append(doc.CreateAttribute(name))
        element.Attributes(name).Value = value
    End Sub

    ''' <summary>
    ''' A Guid from a Guid or its text; Guid.Empty when the value is blank or not a Guid.
    ''' </summary>
    Public Function cGUID(value As Object) As Object
        If TypeOf value Is Guid Then Return value
        Dim g As Guid
        If Guid.TryParse(OverrideBlank(value), g) Then Return g
        Return Guid.Empty
    End Function

    Public Function DBBool(value As Object) As Boolean
        Dim s As String = OverrideBlank(value).ToString().ToLower()
        Return s = "1" OrElse s = "-1" OrElse s = "true"
    End Function

    Public Function DBBoolValue(value As Boolean) As Integer
        Return If(value, 1, 0)
    End Function

    ''' <summary>
    ''' Reverses the encryption of tickets, passwords and commands: Base64 text of TripleDES (ECB,
    ''' PKCS7) under the SecurityKey setting, the key MD5-hashed when useHashing is set.
    ''' Text that does not decrypt gives "".
    ''' </summary>
    Public Function Decrypt(cipherText As String, useHashing As Boolean) As String
        Try
            Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(GetAppSetting("SecurityKey"))
            If useHashing Then
                Using md5 As New MD5CryptoServiceProvider
                    keyBytes = md5.ComputeHash(keyBytes)
                End Using
            End If
            Using tdes As New TripleDESCryptoServiceProvider
                tdes.Key = keyBytes
                tdes.Mode = CipherMode.ECB
                tdes.Padding = PaddingMode.PKCS7
                Dim data As Byte() = Convert.FromBase64String(OverrideBlank(cipherText))
                Return Encoding.UTF8.GetString(tdes.CreateDecryptor().TransformFinalBlock(data, 0, data.Length))
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function ByteString(value As String) As Byte()
        Return Encoding.GetEncoding(1252).GetBytes(value)
    End Function

    Public Function FolderSize(path As String) As Long
        If Not Directory.Exists(path) Then Return 0
        Dim size As Long = 0
        For Each f As String In Directory.GetFiles(path, "*", SearchOption.AllDirectories)
            size += New FileInfo(f).Length
        Next
        Return size
    End Function

    Public Function DBSafe(value As String) As String
        Return OverrideBlank(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Sends body to url and returns the response text; "" when the call fails, which is logged.
    ''' </summary>
    Public Function httpPostXML(url As String, body As String, timeout As Integer, method As String, contentType As String) As String
        Try
            Dim req As Net.HttpWebRequest = Net.WebRequest.Create(url)
            req.Method = method
            req.ContentType = contentType
            req.Timeout = timeout
            Dim data As Byte() = Encoding.UTF8.GetBytes(body)
            req.ContentLength = data.Length
            Using s As Stream = req.GetRequestStream()
                s.Write(data, 0, data.Length)
            End Using
            Using resp As Net.WebResponse = req.GetResponse(), sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                Return sr.ReadToEnd()
            End Using
        Catch ex As Exception
            Common.writeMessage("httpPostXML " & url & " failed: " & ex.Message, Nothing, LogLevel.Error)
            Return ""
        End Try
    End Function

End Class
