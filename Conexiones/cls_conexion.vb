Imports Npgsql
''' <summary>
''' Queries on the program's PostgreSQL database, at the connection string of
''' mod_variablesglobales.CadenaConexion.
''' </summary>
Public Class cls_conexion
    ''' <summary>
    ''' Runs sql and returns its rows as the table named tabla. The values, if any, are the
    ''' parameters @p0, @p1 and so on of sql.
    ''' </summary>
    Public Function Ds(ByVal sql As String, ByVal tabla As String, ByVal ParamArray valores() As Object) As DataSet
        Dim Resultado As New DataSet
        Using Conexion As New NpgsqlConnection(Variables.mod_variablesglobales.CadenaConexion)
            Llenar(Resultado, Conexion, sql, tabla, valores)
        End Using
        Return Resultado
    End Function

    ''' <summary>
    ''' Runs both queries on one connection, the rows of each in the table of the same position.
    ''' </summary>
    Public Function Ds(ByVal sql1 As String, ByVal sql2 As String, ByVal tabla1 As String, ByVal tabla2 As String) As DataSet
        Dim Resultado As New DataSet
        Using Conexion As New NpgsqlConnection(Variables.mod_variablesglobales.CadenaConexion)
            Llenar(Resultado, Conexion, sql1, tabla1, New Object() {})
            Llenar(Resultado, Conexion, sql2, tabla2, New Object() {})
        End Using
        Return Resultado
    End Function

    Private Sub Llenar(ByVal Resultado As DataSet, ByVal Conexion As NpgsqlConnection, ByVal sql As String, ByVal tabla As String, ByVal valores() As Object)
        Using Comando As New NpgsqlCommand(sql, Conexion)
            For i As Integer = 0 To valores.Length - 1
                Comando.Parameters.AddWithValue("p" & i, valores(i))
            Next
            Using Adaptador As New NpgsqlDataAdapter(Comando)
                Adaptador.Fill(Resultado, tabla)
            End Using
        End Using
    End Sub
End Class
