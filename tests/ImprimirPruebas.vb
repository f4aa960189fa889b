Imports Xunit
Imports Variables

Public Class ImprimirPruebas
    Inherits Entorno

    ''' <summary>An order of two items with the tax, its subtotals computed as the program does.</summary>
    Private Function Imprimir(ByVal descuento As Double) As Impresion.Imprimir
        Dim Resultado As New Impresion.Imprimir
        ' 2 x 12.50 + 1 x 1.50 gives the 26.50 subtotal, and 26.50 x 0.12 gives the 3.18 tax.
        Resultado.PedidosRealizados = Pedido(Item(1, "Pollo asado", 2, 12.5), Item(2, "Cola", 1, 1.5))
        ' AgregarDescuentoPor computes the subtotals, and they are stored back on the order, as
        ' Ejemplo does before printing.
        Resultado.PedidosRealizados.ListaDeSubtotales = Resultado.AgregarDescuentoPor(descuento, Controles.Enumerados.DescuentoSobre.SubTotal, Resultado.PedidosRealizados)
        Return Resultado
    End Function

    <Fact>
    Public Sub FacturaDeDosItemsLlegaALaImpresora()
        Imprimir(0).ImpresionTMU("001-001-000123", "Efectivo", 3, "Ana", New_Pagado:=40, New_Vuelto:=8.64, New_NombreMesa:="Terraza 3")
        Dim Factura As String = Impreso("facturacion")
        Assert.StartsWith(Chr(27) & "@", Factura)
        ' The customer's name, id card and address are those of customer 1, the rows Entorno
        ' inserts.
        Assert.Contains("Cliente:" & Chr(27) & "!" & Chr(1) & "Perez Juan", Factura)
        Assert.Contains("CI:" & Chr(27) & "!" & Chr(1) & "1712345678", Factura)
        Assert.Contains("Direccion:" & Chr(27) & "!" & Chr(1) & "Av. Amazonas 123", Factura)
        Assert.Contains("Factura No:" & Chr(27) & "!" & Chr(1) & "001-001-000123", Factura)
        Assert.Contains("Mesa:" & Chr(27) & "!" & Chr(1) & "Terraza 3", Factura)
        ' Item lines are 40 columns: quantity in 4, name in 20, then unit price and line total
        ' right-aligned in 8 each.
        Assert.Contains("2   Pollo asado            12,50   25,00", Factura)
        Assert.Contains("1   Cola                    1,50    1,50", Factura)
        Assert.Contains("   SubTotal                        26,50", Factura)
        Assert.Contains("   IVA (0,12%)                      3,18", Factura)
        ' 26.50 + 3.18 = 29.68.
        Assert.Contains("TOTAL:" & Space(18) & "29,68", Factura)
        Assert.Contains("Forma de pago:" & Chr(27) & "!" & Chr(1) & "Efectivo", Factura)
        Assert.Contains("Gracias por su visita", Factura)
        Assert.Contains("Nota de factura", Factura)
        ' nota_fc goes only on invoices and nota_nc only on credit notes; NotaDeCreditoLlevaSuNota
        ' checks the reverse case.
        Assert.DoesNotContain("Nota de credito", Factura)
    End Sub

    <Fact>
    Public Sub LetraConTildeLlegaComoSuNumeroEnLaTablaDeLaImpresora()
        Dim Factura As New Impresion.Imprimir
        Factura.PedidosRealizados = Pedido(Item(1, "Café", 1, 1.25))
        Factura.PedidosRealizados.ListaDeSubtotales = Factura.AgregarDescuentoPor(0, Controles.Enumerados.DescuentoSobre.SubTotal, Factura.PedidosRealizados)
        Factura.ImpresionTMU("001-001-000124", "Efectivo", 1, "Ana")
        ' RawPrinterHelper sends U+0080 to U+009F as the byte of the same number, which is how the
        ' table position 130 after ESC R 0 reaches the file.
        Assert.Contains("Caf" & Chr(27) & "R" & Chr(0) & ChrW(130) & " ", Impreso("facturacion"))
    End Sub

    <Fact>
    Public Sub PrecuentaConTituloMesaItemsYPropina()
        Imprimir(0).ImpresionTMUPrecuenta(1, 0, 3, "Luis", "Terraza 3")
        Dim Precuenta As String = Impreso("precuenta")
        ' ESC a 1 is the ESC/POS centring command placed ahead of the title.
        Assert.Contains(Chr(27) & "a" & Chr(1) & Chr(27) & "!" & Chr(16) & "Precuenta", Precuenta)
        Assert.Contains("Mesa:" & Chr(27) & "!" & Chr(1) & "Terraza 3", Precuenta)
        Assert.Contains("2   Pollo asado            12,50   25,00", Precuenta)
        Assert.Contains("1   Cola                    1,50    1,50", Precuenta)
        Assert.Contains("Propina :", Precuenta)
        ' A pre-bill prints the tip line but not the closing thanks of an invoice.
        Assert.DoesNotContain("Gracias por su visita", Precuenta)
    End Sub

    <Fact>
    Public Sub DescuentoDelDiezPorCientoConImpuesto()
        Dim Subtotales As List(Of Entidades.SubTotales) = Imprimir(10).PedidosRealizados.ListaDeSubtotales
        Assert.Equal({"SubTotal", "Descuento (10%)", "Subtotal-Descuento", "IVA (0,12%)"}, Subtotales.Select(Function(s) s.Nombre))
        Assert.Equal({"SubTotal", "Descuento", "SubTotalDescuento", "IVA (0,12%)"}, Subtotales.Select(Function(s) s.NombreFijo))
        ' 10% of 26.50 is 2.65; 26.50 - 2.65 = 23.85, and 23.85 x 0.12 = 2.862, so the tax is
        ' taken after the discount.
        Assert.Equal({26.5, 2.65, 23.85, 2.862}, Subtotales.Select(Function(s) Math.Round(s.Valor, 3)))
        Assert.Equal({True, True, False, False}, Subtotales.Select(Function(s) s.NoSumar))
        Assert.True(mod_variablesglobales.Con_Descuento)
        ' Con_Descuento is global and every AgregarDescuentoPor call overwrites it, so a later
        ' call with 0 clears it.
        Imprimir(0)
        Assert.False(mod_variablesglobales.Con_Descuento)
    End Sub

    <Fact>
    Public Sub FacturaInternaConDescuentoSumaElSubtotalConDescuento()
        ' The internal invoice leaves out the tax line, so its total is the discounted subtotal of
        ' 23.85 alone.
        Imprimir(10).ImpresionTMU("I-1", EsInterna:=True)
        Dim Factura As String = Impreso("facturacion")
        Assert.Contains("   Descuento (10%)                  2,65", Factura)
        Assert.Contains("   Subtotal-Descuento              23,85", Factura)
        Assert.DoesNotContain("IVA", Factura)
        Assert.Contains("TOTAL:" & Space(18) & "23,85", Factura)
    End Sub

    <Fact>
    Public Sub ReimpresionLeeLosSubtotalesGuardados()
        ' The reprint title is looked up in diccionario, so "Re Impresion" prints as Reimpresion.
        Ejecutar("insert into diccionario (palabra, traduccion) values ('Re Impresion', 'Reimpresion')")
        Dim IdFactura As Long = Ejecutar("insert into facturacion (idcliente, total) values (1, 33.6) returning id").Tables(0).Rows(0)("id")
        ' These saved rows differ from the order's own 26.50 and 3.18, so the printed 3,60 and
        ' 33,60 show that a reprint takes the rows saved for IdFactura.
        Ejecutar("insert into facturacion_sub_total (id_factura, nombre, nombre_fijo, id_impuesto, valor) values (@p0, 'SubTotal', 'SubTotal', 0, 30), (@p0, 'IVA 12%', 'IVA', 1, 3.6)", IdFactura)
        Dim Reimpresion As Impresion.Imprimir = Imprimir(0)
        Reimpresion.ReImpresion = True
        Reimpresion.ImpresionTMU("001-001-000100", New_IdFactura:=IdFactura)
        Dim Factura As String = Impreso("facturacion")
        Assert.Contains("   IVA 12%                          3,60", Factura)
        Assert.Contains("TOTAL:" & Space(18) & "33,60", Factura)
        Assert.Contains("**** Reimpresion ****", Factura)
    End Sub

    <Fact>
    Public Sub ReimpresionConUnSubtotalIlegibleLoAnotaYSigueConLosLeidos()
        Dim IdFactura As Long = Ejecutar("insert into facturacion (idcliente, total) values (1, 30) returning id").Tables(0).Rows(0)("id")
        ' The null id_impuesto makes the IVA row the unreadable one; the expected 30,00 total
        ' counts only the SubTotal row.
        Ejecutar("insert into facturacion_sub_total (id_factura, nombre, nombre_fijo, id_impuesto, valor) values (@p0, 'SubTotal', 'SubTotal', 0, 30), (@p0, 'IVA 12%', 'IVA', null, 3.6)", IdFactura)
        Dim Registro As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errores.log")
        ' SaveError only appends, so the log is deleted first for the check below to see lines
        ' from this run.
        IO.File.Delete(Registro)
        Dim Reimpresion As Impresion.Imprimir = Imprimir(0)
        Reimpresion.ReImpresion = True
        Reimpresion.ImpresionTMU("001-001-000101", New_IdFactura:=IdFactura)
        Assert.Contains("TOTAL:" & Space(18) & "30,00", Impreso("facturacion"))
        ' SaveError separates its fields with tabs, so the class and method names appear between
        ' tabs.
        Assert.Contains(vbTab & "Imprimir" & vbTab & "SubTotalesReimpresion" & vbTab, IO.File.ReadAllText(Registro))
    End Sub

    <Fact>
    Public Sub NotaDeCreditoLlevaSuNota()
        Imprimir(0).ImpresionTMU("NC-1", EsNotaCredito:=True)
        Dim Nota As String = Impreso("facturacion")
        Assert.Contains("Nota de credito", Nota)
        Assert.DoesNotContain("Nota de factura", Nota)
    End Sub

    <Fact>
    Public Sub Formato80ColumnasAlineaCadaColumna()
        formato_80col = True
        ' Each group is name:width:alignment:flag; alignments 0, 1 and 2 follow AlinacionTMU, and
        ' the Precio group marked false is left out of the line.
        encabezados_imp_80col = "Codigo:6:0:true|Producto:30:1:true|Cantidad:8:2:true|Precio:10:2:false|SubTotal:10:2:true"
        Dim Factura80 As Impresion.Imprimir = Imprimir(0)
        Factura80.PedidosRealizados.Pedidos(0).Codigo = "P01"
        Factura80.ImpresionTMU("80-1")
        ' Producto is centred in 30: (30 + 11) \ 2 = 20, so PadLeft puts 9 spaces before Pollo
        ' asado and PadRight adds 10 after it.
        Assert.Contains(vbLf & "P01   " & Space(9) & "Pollo asado" & Space(10) & "    2,00" & "     25,00" & vbCrLf, Impreso("facturacion"))
    End Sub

    <Fact>
    Public Sub FormularioDeLargoFijoAvanzaElPapelLibreTrasLosItems()
        ' On a 20 cm form the paper left after the items is fed before the footer, expected as
        ' four ESC J 125 and one ESC J 60; cmCorreccion takes (lines + subtotals) x 0.1 cm.
        CentimetrosDeLaFactura = 20
        cmCorrecion_linea_TMU = 0.1
        Imprimir(0).ImpresionTMU("F-1")
        Dim Avance As String = String.Concat(Enumerable.Repeat(Chr(27) & "J" & Chr(125), 4)) & Chr(27) & "J" & Chr(60)
        Assert.Contains("1,50    1,50" & vbCrLf & Avance & Space(28), Impreso("facturacion"))
    End Sub

    <Fact>
    Public Sub PedidoVacioEnFormularioDeLargoFijoNoImprime()
        CentimetrosDeLaFactura = 20
        ' An order with no items on a fixed-length form prints nothing, so no file is written and
        ' Impreso returns the empty string.
        Call New Impresion.Imprimir().ImpresionTMU("F-2")
        Assert.Equal("", Impreso("facturacion"))
    End Sub
End Class
