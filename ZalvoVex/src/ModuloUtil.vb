Public Module ModuloUtil

   Private Log As EventLog
   Private mUsarMessageBox As Boolean

   Private CaminhoINI As String = String.Empty
   Private SessaoINI As String = String.Empty
   Private GeraLog As Boolean = False

   'Constantes de configurações globais
   'A Rotina de GetINI é usada para Recuperar estas variáveis
   Friend Servidor As String = String.Empty
   Friend Banco As String = String.Empty
   Friend Usuario As String = "sa"
   Friend CaminhoRPT As String = String.Empty
   Friend NomeAplicacao As String = String.Empty

   ''' <summary>getCaminhoRPT
   ''' Retorna CaminhoRPT definido no config.ini
   ''' </summary>
   ''' <returns>String</returns>
   ''' <remarks></remarks>
   Public Function getCaminhoRPT() As String
      Return CaminhoRPT
   End Function

#Region "Funcoes para ler INI"

   Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (
           ByVal lpApplicationName As String,
           ByVal lpKeyName As String,
           ByVal lpDefault As String,
           ByVal lpReturnedString As String,
           ByVal nSize As Integer,
           ByVal lpFileName As String) As Integer
   Private Declare Ansi Function WritePrivateProfileString Lib "KERNEL32" Alias "WritePrivateProfileStringA" (
           ByVal lpApplicationName As String,
           ByVal lpKeyName As String,
           ByVal lpString As String,
           ByVal lpFileName As String) As Integer

   ''' <summary>GetINI
   ''' Funcão padrão de getProfile do visual Basic
   ''' </summary>
   ''' <param name="Arquivo">String: Caminho do executável</param>
   ''' <param name="Sessao">String: Nome da Sessão a alterar</param>
   ''' <param name="Chave">String: Nome da chave a ser alterada</param>
   ''' <param name="Padrao">String: Valor padrão da chave</param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetINI(ByVal Arquivo As String, ByVal Sessao As String,
                                ByVal Chave As String, ByVal Padrao As String) As String

      Dim Temp As String = Space(1024)
      Dim iTam As Integer

      Dim Ret As String = String.Empty

      iTam = GetPrivateProfileString(Sessao, Chave, Padrao, Temp, Temp.Length, Arquivo)

      If iTam > 0 Then
         Ret = Temp.Substring(0, iTam)
      End If

      Return Ret

   End Function

   ''' <summary>GetINIConfig
   ''' Recupera valor Especificado no arquivo config referenciando a Sessão 
   ''' do Executável
   ''' </summary>
   ''' <param name="Chave">String: Nome da Chave procurada</param>
   ''' <param name="Padrao">String: Valor Padrão</param>
   ''' <returns>String</returns>
   ''' <remarks></remarks>
   Public Function GetINIConfig(Chave As String, Padrao As String) As String
      Return GetINI(CaminhoINI, SessaoINI, Chave, Padrao)
   End Function

   ''' <summary>GetINISessao
   ''' Recupera valor Especificado no arquivo config referenciando a Sessão 
   ''' Especificada no Parametro ser passada
   ''' </summary>
   ''' <param name="Sessao"></param>
   ''' <param name="Chave"></param>
   ''' <param name="Padrao"></param>
   ''' <returns></returns>
   ''' <remarks></remarks>
   Public Function GetINISessao(Sessao As String, Chave As String, Padrao As String) As String
      Return GetINI(CaminhoINI, Sessao, Chave, Padrao)
   End Function

   ''' <summary>WriteProfile
   ''' Funcão padrão de setProfile do visual Basic
   ''' </summary>
   ''' <param name="Arquivo"></param>
   ''' <param name="Sessao"></param>
   ''' <param name="Chave"></param>
   ''' <param name="Valor"></param>
   ''' <remarks></remarks>
   Public Sub WriteProfile(Sessao As String, Chave As String, Valor As String, Arquivo As String)
      Dim rc As Integer
      rc = WritePrivateProfileString(Sessao, Chave, Valor, Arquivo)
   End Sub

   ''' <summary>SetINIConfig
   ''' escreve Chave e valor no arquivo de Config referenciando a 
   ''' Sessação do Executavel (Sessão Global(Conexao))
   ''' </summary>
   ''' <param name="Chave"></param>
   ''' <param name="Valor"></param>
   ''' <remarks></remarks>
   Public Sub SetINIConfig(Chave As String, Valor As String)
      WriteProfile(SessaoINI, Chave, Valor, CaminhoINI)
   End Sub

   ''' <summary>SetINISessao
   ''' escreve Chave e valor no arquivo de Config referenciando 
   ''' a Sessão passada como parametro
   ''' </summary>
   ''' <param name="Sessao"></param>
   ''' <param name="Chave"></param>
   ''' <param name="Valor"></param>
   ''' <remarks></remarks>
   Public Sub SetINISessao(Sessao As String, Chave As String, Valor As String)
      WriteProfile(Sessao, Chave, Valor, CaminhoINI)
   End Sub

