''' <summary>
''' Drives CPEvdelixCliente.TestaSessao against the shared SQL Server and checks what it leaves
''' behind. That means rows in the central Clientes, Config and Processos tables, read through the
''' Externo connection, and zip backups named after the CNPJ in a per-test folder. Each test starts
''' from a fresh INI and emptied central tables holding one active client with no manual backup
''' pending. Because the tables are shared, the tests rely on the assembly-wide setting that
''' disables parallel runs. The INI is changed through SetINISessao before a client is created, and
''' TestaSessao gets chosen times to steer the daily, interval and manual backup paths.
''' </summary>
<Collection("Banco")>
Public Class ClienteTeste
    Private Const Cnpj = "12345678000199"
    Private ReadOnly Pasta As String = NovaPasta()
    Private ReadOnly Backup As String = Path.Combine(Pasta, "backup")
    Private ReadOnly Ini As String = Path.Combine(Pasta, "config.ini")

    ''' <summary>
    ''' The single Clientes row uses the CNPJ that the Empresa database holds as 12.345.678/0001-99,
    ''' written without punctuation.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Backup)
        ' Sets up a daily backup (TipoBkp=0) at 08:00 into the Backup folder, with OffLine=0 so
        ' the client starts online.
        File.WriteAllText(Ini, "[Log]" & vbLf & "OffLine=0" & vbLf & "[Conexao0]" & vbLf & "Servidor=127.0.0.1,11433" & vbLf & "Banco=Empresa" & vbLf &
                          "CaminhoBK=" & Backup & vbLf & "CaminhoBKExterno=" & vbLf & "HoraBK=08:00" & vbLf & "TipoBkp=0" & vbLf)
        Inicializa("Testes", Ini, "Conexao0", False)
        Executa("Delete From Clientes")
        Executa("Delete From Config")
        Executa("Delete From Processos")
        Executa("Insert Into Clientes (CNPJ, Ativo, FazBackup) values (@p0, 1, 0)", Cnpj)
    End Sub

    Private Sub Executa(Sql As String, ParamArray Valores() As Object)
        Using con = New DbFunc().Conecta("Externo"), cmd As New SqlClient.SqlCommand(Sql, con)
            For i = 0 To Valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, Valores(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reads every row of the table into a dictionary keyed by column name, keeping column order,
    ''' which later positional checks on Config rely on.
    ''' </summary>
    Private Function Linhas(Tabela As String) As List(Of Dictionary(Of String, Object))
        Dim lista As New List(Of Dictionary(Of String, Object))
        Using con = New DbFunc().Conecta("Externo"), cmd As New SqlClient.SqlCommand("Select * From " & Tabela, con), rd = cmd.ExecuteReader()
            While rd.Read()
                lista.Add(Enumerable.Range(0, rd.FieldCount).ToDictionary(Function(i) rd.GetName(i), Function(i) rd.GetValue(i)))
            End While
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Single throws unless exactly one client row exists, which the constructor sets up.
    ''' </summary>
    Private Function Cliente() As Dictionary(Of String, Object)
        Return Linhas("Clientes").Single()
    End Function

    ''' <summary>
    ''' Only zips whose names start with this CNPJ are counted; files of other CNPJs in the folder
    ''' are ignored.
    ''' </summary>
    Private Function Zips() As String()
        Return Directory.GetFiles(Backup, Cnpj & "*.zip")
    End Function

    <Fact>
    Public Sub InicioPingEConfigNova()
        Dim c As New CPEvdelixCliente
        c.Tempo = 5
        Assert.False(c.getOffLine)
        c.TestaSessao("Conexao0", Today.AddHours(12), 0)
        Dim cli = Cliente()
        Assert.IsType(Of Date)(cli("UltimoPing"))
        Assert.Equal(False, cli("SyncAberto"))
        Dim config = Linhas("Config").Single()
        ' The nine columns after the first must mirror the section name, server, database, both
        ' backup paths, HoraBK and TipoBkp from the INI.
        Assert.Equal({Cnpj, "Conexao0", "127.0.0.1,11433", "Empresa", "", Backup, False, "08:00", 0}, config.Values.Skip(1).Take(9).ToArray())
        ' Noon is not the 08:00 of HoraBK, so no daily backup runs.
        Assert.Empty(Zips())
        ' Setting OffLine=1 in the INI makes a newly created client report offline.
        SetINISessao("Log", "OffLine", "1")
        Assert.True(New CPEvdelixCliente().getOffLine)
    End Sub

    <Fact>
    Public Sub BackupPorIntervalo()
        SetINISessao("Conexao0", "TipoBkp", "1")
        SetINISessao("Conexao0", "HoraBK", "06:00")
        Dim c As New CPEvdelixCliente
        ' With TipoBkp=1 and HoraBK at 06:00, two calls five hours apart leave exactly one zip.
        c.TestaSessao("Conexao0", Now, 0)
        c.TestaSessao("Conexao0", Now.AddHours(5), 0)
        Dim zip = Zips().Single()
        ' The name is the CNPJ followed by twelve digits.
        Assert.Matches(Cnpj & "\d{12}\.zip$", zip)
        Dim bak = Path.Combine(Pasta, "bak")
        Assert.True(descompactaArquivo(zip, bak))
        ' The unzipped backup starts with the SQLite file header.
        Assert.Equal("SQLite format 3", Text.Encoding.ASCII.GetString(File.ReadAllBytes(bak), 0, 15))
        Dim cli = Cliente()
        ' After success, Status and UltimoProcesso are both 2, and TamanhoUltimoArquivo holds the
        ' zip size in bytes as a Double.
        Assert.Equal({2, 2, "Backup Executado com Sucesso", CDbl(New FileInfo(zip).Length)}, {cli("Status"), cli("UltimoProcesso"), cli("Msg"), cli("TamanhoUltimoArquivo")})
        Dim proc = Linhas("Processos").Single()
        ' The Processos row stores the zip's base name with a .Zip extension, and the same start
        ' and end times as the client row.
        Assert.Equal({"BACKUP", Path.GetFileNameWithoutExtension(zip) & ".Zip", "Conexao0", cli("DataFimBkp"), cli("DataIniBkp")}, {proc("Descricao"), proc("Arquivo"), proc("Conexao"), proc("Fim"), proc("Inicio")})
    End Sub

    <Fact>
    Public Sub BackupDiarioSoNoMinutoEUmaVez()
        Dim c As New CPEvdelixCliente
        ' 07:59 is before HoraBK, so nothing runs; 08:00 and 08:00:30 fall in the same minute and
        ' yield only one zip and one Processos row.
        c.TestaSessao("Conexao0", Today.AddHours(7).AddMinutes(59), 0)
        Assert.Empty(Zips())
        c.TestaSessao("Conexao0", Today.AddHours(8), 0)
        c.TestaSessao("Conexao0", Today.AddHours(8).AddSeconds(30), 0)
        Assert.Single(Zips())
        Assert.Single(Linhas("Processos"))
    End Sub

    <Fact>
    Public Sub BackupManualPedidoNaCentral()
        ' FazBackup=1 in the central table requests a manual backup, which runs at noon regardless
        ' of HoraBK and is then reset to False.
        Executa("Update Clientes Set FazBackup = 1 Where CNPJ = @p0", Cnpj)
        Dim c As New CPEvdelixCliente
        c.Tempo = 5
        c.TestaSessao("Conexao0", Today.AddHours(12), 0)
        Assert.Single(Zips())
        Dim cli = Cliente()
        Assert.Equal(False, cli("FazBackup"))
        ' The success message and the manual-request note are joined with a semicolon.
        Assert.StartsWith("Backup Executado com Sucesso;Solicitado Backup Manual ", cli("Msg"))
    End Sub

    <Fact>
    Public Sub ConfigAlteradaSoConfirmadaComErro()
        Dim c As New CPEvdelixCliente
        c.Tempo = 5
        ' The first call stores the Config row; changing HoraBK locally afterwards makes the next
        ' call report status 3 while Config keeps 08:00.
        c.TestaSessao("Conexao0", Today.AddHours(12), 0)
        Dim data As Date = Linhas("Config").Single()("Data")
        SetINISessao("Conexao0", "HoraBK", "09:00")
        c.TestaSessao("Conexao0", Today.AddHours(12), 0)
        Dim config = Linhas("Config").Single()
        Dim cli = Cliente()
        Assert.Equal({3, "Arquivo config.ini alterado;HoraBK alterado de: 08:00 para: 09:00;Alteração não confirmada"}, {cli("Status"), cli("Msg")})
        Assert.Equal("08:00", config("HoraBK"))
        ' Data still moves forward even though the change is not confirmed.
        Assert.True(config("Data") > data)
        ' Once the central side sets Erro=1, the next call confirms, sets status 1, stores 09:00
        ' and clears Erro.
        Executa("Update Config Set Erro = 1")
        c.TestaSessao("Conexao0", Today.AddHours(12), 0)
        config = Linhas("Config").Single()
        cli = Cliente()
        Assert.Equal({1, "Arquivo config.ini alterado;HoraBK alterado de: 08:00 para: 09:00;Alteração confirmada"}, {cli("Status"), cli("Msg")})
        Assert.Equal({"09:00", False}, {config("HoraBK"), config("Erro")})
    End Sub

    <Fact>
    Public Sub BackupComFalhaMarcaErro()
        ' A missing CaminhoBK folder makes the interval backup fail, which must show as status 3
        ' and a message starting with "Erro: ".
        SetINISessao("Conexao0", "CaminhoBK", Path.Combine(Pasta, "ausente"))
        SetINISessao("Conexao0", "TipoBkp", "1")
        Call New CPEvdelixCliente().TestaSessao("Conexao0", Now, 0)
        Dim cli = Cliente()
        Assert.Equal(3, cli("Status"))
        Assert.StartsWith("Erro: ", cli("Msg"))
    End Sub

    <Fact>
    Public Sub CnpjInativoNaoTocaACentral()
        Executa("Update Clientes Set Ativo = 0")
        SetINISessao("Conexao0", "TipoBkp", "1")
        Dim c As New CPEvdelixCliente
        c.Tempo = 5
        ' With the client inactive, the client reports offline, still writes the local zip, and
        ' leaves Clientes, Processos and Config untouched.
        Assert.True(c.getOffLine)
        c.TestaSessao("Conexao0", Now, 0)
        Assert.Single(Zips())
        Dim cli = Cliente()
        ' DBNull is mapped to Nothing so the three columns can be compared as empty.
        Assert.Equal({Nothing, Nothing, Nothing}, {cli("UltimoPing"), cli("Status"), cli("Msg")}.Select(Function(v) If(IsDBNull(v), Nothing, v)))
        Assert.Empty(Linhas("Processos"))
        Assert.Empty(Linhas("Config"))
    End Sub

    <Fact>
    Public Sub QtdArqApagaOsMaisVelhos()
        ' With QTDARQ=2, two pre-made zips plus the 08:00 backup make three for this CNPJ, so the
        ' oldest is deleted and the other CNPJ's zip stays.
        SetINISessao("Conexao0", "QTDARQ", "2")
        For Each nome In {Cnpj & "010120260000.zip", Cnpj & "020120260000.zip", "99999999000199010120260000.zip"}
            File.WriteAllText(Path.Combine(Backup, nome), "z")
            ' The pauses give each file a distinct timestamp, so their age order is defined.
            Threading.Thread.Sleep(50)
        Next
        Call New CPEvdelixCliente().TestaSessao("Conexao0", Today.AddHours(8), 0)
        Assert.Equal(2, Zips().Length)
        Assert.False(File.Exists(Path.Combine(Backup, Cnpj & "010120260000.zip")))
        Assert.True(File.Exists(Path.Combine(Backup, "99999999000199010120260000.zip")))
    End Sub

    <Fact>
    Public Sub PegaDataECopiarArq()
        Dim c As New CPEvdelixCliente
        ' PegaData must return a time within five seconds of the local clock.
        Assert.InRange(c.PegaData(), Now.AddSeconds(-5), Now.AddSeconds(5))
        File.WriteAllText(Path.Combine(Pasta, "a.zip"), "novo")
        File.WriteAllText(Path.Combine(Pasta, "b.zip"), "velho")
        c.CopiarArq(Path.Combine(Pasta, "a.zip"), Path.Combine(Pasta, "c.zip"))
        ' Without the third argument, an existing target is left unchanged; passing True
        ' overwrites it.
        c.CopiarArq(Path.Combine(Pasta, "a.zip"), Path.Combine(Pasta, "b.zip"))
        Assert.Equal("novo", File.ReadAllText(Path.Combine(Pasta, "c.zip")))
        Assert.Equal("velho", File.ReadAllText(Path.Combine(Pasta, "b.zip")))
        c.CopiarArq(Path.Combine(Pasta, "a.zip"), Path.Combine(Pasta, "b.zip"), True)
        Assert.Equal("novo", File.ReadAllText(Path.Combine(Pasta, "b.zip")))
    End Sub
End Class

Public Class ClienteSemBancoTeste
    <Fact>
    Public Sub PegaDataSemCentralDaHoraLocal()
        ' There is no INI file and no central database here, yet PegaData still returns local
        ' time.
        Inicializa("Testes", Path.Combine(NovaPasta(), "config.ini"), "Conexao0", False)
        Assert.InRange(New CPEvdelixCliente().PegaData(), Now.AddSeconds(-5), Now.AddSeconds(5))
    End Sub

    <Fact>
    Public Sub SemCentralBackupDiarioSegue()
        Dim pasta = NovaPasta()
        File.WriteAllText(Path.Combine(pasta, "config.ini"), "[Conexao0]" & vbLf & "Servidor=127.0.0.1,11434" & vbLf & "Banco=Empresa" & vbLf &
                          "CaminhoBK=" & pasta & vbLf & "HoraBK=08:00" & vbLf & "TipoBkp=0" & vbLf)
        Inicializa("Testes", Path.Combine(pasta, "config.ini"), "Conexao0", False)
        ' A second server on port 11434 loads only Empresa, yet the 08:00 daily backup must still
        ' produce the zip.
        Using New Servidor("tds_server.py", 11434, NovaPasta() & " --porta 11434 --carrega Empresa=" & Path.Combine(Raiz, "exemplo", "empresa.sql"))
            Dim c As New CPEvdelixCliente
            c.Tempo = 5
            c.TestaSessao("Conexao0", Today.AddHours(8), 0)
        End Using
        Assert.Single(Directory.GetFiles(pasta, "12345678000199*.zip"))
    End Sub
End Class
