''' <summary>
''' One order line as the SubTotal database function takes it.
''' </summary>
Public Class DatosPedidos
    Property IdFormulado1 As Long
    Property IdFormulado2 As Long
    Property SubTotal As Double
    Property Cantidad As Double
End Class
