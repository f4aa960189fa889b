''' <summary>
''' One subtotal line of an order or an invoice: discounts, taxes and the subtotal itself.
''' </summary>
Public Class SubTotales
    Property Nombre As String
    Property NombreFijo As String
    Property NoSumar As Boolean
    Property Negativo As Boolean
    Property Id_Impuesto As Long
    Property Valor As Double
End Class
