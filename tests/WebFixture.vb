<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The back end in web mode as the README starts it, with the service stand-in and its data file,
''' on ports and a data folder of its own; its LogFile is in a folder that only the application makes.
''' </summary>
Public Class WebFixture
    Implements IDisposable
    Public ReadOnly Server As New Server(8180, "/tmp/obtavia-web", New Dictionary(Of String, String) From {{"LogFile", "/tmp/obtavia-web/applogs/dav.log"}}, servicePort:=8181)

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("web")>
Public Class WebCollection
    Implements ICollectionFixture(Of WebFixture)
End Class
