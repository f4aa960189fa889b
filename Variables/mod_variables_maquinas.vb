''' <summary>
''' Settings of this machine, set by the program at its start.
''' </summary>
Public Module mod_variables_maquinas
    ''' <summary>Length of the invoice form in cm; 0 is continuous paper.</summary>
    Public CentimetrosDeLaFactura As Integer = 0
    Public copias_TMU As Integer = 1
    Public ImpresoraFacturacion As String = ""
    Public Impresora_Precuenta As String = ""
    Public ImpresoraCierreCaja As String = ""
    Public ImpresoraTicket As String = ""
    ''' <summary>Kitchen printers; an item's Comanderas number k is the k-th of them.</summary>
    Public ImpresoraComandas As New List(Of String)
    Public formato_80col As Boolean = False
    ''' <summary>Five groups "name:width:alignment:true|...", for the 80-column item line.</summary>
    Public encabezados_imp_80col As String = ""
    ''' <summary>Percentage of the free paper fed at the end of the invoice.</summary>
    Public desplazamiento_pie_factura As Double = 0
    ''' <summary>Paper fed before the header, in cm.</summary>
    Public encabezado_pos As Double = 0
    Public espaciado_impresion As Integer = 0
    ''' <summary>Correction in cm taken from every paper feed of a ticket with lines.</summary>
    Public cmCorrecion_TMU As Double = 0
    ''' <summary>Correction in cm a printed line, on a form of fixed length.</summary>
    Public cmCorrecion_linea_TMU As Double = 0
    Public SinEncabezadosNiLineasEnImprsion As Boolean = False
    Public sin_titulos_subtotales As Boolean = False
    Public imprimir_productos_en_cero As Boolean = False
    Public nota_fc As String = ""
    Public nota_nc As String = ""
    Public caja As String = ""
    Public apertura_cajon As Boolean = False
    Public Frase_del_dia As String = ""
End Module
