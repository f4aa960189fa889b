Imports System.IO
Imports System.Text
Imports Variables

''' <summary>
''' What the point-of-sale program does around the printing library: an order of a table, its
''' invoice and its kitchen slips, then what reached each stand-in printer.
''' </summary>
Module Ejemplo
    Sub Main()
        ' The settings that the program sets at its start.
        mod_variablesglobales.CadenaConexion = Environment.GetEnvironmentVariable("IMPRESION_BD")
        ImpresoraFacturacion = "caja"
        ImpresoraComandas = New List(Of String) From {"cocina", "bar"}
        nota_fc = "Gracias por preferirnos"
        Dim Impresoras As String = Path.Combine(Path.GetTempPath(), "impresoras-" & Guid.NewGuid.ToString)
        Directory.CreateDirectory(Impresoras)
        Environment.SetEnvironmentVariable("IMPRESORAS", Impresoras)

        ' The order: two plain items and a combo whose add-ons go to both kitchen printers.
        Dim Pedido As New Controles.PedidosMenu
        Pedido.Pedidos.Add(New Controles.FormuladoCompuesto With {.IdFormulado = 1, .Formulado = "Pollo asado", .Cantidad = 2, .Precio = 12.5, .IdImpuestos = "1,", .Comanderas = New List(Of Integer) From {1}})
        Pedido.Pedidos.Add(New Controles.FormuladoCompuesto With {.IdFormulado = 2, .Formulado = "Cola", .Cantidad = 1, .Precio = 1.5, .IdImpuestos = "1,", .Comanderas = New List(Of Integer) From {2}})
        Dim Combo As New Controles.FormuladoCompuesto With {.IdFormulado = 3, .Formulado = "Combo familiar", .Cantidad = 1, .Precio = 18, .IdImpuestos = "1,", .Compuesto = True}
        Combo.Agredados.Add(New Controles.FormuladoSimple With {.Formulado = "Papas", .Cantidad = 1, .Comanderas = New List(Of Integer) From {1}})
        Combo.Agredados.Add(New Controles.FormuladoSimple With {.Formulado = "Limonada", .Cantidad = 2, .Comanderas = New List(Of Integer) From {2}})
        Combo.Notas.Add("Sin hielo")
        Pedido.Pedidos.Add(Combo)

        Dim Factura As New Impresion.Imprimir With {.PedidosRealizados = Pedido}
        Pedido.ListaDeSubtotales = Factura.AgregarDescuentoPor(0, Controles.Enumerados.DescuentoSobre.SubTotal, Pedido)
        Factura.ImpresionTMU("001-001-000001", "Efectivo", 3, "Ana", New_Pagado:=60, New_Vuelto:=7.36, New_NombreMesa:="Terraza 3")

        Dim Comandas As New Impresion.Cls_Impresion With {.PedidosRealizados = Pedido, .Cliente = "Perez Juan", .Cajero = "Ana", .Mesa = "3", .NroOrden = 1}
        Comandas.ImprimirComandas()

        Console.OutputEncoding = New UTF8Encoding(False)
        For Each Archivo As String In Directory.GetFiles(Impresoras)
            Console.WriteLine("==== " & Path.GetFileName(Archivo))
            Console.WriteLine(Visible(File.ReadAllText(Archivo, Encoding.GetEncoding(1252))))
        Next
    End Sub

    ''' <summary>The printer's text with its control codes shown as ^[ and the like.</summary>
    Function Visible(ByVal texto As String) As String
        Dim Resultado As New StringBuilder
        For Each Caracter As Char In texto
            If AscW(Caracter) < 32 And Caracter <> vbCr And Caracter <> vbLf Then
                Resultado.Append("^" & ChrW(AscW(Caracter) + 64))
            ElseIf Caracter <> vbCr Then
                Resultado.Append(Caracter)
            End If
        Next
        Return Resultado.ToString
    End Function
End Module
