''' <summary>
''' Checks DbFunc.Conecta against the shared SQL Server on port 11433, using an INI where Conexao0
''' names server, database Empresa and user operador, Conexao1 has no database and Conexao2 has no
''' server. The tests expect the section's database by default and an explicit database as a second
''' argument. They expect Nothing when the server or database is missing or unknown. Externo must
''' reach the CPEvdelix database, and bad SQL must surface as SqlException. With no argument,
''' Conecta uses the default section set by Inicializa, and Usuario becomes the User ID. No Externo
''' section is written to this INI, yet a working connection to CPEvdelix is expected.
''' </summary>
<Collection("Banco")>
Public Class BancoTeste
    Private ReadOnly Pasta As String = NovaPasta()

    Public Sub New()
        File.WriteAllText(Path.Combine(Pasta, "config.ini"), "[Conexao0]" & vbLf & "Servidor=127.0.0.1,11433" & vbLf & "Banco=Empresa" & vbLf & "Usuario=operador" & vbLf &
                          "[Conexao1]" & vbLf & "Servidor=127.0.0.1,11433" & vbLf & "[Conexao2]" & vbLf & "Banco=Empresa" & vbLf)
        Inicializa("Testes", Path.Combine(Pasta, "config.ini"), "Conexao0", False)
    End Sub

    Private Function Consulta(Con As SqlClient.SqlConnection, Sql As String) As Object
        Using cmd As New SqlClient.SqlCommand(Sql, Con)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub ConectaNoBancoDaSecao()
        Using con = New DbFunc().Conecta("Conexao0")
            Assert.Equal("Empresa", con.Database)
            Assert.Equal("12.345.678/0001-99", Consulta(con, "Select Top 1 EmpCgc From CadEmp Order By Codigo"))
        End Using
        Using con = New DbFunc().Conecta()
            Assert.Contains("User ID=operador", con.ConnectionString)
            Assert.Equal("Empresa", con.Database)
        End Using
        Using con = New DbFunc().Conecta("Conexao0", "CPEvdelix")
            Assert.Equal("CPEvdelix", con.Database)
        End Using
    End Sub

    <Fact>
    Public Sub SemServidorOuBancoDaNothing()
        Assert.Null(New DbFunc().Conecta("Conexao1"))
        Assert.Null(New DbFunc().Conecta("Conexao2"))
        Assert.Null(New DbFunc().Conecta("Conexao0", "BancoQueNaoExiste"))
    End Sub

    <Fact>
    Public Sub ExternoPeloNomeDoServidor()
        Using con = New DbFunc().Conecta("Externo")
            Assert.Equal("CPEvdelix", con.Database)
            Assert.IsType(Of Date)(Consulta(con, "Select getdate()"))
        End Using
    End Sub

    <Fact>
    Public Sub SqlErradoLevantaSqlException()
        Using con = New DbFunc().Conecta("Conexao0")
            Assert.Throws(Of SqlClient.SqlException)(Function() Consulta(con, "Select Nada From TabelaQueNaoExiste"))
        End Using
    End Sub
End Class
