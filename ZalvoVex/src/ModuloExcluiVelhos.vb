Imports System.IO

Public Module ModuloExcluiVelhos

   Public Sub ExcluiArquivosVelhos(Diretorio As String)
      Try
         Dim dir As New DirectoryInfo(Diretorio)
         If dir.Exists Then
            'Obtem a lista dos arquivos compactados no Diretorio.
            Dim lista = dir.GetFiles("*.zip", SearchOption.TopDirectoryOnly)
            'Separa os arquivos por cnpj
            Dim separados = (
               From arq In lista
               Group arq By cnp = Left(arq.Name, 14) Into ListaAgrupada = Group
            ).Select(Function(f) f.cnp) 'Pega só o CNPJ
            'Para cada CNPJ
            For Each cnpj In separados
               DeletaVelhos(dir, cnpj)
            Next
         End If
      Catch ex As Exception
         Erro(ex, "Exclui Arquivos Velhos")
      End Try
   End Sub

   Private Function getListaArquivosCNPJ(dir As DirectoryInfo, CNPJ As String) As IEnumerable(Of FileInfo)
      Dim lista = dir.GetFiles(CNPJ & "*.zip", SearchOption.TopDirectoryOnly)
      Dim arquivos = From arq In lista
                     Order By arq.LastWriteTime
      Return arquivos

   End Function

   Private Sub DeletaVelhos(dir As DirectoryInfo, CNPJ As String)
      Try
         'Pega os arquivos deste CNPJ
         Dim arquivosCNPJ = getListaArquivosCNPJ(dir, CNPJ)
         'Seis dias anteriores a data mais recente do arquivo de hoje
         Dim dia = (
            From g In (
               From arq In arquivosCNPJ
               Group arq By data = arq.LastWriteTime.Date Into ListaAgrupada = Group
            )
            Order By g.data Descending Take 7 'Os sete mais novos
            Order By g.data).Select(Function(g) g.data).Min 'o mais velho

         Dim count = (
            From g In (
               From arq In arquivosCNPJ
               Group arq By data = arq.LastWriteTime.Date Into ListaAgrupada = Group
            ) Select g.data).Count

         If count <= 7 Then Return 'Menos de 7 arquivos

         'Nas datas anteriores a 6 dias
         Dim ArquivosVelhos = From arq In arquivosCNPJ
                        Where arq.LastWriteTime.Date < dia

         For Each arq In ArquivosVelhos
            arq.Delete()
         Next

      Catch ex As Exception
         Erro(ex, "Deleta Velhos")
      End Try
   End Sub

End Module
