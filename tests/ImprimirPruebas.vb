Imports Xunit
Imports Variables

Public Class ImprimirPruebas
    Inherits Entorno

    Private Function Imprimir(ByVal descuento As Double) As Impresion.Imprimir
        Dim Resultado As New Impresion.Imprimir
        Resultado.PedidosRealizados = Pedido(Item(1, "Pollo asado", 2, 12.5), Item(2, "Cola", 1, 1.5))
        Resultado.PedidosRealizados.ListaDeSubtotales = Resultado.AgregarDescuentoPor(descuento, Controles.Enumerados.DescuentoSobre.SubTotal, Resultado.PedidosRealizados)
        Return Resultado
    End Function

    <Fact>
    Public Sub FacturaDeDosItemsLlegaALaImpresora()
        Imprimir(0).ImpresionTMU("001-001-000123", "Efectivo", 3, "Ana", New_Pagado:=40, New_Vuelto:=8.64, New_NombreMesa:="Terraza 3")
        Dim Factura As String = Impreso("facturacion")
        Assert.StartsWith(Chr(27) & "@", Factura)
        Assert.Contains("Cliente:" & Chr(27) & "!" & Chr(1) & "Perez Juan", Factura)
        Assert.Contains("CI:" & Chr(27) & "!" & Chr(1) & "1712345678", Factura)
        Assert.Contains("Direccion:" & Chr(27) & "!" & Chr(1) & "Av. Amazonas 123", Factura)
        Assert.Contains("Factura No:" & Chr(27) & "!" & Chr(1) & "001-001-000123", Factura)
        Assert.Contains("Mesa:" & Chr(27) & "!" & Chr(1) & "Terraza 3", Factura)
        Assert.Contains("2   Pollo asado            12,50   25,00", Factura)
        Assert.Contains("1   Cola                    1,50    1,50", Factura)
        Assert.Contains("   SubTotal                        26,50", Factura)
        Assert.Contains("   IVA (0,12%)                      3,18", Factura)
        Assert.Contains("TOTAL:" & Space(18) & "29,68", Factura)
        Assert.Contains("Forma de pago:" & Chr(27) & "!" & Chr(1) & "Efectivo", Factura)
        Assert.Contains("Gracias por su visita", Factura)
        Assert.Contains("Nota de factura", Factura)
    End Sub
End Class
