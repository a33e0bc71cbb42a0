<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Checks the shared helpers: INI access, event logging, gzip, text cleanup, Crypt, in-use checks
''' and old-backup cleanup.
''' </summary>
Public Class UtilTeste
    Private ReadOnly Pasta As String = Ambiente.NovaPasta()

    Public Sub New()
        ' Each test initializes against its own folder, even before any INI file exists there.
        Inicializa("Testes", Path.Combine(Pasta, "config.ini"), "Conexao0", False)
    End Sub

    Private Function Registrado(Texto As String) As Boolean
        ' Searches the Windows Application event log for any entry containing the text.
        Return New EventLog("Application").Entries.Cast(Of EventLogEntry).Any(Function(e) e.Message.Contains(Texto))
    End Function

    <Fact>
    Public Sub IniLidoEEscrito()
        Dim ini = Path.Combine(Pasta, "config.ini")
        ' Keys and values come back trimmed, and the semicolon inside the value is kept.
        File.WriteAllText(ini, "[Log]" & vbLf & "Gera=0" & vbLf & "[Conexao3]" & vbLf & " servidor = srv ; x " & vbLf & "CaminhoRPT=rel" & vbLf & "[Outra]" & vbLf & "a=b" & vbLf)
        Inicializa("Testes", ini, "Conexao3", False)
        ' GetINIConfig reads from the section passed to Inicializa, here Conexao3.
        Assert.Equal("srv ; x", GetINIConfig("Servidor", ""))
        Assert.Equal("rel", getCaminhoRPT())
        Assert.Equal("padrao", GetINISessao("Conexao3", "Banco", "padrao"))
        Assert.Equal("", GetINISessao("Ausente", "Banco", ""))
        ' SetINIConfig writes into that same section, SetINISessao can create a new section, and
        ' lookups ignore the case of section and key names.
        SetINIConfig("Banco", "Emp")
        SetINISessao("Conexao3", "Servidor", "novo")
        SetINISessao("Nova", "Chave", "Valor")
        Assert.Equal("Emp", GetINISessao("conexao3", "banco", ""))
        Assert.Equal("novo", GetINIConfig("Servidor", ""))
        Assert.Equal("Valor", GetINI(ini, "Nova", "Chave", ""))
        Assert.Equal("b", GetINISessao("Outra", "a", ""))
        ' WriteProfile writes to a different file, which did not exist before.
        WriteProfile("Outro", "Chave", "x", Path.Combine(Pasta, "novo.ini"))
        Assert.Equal("x", GetINI(Path.Combine(Pasta, "novo.ini"), "Outro", "Chave", ""))
    End Sub

    <Fact>
    Public Sub LogSoComGeraOuErro()
        Dim ini = Path.Combine(Pasta, "config.ini")
        File.WriteAllText(ini, "[Log]" & vbLf & "Gera=0" & vbLf)
        Inicializa("Testes", ini, "Conexao0", False)
        Dim marca = Guid.NewGuid.ToString
        ' With Gera=0, Mensagem is not logged but Erro is; after Gera=1 and a fresh Inicializa,
        ' messages are logged.
        Mensagem("sem log " & marca)
        Erro(New Exception("falha " & marca), "Teste")
        Assert.False(Registrado("sem log " & marca))
        Assert.True(Registrado("falha " & marca))
        SetINISessao("Log", "Gera", "1")
        Inicializa("Testes", ini, "Conexao0", False)
        Mensagem("com log " & marca)
        Assert.True(Registrado("com log " & marca))
    End Sub

    <Fact>
    Public Sub CompactaEDescompacta()
        Dim original = Path.Combine(Pasta, "a.bak")
        ' dados(100000) holds 100,001 bytes.
        Dim dados(100000) As Byte
        Call New Random(1).NextBytes(dados)
        File.WriteAllBytes(original, dados)
        Assert.True(compactaArquivo(original, Path.Combine(Pasta, "a.gz")))
        Assert.True(descompactaArquivo(Path.Combine(Pasta, "a.gz"), Path.Combine(Pasta, "b.bak")))
        Assert.Equal(dados, File.ReadAllBytes(Path.Combine(Pasta, "b.bak")))
        ' A file that is not gzip fails to decompress and returns False, and a missing source
        ' makes compaction return False.
        Assert.False(descompactaArquivo(original, Path.Combine(Pasta, "c.bak")))
        Assert.False(compactaArquivo(Path.Combine(Pasta, "ausente"), Path.Combine(Pasta, "d.gz")))
    End Sub

    <Fact>
    Public Sub TextoLimpoECripto()
        ' The slash, semicolon and exclamation mark are dropped, while dots, hyphen, space and
        ' underscore stay.
        Assert.Equal("12.345.678-9 ab_c", LimpaSujeiraTexto("12.345.678/-9 a;b_c!"))
        Assert.NotEqual("senha", Crypt("senha"))
        ' Applying Crypt twice returns the original text.
        Assert.Equal("senha", Crypt(Crypt("senha")))
    End Sub

    <Fact>
    Public Sub ArquivoEProgramaEmUso()
        Dim arq = Path.Combine(Pasta, "uso.txt")
        File.WriteAllText(arq, "x")
        ' An open handle with FileShare.None makes the file count as in use; once it is closed,
        ' the file is free.
        Using fs = New FileStream(arq, FileMode.Open, FileAccess.Read, FileShare.None)
            Assert.True(ArquivoEmUso(arq))
        End Using
        Assert.False(ArquivoEmUso(arq))
        ' The process is found by name.
        Assert.True(ProgramaAtivo(Process.GetCurrentProcess().ProcessName))
        Assert.False(ProgramaAtivo("ProgramaQueNaoExiste"))
    End Sub

    <Fact>
    Public Sub ExcluiVelhosGuardaSeteDatas()
        Const Cnpj = "12345678000199"
        ' Creates nine files of this CNPJ aged one to nine days, and seven files of another CNPJ.
        For d = 1 To 9
            Dim arq = Path.Combine(Pasta, Cnpj & d & ".zip")
            File.WriteAllText(arq, "z")
            File.SetLastWriteTime(arq, Today.AddDays(-d))
        Next
        For d = 1 To 7
            Dim arq = Path.Combine(Pasta, "99999999000199" & d & ".zip")
            File.WriteAllText(arq, "z")
            File.SetLastWriteTime(arq, Today.AddDays(-d))
        Next
        ' Only this CNPJ's seven newest files, days 1 to 7, remain; Substring(14) strips the
        ' 14-digit CNPJ, and the other CNPJ, already at seven files, keeps them all.
        ExcluiArquivosVelhos(Pasta)
        Assert.Equal({"1", "2", "3", "4", "5", "6", "7"}, Directory.GetFiles(Pasta, Cnpj & "*").Select(Function(f) Path.GetFileNameWithoutExtension(f).Substring(14)).OrderBy(Function(n) n))
        Assert.Equal(7, Directory.GetFiles(Pasta, "99999999000199*").Length)
    End Sub
End Class
