Imports System.IO
''' <summary>
''' Error log of the program: one line an error, in errores.log beside the program.
''' </summary>
Public Module mod_errores
    Public Sub SaveError(ByVal proyecto As String, ByVal clase As String, ByVal metodo As String, ByVal tipo As String, ByVal retorno As String, ByVal linea As String, ByVal ex As Exception, ByVal extra As String)
        Dim Archivo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errores.log")
        File.AppendAllText(Archivo, Format(Now, "yyyy-MM-dd HH:mm:ss") & vbTab & proyecto & vbTab & clase & vbTab & metodo & vbTab & tipo & vbTab & retorno & vbTab & linea & vbTab & ex.Message & vbTab & extra & vbCrLf)
    End Sub
End Module
