' Sets up file logging when the web application starts and makes sure the IIS request filter in
' the application's Web.config allows double escaping. Logging is configured first, so the start
' message, the version check and any failure while editing Web.config all go to the log file. The
' Web.config edit is read-modify-write and saves only when the attribute actually changes. The
' other event handlers are empty.
Imports System.Web
Imports System.Xml

Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Dim utils As New Utilities
        ' The log folder is the text before the last path separator, so "logs\dav.log" gives "logs";
        ' with no separator the index is -1 and no folder is checked.
        Dim index As Integer = logFilePath.LastIndexOf(IO.Path.DirectorySeparatorChar)
        If (index >= 0 And index < logFilePath.Length) Then
            Dim logFolder As String = logFilePath.Substring(0, index)
            ' Only a path that contains a separator reaches here, so a bare file name never
            ' triggers a folder check.
            utils.FolderExists(logFolder, True)
        End If
        ' Log level is set before LogFile and before the first writeMessage, so even the start
        ' message is filtered at the chosen level: everything when isDebug is set, errors only
        ' otherwise.
        ITHit.WebDAV.Logger.FileLogger.Level = IIf(isDebug, ITHit.WebDAV.Logger.LogLevel.ALL, ITHit.WebDAV.Logger.LogLevel.ERROR)
        ITHit.WebDAV.Logger.FileLogger.LogFile = logFilePath
        Dim DORLEMEX As New DORLEMEXInterface
        writeMessage("Application starting", DORLEMEX, ITHit.WebDAV.Logger.LogLevel.DEBUG)
        DORLEMEX.checkVersion()
        ' Ensure IIS Web.config has allowDoubleEscaping="true"
        Try
            ' Builds the path of Web.config in the application's physical root folder.
            Dim webConfigPath As String = utils.EndsWith(HttpRuntime.AppDomainAppPath, IO.Path.DirectorySeparatorChar) & "Web.config"
            ' If there is no Web.config, the method skips the edit and does not create one.
            If (IO.File.Exists(webConfigPath)) Then
                Dim webConfig As New XmlDocument
                webConfig.Load(webConfigPath)
                Dim save As Boolean = False
                ' Only the first system.webServer/security/requestFiltering element is changed; if
                ' any level is missing or the attribute is already "true", nothing is changed and the file is not saved.
                Dim nodeList As XmlNodeList = webConfig.GetElementsByTagName("system.webServer")
                If (nodeList IsNot Nothing) Then
                    If (nodeList.Count > 0) Then
                        ' GetElementsByTagName searches all descendants, so at each level the
                        ' first match in document order is taken, even if it is nested deeper than
                        ' a direct child.
                        Dim element As XmlElement = nodeList(0)
                        If (element IsNot Nothing) Then
                            nodeList = element.GetElementsByTagName("security")
                            If (nodeList IsNot Nothing) Then
                                If (nodeList.Count > 0) Then
                                    element = nodeList(0)
                                    If (element IsNot Nothing) Then
                                        nodeList = element.GetElementsByTagName("requestFiltering")
                                        If (nodeList IsNot Nothing) Then
                                            If (nodeList.Count > 0) Then
                                                element = nodeList(0)
                                                ' The check is an exact, case-sensitive string
                                                ' match, so a value such as "True" is also rewritten
                                                ' to "true".
                                                If (element IsNot Nothing) AndAlso element.GetAttribute("allowDoubleEscaping") <> "true" Then
                                                    utils.XMLSetAttrValue(webConfig, element, "allowDoubleEscaping", "true")
                                                    save = True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                If (save) Then
                    ' Saving Web.config normally makes ASP.NET restart the application; on the
                    ' next start the attribute already reads "true", so it is not saved again.
                    webConfig.Save(webConfigPath)
                End If
            End If
        Catch ex As Exception
            ' Any failure to load, parse or save is logged and swallowed, so application start
            ' still completes.
            writeMessage("Error updating WebDAV Web.config: " & ex.Message, DORLEMEX, ITHit.WebDAV.Logger.LogLevel.DEBUG)
        End Try
    End Sub

    ''' <summary>
    ''' Application start is the only event that does any work.
    ''' </summary>
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

End Class
