<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The back end in web mode as the README starts it, with the service stand-in and its data file.
''' </summary>
Public Class WebFixture
    Implements IDisposable
    Public ReadOnly Server As New Server(8080, "/tmp/obtavia")

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub
End Class

<CollectionDefinition("web")>
Public Class WebCollection
    Implements ICollectionFixture(Of WebFixture)
End Class
