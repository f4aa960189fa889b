Namespace Diccionario
    ''' <summary>
    ''' Words of the printed texts in the language of the program, from the diccionario table.
    ''' </summary>
    Public Class Traduccion
        ''' <summary>The word's translation; the word itself where the table has none.</summary>
        Public Shared Function Palabra(ByVal texto As String) As String
            Dim dt As DataTable = (New Conexiones.cls_conexion).Ds("select traduccion from diccionario where palabra=@p0", "diccionario", texto).Tables("diccionario")
            If dt.Rows.Count = 0 Then Return texto
            Return dt.Rows(0)("traduccion").ToString
        End Function
    End Class
End Namespace
