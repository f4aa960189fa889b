''' <summary>
''' One item of an order, as the order screen builds it.
''' </summary>
Public Class FormuladoSimple
    Property IdFormulado As Long
    ''' <summary>Ids of the item's taxes, each followed by a comma, such as "1,2,".</summary>
    Property IdImpuestos As String = ""
    Property Cantidad As Double
    Property Precio As Double
    Property Multi As Double = 1
    Property Formulado As String = ""
    Property Codigo As String = ""
    ''' <summary>Position of the size in formulados_tamanos ordered by id; 0 is no size.</summary>
    Property Tamaño As Integer
    Property Notas As New List(Of String)
    ''' <summary>Kitchen printers of the item, 1-based numbers into ImpresoraComandas.</summary>
    Property Comanderas As New List(Of Integer)
    Property Pizza As Integer
    ''' <summary>Half of a pizza an add-on goes on: 0 left, 2 right, anything else whole.</summary>
    Property Poscion As Integer
    Property EsAgregado As Boolean
    ''' <summary>Price of a composite item: 0 its own, 1 its own plus add-ons, 2 add-ons only.</summary>
    Property PrecioFormulado As Integer
End Class

''' <summary>
''' An item that may be composite, with its add-ons.
''' </summary>
Public Class FormuladoCompuesto
    Inherits FormuladoSimple
    Property Compuesto As Boolean
    Property Agredados As New List(Of FormuladoSimple)
End Class
