''' <summary>
''' Exercises EvdelixSyncFTP in both directions through an FTP server started on port 21 over a
''' temporary root, whose private/CPEvdelix folder receives uploads. A sender takes zips from its
''' folder, splits them into numbered pieces plus a .cpk control file in a folder named after the
''' zip, uploads part of them per Processa call and moves the zip to Processados. A receiver, whose
''' folder is named after the CNPJ, downloads the pieces, rebuilds the zip and removes both the
''' remote and local piece folders. Each test gets its own folders and server, and Dispose stops the
''' server.
''' </summary>
Public Class SyncTeste
    Implements IDisposable
    Private Const Cnpj = "12345678000199"
    Private ReadOnly RaizFtp As String = NovaPasta()
    Private ReadOnly DirFtp As String = Path.Combine(RaizFtp, "private", "CPEvdelix")
    Private ReadOnly Cliente As String = NovaPasta()
    Private ReadOnly Servidor As String = Path.Combine(NovaPasta(), Cnpj)
    Private ReadOnly Ftp As Servidor

    Public Sub New()
        Dim ini = Path.Combine(Cliente, "config.ini")
        ' The proxy password is stored through Crypt, and the sync must read it back as the plain
        ' value.
        File.WriteAllText(ini, "[Proxy]" & vbLf & "Servidor=http://proxy:3128" & vbLf & "Usuario=u" & vbLf & "Senha=" & Crypt("segredo") & vbLf)
        Inicializa("Testes", ini, "Conexao0", False)
        Directory.CreateDirectory(Servidor)
        Ftp = New Servidor("ftp_server.py", 21, RaizFtp)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ftp.Dispose()
    End Sub

    ''' <summary>
    ''' Random is seeded with the size, so the contents are repeatable; the bytes are returned for
    ''' the final comparison.
    ''' </summary>
    Private Function Zip(Nome As String, Tamanho As Integer) As Byte()
        Dim dados(Tamanho - 1) As Byte
        Call New Random(Tamanho).NextBytes(dados)
        File.WriteAllBytes(Path.Combine(Cliente, Nome), dados)
        Return dados
    End Function

    ''' <summary>Without the INI's proxy, which no test can reach.</summary>
    Private Function Sync(Pasta As String, Server As Boolean) As EvdelixSyncFTP
        Dim s As New EvdelixSyncFTP(Pasta, Server)
        s.ServidorProxy = ""
        Return s
    End Function

    <Fact>
    Public Sub ProxyVemDoIni()
        Dim s As New EvdelixSyncFTP(Cliente, False)
        Assert.Equal("http://proxy:3128", s.ServidorProxy)
        Assert.Equal("u", s.UsuarioProxy)
        Assert.Equal("segredo", s.SenhaProxy)
        ' Name is the folder with a trailing backslash.
        Assert.Equal(Cliente & "\", s.Name)
    End Sub

    <Fact>
    Public Sub ZipChegaIgualAoServidor()
        Dim nome = Cnpj & "151220261200"
        ' The 2,500,000 bytes split at 1,024,000 give full .001 and .002 pieces and a .003 of
        ' 2,500,000 − 2,048,000 = 452,000 bytes.
        Dim dados = Zip(nome & ".zip", 2500000)
        Dim envia = Sync(Cliente, False)
        Dim fim = 0
        AddHandler envia.Finalizou, Sub() fim += 1
        ' The first call uploads only .cpk and .001; Finalizou fires once and Executando is False
        ' afterwards.
        envia.Processa()
        Assert.Equal(1, fim)
        Assert.False(envia.Executando)
        Assert.True(File.Exists(Path.Combine(Cliente, "Processados", nome & ".zip")))
        Assert.Equal({nome & ".001", nome & ".cpk"}, Directory.GetFiles(Path.Combine(DirFtp, nome)).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(1024000, New FileInfo(Path.Combine(DirFtp, nome, nome & ".001")).Length)
        envia.Processa()
        envia.Processa()
        ' After the two further calls, the local piece folder is gone.
        Assert.False(Directory.Exists(Path.Combine(Cliente, nome)))
        Assert.Equal(452000, New FileInfo(Path.Combine(DirFtp, nome, nome & ".003")).Length)

        Dim recebe = Sync(Servidor, True)
        ' Receiving takes two calls: the first fetches the pieces into a local folder, and the
        ' second rebuilds the zip byte for byte and removes both piece folders.
        recebe.Processa()
        Assert.True(File.Exists(Path.Combine(Servidor, nome, nome & ".cpk")))
        recebe.Processa()
        Assert.Equal(dados, File.ReadAllBytes(Path.Combine(Servidor, nome & ".zip")))
        Assert.False(Directory.Exists(Path.Combine(DirFtp, nome)))
        Assert.False(Directory.Exists(Path.Combine(Servidor, nome)))
    End Sub

    <Fact>
    Public Sub SemFtpCpkFicaCriado()
        Dim nome = Cnpj & "151220261300"
        Zip(nome & ".zip", 1500000)
        ' With the FTP server stopped, the 1,500,000 bytes are still split into two pieces, and
        ' the .cpk lists 2, Criado and two zeros.
        Ftp.Dispose()
        Sync(Cliente, False).Processa()
        Assert.Equal({"2", "Criado", "0", "0"}, File.ReadAllLines(Path.Combine(Cliente, nome, nome & ".cpk")))
        Assert.True(File.Exists(Path.Combine(Cliente, nome, nome & ".001")))
        Assert.True(File.Exists(Path.Combine(Cliente, nome, nome & ".002")))
    End Sub

    <Fact>
    Public Sub ServidorIgnoraOutroCnpj()
        ' A receiver named after 12345678000199 must skip another CNPJ's folder and leave its
        ' files on the server.
        Dim nome = "99999999000199151220261200"
        Directory.CreateDirectory(Path.Combine(DirFtp, nome))
        File.WriteAllLines(Path.Combine(DirFtp, nome, nome & ".cpk"), {"1", "Enviado", "1", "0"})
        File.WriteAllText(Path.Combine(DirFtp, nome, nome & ".001"), "z")
        Sync(Servidor, True).Processa()
        Assert.Empty(Directory.GetFileSystemEntries(Servidor))
        Assert.True(File.Exists(Path.Combine(DirFtp, nome, nome & ".001")))
    End Sub

    <Fact>
    Public Sub ZipEmUsoFicaParaAProximaRodada()
        Dim nome = Cnpj & "151220261500"
        Zip(nome & ".zip", 2500000)
        ' An exclusive write handle makes the zip count as in use, so that call leaves it and the
        ' next call processes it.
        Using New FileStream(Path.Combine(Cliente, nome & ".zip"), FileMode.Open, FileAccess.Write, FileShare.None)
            Sync(Cliente, False).Processa()
        End Using
        Assert.True(File.Exists(Path.Combine(Cliente, nome & ".zip")))
        Sync(Cliente, False).Processa()
        Assert.True(File.Exists(Path.Combine(Cliente, "Processados", nome & ".zip")))
        Assert.True(File.Exists(Path.Combine(DirFtp, nome, nome & ".cpk")))
    End Sub

    <Fact>
    Public Sub MilPedacosVaoParaAPastaDoZip()
        Dim nome = Cnpj & "151220261600"
        Directory.CreateDirectory(Path.Combine(Cliente, nome))
        ' A .cpk announcing 1001 pieces goes with a four-digit piece extension, which must still
        ' upload into the remote folder named after the zip.
        File.WriteAllLines(Path.Combine(Cliente, nome, nome & ".cpk"), {"1001", "Criado"})
        File.WriteAllText(Path.Combine(Cliente, nome, nome & ".0001"), "z")
        Sync(Cliente, False).Processa()
        Assert.True(File.Exists(Path.Combine(DirFtp, nome, nome & ".0001")))
    End Sub
End Class
