''' <summary>
''' Values shared by the whole program.
''' </summary>
Public Module mod_variablesglobales
    ''' <summary>Set by AgregarDescuentoPor: the last subtotals computed carry a discount.</summary>
    Public Con_Descuento As Boolean = False
    ''' <summary>Npgsql connection string of the program's database.</summary>
    Public CadenaConexion As String = "Host=localhost;Database=restaurante;Username=postgres"
End Module
