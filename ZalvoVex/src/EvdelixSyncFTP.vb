' Moves zip files from a client folder to a server folder through an FTP server, one piece of at
' most TamanhoMax bytes at a time. In client mode, Processa splits each zip in the root into
' numbered pieces plus a .cpk control file in a subfolder and moves the zip to Processados. It
' then uploads the .cpk and one piece per run into an FTP folder named after the file. In server
' mode, it finds matching FTP folders, downloads the .cpk and then the pieces, writes each piece
' at its offset into a .zip.bts file, renames that to .zip after the last piece and deletes the
' FTP folder. The .cpk lines (piece count, status, pieces uploaded, pieces downloaded) carry
' progress between runs, so an interrupted run resumes where it stopped.
Imports System.IO
Imports System.Net

Public Class EvdelixSyncFTP
    ''' <summary>
    ''' True only while Executa runs; it is read through Executando.
    ''' </summary>
    Private mExecutando As Boolean = False
    ''' <summary>
    ''' Chosen once in New; it decides which root below is filled and which half of the pipeline
    ''' Executa runs.
    ''' </summary>
    Private ModoServer As Boolean
    ''' <summary>
    ''' Only one of the two roots is set by New, and both end with a backslash because paths are
    ''' built by plain concatenation.
    ''' </summary>
    Private DirRaizCliente As String
    Private DirRaizServidor As String
    Private Const UsuarioFTP As String = "<FTP_USER>"
    Private Const SenhaFTP As String = "<FTP_PASSWORD>"
    ''' <summary>
    ''' Base URL ending in "/"; remote folders are created directly under it, one per split file,
    ''' and are named after the file's base name.
    ''' </summary>
    Private Const DirRaizFTP As String = "ftp://ftp.sync-server.example/private/CPEvdelix/"
    ''' <summary>
    ''' Piece size in bytes for splitting, and also the stride used to place pieces in the .bts file
    ''' and to work out piece counts from its length, so both sides must use the same value.
    ''' </summary>
    Private Const TamanhoMax As Int64 = 1024000 'Um Megabyte
    Private mUsuarioProxy As String = String.Empty
    Private mSenhaProxy As String = String.Empty
    Private mServidorProxy As String = String.Empty

    Public Property ServidorProxy() As String
        Get
            Return mServidorProxy
        End Get
        Set(ByVal value As String)
            mServidorProxy = value
        End Set
    End Property

    Public Property UsuarioProxy() As String
        Get
            Return mUsuarioProxy
        End Get
        Set(ByVal value As String)
            mUsuarioProxy = value
        End Set
    End Property

    Public Property SenhaProxy() As String
        Get
            Return mSenhaProxy
        End Get
        Set(ByVal value As String)
            mSenhaProxy = value
        End Set
    End Property

    ''' <summary>
    ''' Called from New, so the proxy settings apply to every request made afterwards; the
    ''' properties can still replace them later.
    ''' </summary>
    Public Sub CarregaProxy()
        ServidorProxy = GetINISessao("Proxy", "Servidor", String.Empty)
        UsuarioProxy = GetINISessao("Proxy", "Usuario", String.Empty)
        SenhaProxy = Crypt(GetINISessao("Proxy", "Senha", String.Empty))
    End Sub

    ''' <summary>
    ''' Uploads one local file to DirRaizFTP/&lt;base&gt;/&lt;name&gt;, creating the remote folder
    ''' on first use. For example, "data.cpk" and "data.001" both go into "data/". It returns False
    ''' when the folder can't be created or when any step throws.
    ''' </summary>
    Private Function EnviaFTP(ByVal arquivoOrigem As String, ByVal Secao As String) As Boolean
        Dim infoOrigem As New IO.FileInfo(arquivoOrigem)
        Dim nomeArquivo As String = infoOrigem.Name
        ' The last extension is dropped. For example, "data.007" and "data.1007" become "data".
        Dim nomeBase As String = Path.GetFileNameWithoutExtension(nomeArquivo)
        Dim fullDestino As String = DirRaizFTP & nomeBase & "/" & nomeArquivo
        Try
            Mensagem("Enviando para o FTP - " & arquivoOrigem)
            If Not DiretorioExiste(DirRaizFTP & nomeBase & "/") Then
                If Not CriaDiretorio(DirRaizFTP & nomeBase & "/") Then
                    Return False
                End If
            End If
            Dim uri As New Uri(fullDestino)
            Dim resp As FtpWebResponse
            Dim req = DirectCast(WebRequest.Create(uri), FtpWebRequest)
            ' The same check appears before every request: a proxy is used only when server, user
            ' and password are all non-empty. Otherwise the request keeps its default proxy.
            If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
                Dim proxy As New System.Net.WebProxy(ServidorProxy)
                proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
                req.Proxy = proxy
            End If
            req.Method = "STOR"
            req.KeepAlive = False
            req.UseBinary = True
            ' The whole file is read into memory so ContentLength can be set before the request
            ' stream is opened; pieces are at most TamanhoMax bytes.
            Dim fs As New System.IO.FileStream(arquivoOrigem, IO.FileMode.Open)
            Dim rd As New System.IO.BinaryReader(fs)
            Dim b() As Byte = rd.ReadBytes(fs.Length)
            rd.Close()
            fs.Close()
            req.ContentLength = b.Length
            req.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
            Dim serverStream As System.IO.Stream = req.GetRequestStream()
            serverStream.Write(b, 0, b.Length)
            serverStream.Close()
            resp = DirectCast(req.GetResponse(), FtpWebResponse)
            resp.Close()
            Mensagem("Envio concluido - " & fullDestino)
            Return True
        Catch ex As Exception
            ModuloUtil.Erro(ex, "EnviaFTP Sync")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the names under Diretorio and keeps only those that answer a directory listing. Each
    ''' check is a separate request, so plain files drop out. On an error it logs and returns
    ''' whatever was collected so far.
    ''' </summary>
    Private Function ListaDiretorios(ByVal Diretorio As String) As List(Of String)
        Dim Resultado As New List(Of String)
        Try
            Dim FtpRequest As FtpWebRequest
            Dim uri As New Uri(Diretorio)
            FtpRequest = DirectCast(WebRequest.Create(uri), FtpWebRequest)
            FtpRequest.KeepAlive = False
            FtpRequest.Method = WebRequestMethods.Ftp.ListDirectory
            FtpRequest.UseBinary = True
            FtpRequest.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
            If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
                Dim proxy As New System.Net.WebProxy(ServidorProxy)
                proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
                FtpRequest.Proxy = proxy
            End If
            Using sr As StreamReader = New StreamReader(FtpRequest.GetResponse().GetResponseStream())
                Dim directory As String = sr.ReadLine()
                Dim fulldir As String
                While directory IsNot Nothing
                    ' Entries are resolved against DirRaizFTP rather than Diretorio, which matches
                    ' RecebeArquivos, the only caller, which passes DirRaizFTP.
                    fulldir = DirRaizFTP & directory & "/"
                    If DiretorioExiste(fulldir) Then
                        Resultado.Add(directory)
                    End If
                    directory = sr.ReadLine
                End While
            End Using
            FtpRequest = Nothing
        Catch ex As Exception
            ModuloUtil.Erro(ex, "Lista Diretorios - " & Diretorio)
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Diretorio must end with "/", because each listed name is appended to it directly to build
    ''' the path checked by ArquivoExiste. Names for which ArquivoExiste returns False are left out.
    ''' </summary>
    Private Function ListaArquivos(ByVal Diretorio As String) As List(Of String)
        Dim Resultado As New List(Of String)
        Try
            Dim FtpRequest As FtpWebRequest
            Dim uri As New Uri(Diretorio)
            FtpRequest = DirectCast(WebRequest.Create(uri), FtpWebRequest)
            FtpRequest.KeepAlive = False
            FtpRequest.Method = WebRequestMethods.Ftp.ListDirectory
            FtpRequest.UseBinary = True
            FtpRequest.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
            If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
                Dim proxy As New System.Net.WebProxy(ServidorProxy)
                proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
                FtpRequest.Proxy = proxy
            End If
            Using sr As StreamReader = New StreamReader(FtpRequest.GetResponse().GetResponseStream())
                Dim File As String = sr.ReadLine()
                Dim fullfile As String
                While File IsNot Nothing
                    fullfile = Diretorio & File
                    If ArquivoExiste(fullfile) Then
                        Resultado.Add(File)
                    End If
                    File = sr.ReadLine
                End While
                FtpRequest = Nothing
            End Using
        Catch ex As Exception
            ModuloUtil.Erro(ex, "lista arquivos")
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Treats a successful directory listing within 15 seconds as proof the folder exists. Any
    ''' WebException, including a timeout, is logged and counted as absent.
    ''' </summary>
    Private Function DiretorioExiste(ByVal Diretorio As String) As Boolean
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(Diretorio), FtpWebRequest)
        request.KeepAlive = False
        request.Timeout = 15000
        request.Method = WebRequestMethods.Ftp.ListDirectory
        request.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
        If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
            Dim proxy As New System.Net.WebProxy(ServidorProxy)
            proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
            request.Proxy = proxy
        End If

        Try
            Using response As WebResponse = request.GetResponse()
                DiretorioExiste = True
            End Using
        Catch ex As WebException
            Mensagem("erro diretorio existe: " + Diretorio + " - Descricao do Erro: " + ex.Message, True)
            DiretorioExiste = False
        End Try
        request = Nothing
    End Function

    ''' <summary>
    ''' Starts from True and turns False only when SIZE fails with status 550 (file unavailable). A
    ''' WebException with no response or with another code still reports the file as present.
    ''' </summary>
    Private Function ArquivoExiste(ByVal Arquivo As String) As Boolean
        Dim Resultado As Boolean = True
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(Arquivo), FtpWebRequest)
        request.KeepAlive = False
        request.Method = WebRequestMethods.Ftp.GetFileSize
        request.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
        If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
            Dim proxy As New System.Net.WebProxy(ServidorProxy)
            proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
            request.Proxy = proxy
        End If
        Try
            Dim resp As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
            resp.Close()
        Catch ex As WebException
            Dim response As FtpWebResponse = DirectCast(ex.Response, FtpWebResponse)
            If response IsNot Nothing AndAlso FtpStatusCode.ActionNotTakenFileUnavailable = response.StatusCode Then
                Resultado = False
            End If
            If response IsNot Nothing Then response.Close()
        End Try
        request = Nothing
        Return Resultado
    End Function

    ''' <summary>
    ''' Issues MKD with a 15 second timeout; any exception is logged and returns False, which makes
    ''' EnviaFTP abort the upload.
    ''' </summary>
    Private Function CriaDiretorio(ByVal Diretorio As String) As Boolean
        Try
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(Diretorio), FtpWebRequest)
            request.KeepAlive = False
            request.Timeout = 15000
            request.Method = WebRequestMethods.Ftp.MakeDirectory
            request.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
            If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
                Dim proxy As New System.Net.WebProxy(ServidorProxy)
                proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
                request.Proxy = proxy
            End If
            Dim response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
            CriaDiretorio = True
            response.Close()
            request = Nothing
        Catch ex As Exception
            Mensagem("cria diretorio ftp - Diretorio : " + Diretorio + " - Descricao do Erro: " + ex.Message, True)
            CriaDiretorio = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes every file ListaArquivos finds, ignoring each result, and then removes the folder
    ''' itself. Diretorio needs a trailing "/" for the file paths to be built correctly.
    ''' </summary>
    Private Function DeletaDiretorio(ByVal Diretorio As String) As Boolean
        Try
            Dim lstArquivos As List(Of String) = ListaArquivos(Diretorio)
            For Each File As String In lstArquivos
                DeletaArquivo(Diretorio & File)
            Next
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(Diretorio), FtpWebRequest)
            request.KeepAlive = False
            request.Method = WebRequestMethods.Ftp.RemoveDirectory
            request.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
            If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
                Dim proxy As New System.Net.WebProxy(ServidorProxy)
                proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
                request.Proxy = proxy
            End If
            Dim response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
            response.Close()
            DeletaDiretorio = True
        Catch ex As Exception
            Erro(ex, "deleta diretorio ftp")
            DeletaDiretorio = False
        End Try
    End Function

    Private Function DeletaArquivo(ByVal Arquivo As String) As Boolean
        Try
            Dim request As FtpWebRequest = DirectCast(WebRequest.Create(Arquivo), FtpWebRequest)
            request.KeepAlive = False
            request.Method = WebRequestMethods.Ftp.DeleteFile
            request.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
            If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
                Dim proxy As New System.Net.WebProxy(ServidorProxy)
                proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
                request.Proxy = proxy
            End If
            Dim response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
            response.Close()
            DeletaArquivo = True
        Catch ex As Exception
            Erro(ex, "deleta arquivo ftp")
            DeletaArquivo = False
        End Try
    End Function

    ''' <summary>
    ''' Downloads CaminhoFTP/arquivoFTP into dirLocal through a temporary file, so a half-written
    ''' download never carries the final name. Failures inside the Try are logged with the line
    ''' number and return False, while errors in the local folder and file steps before it reach the
    ''' caller.
    ''' </summary>
    Private Function descarregarArquivo(ByVal CaminhoFTP As String, ByVal arquivoFTP As String, ByVal dirLocal As String) As Boolean
        Dim arquivoLocal As String
        Dim arquivoTmp As String

        ' The last three characters become "tmp", so "data.001" and "data.cpk" both use
        ' "data.tmp". Downloads into one folder therefore have to run one after another.
        arquivoTmp = dirLocal & "\" & arquivoFTP.Substring(0, arquivoFTP.Length - 3) & "tmp"
        arquivoLocal = dirLocal & "\" & arquivoFTP
        'exclui o arquivo ZIP caso já não tenha sido copiado
        Mensagem("Inicia download ftp " & CaminhoFTP & "/" & arquivoFTP)
        If Not Directory.Exists(dirLocal) Then
            Directory.CreateDirectory(dirLocal)
        End If
        ' Both the stale temp file and any earlier copy of the target are removed, since the
        ' rename below throws if a file with the new name already exists.
        If File.Exists(arquivoTmp) Then File.Delete(arquivoTmp)
        If File.Exists(arquivoLocal) Then File.Delete(arquivoLocal)
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(CaminhoFTP & "/" & arquivoFTP), FtpWebRequest)
        request.Credentials = New NetworkCredential(UsuarioFTP, SenhaFTP)
        request.KeepAlive = False
        request.UseBinary = True
        If Not ServidorProxy = String.Empty And Not UsuarioProxy = String.Empty And Not SenhaProxy = String.Empty Then
            Dim proxy As New System.Net.WebProxy(ServidorProxy)
            proxy.Credentials = New System.Net.NetworkCredential(UsuarioProxy, SenhaProxy)
            request.Proxy = proxy
        End If
        request.Method = WebRequestMethods.Ftp.DownloadFile

        Try
            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                Using responseStream As Stream = response.GetResponseStream()
                    Using FileStream As New FileStream(arquivoTmp, FileMode.Create)
                        Dim buffer As Byte() = New Byte(2047) {}
                        Dim readCount As Int32

                        ' Copies 2048 bytes at a time until Read returns 0 at the end of the
                        ' stream; the final zero-length write does nothing.
                        Do
                            readCount = responseStream.Read(buffer, 0, buffer.Length)
                            FileStream.Write(buffer, 0, readCount)
                        Loop Until readCount = 0
                        responseStream.Close()
                        FileStream.Flush()
                        FileStream.Close()
                    End Using
                    responseStream.Close()
                End Using
                response.Close()
            End Using
            request = Nothing
            ' RenameFile takes only the new name, so the file stays in dirLocal and ends up at
            ' arquivoLocal.
            FileIO.FileSystem.RenameFile(arquivoTmp, arquivoFTP)
            Mensagem("Download concluido FTP " & arquivoLocal)
            Return True
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Mensagem("Erro: " & ex.Message & " Local: descarrega arquivo, Linha: " & st.GetFrame(0).GetFileLineNumber.ToString(), True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' For each .zip in the client root, this builds a subfolder named after the zip minus its
    ''' four-character extension (for example "data.zip" becomes "data\") and splits the zip into
    ''' it. It then moves the zip into Processados, replacing a file of the same name.
    ''' </summary>
    Private Sub SeparaArquivos()
        Dim DirDestino As String
        Dim Arq As IO.FileInfo
        Dim dirRoot As DirectoryInfo
        Dim dirProc As String
        Try
            dirRoot = New DirectoryInfo(DirRaizCliente)
            dirProc = DirRaizCliente & "Processados\"
            For Each Arq In dirRoot.GetFiles
                If Arq.Extension.ToLower = ".zip" Then
                    DirDestino = Arq.DirectoryName & "\" & Arq.Name.Substring(0, Arq.Name.Length - 4) & "\"
                    If Not Directory.Exists(DirDestino) Then
                        Directory.CreateDirectory(DirDestino)
                    End If
                    ' SeparaArquivo rethrows, so a failed split skips the move below and ends the
                    ' loop through the outer Catch, and the remaining zips wait for the next run.
                    SeparaArquivo(Arq.FullName, DirDestino)
                    If Not Directory.Exists(dirProc) Then
                        Directory.CreateDirectory(dirProc)
                    End If
                    If File.Exists(dirProc & Arq.Name) Then
                        File.Delete(dirProc & Arq.Name)
                    End If
                    File.Move(Arq.FullName, dirProc & Arq.Name)
                End If
            Next
            ExcluiArquivosVelhos(dirProc)
        Catch ex As Exception
            Erro(ex, "Separa Arquivos")
        End Try
    End Sub

    ''' <summary>
    ''' Splits NomeArquivo into pieces named after it with the last three characters replaced by a
    ''' padded counter. It then writes a two-line .cpk holding the piece count and the status
    ''' "Criado".
    ''' </summary>
    Private Sub SeparaArquivo(ByVal NomeArquivo As String, ByVal DirDestino As String)
        Try
            Using fs As New FileStream(NomeArquivo, FileMode.Open, FileAccess.Read)
                ' For example, 2,500,000 bytes gives Ceiling(2.44) = 3 pieces: two of 1,024,000
                ' bytes and a last one of 452,000 bytes, because ReadBytes returns fewer bytes at
                ' the end. An empty file gives 0 pieces and a .cpk holding 0.
                Dim QuantidadeArquivos As Int64 = Math.Ceiling(fs.Length / TamanhoMax)
                ' Counter width is the digit count of the total, but at least 3: 3 pieces use
                ' "000" (data.001), 1500 pieces use "0000" (data.0001). EnviaArquivosSplit and
                ' JuntaArquivo rebuild the same format from the count in the .cpk.
                Dim StrNumero As String = New String("0", IIf(QuantidadeArquivos.ToString.Length < 3, 3, QuantidadeArquivos.ToString.Length))
                Dim b() As Byte

                Using br As New BinaryReader(fs)
                    For i As Int64 = 1 To QuantidadeArquivos
                        b = br.ReadBytes(TamanhoMax)
                        Dim fSplit As New IO.FileInfo(fs.Name)
                        Dim NomeArquivoSplit As String = DirDestino & fSplit.Name.Substring(0, fSplit.Name.Length - 3) & Format(i, StrNumero)
                        If File.Exists(NomeArquivoSplit) Then
                            File.Delete(NomeArquivoSplit)
                        End If
                        Using fw As New FileStream(NomeArquivoSplit, FileMode.CreateNew)
                            Using bw As New BinaryWriter(fw)
                                bw.Write(b)
                            End Using
                        End Using
                    Next
                End Using
                Dim finfo As New IO.FileInfo(fs.Name)
                Dim NomeArquivoSplit2 As String = DirDestino & finfo.Name.Substring(0, finfo.Name.Length - 3) & "cpk"
                Using sw As New StreamWriter(NomeArquivoSplit2, False)
                    sw.WriteLine(QuantidadeArquivos)
                    sw.WriteLine("Criado")
                End Using
            End Using
        Catch ex As Exception
            Erro(ex, "Separa Arquivo")
            ' Without every piece and the .cpk the zip must stay for the next run.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Sends at most one split set per run: it returns after the first .cpk found in any subfolder
    ''' of the client root. Other sets stay for later runs.
    ''' </summary>
    Private Sub EnviaArquivos()
        Dim dirRoot As DirectoryInfo
        Try
            dirRoot = New DirectoryInfo(DirRaizCliente)

            For Each Dir As DirectoryInfo In dirRoot.GetDirectories
                For Each Arq As FileInfo In Dir.GetFiles
                    If Arq.Extension.ToLower = ".cpk" Then
                        EnviaArquivosSplit(Arq.FullName)
                        Return
                    End If
                Next
            Next
        Catch ex As Exception
            Erro(ex, "envia arquivos")
        End Try
    End Sub

    ''' <summary>
    ''' Advances one split set by one step per call. It uploads the .cpk on the first pass, then the
    ''' next piece, and, once every piece is up, the final .cpk, after which it deletes the local
    ''' folder. The 3-piece example takes three runs, one per piece, and the third run also sends
    ''' the final .cpk.
    ''' </summary>
    Private Sub EnviaArquivosSplit(ByVal ArquivoSplit As String)
        Try
            If File.Exists(ArquivoSplit) Then
                Dim Achou As Boolean = False
                ' Lines missing from the .cpk fall back to these defaults, so the two-line file
                ' written by SeparaArquivo reads as status Criado with 0 pieces uploaded.
                Dim TotalCliente As String = String.Empty
                Dim UltimoFtp As String
                Dim TotalFtp As String
                Dim StatusCliente As String = "Criado"
                UltimoFtp = "0"
                TotalFtp = "0"
                Using sr As New StreamReader(ArquivoSplit)
                    If Not sr.EndOfStream Then
                        TotalCliente = sr.ReadLine
                    End If
                    If Not sr.EndOfStream Then
                        StatusCliente = sr.ReadLine
                    End If
                    If Not sr.EndOfStream Then
                        UltimoFtp = sr.ReadLine
                    End If
                    If Not sr.EndOfStream Then
                        TotalFtp = sr.ReadLine
                    End If
                End Using
                ' A .cpk whose first line isn't numeric is left untouched and is picked again on
                ' every run.
                If IsNumeric(TotalCliente) Then
                    'O arquivo generico é separado de traco : origem\Arquivo-nnn
                    Dim Ultimo As Int64 = IIf(IsNumeric(UltimoFtp), UltimoFtp, "0")
                    Dim TotalFtpControl As Int64 = TotalCliente
                    Dim StrNumero As String = New String("0", IIf(TotalFtpControl.ToString.Length < 3, 3, TotalFtpControl.ToString.Length))
                    ' Drops "cpk" to keep the trailing dot, so "…\data.cpk" plus the padded
                    ' counter gives "…\data.002".
                    Dim arq As String = ArquivoSplit.Substring(0, ArquivoSplit.Length - 3)
                    Dim NomeArquivoSplit As String
                    'Em caso de erro no cpk, grava com status criado para poder nao apagar o arquivo no proximo ciclo de envio
                    'Ultimo e total ele mantem ,pois sao verificados pos envio do arquivo abaixo
                    If StatusCliente = "Criado" Then
                        'Primeiro envio
                        Using sw As New StreamWriter(ArquivoSplit, False)
                            sw.WriteLine(TotalFtpControl)
                            ' Status is written as Enviando before the upload, so the copy the
                            ' server receives already carries that status.
                            sw.WriteLine("Enviando")
                            sw.WriteLine(Ultimo)
                            sw.WriteLine(TotalFtp)
                        End Using
                        If Not EnviaFTP(ArquivoSplit, "") Then
                            'grava com status criado caso de erro no envio
                            Using sw As New StreamWriter(ArquivoSplit, False)
                                sw.WriteLine(TotalFtpControl)
                                sw.WriteLine("Criado")
                                sw.WriteLine(Ultimo)
                                sw.WriteLine(TotalFtp)
                            End Using
                        Else
                            StatusCliente = "Enviando"
                        End If
                    End If
                    ' Only the piece right after the last uploaded one is tried. If that file is
                    ' missing locally, nothing is uploaded and the .cpk is left as it is.
                    Dim Sequencia As Int64 = Ultimo + 1
                    NomeArquivoSplit = arq & Format(Sequencia, StrNumero)
                    If File.Exists(NomeArquivoSplit) Then
                        Achou = True
                        'Segue para prox arquivo
                        If EnviaFTP(NomeArquivoSplit, "") Then
                            'ele sobe o arquivo cpk depois sobe o ultimo arquivo do cpk como Enviando, 
                            'teoricamente poderia pular esse envio execeto pelo erro abaixo de arquivo nao encontrado 
                            'substituir o enviando final pode ocorrer de haver erro no envio do mesmo 
                            'assim o controle do total  vira menor, fazendo com que refaça o envio do arquivo cpk
                            ' problema na hora de enviar o arquivo cpk pode ter um processo aberto no arquivo atrapalhando o envio e nãoi recriando ele
                            File.Delete(NomeArquivoSplit)
                            ' The local piece is deleted only after its upload succeeded, and the
                            ' count is saved right away, so a crash at worst resends this one
                            ' piece.
                            Ultimo = Sequencia
                            Using sw As New StreamWriter(ArquivoSplit, False)
                                sw.WriteLine(TotalFtpControl)
                                ' A .cpk whose upload failed above stays Criado, so it is sent again.
                                sw.WriteLine(IIf(StatusCliente = "Criado", "Criado", "Enviado"))
                                sw.WriteLine(Ultimo)
                                sw.WriteLine(TotalFtp)
                            End Using
                        End If
                    End If
                    ' With 0 pieces this is true at once, so an empty zip only sends its .cpk.
                    ' After the last piece, the .cpk is sent again with line three equal to the
                    ' total.
                    If Ultimo >= TotalFtpControl Then
                        'Arquivo final, soh eh valido apagar o controle depois que foi enviado o arquivo, por isso o eviado dos arquivos é atrasado
                        'em caso do pc desligar de repente, ele reenvia novamente checando primeiro se ja nao foi enviado
                        If Not EnviaFTP(ArquivoSplit, "") Then
                            Using sw As New StreamWriter(ArquivoSplit, False)
                                sw.WriteLine(TotalFtpControl)
                                sw.WriteLine("Enviando")
                                sw.WriteLine(Ultimo)
                                sw.WriteLine(TotalFtp)
                            End Using
                        Else
                            Dim finfo As New FileInfo(ArquivoSplit)
                            NomeArquivoSplit = finfo.DirectoryName
                            ' Removes the whole piece folder, .cpk included; the original zip
                            ' remains in Processados.
                            Directory.Delete(NomeArquivoSplit, True)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Erro(ex, "Envia arquivos split")
        End Try
    End Sub

    ''' <summary>
    ''' Handles only FTP folders whose name starts with the name of the server root folder and that
    ''' contain "&lt;folder&gt;.cpk".
    ''' </summary>
    Private Sub RecebeArquivos()
        Dim dirFTP As String = String.Empty
        Dim dirRoot As DirectoryInfo
        dirRoot = New DirectoryInfo(DirRaizServidor)
        For Each Dir As String In ListaDiretorios(DirRaizFTP)
            If Dir.StartsWith(dirRoot.Name) Then
                dirFTP = Dir & ".cpk"
                If ArquivoExiste(DirRaizFTP & Dir & "/" & dirFTP) Then
                    Mensagem("recebe arquivos lista arquivos " & dirFTP)
                    RecebeArquivosSplit(Dir, dirFTP)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first call for a folder only downloads the .cpk. Later calls download the missing pieces
    ''' in order, recording after each one how many have been downloaded (line four of the local
    ''' .cpk), and merge each piece as it arrives.
    ''' </summary>
    Private Sub RecebeArquivosSplit(ByVal Diretorio As String, ByVal ArquivoSplit As String)
        Try
            Dim Achou As Boolean = False
            Dim CaminhoCpk As String = DirRaizServidor & Diretorio & "\" & ArquivoSplit
            ' Same path JuntaArquivo builds for its .bts file: the server root plus
            ' "<folder>.zip.bts".
            Dim ArquivoZip As String = DirRaizServidor & Diretorio & ".zip" & ".bts"
            If Not Directory.Exists(DirRaizServidor & Diretorio) Then
                Directory.CreateDirectory(DirRaizServidor & Diretorio)
            End If
            If File.Exists(CaminhoCpk) Then
                Dim TotalServidor As String = ""
                Dim StatusServidor As String = ""
                Dim UltimoFtp As String = "0"
                Dim TotalFtp As String = "0"
                Using sr As New StreamReader(CaminhoCpk)
                    'Lê TotalServidor
                    If Not sr.EndOfStream Then
                        TotalServidor = sr.ReadLine
                    End If
                    'Lê StatusServidor
                    If Not sr.EndOfStream Then
                        StatusServidor = sr.ReadLine
                    End If
                    'Lê UltimoFtp
                    If Not sr.EndOfStream Then
                        UltimoFtp = sr.ReadLine
                    End If
                    'Lê TotalFtp
                    If Not sr.EndOfStream Then
                        TotalFtp = sr.ReadLine
                    End If
                End Using
                If IsNumeric(TotalServidor) Then
                    'O arquivo generico é separado de traco : origem\Arquivo-nnn
                    Dim Ultimo As Int64 = IIf(IsNumeric(TotalFtp), TotalFtp, "0")
                    Dim TotalServidorControle As Int64 = TotalServidor
                    Dim StrNumero As String = New String("0", IIf(TotalServidorControle.ToString.Length < 3, 3, TotalServidorControle.ToString.Length))

                    Dim vFullFtp As String = ""
                    ' For example, with 3 pieces and line four at 1, it tries data.002 and
                    ' data.003 and stops at the first one not yet on the FTP server, since the
                    ' client uploads one piece per run.
                    For y As Int64 = Ultimo + 1 To TotalServidorControle
                        vFullFtp = DirRaizFTP & Diretorio & "/" & Diretorio & "." & Format(y, StrNumero)
                        If descarregarArquivo(DirRaizFTP & Diretorio, Diretorio & "." & Format(y, StrNumero), DirRaizServidor & Diretorio) Then
                            Achou = True
                            Ultimo = y
                            Using sw As New StreamWriter(CaminhoCpk, False)
                                sw.WriteLine(TotalServidorControle)
                                sw.WriteLine("Enviando")
                                sw.WriteLine(UltimoFtp)
                                sw.WriteLine(Ultimo)
                            End Using
                            ' JuntaArquivo merges the new piece into the .bts file. On the last
                            ' piece it also renames the .bts file to .zip and deletes this local
                            ' folder.
                            JuntaArquivo(CaminhoCpk)
                        Else
                            Mensagem("rebece arquivos split nao achou o arquivo no ftp " & vFullFtp)
                            Exit For
                        End If
                    Next

                    ' Entered when the run either downloaded nothing or reached the total; a
                    ' partial run that got at least one piece just waits for the next call.
                    If Not Achou = True Or Ultimo >= TotalServidorControle Then
                        If Ultimo >= TotalServidorControle Then
                            ' Only after every piece is downloaded is the FTP folder, with all its
                            ' files, deleted.
                            DeletaDiretorio(DirRaizFTP & Diretorio & "/")
                        Else
                            'Neste ponto existe um erro critico no cliente CPK
                            'Pois pode ter sido apagado algum arquivo da maquina cliente ou ele pode ter voltado os status com algum erro ou bug
                            'Deve-se copiar o arquivo zip nas pastas do cliente e no servidor
                            If File.Exists(ArquivoZip) Then
                                Dim FinfoZip As New FileInfo(ArquivoZip)
                                ' With nothing downloaded, the count is rebuilt from the .bts
                                ' length: 1,024,000 bytes gives 1 and 2,500,000 bytes gives
                                ' Ceiling(2.44) = 3.
                                Ultimo = Math.Ceiling(FinfoZip.Length / TamanhoMax)
                                Using sw As New StreamWriter(CaminhoCpk, False)
                                    sw.WriteLine(TotalServidorControle)
                                    sw.WriteLine("Enviando")
                                    sw.WriteLine(UltimoFtp)
                                    sw.WriteLine(Ultimo)
                                End Using
                            Else
                                Mensagem("ERRO CRITICO NO CPKAPCLIENTE, VA NA PASTA PROCESSADOS E COPIE O ARQUIVO PARA PASTA DE BACKUP PARA ELE REENVIAR O ARQUIVO." & Diretorio, True)
                            End If
                        End If
                    End If
                End If
            Else
                ' No local .cpk yet, so only the control file is fetched; the pieces start on the
                ' next call.
                descarregarArquivo(DirRaizFTP & Diretorio, ArquivoSplit, DirRaizServidor & Diretorio)
            End If
        Catch ex As Exception
            Erro(ex, "recebe arquivos split")
        End Try
    End Sub

    ''' <summary>
    ''' Merges every split set under the server root, catching pieces downloaded in earlier runs
    ''' whose merge didn't complete. Unlike the client scan, the extension test here is
    ''' case-sensitive.
    ''' </summary>
    Private Sub JuntaArquivos()
        Dim dirRaiz As DirectoryInfo
        Try
            dirRaiz = New DirectoryInfo(DirRaizServidor)

            For Each Dir As DirectoryInfo In dirRaiz.GetDirectories
                For Each Arq As FileInfo In Dir.GetFiles
                    If Arq.Extension = ".cpk" Then
                        JuntaArquivo(Arq.FullName)
                    End If
                Next
            Next
        Catch ex As Exception
            Erro(ex, "Junta Arquivos")
        End Try
    End Sub

    ''' <summary>
    ''' Writes each piece present in the .cpk folder into "&lt;root&gt;&lt;name&gt;.zip.bts" at
    ''' offset (piece - 1) * TamanhoMax, so writing the same piece again gives the same bytes and
    ''' the order of arrival does not matter.
    ''' </summary>
    Private Sub JuntaArquivo(ByVal ArquivoSplit As String)
        Dim Arquivo As String
        Try
            If File.Exists(ArquivoSplit) Then
                Dim Achou As Boolean = False
                Dim QuantidadeSplit As String = String.Empty
                Dim Status As String = "Criado"
                Using sr As New StreamReader(ArquivoSplit)
                    If Not sr.EndOfStream Then
                        QuantidadeSplit = sr.ReadLine
                    End If
                    If Not sr.EndOfStream Then
                        Status = sr.ReadLine
                    End If

                End Using
                If IsNumeric(QuantidadeSplit) Then
                    Dim FileInfo As New FileInfo(ArquivoSplit)
                    Dim QuantidadeAtual As Int64 = QuantidadeSplit
                    Dim StrNumero As String = New String("0", IIf(QuantidadeAtual.ToString.Length < 3, 3, QuantidadeAtual.ToString.Length))
                    Dim Arquivobase As String = FileInfo.Name.Substring(0, FileInfo.Name.Length - 3)
                    Dim ArquivoRecebido As String = Arquivobase & "zip"
                    ' The .bts file sits in the server root, not in the piece folder, so it
                    ' survives the folder deletion below.
                    Dim ArquivoBTS As String = DirRaizServidor & ArquivoRecebido & ".bts"
                    Dim Inicio As Integer = 1
                    If File.Exists(ArquivoBTS) Then
                        Dim tFile As New FileInfo(ArquivoBTS)
                        ' Resumes from the last piece the .bts length may cover only in part:
                        ' 2,500,000 bytes gives Floor(2.44) = 2, and anything under 1,024,000
                        ' bytes starts at 1. Pieces missing locally are simply skipped.
                        Inicio = Math.Floor(tFile.Length / TamanhoMax)
                        If Inicio < 1 Then
                            Inicio = 1
                        End If
                        tFile = Nothing
                    End If
                    For i As Integer = Inicio To QuantidadeAtual
                        Arquivo = FileInfo.DirectoryName & "\" & Arquivobase & Format(i, StrNumero)
                        If File.Exists(Arquivo) Then
                            Achou = True
                            Using fs As New FileStream(Arquivo, FileMode.Open, FileAccess.Read)
                                Using BR As New BinaryReader(fs)
                                    Dim b() As Byte = BR.ReadBytes(TamanhoMax)
                                    Dim mode As FileMode
                                    If Not File.Exists(ArquivoBTS) Then
                                        mode = FileMode.Create
                                    Else
                                        mode = FileMode.Open
                                    End If
                                    Using fw As New FileStream(ArquivoBTS, mode, FileAccess.Write)
                                        fw.Seek(0, SeekOrigin.Begin)
                                        ' Seeking to the start and then forward gives an absolute
                                        ' offset, for example 2,048,000 for piece 3. Writing past
                                        ' the current end extends the file.
                                        fw.Seek((i - 1) * TamanhoMax, SeekOrigin.Current)
                                        fw.Write(b, 0, b.Length)
                                    End Using
                                End Using
                            End Using

                            ' Completion is detected only by reaching the last piece number with
                            ' its file present in this pass.
                            If i = QuantidadeAtual And File.Exists(ArquivoBTS) Then
                                If File.Exists(DirRaizServidor & ArquivoRecebido) Then File.Delete(DirRaizServidor & ArquivoRecebido)
                                ' An older zip of the same name is deleted first because
                                ' RenameFile fails if the target exists; the .bts file then
                                ' becomes "<name>.zip" in the server root.
                                FileIO.FileSystem.RenameFile(ArquivoBTS, ArquivoRecebido)
                                Directory.Delete(FileInfo.DirectoryName, True)
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Mensagem("Erro: " & ex.Message & " Local: Junta Arquivo, Linha: " & st.GetFrame(0).GetFileLineNumber.ToString(), True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a trailing backslash to the root so later concatenations such as "Processados\" form
    ''' valid paths, loads the proxy settings, and stores the root for the chosen mode only.
    ''' </summary>
    Public Sub New(ByVal CaminhoRaiz As String, ByVal Server As Boolean)
        If Not CaminhoRaiz.EndsWith("\") Then
            CaminhoRaiz = CaminhoRaiz & "\"
        End If
        CarregaProxy()
        ModoServer = Server
        If ModoServer Then
            DirRaizServidor = CaminhoRaiz
        Else
            DirRaizCliente = CaminhoRaiz
        End If
    End Sub

    ''' <summary>
    ''' Runs a full pass on the caller's thread and returns when it ends; Finalizou is raised just
    ''' before returning.
    ''' </summary>
    Public Sub Processa()
        Executa()
    End Sub

    ''' <summary>
    ''' Server mode downloads before merging so pieces fetched in this pass are merged in the same
    ''' run. Client mode splits before sending so new zips get their .cpk first.
    ''' </summary>
    Private Sub Executa()
        mExecutando = True

        If ModoServer Then
            RecebeArquivos()
            JuntaArquivos()
        Else
            SeparaArquivos()
            EnviaArquivos()
        End If
        mExecutando = False
        RaiseEvent Finalizou()
    End Sub

    ''' <summary>
    ''' Returns whichever root the instance was built with, including its trailing backslash.
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            If ModoServer Then
                Return DirRaizServidor
            End If
            Return DirRaizCliente
        End Get
    End Property

    Public ReadOnly Property Executando() As Boolean
        Get
            Return mExecutando
        End Get
    End Property

    Public Event Finalizou()
End Class
