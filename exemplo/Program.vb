''' <summary>
''' The caller's part: Exemplo.exe config.ini cliente | envia pasta | recebe pasta
''' </summary>
Module Program
    Sub Main(args As String())
        ' Initializes with the INI path given as the first argument and Conexao0 as the default
        ' section, before any mode runs.
        Inicializa("Exemplo", args(0), "Conexao0", False)
        Select Case args(1)
            Case "cliente"
                Dim cliente As New CPEvdelixCliente
                cliente.Tempo = 5
                ' Runs one session check per section, Conexao0 to Conexao9, each with the current
                ' time and its index.
                For i = 0 To 9
                    cliente.TestaSessao("Conexao" & i, Now, i)
                Next
            Case "envia"
                ' False makes the folder in args(2) send; True makes it receive.
                Dim sync As New EvdelixSyncFTP(args(2), False)
                sync.Processa()
            Case "recebe"
                Dim sync As New EvdelixSyncFTP(args(2), True)
                sync.Processa()
        End Select
    End Sub
End Module
