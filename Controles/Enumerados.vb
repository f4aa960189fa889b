''' <summary>
''' Number formats and codes shared by the program.
''' </summary>
Public Class Enumerados
    ''' <summary>
    ''' Two-decimal pattern that TMU.Datos applies to the paid and change amounts it puts in the
    ''' layout.
    ''' </summary>
    Public Const FormatoNum_1 As String = "0.00"
    Public Const FormatoNum_3 As String = "0.0000"

    Public Enum Tipo_Descuento
        Porcentaje = 0
        Valor = 1
    End Enum

    Public Enum DescuentoSobre
        SubTotal = 0
        Total = 1
    End Enum

    Public Enum FormatosTMU
        Normal = 0
        Negrita = 1
        Italico = 2
        Subrayado = 3
        Condensado = 4
        CondensadoDoble = 5
    End Enum

    ''' <summary>
    ''' Read by FormacionSrting; any value other than Centrado or Derecha is padded on the right.
    ''' </summary>
    Public Enum AlinacionTMU
        Izquierda = 0
        Centrado = 1
        Derecha = 2
    End Enum
End Class
