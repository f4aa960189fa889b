Imports System.Text
Imports Xunit
Imports Variables

Public Class ImpresionPruebas
    Inherits Entorno

    <Fact>
    Public Sub EgresoEIngresoDeEfectivo()
        Assert.True((New Impresion.Imprimir).EgresoEfectivo(25.5, "Juan", "Compra de hielo"))
        Dim Egreso As String = Impreso("cierre")
        Assert.Contains("Egreso de Efectivo", Egreso)
        ' These asserts hold only where the current culture writes a comma as the decimal
        ' separator, so 25.5 reads 25,5.
        Assert.Contains("Valor a Egresar:25,5", Egreso)
        Assert.Contains("Compra de hielo" & vbCrLf, Egreso)
        Assert.Contains(Space(17) & "Juan" & vbCrLf, Egreso)
        ' With apertura_cajon False no ESC p drawer pulse may appear; the Ingreso half sets it
        ' True and expects the pulse.
        Assert.DoesNotContain(Chr(27) & "p", Egreso)
        apertura_cajon = True
        Dim Ingreso As String = (New Impresion.Cls_Impresion).TmuEscPosIngreso(10, "Cambio inicial", "Ana")
        Assert.Contains("Ingreso de Efectivo", Ingreso)
        Assert.Contains("Valor a Ingresar:10", Ingreso)
        Assert.Contains("Cambio inicial" & vbCrLf, Ingreso)
        Assert.Contains(Space(17) & "Ana" & vbCrLf, Ingreso)
        ' The drawer command is expected as the very last bytes of the returned text.
        Assert.EndsWith(Chr(27) & "p" & Chr(0) & Chr(25) & Chr(27) & Chr(25), Ingreso)
    End Sub

    <Fact>
    Public Sub ComprobanteDePagoCuentaEfectivoChequesYVuelto()
        ' The printed number joins establecimiento, caja and factura_no as 001-002000045.
        Dim IdFactura As Long = Ejecutar("insert into facturacion (idcliente, establecimiento, caja, factura_no, total) values (1, '001', '002', '000045', 50) returning id").Tables(0).Rows(0)("id")
        ' Four payments: 40 and 20 at caja 1 with forms 1 and 4, a -10 and a 99 at caja 0; the
        ' asserts expect Pagado 40,00 and Vuelto -10,00.
        Ejecutar("insert into pagos (idfactura, idcaja, idformapago, valor) values (@p0, 1, 1, 40), (@p0, 1, 4, 20), (@p0, 1, 1, -10), (@p0, 0, 1, 99)", IdFactura)
        Dim Comprobante As String = (New Impresion.Cls_Impresion).AbonoCxC_EscPos(IdFactura, 50)
        Assert.Contains("Comprobante de Pago", Comprobante)
        Assert.Contains("Cliente:" & Chr(27) & "!" & Chr(1) & "Perez Juan", Comprobante)
        Assert.Contains("Factura No:" & Chr(27) & "!" & Chr(1) & "001-002000045", Comprobante)
        Assert.Contains("Total Factura:50,00", Comprobante)
        Assert.Contains("Valor Abonado:50,00", Comprobante)
        ' The 50 total minus the 50 paid leaves 0,00 to collect.
        Assert.Contains("Por Cobrar:0,00", Comprobante)
        Assert.Contains("Pagado:40,00", Comprobante)
        Assert.Contains("Vuelto:-10,00", Comprobante)
    End Sub

    <Fact>
    Public Sub ComandasLlevanACadaImpresoraSusItems()
        ' The combo itself has no printer numbers; its add-ons carry them, Papas to 1 (cocina) and
        ' Limonada to 2 (bar).
        Dim Combo As Controles.FormuladoCompuesto = Item(3, "Combo", 1, 6)
        Combo.Compuesto = True
        Combo.Agredados.Add(Item(4, "Papas", 1, 0, 1))
        Combo.Agredados.Add(Item(5, "Limonada", 1, 0, 2))
        Combo.Notas.Add("Por favor servir las papas muy calientes")
        Dim Sopa As Controles.FormuladoCompuesto = Item(6, "Sopa", 2, 3, 1)
        ' Size position 1 is the G row that Entorno inserts, hence SOPA (G).
        Sopa.Tamaño = 1
        Sopa.Notas.Add("sin sal")
        Dim Comandas As New Impresion.Cls_Impresion With {.Cliente = "Perez Juan", .Cajero = "Ana", .Mesa = "3", .NroOrden = 17}
        Comandas.PedidosRealizados = Pedido(Sopa, Combo)
        Comandas.ImprimirComandas()
        Dim Cocina As String = Impreso("cocina")
        Dim Bar As String = Impreso("bar")
        Assert.StartsWith(Chr(27) & "@" & Chr(27) & "!" & Chr(1) & "Cliente   :Perez Juan" & vbCrLf & "Pedido Por:Ana", Cocina)
        Assert.Contains("Orden     :17" & Space(8) & "Mesa:3", Cocina)
        Assert.Contains("2   SOPA (G)" & vbCrLf & "sin sal" & vbCrLf, Cocina)
        ' The note wraps every 25 characters behind six spaces and Chr(186): "Por favor servir las
        ' papa" is exactly 25 characters, and " s muy calientes" holds the rest.
        Assert.Contains("1   COMBO [A]" & vbCrLf & "    --> Papas" & vbCrLf & Space(6) & Chr(186) & " Por favor servir las papa" & vbCrLf & Space(6) & Chr(186) & " s muy calientes" & vbCrLf, Cocina)
        ' A combo prints on each printer only the add-ons bound to it, so cocina never sees
        ' Limonada.
        Assert.DoesNotContain("Limonada", Cocina)
        Assert.Contains("1   COMBO [A]" & vbCrLf & "    --> Limonada" & vbCrLf, Bar)
        Assert.DoesNotContain("SOPA", Bar)
        Assert.DoesNotContain("Papas" & vbCrLf, Bar)
        ' The bar slip ends with two paper feeds, ESC J 125 then ESC J 45.
        Assert.EndsWith(Chr(27) & "J" & Chr(125) & Chr(27) & "J" & Chr(45), Bar)
    End Sub

    <Fact>
    Public Sub TicketDeSalidaYCierreDeCaja()
        ' Frase_del_dia is module state; Entorno clears it before every test.
        Frase_del_dia = "Buen provecho"
        Dim Ticket As New Impresion.Cls_Impresion With {.Cliente = "Perez Juan", .Cajero = "Ana", .NoTarjeta = "77", .NumeroPersonas = "3", .Hombres = 1, .Mujeres = 2}
        Ticket.ImprimirTicketSalida()
        Dim Salida As String = Impreso("ticket")
        Assert.Contains("Ticket de Salida", Salida)
        Assert.Contains("Tarjeta   :77", Salida)
        Assert.Contains("Frase       :Buen provecho", Salida)
        Assert.Contains("Personas  :3" & vbCrLf, Salida)
        Assert.Contains("Hombres     :1" & vbCrLf & "Mujeres     :2", Salida)
        ' The closing text goes to the printer named in the call rather than ImpresoraCierreCaja,
        ' and the exact Equal shows it arrives with no byte added.
        Assert.True(Ticket.TMU_EscPOS_CierreCaja(New StringBuilder("Cierre de caja" & vbCrLf & "Efectivo: 120,00"), "caja"))
        Assert.Equal("Cierre de caja" & vbCrLf & "Efectivo: 120,00", Impreso("caja"))
    End Sub

    <Fact>
    Public Sub AvanceDelEncabezadoSumaLosPasosYElResto()
        ' A 4.6 cm header feed is expected as ESC J 125 followed by ESC J 100, before the ESC 3
        ' line-spacing command.
        encabezado_pos = 4.6
        Dim Factura As New Impresion.Cls_Impresion With {.SubTotalesMenu = New List(Of Entidades.SubTotales)}
        ' Only the opening bytes are checked here.
        Assert.StartsWith(Chr(27) & "@" & Chr(27) & "J" & Chr(125) & Chr(27) & "J" & Chr(100) & Chr(27) & "3", Factura.TMU_EscPOS(1))
    End Sub
End Class
