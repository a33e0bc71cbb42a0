' Opens a SQL Server connection and returns it open, or Nothing when settings are missing or
' opening fails. The session name chooses where server, database and user come from, and a
' non-empty Banco replaces the chosen database. The settings are stored in instance fields, so
' each call to Conecta overwrites the previous call's values.
Imports System.Data.SqlClient

Public Class DbFunc
    Implements IDisposable

    Dim mServidor As String
    Dim mBanco As String
    Dim mUsuario As String

    Public Function Conecta(Optional Sessao As String = "", Optional Banco As String = "") As SqlConnection
        Dim conn As SqlConnection = Nothing

        If Sessao = "Externo" Then
            mServidor = "dbserver.example,11433"
            mBanco = "CPEvdelix"
            mUsuario = "usuario"
        ElseIf Sessao.Trim = String.Empty Then
            mServidor = Servidor
            mBanco = ModuloUtil.Banco
            mUsuario = Usuario
        Else
            mServidor = GetINISessao(Sessao, "Servidor", String.Empty)
            mBanco = GetINISessao(Sessao, "Banco", String.Empty)
            mUsuario = GetINISessao(Sessao, "Usuario", "sa")
        End If
        If Banco <> "" Then
            mBanco = Banco
        End If

        ' If the server or database is empty, no connection is attempted and Nothing is returned.
        If mServidor <> String.Empty And mBanco <> String.Empty Then
            ' The APP setting is appended only when NomeAplicacao is not empty.
            Dim connString As String = "Data Source=" & mServidor & ";" &
                             "Initial Catalog=" & mBanco & ";" &
                             "User ID=" & mUsuario & ";" &
                             "Password=<senha>" & IIf(NomeAplicacao <> String.Empty, ";APP=" & NomeAplicacao, String.Empty)

            Try
                conn = New SqlConnection
                conn.ConnectionString = connString
                conn.Open()
            Catch ex As Exception
                ' Failures go to Erro instead of being thrown, so callers must check for Nothing.
                Erro(ex, "Conecta")
                conn = Nothing
            End Try
        End If
        Return conn
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Disposing only sets the flag and never closes connections returned by Conecta, which
        ' callers must close themselves.
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
