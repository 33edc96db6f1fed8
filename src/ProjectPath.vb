' Holds a parsed project location and the folder-naming settings used to read project folders.
' ProjectPath keeps the pieces of a path and gives its last segment as fileName. FolderOptions
' loads client and project folder options and separators from app settings through Utilities and
' uses them to pull a project number out of a folder name.
#Region "Project path class"
Public Class ProjectPath
    Public clientID As String = ""
    Public projectNumber As String = ""
    Public projectFolderName As String = ""
    Public path As String = ""
    Public ReadOnly Property fileName As String
        Get
            ' With no slash the index is -1, so the whole path is returned; "a/b/c.txt" gives
            ' "c.txt" and a path ending in "/" gives "".
            Dim lastSlash As Integer = path.LastIndexOf("/")
            If lastSlash < path.Length Then
                Return path.Substring(lastSlash + 1)
            End If
            Return ""
        End Get
    End Property
End Class
#End Region

#Region "Folder options class"
Public Class FolderOptions
    Public Const SEPARATOR_SPACE As String = " "
    Public Const SEPARATOR_DASH As String = "-"
    Public Const SEPARATOR_SPACE_DASH As String = " - "
    Public Enum ClientOption
        NOT_USED = -1
        ID = 0
        NAME = 1
        ID_NAME = 2
    End Enum
    Public clientFolder As ClientOption = ClientOption.ID
    Public clientSeparator As String = SEPARATOR_DASH

    Public Enum ProjectOption
        NUMBER = 0
        NUMBER_NAME = 1
    End Enum
    Public projectFolder As ProjectOption = ProjectOption.NUMBER
    Public projectSeparator As String = SEPARATOR_DASH

    Private u As New Utilities

    Public Sub New()
        ' A blank or non-numeric setting falls back to 0 (ID here, NUMBER for the project option),
        ' because OverrideBlank returns the default when conversion fails.
        clientFolder = u.OverrideBlank(u.GetAppSetting("ClientFolderOption"), 0&, "")
        clientSeparator = u.OverrideBlank(u.GetAppSetting("ClientFolderSeparator"), SEPARATOR_DASH)
        projectFolder = u.OverrideBlank(u.GetAppSetting("ProjectFolderOption"), 0&, "")
        projectSeparator = u.OverrideBlank(u.GetAppSetting("ProjectFolderSeparator"), SEPARATOR_DASH)
    End Sub

    Public Function getProjectNumber(project As String) As String
        If projectFolder = ProjectOption.NUMBER Then
            Return project
        Else
            ' With NUMBER_NAME and the default dash separator, "1042-Office" yields "1042".
            Dim p() As String = project.Split(projectSeparator)
            If p.Length >= 1 Then
                Return p(0)
            End If
        End If
        Return project
    End Function

    Public ReadOnly Property optionsString As String
        Get
            Return "|" & clientFolder & "|" & clientSeparator & "|" & projectFolder & "|" & projectSeparator
        End Get
    End Property
End Class
#End Region