#End Region

   ''' <summary>Mensagem
   ''' Grava Log da procedure passada como parametro
   ''' </summary>
   ''' <param name="Texto">Texto a ser guardado</param>
   ''' <param name="isErro">True:Esta rotina está enviando um erro, False:O Log está sendo gerado manualmente</param>
   ''' <remarks></remarks>
   Public Sub Mensagem(Texto As String, Optional ByVal isErro As Boolean = False)
      If GeraLog Or isErro Then
         If mUsarMessageBox Then
            MsgBox(Texto, MsgBoxStyle.Information)
         Else
            Log.WriteEntry(Texto)
         End If
      End If
   End Sub

   ''' <summary>Erro()
   ''' Registra uma mensagem de erro. Adicionando informação sobre a Linha que gerou o erro
   ''' </summary>
   ''' <param name="ex">Exceção</param>
   ''' <param name="Local">Módulo de Local do erro</param>
   ''' <remarks></remarks>
   Public Sub Erro(ex As System.Exception, Optional Local As String = "")
      Dim txt As String
      txt = "Erro: " & ex.ToString() & " Local: " & Local
      Mensagem(txt, True)
   End Sub

   ''' <summary>Inicializa()
   ''' Carrega parametros nos INI para configuração do modulo. Deve ser rodado antes de qualquer outra função
   ''' </summary>
   ''' <param name="pNomeAplicacao">Nome da aplicação que está usando a rotina</param>
   ''' <param name="CaminhoConfig">Caminho do Arquivo de Configuração documentado</param>
   ''' <param name="Conexao">Sessão da conexão definida no Excutavel</param>
   ''' <param name="UsarMessageBox">Usa messageBox para exibição de erro ao invés de Log de eventos</param>
   ''' <remarks></remarks>
   Public Sub Inicializa(pNomeAplicacao As String, CaminhoConfig As String, Conexao As String, UsarMessageBox As Boolean)

      NomeAplicacao = pNomeAplicacao
      mUsarMessageBox = UsarMessageBox
      If Not mUsarMessageBox Then
         Log = New System.Diagnostics.EventLog
         Log.Log = "Application"
         Log.Source = pNomeAplicacao
      End If

      CaminhoINI = CaminhoConfig
      SessaoINI = Conexao

      GeraLog = IIf(Val(GetINI(CaminhoINI, "Log", "Gera", "0")) = 0, False, True)

      Servidor = GetINIConfig("Servidor", String.Empty)
      Banco = GetINIConfig("Banco", String.Empty)
      Usuario = GetINIConfig("Usuario", "sa")
      CaminhoRPT = GetINIConfig("CaminhoRPT", String.Empty)

   End Sub

#Region "Funcoes de Verificação de Arquivo"

   ''' <summary>ProgramaAtivo
   ''' Verifica se Programa está em Uso
   ''' </summary>
   ''' <param name="Programa">Nome, sem extensão, Processo que será verificado a atividade</param>
   ''' <returns>Boolean: Verdadeiro, arquivo em Uso, Falso: Não aberto</returns>
   ''' <remarks></remarks>
   Public Function ProgramaAtivo(Programa As String) As Boolean

      Dim bActive As Boolean = False
      Dim localByName() As System.Diagnostics.Process

      Try

         localByName = System.Diagnostics.Process.GetProcessesByName(Programa)

         bActive = (localByName.Length > 0)

      Catch ex As Exception
         Mensagem("Rotina: ProgramaAtivo - " & ex.Message)
      End Try

      Return bActive

   End Function

   ''' <summary>ArquivoEmUso
   ''' Verifica se um arquivo está em uso (modo de Exclusividade)
   ''' </summary>
   ''' <param name="Path">Caminho do arquivo a aer verificado</param>
   ''' <returns>Boolean: True Em Uso, False Livre</returns>
   ''' <remarks></remarks>
   Public Function ArquivoEmUso(Path As String) As Boolean
      Try
         Using fs As New System.IO.FileStream(Path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.None)
            Using br As New System.IO.BinaryReader(fs)
               Dim b As Byte = br.ReadByte
            End Using
         End Using
         Return False

      Catch ex As System.IO.EndOfStreamException
         ' An empty file was opened exclusively, so it is free.
         Return False
      Catch ex As Exception
         Return True
      End Try

   End Function

