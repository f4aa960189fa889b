''' <summary>
''' The order of a table or a customer: its items and the subtotals computed for them.
''' </summary>
Public Class PedidosMenu
    Property Pedidos As New List(Of FormuladoCompuesto)
    Property ListaDeSubtotales As New List(Of Entidades.SubTotales)
    Property DatosPedidoMenu As List(Of Entidades.DatosPedidos)
    Property TotalPuntos As Double

    ''' <summary>
    ''' Sum of the item lines, quantity by price by Multi, before discounts and taxes.
    ''' </summary>
    Public Function SubtotalNeto() As Double
        Dim Suma As Double = 0
        For Each Pedido As FormuladoSimple In Pedidos
            Suma += Pedido.Cantidad * Pedido.Precio * Pedido.Multi
        Next
        Return Suma
    End Function

    ''' <summary>
    ''' Lines the invoice prints for the items: one an item and one more for each add-on of a
    ''' composite item.
    ''' </summary>
    Public Function RegistroConsumos() As Integer
        Dim Lineas As Integer = 0
        For Each Pedido As FormuladoCompuesto In Pedidos
            Lineas += 1
            If Pedido.Compuesto Then Lineas += Pedido.Agredados.Count
        Next
        Return Lineas
    End Function

    ''' <summary>
    ''' "groups,flag": the invoices the order takes, 0 for an order without items, and whether it
    ''' carries points.
    ''' </summary>
    Public Function NumMultiples(ByVal grupo As Integer, ByVal descuento As Double) As String
        Dim Grupos As Integer = If(Pedidos.Count > 0, 1, 0)
        Return Grupos & "," & (TotalPuntos > 0)
    End Function
End Class
