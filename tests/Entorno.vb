Imports System.IO
Imports System.Text
Imports Variables

''' <summary>
''' What the program does before printing: the database at IMPRESION_BD with a customer and a
''' tax, the machine settings, and a new folder for the stand-in printers' files.
''' </summary>
Public MustInherit Class Entorno
    ''' <summary>
    ''' Shared by every test class and instance, so the customer, tax and size rows are inserted
    ''' once per test process, not once per test.
    ''' </summary>
    Shared DatosCargados As Boolean = False
    ''' <summary>
    ''' A new folder for each instance; the constructor publishes it as IMPRESORAS, and Impreso
    ''' reads from it a file named after each printer.
    ''' </summary>
    Protected ReadOnly Impresoras As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)

    Protected Sub New()
        ' xUnit builds a new instance for each test, so this runs before every test body; the
        ' connection string must be set before Ejecutar connects through cls_conexion.
        mod_variablesglobales.CadenaConexion = Environment.GetEnvironmentVariable("IMPRESION_BD")
        If Not DatosCargados Then
            Ejecutar("insert into clientes (id, nombre, apellido, cedula) values (1, 'Juan', 'Perez', '1712345678')")
            ' TMU.Datos finds these two values only if field ids 1 and 2 are the clientes_campos
            ' rows described as Direccion and Telefono.
            Ejecutar("insert into clientes_datos (id_cliente, id_cliente_campo, dato_cliente) values (1, 1, 'Av. Amazonas 123'), (1, 2, '022345678')")
            ' The 0.12 rate is what the invoice tests expect to see as "IVA (0,12%)" and to
            ' multiply the subtotal by.
            Ejecutar("insert into impuestos (id, nombre, orden, valor) values (1, 'IVA', 5, 0.12)")
            Ejecutar("insert into formulados_impuestos (id_formulado, id_impuesto) values (1, 1), (2, 1)")
            ' Sizes are picked by position in id order, so this row is Tamaño 1, printed as (G) in
            ' the kitchen slip test.
            Ejecutar("insert into formulados_tamanos (simbolo) values ('G')")
            DatosCargados = True
        End If
        Directory.CreateDirectory(Impresoras)
        Environment.SetEnvironmentVariable("IMPRESORAS", Impresoras)
        ' The machine settings are module-level and shared, so each test starts from these values
        ' whatever an earlier test changed.
        CentimetrosDeLaFactura = 0
        copias_TMU = 1
        ImpresoraFacturacion = "facturacion"
        Impresora_Precuenta = "precuenta"
        ImpresoraCierreCaja = "cierre"
        ImpresoraTicket = "ticket"
        ImpresoraComandas = New List(Of String) From {"cocina", "bar"}
        formato_80col = False
        encabezados_imp_80col = ""
        encabezado_pos = 0
        cmCorrecion_linea_TMU = 0
        nota_fc = "Nota de factura"
        nota_nc = "Nota de credito"
        Frase_del_dia = ""
        apertura_cajon = False
    End Sub

    Protected Shared Function Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object) As DataSet
        Return (New Conexiones.cls_conexion).Ds(sql, "datos", valores)
    End Function

    ''' <summary>What reached the stand-in printer, each byte as the character of its number.</summary>
    Protected Function Impreso(ByVal impresora As String) As String
        Dim Archivo As String = Path.Combine(Impresoras, impresora)
        ' A printer that received nothing has no file, and the empty string lets a test compare
        ' against that.
        If Not File.Exists(Archivo) Then Return ""
        ' Code page 28591 maps each byte to the character of the same number, so control bytes and
        ' table positions such as 130 compare directly with Chr and ChrW.
        Return File.ReadAllText(Archivo, Encoding.GetEncoding(28591))
    End Function

    ''' <summary>An order of the given items.</summary>
    Protected Shared Function Pedido(ByVal ParamArray Items() As Controles.FormuladoCompuesto) As Controles.PedidosMenu
        Dim Resultado As New Controles.PedidosMenu
        Resultado.Pedidos.AddRange(Items)
        Return Resultado
    End Function

    ''' <summary>
    ''' Every item gets tax id 1; comanderas are the 1-based numbers of the kitchen printers in
    ''' ImpresoraComandas.
    ''' </summary>
    Protected Shared Function Item(ByVal id As Long, ByVal nombre As String, ByVal cantidad As Double, ByVal precio As Double, ByVal ParamArray comanderas() As Integer) As Controles.FormuladoCompuesto
        Dim Resultado As New Controles.FormuladoCompuesto With {.IdFormulado = id, .Formulado = nombre, .Cantidad = cantidad, .Precio = precio, .IdImpuestos = "1,"}
        Resultado.Comanderas.AddRange(comanderas)
        Return Resultado
    End Function
End Class