#End Region

   ''' <summary>LimpaSujeiraTexto
   ''' Nesta Rotina foi retirado todos os caracters que não sejam 
   ''' texto, numero, traço, ponto, ou espaço do texto original. 
   ''' Você pode adicionar ou retirar estes caracters na versão
   ''' abaixo de seu projeto.
   ''' </summary>
   ''' <param name="Texto">Texto a ser Limpado</param>
   ''' <returns>String: Texto Limpo</returns>
   ''' <remarks></remarks>
   Public Function LimpaSujeiraTexto(Texto As String) As String

      Dim Limpo As String = String.Empty

      Try
         Limpo = System.Text.RegularExpressions.Regex.Replace(Texto, "[^\w\.\-\ ]", String.Empty, System.Text.RegularExpressions.RegexOptions.None)
      Catch ex As Exception

      End Try

      Return Limpo

   End Function

#Region "Funções de Compacta/Descompactação"

   ''' <summary>compactaArquivo
   ''' Compacta arquivo usando o padrão Gzip
   ''' </summary>
   ''' <param name="arquivoOrigem">Caminho do arquivo a ser compactado</param>
   ''' <param name="arquivoDestino">Caminho do Arquivo destino</param>
   ''' <returns>Boolean: True sucesso, false falha</returns>
   ''' <remarks></remarks>
   Public Function compactaArquivo(arquivoOrigem As String, arquivoDestino As String) As Boolean

      Try
         Mensagem("Compacta : " & arquivoOrigem & " para: " & arquivoDestino)

         Using fs_in As New IO.FileStream(arquivoOrigem, IO.FileMode.Open, IO.FileAccess.Read)
            Using fs_out As New IO.FileStream(arquivoDestino, IO.FileMode.Create, IO.FileAccess.Write)
               Using compStream As New IO.Compression.GZipStream(fs_out, IO.Compression.CompressionMode.Compress)

                  Dim bytes(4096) As Byte
                  Dim iBytes = fs_in.Read(bytes, 0, 4096)

                  Do While (iBytes > 0)
                     compStream.Write(bytes, 0, iBytes)
                     iBytes = fs_in.Read(bytes, 0, 4096)
                  Loop

               End Using
            End Using
         End Using


         Return True

      Catch ex As Exception
         Erro(ex, "Compacta Arquivo")
         Return False
      End Try

   End Function

   ''' <summary>descompactaArquivo
   ''' Descompacta arquivo usando o padrão Gzip
   ''' </summary>
   ''' <param name="arquivoOrigem">Nome do arquivo compactado a ser expandido</param>
   ''' <param name="arquivoDestino">Nome do arquivo Expandido</param>
   ''' <returns>Boolean: True sucesso, false falha</returns>
   ''' <remarks></remarks>
   Public Function descompactaArquivo(arquivoOrigem As String, arquivoDestino As String) As Boolean
      Try

         Using fs_in As New IO.FileStream(arquivoOrigem, IO.FileMode.Open, IO.FileAccess.Read)
            Using fs_out As New IO.FileStream(arquivoDestino, IO.FileMode.Create, IO.FileAccess.Write)
               Using compStream As New IO.Compression.GZipStream(fs_in, IO.Compression.CompressionMode.Decompress, True)

                  Dim bytes(4096) As Byte
                  Dim iBytes = compStream.Read(bytes, 0, 4096)

                  Do While (iBytes > 0)
                     fs_out.Write(bytes, 0, iBytes)
                     iBytes = compStream.Read(bytes, 0, 4096)
                  Loop

               End Using
            End Using
         End Using

         Return True

      Catch ex As Exception
         Erro(ex, "Descompacta Arquivo")
         Return False
      End Try

   End Function

#End Region

   Public Function Crypt(Text As String) As String

      Dim i As Integer
      Dim KeyChar As String = String.Empty

      For i = 1 To Len(Text)
         If Asc(Mid(Text, i, 1)) < 128 Then
            KeyChar = Asc(Mid(Text, i, 1)) + 128
         ElseIf (Asc(Mid(Text, i, 1)) > 128) Then
            KeyChar = Asc(Mid(Text, i, 1)) - 128
         End If
         Mid(Text, i, 1) = Chr(KeyChar)
      Next

      Return Text

   End Function

End Module
