''' <summary>
''' The invoice layout of the receipt printer: the rows of formato_tmu, each a label and a value
''' printed in the header (encabezado) or in the footer.
''' </summary>
Public Class TMU
    ''' <summary>Height of a printed row, in cm.</summary>
    Const AltoFila As Double = 0.3

    ''' <summary>
    ''' The layout rows with their values. A row whose id stands for a datum of the sale or of the
    ''' customer gets that datum; any other row keeps its stored text.
    ''' </summary>
    Public Function Datos(ByVal idCliente As Long, ByVal documento As String, ByVal cajero As String, ByVal caja As String, ByVal idTarjeta As Long, ByVal idMesa As Long, ByVal personas As String, ByVal mesa As String, ByVal pagos As String, ByVal esPrecuenta As Boolean, ByVal nombreMesa As String, ByVal puntos As Double, ByVal pagado As Double, ByVal vuelto As Double) As DataTable
        Dim Conexion As New cls_conexion
        Dim dt As DataTable = Conexion.Ds("select * from formato_tmu", "tmu").Tables("tmu")
        Dim dtCliente As DataTable = Conexion.Ds("select c.apellido || ' ' || c.nombre as cliente, c.cedula, " &
            "(select cd.dato_cliente from clientes_datos cd, clientes_campos cc where cc.id=cd.id_cliente_campo and cd.id_cliente=c.id and cc.descripcion='Direccion') as direccion, " &
            "(select cd.dato_cliente from clientes_datos cd, clientes_campos cc where cc.id=cd.id_cliente_campo and cd.id_cliente=c.id and cc.descripcion='Telefono') as telefono " &
            "from clientes c where c.id=@p0", "cliente", idCliente).Tables("cliente")
        Dim Cliente As DataRow = If(dtCliente.Rows.Count > 0, dtCliente.Rows(0), dtCliente.NewRow)
        For Each Fila As DataRow In dt.Rows
            Select Case Fila("id")
                Case 1 : Fila("valor") = Cliente("cliente").ToString
                Case 2 : Fila("valor") = Cliente("cedula").ToString
                Case 3 : Fila("valor") = Cliente("direccion").ToString
                Case 4 : Fila("valor") = Cliente("telefono").ToString
                Case 5 : Fila("valor") = documento
                Case 6 : Fila("valor") = cajero
                Case 7 : Fila("valor") = caja
                Case 8 : Fila("valor") = nombreMesa
                Case 9 : Fila("valor") = personas
                Case 10 : Fila("valor") = pagos
                Case 11 : Fila("valor") = puntos
                Case 12 : Fila("valor") = Format(pagado, Controles.Enumerados.FormatoNum_1)
                Case 13 : Fila("valor") = Format(vuelto, Controles.Enumerados.FormatoNum_1)
                Case 14 : Fila("valor") = Format(Now, "dd/MM/yyyy HH:mm")
            End Select
        Next
        Return dt
    End Function

    ''' <summary>Height in cm of the layout's header rows.</summary>
    Public Function RegisrosEncabezado() As Double
        Return AltoDeFilas(True)
    End Function

    ''' <summary>Height in cm of the layout's footer rows.</summary>
    Public Function RegisrosPie() As Double
        Return AltoDeFilas(False)
    End Function

    Private Function AltoDeFilas(ByVal encabezado As Boolean) As Double
        Return (New cls_conexion).Ds("select count(*) as filas from formato_tmu where encabezado=@p0", "filas", encabezado).Tables("filas").Rows(0)("filas") * AltoFila
    End Function

    ''' <summary>
    ''' Correction in cm of the feeds on a form of fixed length: the setting a line, for the item
    ''' lines and the subtotals. None on continuous paper (largo 0).
    ''' </summary>
    Public Function cmCorreccion(ByVal largo As Double, ByVal lineas As Integer, ByVal subtotales As Integer) As Double
        If largo = 0 Then Return 0
        Return (lineas + subtotales) * Variables.mod_variables_maquinas.cmCorrecion_linea_TMU
    End Function
End Class
