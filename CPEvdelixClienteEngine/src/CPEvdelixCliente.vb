' Runs scheduled and on-demand SQL Server backups for up to ten configured connections and reports
' each step to a central "Externo" database. PegaCNPJ runs first (the constructor calls it) and
' fills the per-connection CNPJ and last-run arrays. It can also switch the shared OffLine flag
' on, which silences all later central writes. A caller then invokes TestaSessao repeatedly for
' each connection index. TestaSessao pings the central server, decides from the INI schedule
' whether to call Processo, honours manual backup requests, and syncs the INI settings into the
' central Config table. Processo backs up, zips, reports and prunes old archives, using PegaData
' for central server timestamps and Erro for failures.
Imports ZalvoVex

Public Class CPEvdelixCliente
    ''' <summary>
    ''' Database helper used for every connection. Conecta takes an INI section name such as
    ''' "Conexao3" or "Externo" and returns Nothing when it cannot connect, which each caller here
    ''' checks before use.
    ''' </summary>
    Private Dados As New DbFunc
    ''' <summary>
    ''' Public counter set by the caller. TestaSessao only does its central-database checks (manual
    ''' backup flag, Config sync) when it is 5 or more; the schedule check runs regardless.
    ''' </summary>
    Public Tempo As Long
    ''' <summary>
    ''' Last time a backup was started for each connection index. It is set to one day before now on
    ''' reset, so the first scheduled check can fire.
    ''' </summary>
    Private UltAtualizacao(10) As Date
    ''' <summary>
    ''' CNPJ of each connection's first company, digits only. It stays Nothing for indexes with no
    ''' configured server and database, and TestaSessao and Ping then return at once for that index.
    ''' </summary>
    Private WCnpj(10) As String
    ''' <summary>
    ''' Shared by every connection. Once true, no method here sends anything to the central
    ''' database, and nothing in this class sets it back to false.
    ''' </summary>
    Private OffLine As Boolean = False
    Public ReadOnly Property getOffLine() As Boolean
        Get
            Return OffLine
        End Get
    End Property
    Public Sub New()
        ' "0", or a value that does not start with a number, keeps uploads on. Any other
        ' numeric value disables all central reporting for every connection.
        OffLine = IIf(Val(GetINISessao("Log", "OffLine", "0")) = 0, False, True)
        ' The True argument resets every last-run time to one day ago, so each connection is due
        ' on its first schedule check.
        PegaCNPJ(True)
    End Sub
    ''' <summary>
    ''' Scans INI sections Conexao0 to Conexao9. For each section that has both Servidor and Banco,
    ''' it reads the CNPJ of the company with the lowest Codigo and checks it against the central
    ''' Clientes table. It can be called again later to refresh the CNPJs without resetting the
    ''' schedule. An exception stops the scan at that connection, so later indexes keep whatever
    ''' CNPJ they held before.
    ''' </summary>
    Public Sub PegaCNPJ(Optional ByVal resetaUltAtualizacao As Boolean = False)
        Dim ConPrincipal As SqlClient.SqlConnection = Nothing
        Dim CmdPrin As SqlClient.SqlCommand
        Dim RdPrin As SqlClient.SqlDataReader

        Try
            Mensagem("Offline: " & OffLine.ToString, False)
            ' Only indexes 0 to 9 are used, although the arrays have eleven slots; Processo also
            ' recovers the index from the single last character of the section name.
            For i = 0 To 9

                If resetaUltAtualizacao Then
                    ' One day back means the interval check in TestaSessao sees about 86400
                    ' elapsed seconds, which is more than any HoraBK time of day can give.
                    UltAtualizacao(i) = DateAdd(DateInterval.Day, -1, Date.Now)
                End If

                ' Sections without a server or a database are skipped entirely, leaving WCnpj(i)
                ' untouched for that index.
                If (GetINISessao("Conexao" & i, "Servidor", String.Empty) <> String.Empty) And (GetINISessao("Conexao" & i, "Banco", String.Empty) <> String.Empty) Then
                    ConPrincipal = Dados.Conecta("Conexao" & i, "")
                    If ConPrincipal Is Nothing Then
                        Mensagem("Não foi possivel conectar no banco de dados sql server " & i, False)
                        Continue For
                    End If

                    CmdPrin = New SqlClient.SqlCommand

                    CmdPrin.Connection = ConPrincipal
                    CmdPrin.CommandType = CommandType.Text
                    ' Takes the company with the lowest Codigo as the owner of this database; if
                    ' CadEmp is empty, WCnpj(i) keeps its previous value.
                    CmdPrin.CommandText = "Select Top 1 EmpCgc From CadEmp Order By Codigo"

                    RdPrin = CmdPrin.ExecuteReader
                    If RdPrin.Read Then

                        ' Strips the usual CNPJ punctuation: "12.345.678/0001-99" becomes
                        ' "12345678000199", the 14-character form that the file names and GetFiles
                        ' rely on.
                        WCnpj(i) = RdPrin.Item(0).ToString.Replace(".", String.Empty).Replace("-", String.Empty).Replace("/", String.Empty)
                        Mensagem("PegaCNPJ " & i & " - Processo Iniciado: " & WCnpj(i), False)
                        If resetaUltAtualizacao Then
                            Mensagem("PegaCNPJ " & i & " - Processo Iniciado: " & WCnpj(i), False)
                        End If
                    End If

                    RdPrin.Close()

                    ' The check only runs while still online, so after the first inactive CNPJ the
                    ' remaining connections are not checked and uploads stay off for all of them.
                    If Not OffLine Then
                        OffLine = Not CnpjAtivo(WCnpj(i))
                        If OffLine Then Mensagem("Desativando upload, o cnpj " & WCnpj(i) & " - Conexao" & i & " não esta cadastrado no cpkap ou esta inativo.", False)
                    End If

                    ' Each connection is closed inside the loop, because the next iteration
                    ' reassigns ConPrincipal.
                    ConPrincipal.Close()
                    ConPrincipal.Dispose()
                End If
            Next

        Catch ex As Exception
            ' The CNPJ argument is empty, so Erro only logs locally and writes nothing to the
            ' central server.
            Erro(ex, "", "PegaCNPJ")
            If ConPrincipal IsNot Nothing Then ConPrincipal.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Reports to the central PPing procedure that this client is alive, together with whether
    ''' either sync program is running. Failures are reported through Erro and never propagate to
    ''' TestaSessao.
    ''' </summary>
    Private Sub Ping(ByVal i As Integer)
        Dim ConExterno As SqlClient.SqlConnection = Nothing
        Dim CmdExt As SqlClient.SqlCommand
        Dim Param As SqlClient.SqlParameter

        ' Nothing is sent for unconfigured connection indexes or while uploads are disabled.
        If WCnpj(i) Is Nothing Then Exit Sub
        If OffLine Then Exit Sub

        Try
            ConExterno = Dados.Conecta("Externo", "")
            If ConExterno IsNot Nothing Then

                CmdExt = New SqlClient.SqlCommand("PPing", ConExterno)
                CmdExt.CommandType = CommandType.StoredProcedure

                Param = New SqlClient.SqlParameter("@cnpj", SqlDbType.VarChar, 14)
                Param.Value = WCnpj(i)
                CmdExt.Parameters.Add(Param)

                Param = New SqlClient.SqlParameter("@SyncAberto", SqlDbType.Bit)
                ' True if ProgramaAtivo reports either of the two program names as active.
                Param.Value = ProgramaAtivo("BTSync") Or ProgramaAtivo("Bittorrent_sync")
                CmdExt.Parameters.Add(Param)

                CmdExt.ExecuteNonQuery()

                ConExterno.Close()
                CmdExt.Dispose()
            End If

        Catch ex As Exception
            Erro(ex, WCnpj(i), "Ping")
        Finally
            If ConExterno IsNot Nothing Then ConExterno.Dispose()
        End Try
    End Sub
    Public Sub TestaSessao(ByVal Secao As String, ByVal Horario As Date, ByVal I As Integer)
        If WCnpj(I) Is Nothing Then Exit Sub

        Dim CmdExt As New SqlClient.SqlCommand
        Dim ConExterno As New SqlClient.SqlConnection

        Dim Param As New SqlClient.SqlParameter
        Dim Rd As SqlClient.SqlDataReader
        Dim Buscou As Boolean
        Dim Val As String = String.Empty
        Dim ErroArq As Boolean = False

        Try
            ' The ping runs on every call, before the schedule check, so the central server sees
            ' the client even when no backup is due.
            Ping(I)

            ' TipoBkp "1" is interval mode: HoraBK is read as a duration rather than a clock time.
            If GetINISessao(Secao, "TipoBkp", "0") = "1" Then
                If GetINISessao(Secao, "HoraBK", "") <> "" Then
                    Dim res As Long = DateAndTime.DateDiff(DateInterval.Second, UltAtualizacao(I), Horario)
                    ' HoraBK "02:30:00" gives 2*3600 + 30*60 + 0 = 9000 seconds. A backup starts
                    ' once at least 9000 seconds have passed since UltAtualizacao(I), and the
                    ' start time becomes the new reference.
                    Dim HoraBk As Long = Hour(CDate(GetINISessao(Secao, "HoraBK", ""))) * 3600 + Minute(CDate(GetINISessao(Secao, "HoraBK", ""))) * 60 + Second(CDate(GetINISessao(Secao, "HoraBK", "")))
                    If res >= HoraBk Then
                        UltAtualizacao(I) = Horario
                        Processo(Secao)
                    End If
                End If

            Else
                ' Any other TipoBkp is daily mode, which also requires a CaminhoBK destination
                ' before anything is checked.
                If (GetINISessao(Secao, "HoraBK", "") <> "") And (GetINISessao(Secao, "CaminhoBK", "") <> "") Then
                    Mensagem("Horario: " & Horario.ToString("HH:mm") & " Programado: " & GetINISessao(Secao, "HoraBK", "") & " UltimaAtualizacao: " & UltAtualizacao(I).ToString("dd/MM/yyyy") & " Hoje:" & Horario.ToString("dd/MM/yyyy"), False)
                    ' This is a plain text comparison, so HoraBK must be exactly "HH:mm", such as
                    ' "23:00"; "23:00:00" never matches. The date test allows only one run per
                    ' calendar day, even though the minute matches on several consecutive calls.
                    If (Horario.ToString("HH:mm") = GetINISessao(Secao, "HoraBK", "")) And (UltAtualizacao(I).ToString("dd/MM/yyyy") <> Horario.ToString("dd/MM/yyyy")) Then
                        UltAtualizacao(I) = Horario
                        Processo(Secao)
                    End If
                End If
            End If

            ' Everything below talks to the central server, so it is skipped while offline or
            ' while Tempo is below 5.
            If OffLine Then Exit Sub
            If Tempo < 5 Then Exit Sub

            ConExterno = Dados.Conecta("Externo", "")

            If ConExterno Is Nothing Then
                Mensagem("Não foi possivel conectar ao banco externo. " & Secao, False)
                Exit Sub
            End If
            CmdExt.Connection = ConExterno
            CmdExt.CommandType = CommandType.Text

            Param = New SqlClient.SqlParameter
            Param.ParameterName = "@WCnpj"
            Param.DbType = DbType.String
            Param.Value = WCnpj(I)
            CmdExt.Parameters.Add(Param)

            ' FazBackup is the central flag that requests a manual backup; only active clients
            ' (Ativo<>0) are found.
            CmdExt.CommandText = "Select FazBackup From Clientes Where CNPJ = @WCnpj and Ativo<>0"
            CmdExt.CommandTimeout = 120

            Try
                Rd = CmdExt.ExecuteReader

                If Rd.Read Then
                    If Rd.Item(0) = True Then
                        ' The reader must be closed before the same command runs the Update below
                        ' on this connection.
                        Rd.Close()
                        Processo(Secao)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@WMsgBkp"
                        Param.DbType = DbType.String
                        Param.Value = ";Solicitado Backup Manual " & Date.Now

                        CmdExt.Parameters.Add(Param)
                        ' The flag is cleared only after Processo returns, and a timestamped note
                        ' is appended to the existing Msg instead of replacing it.
                        CmdExt.CommandText = "Update Clientes Set FazBackup=0, Msg=Msg+@WMsgBkp where Cnpj = @WCnpj"
                        CmdExt.CommandTimeout = 120
                        CmdExt.ExecuteNonQuery()
                    End If
                End If

                Rd.Close()

            Catch ex As Exception
                Erro(ex, WCnpj(I), "Testa Sessao")
                CmdExt.Dispose()
                ConExterno.Close()
                ConExterno.Dispose()
                Exit Sub
            End Try

            CmdExt = New SqlClient.SqlCommand
            CmdExt.Connection = ConExterno
            CmdExt.CommandType = CommandType.Text

            Param = New SqlClient.SqlParameter
            Param.ParameterName = "@WCnpj"
            Param.DbType = DbType.String
            Param.Value = WCnpj(I)
            CmdExt.Parameters.Add(Param)

            Param = New SqlClient.SqlParameter
            Param.ParameterName = "@Conexao"
            Param.DbType = DbType.String
            Param.Value = Secao
            CmdExt.Parameters.Add(Param)

            ' Config.Erro decides below whether INI changes are applied to Config as confirmed
            ' (true) or only timestamped (false).
            CmdExt.CommandText = "Select Erro From Config Where CNPJ = @WCnpj and Conexao = @Conexao"
            CmdExt.CommandTimeout = 120

            Try
                Rd = CmdExt.ExecuteReader
                If Rd.Read Then
                    If Rd.Item(0) = True Then
                        ErroArq = True
                    Else
                        ErroArq = False
                    End If
                Else
                    Rd.Close()
                End If
            Catch ex As Exception
                Erro(ex, WCnpj(I), "Testa Sessao 2")
                Rd.Close()
                CmdExt.Dispose()
                ConExterno.Close()
                ConExterno.Dispose()
                Exit Sub
            End Try

            ' This connection is closed here, and the sync below opens a fresh one.
            ConExterno.Close()
            ConExterno.Dispose()

            ' The Config sync only runs when all five INI keys are present.
            If (GetINISessao(Secao, "Servidor", "") <> "") And (GetINISessao(Secao, "CaminhoBK", "") <> "") And (GetINISessao(Secao, "HoraBK", "") <> "") And (GetINISessao(Secao, "TipoBkp", "") <> "") And (GetINISessao(Secao, "Banco", "") <> "") Then
                ConExterno = Dados.Conecta("Externo", "")
                If ConExterno Is Nothing Then
                    Mensagem("Não foi possivel conectar ao banco externo. " & Secao, False)
                    Exit Sub
                End If

                CmdExt = New SqlClient.SqlCommand
                CmdExt.Connection = ConExterno
                CmdExt.CommandType = CommandType.Text
                CmdExt.CommandTimeout = 120

                Param = New SqlClient.SqlParameter
                Param.ParameterName = "@Wcnpj"
                Param.DbType = DbType.String
                Param.Value = WCnpj(I)
                CmdExt.Parameters.Add(Param)

                Param = New SqlClient.SqlParameter
                Param.ParameterName = "@Conexao"
                Param.DbType = DbType.String
                Param.Value = Secao
                CmdExt.Parameters.Add(Param)

                ' The reads below use column positions, so they depend on the column order of the
                ' Config table.
                CmdExt.CommandText = "Select * From Config Where Cnpj = @WCnpj and Conexao = @Conexao"
                CmdExt.CommandTimeout = 120

                Try
                    Rd = CmdExt.ExecuteReader
                    Buscou = Rd.HasRows
                    If Buscou Then
                        Rd.Read()
                        Val = ""
                        ' Ordinals 3, 4, 6, 8 and 9 are compared with Servidor, Banco, CaminhoBK,
                        ' HoraBK and TipoBkp. Each mismatch overwrites Val, so the message names
                        ' the last differing field in this order.
                        If Rd.Item(3) <> GetINISessao(Secao, "Servidor", "") Then
                            Val = "Servidor alterado de: " & Rd.Item(3) & " para: " & GetINISessao(Secao, "Servidor", "")
                        End If
                        If Rd.Item(4) <> GetINISessao(Secao, "Banco", "") Then
                            Val = "Banco alterado de: " & Rd.Item(4) & " para: " & GetINISessao(Secao, "Banco", "")
                        End If
                        If Rd.Item(6) <> GetINISessao(Secao, "CaminhoBK", "") Then
                            Val = "CaminhoBK alterado de: " & Rd.Item(6) & " para: " & GetINISessao(Secao, "CaminhoBK", "")
                        End If
                        If Rd.Item(8) <> GetINISessao(Secao, "HoraBK", "") Then
                            Val = "HoraBK alterado de: " & Rd.Item(8) & " para: " & GetINISessao(Secao, "HoraBK", "")
                        End If
                        If Rd.Item(9) <> GetINISessao(Secao, "TipoBkp", "") Then
                            Val = "TipoBkp alterado de: " & Rd.Item(9) & " para: " & GetINISessao(Secao, "TipoBkp", "")
                        End If

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Data"
                        Param.DbType = DbType.DateTime
                        ' A detected change stamps the current time. Otherwise the stored value at
                        ' ordinal 10 is carried forward.
                        If Val <> "" Then
                            Param.Value = Now
                        Else
                            Param.Value = Rd.Item(10)
                        End If
                        CmdExt.Parameters.Add(Param)

                        Rd.Close()

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Servidor"
                        Param.DbType = DbType.String
                        Param.Value = GetINISessao(Secao, "Servidor", "")
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Banco"
                        Param.DbType = DbType.String
                        Param.Value = GetINISessao(Secao, "Banco", "")
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@CaminhoBK"
                        Param.DbType = DbType.String
                        Param.Value = GetINISessao(Secao, "CaminhoBK", "")
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@CaminhoBKExterno"
                        Param.DbType = DbType.String
                        Param.Value = GetINISessao(Secao, "CaminhoBKExterno", "")
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@HoraBK"
                        Param.DbType = DbType.String
                        Param.Value = GetINISessao(Secao, "HoraBK", "")
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@TipoBkp"
                        Param.DbType = DbType.Int16
                        Param.Value = GetINISessao(Secao, "TipoBkp", "")
                        CmdExt.Parameters.Add(Param)

                        ' No difference means no write at all. The parameters added above are
                        ' simply discarded with the command.
                        If Val = "" Then Exit Try

                        ' With the error flag set, the whole row is overwritten with the INI
                        ' values and the flag cleared. Without it, only Data is updated and the
                        ' old values stay in Config.
                        If ErroArq Then
                            CmdExt.CommandText = "Update Config Set Erro = 0, Data = @Data, Servidor = @Servidor ,Banco = @Banco, CaminhoBK = @CaminhoBK, CaminhoBKExterno = @CaminhoBkExterno, HoraBk = @HoraBK, TipoBkp = @TipoBkp Where CNPJ = @WCnpj and Conexao = @Conexao"
                            Val &= ";Alteração confirmada"
                        Else
                            CmdExt.CommandText = "Update Config Set Data = @Data Where CNPJ = @WCnpj and Conexao = @Conexao"
                            Val &= ";Alteração não confirmada"
                        End If
                        CmdExt.ExecuteNonQuery()

                        Val = "Arquivo config.ini alterado;" & Val

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Msg"
                        Param.DbType = DbType.String
                        Param.Value = Val
                        CmdExt.Parameters.Add(Param)

                        ' The same @WCnpj parameter added at the start serves all these
                        ' statements; Status 1 marks a confirmed change and 3 an unconfirmed one.
                        If ErroArq Then
                            CmdExt.CommandText = "Update Clientes Set Msg = @Msg, Status = 1 Where Cnpj = @WCnpj and Ativo<>0"
                        Else
                            CmdExt.CommandText = "Update Clientes Set Msg = @Msg, Status = 3 Where Cnpj = @WCnpj and Ativo<>0"
                        End If
                        CmdExt.ExecuteNonQuery()

                    Else
                        ' No Config row exists yet for this CNPJ and section. One is inserted, but
                        ' only if the client exists and is active in Clientes.
                        Rd.Close()
                        CmdExt.CommandText = "Select * From Clientes Where Cnpj = @WCnpj and Ativo<>0"
                        CmdExt.CommandTimeout = 120

                        Rd = CmdExt.ExecuteReader
                        If Rd.HasRows Then

                            Param = New SqlClient.SqlParameter
                            Param.ParameterName = "@Data"
                            Param.DbType = DbType.DateTime
                            Param.Value = Now

                            CmdExt.Parameters.Add(Param)

                            Param = New SqlClient.SqlParameter
                            Param.ParameterName = "@Servidor"
                            Param.DbType = DbType.String
                            Param.Value = GetINISessao(Secao, "Servidor", "")

                            CmdExt.Parameters.Add(Param)

                            Param = New SqlClient.SqlParameter
                            Param.ParameterName = "@Banco"
                            Param.DbType = DbType.String
                            Param.Value = GetINISessao(Secao, "Banco", "")

                            CmdExt.Parameters.Add(Param)

                            Param = New SqlClient.SqlParameter
                            Param.ParameterName = "@CaminhoBK"
                            Param.DbType = DbType.String
                            Param.Value = GetINISessao(Secao, "CaminhoBK", "")

                            CmdExt.Parameters.Add(Param)

                            Param = New SqlClient.SqlParameter
                            Param.ParameterName = "@CaminhoBKExterno"
                            Param.DbType = DbType.String
                            Param.Value = GetINISessao(Secao, "CaminhoBKExterno", "")

                            CmdExt.Parameters.Add(Param)

                            Param = New SqlClient.SqlParameter
                            Param.ParameterName = "@HoraBK"
                            Param.DbType = DbType.String
                            Param.Value = GetINISessao(Secao, "HoraBK", "")

                            CmdExt.Parameters.Add(Param)

                            Param = New SqlClient.SqlParameter
                            Param.ParameterName = "@TipoBkp"
                            Param.DbType = DbType.Int16
                            Param.Value = GetINISessao(Secao, "TipoBkp", "")

                            CmdExt.Parameters.Add(Param)

                            Rd.Close()

                            ' The new row takes the current INI values and the current time, and
                            ' leaves Erro to whatever default the table supplies.
                            CmdExt.CommandText = "Insert Into Config (Data,Servidor,Banco,CaminhoBK,CaminhoBKExterno, HoraBk, TipoBkp,CNpj,Conexao) values (@Data, @Servidor , @Banco, @CaminhoBK, @CaminhoBkExterno, @HoraBK, @TipoBkp, @Wcnpj, @Conexao)"
                            CmdExt.ExecuteNonQuery()

                        End If

                    End If


                Catch ex As Exception
                    Erro(ex, WCnpj(I), "Testa Sessao 3")
                    CmdExt.Dispose()
                    ConExterno.Close()
                    ConExterno.Dispose()
                End Try

            End If
        Catch ex As Exception
            Erro(ex, WCnpj(I), "Testa Sessao 4")
        Finally
            CmdExt.Dispose()
            If ConExterno IsNot Nothing Then ConExterno.Dispose()
        End Try


    End Sub
    ''' <summary>
    ''' Returns whether the CNPJ has an active row in the central Clientes table. Any failure,
    ''' including an unreachable server, is logged and answered with True, so a failed check never
    ''' turns uploads off.
    ''' </summary>
    Private Function CnpjAtivo(ByVal CNPJ As String) As Boolean
        Dim Rd As SqlClient.SqlDataReader
        Dim Par As SqlClient.SqlParameter
        ' True is the default that survives an exception thrown before the HasRows result is
        ' assigned.
        CnpjAtivo = True
        Try
            Using C As SqlClient.SqlConnection = Dados.Conecta("Externo", "")
                Using Cm As New SqlClient.SqlCommand
                    Cm.CommandText = "Select ativo From Clientes Where CNPJ = @CNPJ and Ativo<>0"
                    Cm.Connection = C
                    Cm.CommandType = CommandType.Text
                    Par = New SqlClient.SqlParameter
                    Par.ParameterName = "@CNPJ"
                    Par.DbType = DbType.String
                    Par.Value = CNPJ
                    Cm.Parameters.Add(Par)

                    Rd = Cm.ExecuteReader

                    CnpjAtivo = Rd.HasRows

                End Using
            End Using

        Catch ex As Exception
            Erro(ex, CNPJ, "CnpjAtivo")
        End Try
    End Function
    ''' <summary>
    ''' Backs up the database of one section to a .BAK file next to its data file. It then
    ''' compresses the file to a zip named after the CNPJ and the central time, and records the
    ''' start and end in the central Clientes and Processos tables when online. Last, it prunes old
    ''' zips through GetFiles. It returns early if the section's database is unreachable or its CNPJ
    ''' is empty.
    ''' </summary>
    Private Sub Processo(ByVal Secao As String)
        Dim ConPrincipal As SqlClient.SqlConnection = Nothing
        Dim CmdPrin As New SqlClient.SqlCommand
        Dim RdPrin As SqlClient.SqlDataReader
        Dim Val As String = ""
        Dim DataBK As Date
        Dim CmdExt As New SqlClient.SqlCommand
        Dim Caminho As String = ""
        Dim Param As New SqlClient.SqlParameter
        Dim ConExterno As SqlClient.SqlConnection = Nothing

        Try
            ConPrincipal = Dados.Conecta(Secao, "")
            If ConPrincipal Is Nothing Then
                Mensagem("Não foi possivel conectar a base.", False)
                Exit Sub
            End If
            CmdPrin.Connection = ConPrincipal
            CmdPrin.CommandType = CommandType.Text

            ' The connection index comes from the last character of the section name: "Conexao3"
            ' gives 3.
            If WCnpj(CInt(Right(Secao, 1))) = "" Then
                Mensagem("Empresa sem CNPJ", False)
                Exit Sub
            End If

            ' Reads the physical path of a data file (type 0) of the connected database to find a
            ' folder on the SQL Server machine where the .BAK can be written.
            CmdPrin.CommandText = "select Top 1 name,physical_name as p from sys.database_files where type=0"
            RdPrin = CmdPrin.ExecuteReader
            Using RdPrin
                If RdPrin.Read Then
                    Caminho = RdPrin.GetString(1)
                    ' Keeps everything up to and including the last backslash: "D:\Dados\Loja.mdf"
                    ' becomes "D:\Dados\".
                    Caminho = Left(Caminho, InStrRev(RdPrin.GetString(1), "\", , CompareMethod.Text))
                End If
            End Using

            ' Both times come from the central server clock, or from the local clock when it
            ' cannot be reached. DataBK is the reported start time.
            DataBK = PegaData(WCnpj(CInt(Right(Secao, 1))))
            ' DataAgendada fixes the file name, and the same value is used for the .tmp, the .zip,
            ' the size lookup and the Processos row, so all of them refer to one file.
            Dim DataAgendada As Date = PegaData(WCnpj(CInt(Right(Secao, 1))))

            Param = New SqlClient.SqlParameter
            Param.ParameterName = "@Banco"
            Param.DbType = DbType.String
            Param.Value = GetINISessao(Secao, "Banco", "")
            CmdPrin.Parameters.Add(Param)

            Param = New SqlClient.SqlParameter
            Param.ParameterName = "@Disco"
            Param.DbType = DbType.String
            Param.Value = Caminho & GetINISessao(Secao, "Banco", "") & ".BAK"
            CmdPrin.Parameters.Add(Param)

            ' WITH INIT overwrites any earlier backup sets in the same .BAK, so the file holds
            ' only this run.
            CmdPrin.CommandText = "backup database @Banco to disk = @Disco with init"
            Mensagem("Comando: " & CmdPrin.CommandText, False)
            CmdPrin.CommandTimeout = 1800

            ' The start is reported before the backup runs, so the central side sees "Backup
            ' Iniciado" while it is in progress.
            If OffLine = False Then

                ConExterno = Dados.Conecta("Externo", "")
                If ConExterno Is Nothing Then
                    Mensagem("Não foi possivel conectar ao banco externo.", False)
                    Val = "Não foi possivel conectar ao banco externo"
                Else

                    Dim CmdExt0 As New SqlClient.SqlCommand

                    CmdExt0.CommandText = "Select ativo From Clientes Where CNPJ = @WCnpj and Ativo<>0"
                    CmdExt0.Connection = ConExterno
                    CmdExt0.CommandType = CommandType.Text
                    CmdExt0.CommandTimeout = 120

                    Dim ParamCnpj As New SqlClient.SqlParameter
                    ParamCnpj.ParameterName = "@WCnpj"
                    ParamCnpj.DbType = DbType.String
                    ParamCnpj.Value = WCnpj(CInt(Right(Secao, 1)))
                    CmdExt0.Parameters.Add(ParamCnpj)


                    Dim RdExt0 As SqlClient.SqlDataReader = CmdExt0.ExecuteReader
                    ' An inactive or unknown CNPJ turns uploads off for the whole instance, not
                    ' only for this section.
                    If RdExt0.HasRows = False Then
                        OffLine = True
                    End If
                    RdExt0.Close()

                    If OffLine = False Then
                        Dim ParamInicio As New SqlClient.SqlParameter
                        ParamInicio.ParameterName = "@Inicio"
                        ParamInicio.DbType = DbType.DateTime
                        ParamInicio.Value = DataBK

                        CmdExt0.Parameters.Add(ParamInicio)

                        CmdExt0.CommandText = "Update Clientes Set Msg = 'Backup Iniciado', UltimoProcesso=1,DataIniBkp = @Inicio, Status = 2 Where CNPJ = @WCnpj and Ativo<>0"
                        CmdExt0.CommandTimeout = 120
                        CmdExt0.ExecuteNonQuery()

                        CmdExt0 = New SqlClient.SqlCommand
                        CmdExt0.Connection = ConExterno
                        CmdExt0.CommandType = CommandType.Text
                        CmdExt0.CommandTimeout = 120

                        ParamInicio = New SqlClient.SqlParameter
                        ParamInicio.ParameterName = "@Inicio"
                        ParamInicio.DbType = DbType.DateTime
                        ParamInicio.Value = DataBK
                        CmdExt0.Parameters.Add(ParamInicio)

                        ParamCnpj = New SqlClient.SqlParameter
                        ParamCnpj.ParameterName = "@WCnpj"
                        ParamCnpj.DbType = DbType.String
                        ParamCnpj.Value = WCnpj(CInt(Right(Secao, 1)))

                        CmdExt0.Parameters.Add(ParamCnpj)

                        Dim ParamDescricao As New SqlClient.SqlParameter
                        ParamDescricao.ParameterName = "@Descricao"
                        ParamDescricao.DbType = DbType.String
                        ParamDescricao.Value = "BACKUP"
                        CmdExt0.Parameters.Add(ParamDescricao)

                        Dim ParamArquivo As New SqlClient.SqlParameter
                        ParamArquivo.ParameterName = "@Arquivo"
                        ParamArquivo.DbType = DbType.String
                        ' The name is the 14-digit CNPJ followed by 12 digits of ddMMyyyyHHmm, for
                        ' 26 characters before ".Zip". GetFiles later matches these files by their
                        ' first 14 characters.
                        ParamArquivo.Value = WCnpj(CInt(Right(Secao, 1))) & DataAgendada.ToString("ddMMyyyyHHmm") & ".Zip"
                        CmdExt0.Parameters.Add(ParamArquivo)

                        Dim ParamConexao As New SqlClient.SqlParameter
                        ParamConexao.ParameterName = "@Conexao"
                        ParamConexao.DbType = DbType.String
                        ParamConexao.Value = Secao

                        CmdExt0.Parameters.Add(ParamConexao)

                        CmdExt0.CommandText = "Insert Into Processos(CNPJ,Inicio,Descricao,Arquivo,Conexao) values (@WCNPJ, @Inicio , @Descricao, @Arquivo, @Conexao)"
                        ' The insert runs through ExecuteReader, and the reader is closed only
                        ' when exactly one row was affected.
                        Dim RdProc As SqlClient.SqlDataReader = CmdExt0.ExecuteReader

                        If RdProc.RecordsAffected = 1 Then RdProc.Close()

                    End If
                End If
            End If

            ' The backup itself runs with a 1800-second timeout set above, whether or not the
            ' central reporting succeeded.
            CmdPrin.ExecuteNonQuery()

            Dim CaminhoArq As String = Caminho & GetINISessao(Secao, "Banco", "") & ".BAK"

            ''''compacta em tempo real  backup
            compactaArquivo(CaminhoArq, GetINISessao(Secao, "CaminhoBK", "") & "\" & WCnpj(CInt(Right(Secao, 1))) & DataAgendada.ToString("ddMMyyyyHHmm") & ".tmp")
            ' The archive gets its .zip name only after compactaArquivo returns, so a partly
            ' written file never carries the name that GetFiles and the Processos row refer to.
            My.Computer.FileSystem.RenameFile(GetINISessao(Secao, "CaminhoBK", "") & "\" & WCnpj(CInt(Right(Secao, 1))) & DataAgendada.ToString("ddMMyyyyHHmm") & ".tmp", WCnpj(CInt(Right(Secao, 1))) & DataAgendada.ToString("ddMMyyyyHHmm") & ".zip")

            Mensagem("Backup Executado com Sucesso!", False)

            Val = "Backup Executado com Sucesso"

            If OffLine = False Then

                Dim ConExt As SqlClient.SqlConnection = Dados.Conecta("Externo", "")
                If ConExt Is Nothing Then
                    Mensagem("Não foi possivel conectar ao banco externo.", False)
                Else


                    Try

                        CmdExt.Connection = ConExt
                        CmdExt.CommandType = CommandType.Text
                        CmdExt.CommandTimeout = 120

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@DataI"
                        Param.DbType = DbType.DateTime
                        Param.Value = DataBK

                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@DataF"
                        Param.DbType = DbType.DateTime
                        ' The end time is fetched fresh from the central clock, so Fim minus
                        ' Inicio in Processos covers the backup and the compression.
                        Param.Value = PegaData(WCnpj(CInt(Right(Secao, 1))))

                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@UltimoProcesso"
                        Param.DbType = DbType.Int16
                        Param.Value = 2

                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Tamanho"
                        Param.DbType = DbType.Double
                        ' Takes the size in bytes of the renamed archive; if the file is missing,
                        ' the exception skips both central updates.
                        Param.Value = FileLen(GetINISessao(Secao, "CaminhoBK", "") & "\" & WCnpj(CInt(Right(Secao, 1))) & DataAgendada.ToString("ddMMyyyyHHmm") & ".zip")
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Msg"
                        Param.DbType = DbType.String
                        Param.Value = Val


                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@WCnpj"
                        Param.DbType = DbType.String
                        Param.Value = WCnpj(CInt(Right(Secao, 1)))
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Arquivo"
                        Param.DbType = DbType.String
                        Param.Value = WCnpj(CInt(Right(Secao, 1))) & DataAgendada.ToString("ddMMyyyyHHmm") & ".Zip"
                        CmdExt.Parameters.Add(Param)

                        Param = New SqlClient.SqlParameter
                        Param.ParameterName = "@Conexao"
                        Param.DbType = DbType.String
                        Param.Value = Secao
                        CmdExt.Parameters.Add(Param)


                        CmdExt.CommandText = "Update Clientes Set Msg = @Msg,DataFimBkp = @DataF,UltimoProcesso = @UltimoProcesso, TamanhoUltimoArquivo = @Tamanho Where CNPJ = @WCnpj and Ativo<>0"
                        CmdExt.CommandTimeout = 120
                        CmdExt.ExecuteNonQuery()

                        ' Finds the row inserted at the start, because Arquivo is built from the
                        ' same DataAgendada value, together with the section and the 'BACKUP'
                        ' description.
                        CmdExt.CommandText = "Update Processos Set Fim = @DataF, Tamanho = @Tamanho Where CNPJ = @WCnpj and Arquivo = @Arquivo and Descricao='BACKUP' and Conexao = @Conexao"
                        CmdExt.CommandTimeout = 120
                        CmdExt.ExecuteNonQuery()

                        CmdExt.Dispose()

                    Catch ex As Exception
                        Erro(ex, WCnpj(CInt(Right(Secao, 1))), "")
                    Finally
                        ConExt.Close()
                    End Try

                    ConExt.Close()
                    ConExt.Dispose()
                End If

                CmdPrin.Dispose()

            End If

            ' Pruning runs even when offline; its returned list is not used here.
            GetFiles(GetINISessao(Secao, "CaminhoBK", ""), WCnpj(CInt(Right(Secao, 1))), Secao)

        Catch ex As Exception
            ' Any failure, whether backup, compression, rename or pruning, is reported against
            ' this section's CNPJ, and the Finally block closes the section connection.
            Erro(ex, WCnpj(CInt(Right(Secao, 1))), "")
        Finally
            If ConPrincipal IsNot Nothing Then
                ConPrincipal.Close()
                ConPrincipal.Dispose()
            End If
            If ConExterno IsNot Nothing Then ConExterno.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Central error reporter. It always writes the message to the local log. Only when online and
    ''' given a non-empty CNPJ does it also set that client's Clientes row to Status 3 with the
    ''' error text. Failures inside it are only logged locally and never rethrown, so callers can
    ''' use it from their own Catch blocks.
    ''' </summary>
    Private Sub Erro(ByVal ex As Exception, Optional ByVal CNPJ As String = "", Optional ByVal Local As String = "")
        Dim ConExterno As SqlClient.SqlConnection = Nothing
        Dim CmdExterno As SqlClient.SqlCommand
        Dim Param As SqlClient.SqlParameter

        Mensagem("Erro: " & ex.Message & " - " & Local, False)

        If OffLine Then Exit Sub

        Try
            ' An empty CNPJ means the error is not tied to a client, so only the local log line
            ' above is written.
            If CNPJ <> "" Then
                ConExterno = Dados.Conecta("Externo", "")
                If ConExterno Is Nothing Then
                    Mensagem("Erro: Não foi possivel conectar ao banco externo.", False)
                    Exit Sub
                End If

                CmdExterno = New SqlClient.SqlCommand
                CmdExterno.Connection = ConExterno
                CmdExterno.CommandType = CommandType.Text
                CmdExterno.CommandTimeout = 120

                Param = New SqlClient.SqlParameter
                Param.ParameterName = "@Msg"
                Param.DbType = DbType.String
                Param.Value = "Erro: " & ex.Message & " - Local: " & Local

                CmdExterno.Parameters.Add(Param)

                Param = New SqlClient.SqlParameter
                Param.ParameterName = "@CNPJ"
                Param.DbType = DbType.String
                Param.Value = CNPJ

                CmdExterno.Parameters.Add(Param)

                ' Unlike the other Clientes updates, this one has no Ativo filter, so inactive
                ' rows are updated too.
                CmdExterno.CommandText = "Update Clientes Set Status=3,Msg = @Msg Where CNPJ = @CNPJ"
                CmdExterno.ExecuteNonQuery()

                ConExterno.Close()
                ConExterno.Dispose()
                CmdExterno.Dispose()
            End If

        Catch ex2 As Exception
            ' The inner failure is logged without calling Erro again, which keeps error reporting
            ' from recursing.
            Mensagem(ex2.Message & " - Erro", False)
        Finally
            If ConExterno IsNot Nothing Then ConExterno.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Copies a file with FileInfo.CopyTo, and Sobrepor is passed as its overwrite flag. A failure
    ''' is logged locally through Erro with an empty CNPJ.
    ''' </summary>
    Public Sub CopiarArq(ByVal CaminhoFonte As String, ByVal CaminhoDestino As String, Optional ByVal Sobrepor As Boolean = False)
        Try
            Dim WArq As New System.IO.FileInfo(CaminhoFonte)
            WArq.CopyTo(CaminhoDestino, Sobrepor)

        Catch ex As Exception
            Erro(ex, "", "Copiar Arquivo")
        Finally
            Mensagem("Copia do Backup executada com sucesso", False)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps only the newest QTDARQ zip archives (default 7) for a CNPJ in the backup folder and
    ''' deletes older ones. It returns the list of every matching path it saw, in creation order.
    ''' </summary>
    Private Function GetFiles(ByVal pathFolder As String, ByVal CNPJ As String, ByVal Secao As String)
        Dim Lista As New ArrayList

        Dim folder As New IO.DirectoryInfo(pathFolder)

        Dim qtd As Integer = 0

        Mensagem("Verificando quantidade de arquivos", False)

        Dim wListaFiles() As System.IO.FileSystemInfo
        Dim wFiles As IEnumerable(Of System.IO.FileSystemInfo)
        wListaFiles = folder.GetFileSystemInfos()
        ' Files are sorted by creation time, oldest first, so the archives deleted are the oldest.
        wFiles = From f In wListaFiles Order By f.CreationTime Select f
        Dim file As System.IO.FileSystemInfo

        If folder.Exists = True Then
            For Each file In wFiles
                ' The extension test ignores case, because Processo writes ".zip" for the file
                ' name but records ".Zip".
                If String.Equals(file.Extension, ".Zip", StringComparison.OrdinalIgnoreCase) And Left(file.Name, 14) = CNPJ Then
                    If Lista.Count < GetINISessao(Secao, "QTDARQ", "7") Then
                        Lista.Add(file.FullName)
                    Else
                        ' With QTDARQ 7 and 9 matching files: files 1 to 7 fill the list; file 8
                        ' deletes Lista(0), which is file 1; file 9 deletes Lista(1), which is
                        ' file 2. Files 3 to 9 remain. qtd always points at the oldest path still
                        ' on disk.
                        IO.File.Delete(Lista(qtd))
                        Lista.Add(file.FullName)
                        qtd = qtd + 1
                    End If
                End If
            Next
        End If

        Return Lista

    End Function
    ''' <summary>
    ''' Returns the current time of the central SQL Server. It falls back to the local Now when that
    ''' server is unreachable or the query fails. The WCnpj argument is used only to tag a failure
    ''' in Erro.
    ''' </summary>
    Public Function PegaData(Optional ByVal WCnpj As String = "") As Date
        Dim ConExterno As SqlClient.SqlConnection = Nothing
        Dim CmdExt As SqlClient.SqlCommand

        Try

            ConExterno = Dados.Conecta("Externo", "")

            If ConExterno Is Nothing Then
                Mensagem("Não foi possível conectar no banco de dados externo", False)
                Return Now

            Else

                CmdExt = New SqlClient.SqlCommand

                CmdExt.CommandType = CommandType.Text
                CmdExt.Connection = ConExterno
                ' Asking the server for getdate() gives every client a common clock for the start
                ' and end times and for archive names.
                CmdExt.CommandText = "Select getdate()"
                CmdExt.CommandTimeout = 240
                Dim RdExt As SqlClient.SqlDataReader

                RdExt = CmdExt.ExecuteReader
                If RdExt.Read Then
                    PegaData = CDate(RdExt.Item(0))
                Else
                    PegaData = Now
                End If
                RdExt.Close()

                ConExterno.Close()

                ConExterno.Dispose()
            End If

        Catch ex As Exception
            Erro(ex, WCnpj, "Pega Data")
            ' Errors fall back to the local clock, so callers always receive a usable date.
            Return Now

        Finally
            If ConExterno IsNot Nothing Then ConExterno.Dispose()
        End Try
    End Function
End Class
