''' <summary>
''' Folders and stand-in servers that the tests share.
''' </summary>
Public Module Ambiente
    Public ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))

    Public Function NovaPasta() As String
        Dim pasta = Path.Combine(Path.GetTempPath(), "testes-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(pasta)
        Return pasta
    End Function
End Module

''' <summary>
''' A stand-in of stubs/ started with Debian's Python, ready once its port answers.
''' </summary>
Public Class Servidor
    Implements IDisposable
    Private ReadOnly Processo As Process

    Public Sub New(Script As String, Porta As Integer, Argumentos As String)
        If Responde(Porta) Then Throw New InvalidOperationException("Port " & Porta & " is taken by another server.")
        Processo = Process.Start(New ProcessStartInfo("/usr/bin/python3", Path.Combine(Raiz, "stubs", Script) & " " & Argumentos) With {.UseShellExecute = False})
        For i = 1 To 100
            If Responde(Porta) Then Return
            Threading.Thread.Sleep(100)
        Next
    End Sub

    Private Shared Function Responde(Porta As Integer) As Boolean
        Try
            Using c As New Net.Sockets.TcpClient("127.0.0.1", Porta)
            End Using
            Return True
        Catch ex As Net.Sockets.SocketException
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Processo.HasExited Then Processo.Kill()
        Processo.WaitForExit()
    End Sub
End Class

''' <summary>
''' The SQL Server stand-in, started once for the tests that use it, with the central schema and
''' the example's company database (Empresa) loaded.
''' </summary>
Public Class BancoFixture
    Implements IDisposable
    Private ReadOnly Tds As New Servidor("tds_server.py", 11433, NovaPasta() &
        " --carrega CPEvdelix=" & Path.Combine(Raiz, "CPEvdelixClienteEngine", "sql", "CPEvdelix.sql") &
        " --carrega Empresa=" & Path.Combine(Raiz, "exemplo", "empresa.sql"))

    Public Sub New()
        ' A failed connection of an earlier test leaves the pool refusing for a while.
        SqlClient.SqlConnection.ClearAllPools()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Tds.Dispose()
        SqlClient.SqlConnection.ClearAllPools()
    End Sub
End Class

<CollectionDefinition("Banco")>
Public Class BancoColecao
    Implements ICollectionFixture(Of BancoFixture)
End Class
