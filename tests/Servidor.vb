Imports System.IO

''' <summary>
''' Starts the SQL Server stand-in in the test process, on a fresh database made from the script,
''' at localhost:1433 where My.Settings points.
''' </summary>
Public Class ServidorFixture
    Implements IDisposable

    Private ReadOnly _Fitxer As String = Path.Combine(Path.GetTempPath(), "FensaDex-" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly _Servidor As SqlServer.Servidor

    Public Sub New()
        _Servidor = New SqlServer.Servidor(_Fitxer, Path.Combine(AppContext.BaseDirectory, "FensaDex.sql"))
        ' As wLogin does at the start, with the script's user.
        Generic.UsuariActiu = New Usuari().ComprovaUsuari("admin", "admin")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _Servidor.Atura()
    End Sub
End Class

<CollectionDefinition("Servidor")>
Public Class ServidorCollection
    Implements ICollectionFixture(Of ServidorFixture)
End Class
