' Serves as an abstract base for WebDAV method handlers that either forward a request to a wrapped
' original handler, reject it with status 403, or do nothing. Derived classes set the process and
' forbidden flags, calling initRequest first to clear both, and ProcessRequest then acts on them.
' Assigning DORLEMEX also fills the shared sec field, and logging goes through a common writer
' tied to that interface.
Imports System.Web
Imports ITHit.WebDAV.Server
Imports ITHit.WebDAV.Logger
Public MustInherit Class DORLEMEXMethodHandler
    Implements IMethodHandler
    Protected m_originalHandler As IMethodHandler
    Protected u As Utilities = New Utilities()
    Protected sec As Security

    Protected process As Boolean

    Protected forbidden As Boolean

    Public engine As WDEngine
    Private _DORLEMEX As DORLEMEXInterface
    Public Property DORLEMEX() As DORLEMEXInterface
        Get
            Return Me._DORLEMEX
        End Get
        Set(ByVal value As DORLEMEXInterface)
            Me._DORLEMEX = value
            ' sec stays Nothing until DORLEMEX is assigned.
            Me.sec = Me.DORLEMEX.sec
        End Set
    End Property
    Protected Overloads Sub writeMessage(message As String, Optional level As LogLevel = LogLevel.Debug)
        ObtaVia.Common.writeMessage(message, DORLEMEX, level)
    End Sub
    Public WriteOnly Property OriginalHandler() As IMethodHandler Implements IMethodHandler.OriginalHandler
        Set(ByVal value As IMethodHandler)
            Me.m_originalHandler = value
        End Set
    End Property
    Public Overridable Sub ProcessRequest(request As Request, response As IResponse, item As IHierarchyItem) Implements IMethodHandler.ProcessRequest
        ' Forbidden is checked first, so a request with both flags set gets 403 and never reaches
        ' the original handler.
        If forbidden Then
            writeMessage("DORLEMEXMethodHandler: Forbidden")
            HttpContext.Current.Response.StatusCode = 403
        Else
            writeMessage("DORLEMEXMethodHandler: Process = " & process.ToString())
            ' With neither flag set, the request is left unanswered by this handler.
            If process Then
                writeMessage("Item is Nothing? " & (item Is Nothing).ToString())
                ' OriginalHandler must be assigned before this runs.
                m_originalHandler.ProcessRequest(request, response, item)
                writeMessage("ProcessRequest complete")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing both flags makes "neither forward nor forbid" the default for each request.
    ''' </summary>
    Protected Sub initRequest()
        process = False
        forbidden = False
    End Sub

End Class
