''' <summary>
''' Folders and stand-in servers that the tests share.
''' </summary>
Public Module Ambiente
    Public ReadOnly Raiz As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))

    Public Function NovaPasta() As String
        Dim pasta = Path.Combine(Path.GetTempPath(), "testes-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(pasta)
        Return pasta
    End Function
End Module
