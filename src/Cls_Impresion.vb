' Builds ESC/POS byte strings for receipt printers: invoices and pre-bills, partial-payment
' receipts, cash in and cash out slips, kitchen tickets split by printer, and exit tickets. It
' also has a PrintPage handler that draws a stored invoice design with GDI+. The invoice and
' kitchen builders read the order list in PedidosRealizados and the public properties
' (SubTotalesMenu, Cajero, Mesa, Pagado and others), so the caller must fill these before calling
' them. Linea lays out 40-column item rows, and Desplazamiento turns centimetres into ESC J paper
' feeds; several builders use both. AbonoCxC_EscPos, TMU_EscPOS, TmuEscPosEgreso, TmuEscPosIngreso
' and TMU_EscPOS_Comanda return strings, while ImprimirComandas, ImprimirTicketSalida and
' TMU_EscPOS_CierreCaja send straight through SendStringToPrinter.
Imports System.Drawing
Imports System.Text
Imports Conexiones
Imports Conexiones.RawPrinterHelper
Imports Controles
Imports Traductor.Diccionario
Imports Variables

''' <summary>
''' Most per-sale data lives in properties and fields, not parameters. Values from an earlier sale
''' stay in place until they are reassigned on the same instance.
''' </summary>
Public Class Cls_Impresion
    ''' <summary>
    ''' Design id that imprimiendo_pagina concatenates into both of its design queries.
    ''' </summary>
    Private iddiseno As Int32 = 0
    ''' <summary>
    ''' Connection used only by imprimiendo_pagina. The other database readers in this class create
    ''' their own cls_conexion.
    ''' </summary>
    Dim conexion As New cls_conexion()
    ''' <summary>
    ''' Scratch values that imprimiendo_pagina overwrites for every design row. After the handler
    ''' returns they still hold the values of the last row drawn.
    ''' </summary>
    Private tipoletra As String = ""
    Private nombre As String = ""
    Private tamanoletra As Single = 9
    Private posicionx As Single = 0
    Private posiciony As Single = 0
    Private ancho As Single = 0
    Private alto As Single = 0
    Private esetiqueta As Boolean = False
    Private esnegrita As Boolean = False
    Private escursiva As Boolean = False
    Private tienesubrayado As Boolean = False

    ''' <summary>
    ''' Source of the item rows for the invoice and the kitchen tickets. Its RegistroConsumos count
    ''' feeds the invoice height estimate, and TotalPuntos is passed to TMU.Datos.
    ''' </summary>
    Public PedidosRealizados As New Controles.PedidosMenu
    ''' <summary>
    ''' Unit for all invoice height estimates: each printed line is counted as 0.3 cm, so n lines
    ''' add n × 0.3 cm to the layout total.
    ''' </summary>
    Dim AltoLetra As Double = 0.3 'alto promedio de una letra en cm


    ''' <summary>
    ''' PrintPage handler. It loads the design rows and the per-section field lists for iddiseno,
    ''' then draws sections 1, 2 and 3 in that order as black text in each row's rectangle. Each
    ''' section's campos values are shown in message boxes before that section is drawn, and
    ''' printing waits until they are dismissed.
    ''' </summary>
    Private Sub imprimiendo_pagina(ByVal sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
        ' Ds receives two queries and two table names. The first query fills detalledisenofactura;
        ' the second reads the impresion_factura function as (seccion, campos) into secciones,
        ' ordered by seccion.
        Dim dsDiseno As DataSet = conexion.Ds("select * from detalledisenofactura where iddisenofactura=" & iddiseno, "select * from impresion_factura(" & iddiseno & ") as (seccion text,campos text) order by seccion", "detalledisenofactura", "secciones")
        If dsDiseno.Tables.Count > 0 Then
            ' Filter expressions pick one section's rows. A section with no rows draws nothing and
            ' moves on to the next.
            Dim rowseccione1() As DataRow = dsDiseno.Tables("detalledisenofactura").Select("seccion=1")
            Dim rowsecciones() As DataRow = dsDiseno.Tables("secciones").Select("seccion=1")
            For Each ro As DataRow In rowsecciones
                MsgBox(ro("campos").ToString)
            Next
            For Each row As DataRow In rowseccione1
                ' Every column is read as text. IIf is a function that evaluates both branches, so
                ' Convert.ToSingle runs on every numeric cell, and an empty or non-numeric cell
                ' throws. The flag columns are converted from text to Boolean on assignment.
                tipoletra = IIf(row("tipoletra").ToString Is Nothing, "Arial", row("tipoletra").ToString)
                nombre = IIf(row("nombre").ToString Is Nothing, "", row("nombre").ToString)
                tamanoletra = IIf(row("tamanoletra").ToString Is Nothing, 9, Convert.ToSingle(row("tamanoletra").ToString))
                posicionx = IIf(row("posicionx").ToString Is Nothing, 0, Convert.ToSingle(row("posicionx").ToString))
                posiciony = IIf(row("posiciony").ToString Is Nothing, 0, Convert.ToSingle(row("posiciony").ToString))
                ancho = IIf(row("ancho").ToString Is Nothing, 0, Convert.ToSingle(row("ancho").ToString))
                alto = IIf(row("alto").ToString Is Nothing, 0, Convert.ToSingle(row("alto").ToString))
                esetiqueta = IIf(row("esetiqueta").ToString Is Nothing, 0, row("esetiqueta").ToString)
                esnegrita = IIf(row("esnegrita").ToString Is Nothing, 0, row("esnegrita").ToString)
                escursiva = IIf(row("escursiva").ToString Is Nothing, 0, row("escursiva").ToString)
                tienesubrayado = IIf(row("tienesubrayado").ToString Is Nothing, 0, row("tienesubrayado").ToString)

                ' Only one style is applied, checked in the order bold, italic, underline. A row
                ' flagged both bold and underlined is drawn bold only.
                Dim estilo As FontStyle = FontStyle.Regular
                If esnegrita Then
                    estilo = FontStyle.Bold
                ElseIf escursiva Then
                    estilo = FontStyle.Italic
                ElseIf tienesubrayado Then
                    estilo = FontStyle.Underline
                End If
                Dim letra As New Font(tipoletra, tamanoletra, estilo)
                Dim formato As StringFormat = StringFormat.GenericDefault()
                formato.Alignment = StringAlignment.Center
                ' DrawString wraps the text inside this rectangle and clips it at the rectangle's
                ' edges, so ancho and alto must be large enough for the text.
                Dim rectangulo As New RectangleF(posicionx, posiciony, ancho, alto)
                ' Rows marked esetiqueta print their nombre column. The other branch prints a
                ' fixed string.
                If esetiqueta Then
                    e.Graphics.DrawString(nombre, letra, Brushes.Black, rectangulo)
                Else
                    e.Graphics.DrawString("nombre", letra, Brushes.Black, rectangulo)

                End If
            Next
            ' Section 2 repeats the section 1 steps on its own rows, again showing its campos
            ' first.
            Dim rowseccione2() As DataRow = dsDiseno.Tables("detalledisenofactura").Select("seccion=2")
            Dim rowsecciones2() As DataRow = dsDiseno.Tables("secciones").Select("seccion=2")
            For Each ro2 As DataRow In rowsecciones2
                MsgBox(ro2("campos").ToString)
            Next
            For Each row2 As DataRow In rowseccione2
                tipoletra = IIf(row2("tipoletra").ToString Is Nothing, "Arial", row2("tipoletra").ToString)
                nombre = IIf(row2("nombre").ToString Is Nothing, "", row2("nombre").ToString)
                tamanoletra = IIf(row2("tamanoletra").ToString Is Nothing, 9, Convert.ToSingle(row2("tamanoletra").ToString))
                posicionx = IIf(row2("posicionx").ToString Is Nothing, 0, Convert.ToSingle(row2("posicionx").ToString))
                posiciony = IIf(row2("posiciony").ToString Is Nothing, 0, Convert.ToSingle(row2("posiciony").ToString))
                ancho = IIf(row2("ancho").ToString Is Nothing, 0, Convert.ToSingle(row2("ancho").ToString))
                alto = IIf(row2("alto").ToString Is Nothing, 0, Convert.ToSingle(row2("alto").ToString))
                esetiqueta = IIf(row2("esetiqueta").ToString Is Nothing, 0, row2("esetiqueta").ToString)
                esnegrita = IIf(row2("esnegrita").ToString Is Nothing, 0, row2("esnegrita").ToString)
                escursiva = IIf(row2("escursiva").ToString Is Nothing, 0, row2("escursiva").ToString)
                tienesubrayado = IIf(row2("tienesubrayado").ToString Is Nothing, 0, row2("tienesubrayado").ToString)

                Dim estilo1 As FontStyle = FontStyle.Regular
                If esnegrita Then
                    estilo1 = FontStyle.Bold
                ElseIf escursiva Then
                    estilo1 = FontStyle.Italic
                ElseIf tienesubrayado Then
                    estilo1 = FontStyle.Underline
                End If
                Dim letra2 As New Font(tipoletra, tamanoletra, estilo1)
                Dim formato2 As StringFormat = StringFormat.GenericDefault()
                formato2.Alignment = StringAlignment.Center
                Dim rectangulo2 As New RectangleF(posicionx, posiciony, ancho, alto)
                If esetiqueta Then
                    e.Graphics.DrawString(nombre, letra2, Brushes.Black, rectangulo2)
                Else
                    e.Graphics.DrawString("nombre", letra2, Brushes.Black, rectangulo2)

                End If
            Next

            ' Section 3 follows the same pattern and is drawn last, over anything already on the
            ' page.
            Dim rowseccione3() As DataRow = dsDiseno.Tables("detalledisenofactura").Select("seccion=3")
            Dim rowsecciones3() As DataRow = dsDiseno.Tables("secciones").Select("seccion=3")
            For Each ro3 As DataRow In rowsecciones3
                MsgBox(ro3("campos").ToString)
            Next
            For Each row3 As DataRow In rowseccione3
                tipoletra = IIf(row3("tipoletra").ToString Is Nothing, "Arial", row3("tipoletra").ToString)
                nombre = IIf(row3("nombre").ToString Is Nothing, "", row3("nombre").ToString)
                tamanoletra = IIf(row3("tamanoletra").ToString Is Nothing, 9, Convert.ToSingle(row3("tamanoletra").ToString))
                posicionx = IIf(row3("posicionx").ToString Is Nothing, 0, Convert.ToSingle(row3("posicionx").ToString))
                posiciony = IIf(row3("posiciony").ToString Is Nothing, 0, Convert.ToSingle(row3("posiciony").ToString))
                ancho = IIf(row3("ancho").ToString Is Nothing, 0, Convert.ToSingle(row3("ancho").ToString))
                alto = IIf(row3("alto").ToString Is Nothing, 0, Convert.ToSingle(row3("alto").ToString))
                esetiqueta = IIf(row3("esetiqueta").ToString Is Nothing, 0, row3("esetiqueta").ToString)
                esnegrita = IIf(row3("esnegrita").ToString Is Nothing, 0, row3("esnegrita").ToString)
                escursiva = IIf(row3("escursiva").ToString Is Nothing, 0, row3("escursiva").ToString)
                tienesubrayado = IIf(row3("tienesubrayado").ToString Is Nothing, 0, row3("tienesubrayado").ToString)

                Dim estilo2 As FontStyle = FontStyle.Regular
                If esnegrita Then
                    estilo2 = FontStyle.Bold
                ElseIf escursiva Then
                    estilo2 = FontStyle.Italic
                ElseIf tienesubrayado Then
                    estilo2 = FontStyle.Underline
                End If
                Dim letra3 As New Font(tipoletra, tamanoletra, estilo2)
                Dim formato3 As StringFormat = StringFormat.GenericDefault()
                formato3.Alignment = StringAlignment.Center
                Dim rectangulo3 As New RectangleF(posicionx, posiciony, ancho, alto)
                If esetiqueta Then
                    e.Graphics.DrawString(nombre, letra3, Brushes.Black, rectangulo3)
                Else
                    e.Graphics.DrawString("nombre", letra3, Brushes.Black, rectangulo3)

                End If
            Next

        End If


        ' The job ends with this single page.
        e.HasMorePages = False
    End Sub


    ''' <summary>
    ''' Hombres, Mujeres, NoTarjeta and NumeroPersonas appear on the exit ticket. NumeroPersonas is
    ''' also passed to TMU.Datos for the invoice header.
    ''' </summary>
    Property Hombres As Int32
    Property Mujeres As Int32
    ''' <summary>
    ''' Documento, Cajero, Mesa and Pagos go to TMU.Datos. Cliente, Cajero and Mesa also head the
    ''' kitchen and exit tickets.
    ''' </summary>
    Property Documento As String
    Property NoTarjeta As String
    Property Mesa As String
    Property NumeroPersonas As String
    Property Cliente As String
    Property Ruc As String
    Property Telefono As String
    Property Direccion As String
    Property Mesero As String
    Property Cajero As String
    Property Fecha As String
    Property Recibido As String
    Property Cambio As String
    Property Servicio As String
    Property Pagos As String
    Property ListadePrecios As Long
    ''' <summary>
    ''' TMU_EscPOS reads Count from this list before any other use, so it must be assigned
    ''' beforehand. An empty list prints no subtotal rows and a total of 0.
    ''' </summary>
    Property SubTotalesMenu As List(Of Entidades.SubTotales)

    ''' <summary>
    ''' Amount handed over and change. The 40-column invoice prints both, and both are passed to
    ''' TMU.Datos.
    ''' </summary>
    Property Pagado As Double
    Property Vuelto As Double


    ''' <summary>
    ''' Builds a receipt for a payment against one invoice. It reads the invoice with its client and
    ''' the invoice's payments whose idcaja is not 0, groups the amounts by payment form, and prints
    ''' the total, the amount paid now, the remaining balance, the cash paid, and the change once
    ''' the balance is settled. It returns the string without sending it.
    ''' </summary>
    Public Function AbonoCxC_EscPos(ByVal idFactura As Long, ByVal ValorCancelado As Double) As String
        Dim con As New Conexiones.cls_conexion
        ' idFactura is concatenated into both queries. An id with no invoice row leaves the
        ' factura table empty, and Rows(0) below then throws.
        Dim Ds As DataSet = con.Ds("Select f.total, f.fecha, f.establecimiento,f.caja, f.factura_no ,  c.apellido ||' '||  c.nombre as cliente , c.cedula from facturacion f , clientes c where f.id=" & idFactura & " and c.id=f.idcliente", "Select * from pagos where idcaja<>0 and idfactura=" & idFactura, "factura", "pagos")

        ' DataTable lookup by name ignores case when only one table matches, so "Factura" and
        ' "Pagos" find the lower-case tables filled above.
        Dim dtFacturas As DataTable = Ds.Tables("Factura")
        Dim dtPagos As DataTable = Ds.Tables("Pagos")

        Dim LineaDetalleFacturaX As String = ""
        Dim LineaDetalleFacturaY As String = ""
        Dim LineaBlanca As String = ""
        Dim LineaBlancaFactura As String = ""
        Dim CantEspDetFacX As Integer = 12
        Dim str As String
        Dim TotalFactura As Double
        Dim NuevoSaldo As Double
        Dim TotalEfectivo As Double = 0
        Dim TotalCheques As Double = 0
        Dim Vuelto As Double = 0
        ' Builds two 40-byte rules, each from a single repeated byte. The ESC R 0 prefix selects
        ' international character set 0 before the rule bytes reach the printer.
        For i = 1 To 40
            LineaDetalleFacturaX = LineaDetalleFacturaX & Chr(205)
            LineaDetalleFacturaY = LineaDetalleFacturaY & Chr(196)
        Next
        LineaDetalleFacturaX = Chr(27) & Chr(82) & Chr(0) & LineaDetalleFacturaX
        ' Makes 12-byte versions of the same two rules; this method does not print them.
        For i = 1 To CantEspDetFacX
            LineaBlanca = LineaBlanca & Chr(205)
            LineaBlancaFactura = LineaBlancaFactura & Chr(196)
        Next
        LineaBlanca = Chr(27) & Chr(82) & Chr(0) & LineaBlanca
        LineaBlancaFactura = Chr(27) & Chr(82) & Chr(0) & LineaBlancaFactura
        str = ""
        ' ESC @ resets the printer, then ESC ! 1 sets the base print mode that each field returns
        ' to after its label.
        str = str & Chr(27) & Chr(64) & Chr(27) & Chr(33) & Chr(1)
        ' ESC ! 24 enlarges the title, and ESC ! 1 restores the base mode before the line ends.
        str = str & Chr(27) & Chr(33) & Chr(24) & "Comprobante de Pago" & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        str = str & LineaDetalleFacturaX & Chr(13) & Chr(10)
        ' ESC E with the digit "1" (Chr(49)) turns bold on for the label, since ESC E reads only
        ' the low bit. The ESC ! 1 that follows clears bold again for the value.
        str = str & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "Cliente:" & Chr(27) & Chr(33) & Chr(1) & dtFacturas.Rows(0)("Cliente") & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        str = str & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "Cedula:" & Chr(27) & Chr(33) & Chr(1) & dtFacturas.Rows(0)("Cedula") & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        ' This line prints the current time when the slip is built, not the invoice date.
        str = str & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "Fecha:" & Chr(27) & Chr(33) & Chr(1) & Now & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        ' The invoice number is printed as establecimiento, a dash, then caja and factura_no
        ' joined with nothing between them.
        str = str & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "Factura No:" & Chr(27) & Chr(33) & Chr(1) & dtFacturas.Rows(0)("establecimiento") & "-" & dtFacturas.Rows(0)("caja") & dtFacturas.Rows(0)("factura_no") & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        str = str & Chr(13) & Chr(10)
        str = str & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "Detalle del Pagos" & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        str = str & Chr(13) & Chr(10)
        str = str & LineaDetalleFacturaX & Chr(13) & Chr(10)
        ' Converts the total column to Double. A DBNull total throws here.
        TotalFactura = dtFacturas.Rows(0)("total")

        ' Payment form 4 counts as cheque. Form 1 with a negative value counts as change. Every
        ' other row, including positive form 1 rows, counts as cash.
        For Each row As DataRow In dtPagos.Rows
            If row("idformapago") = 4 Then
                TotalCheques += row("Valor")
            ElseIf row("idformapago") = 1 And row("valor") < 0 Then
                Vuelto += row("Valor")
            Else
                TotalEfectivo += row("Valor")
            End If
        Next
        ' Change rows are negative, so they raise the balance back. Example: total 100, one form-1
        ' row of 120 and one form-1 row of −20 give cash 120 and change −20, so the balance is 100
        ' − (120 + 0 − 20) = 0.
        NuevoSaldo = TotalFactura - (TotalEfectivo + TotalCheques + Vuelto)

        str = str & Chr(27) & Chr(33) & Chr(1) & "Total Factura:" & Format(TotalFactura, Controles.Enumerados.FormatoNum_1) & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        ' ValorCancelado is printed as passed in. The balance above comes from the stored payment
        ' rows, not from this value.
        str = str & Chr(27) & Chr(33) & Chr(1) & "Valor Abonado:" & Format(ValorCancelado, Controles.Enumerados.FormatoNum_1) & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        str = str & Chr(27) & Chr(33) & Chr(1) & "Por Cobrar:" & Format(NuevoSaldo, Controles.Enumerados.FormatoNum_1) & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)

        ' The Pagado line shows cash only. Cheque amounts reduce the balance but get no line of
        ' their own.
        str = str & Chr(27) & Chr(33) & Chr(1) & "Pagado:" & Format(TotalEfectivo, Controles.Enumerados.FormatoNum_1) & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        ' Change is printed only when the balance is 0 or less. It shows the summed change rows as
        ' stored, so in the example above it prints −20 in FormatoNum_1.
        If NuevoSaldo <= 0 Then
            str = str & Chr(27) & Chr(33) & Chr(1) & "Vuelto:" & Format(Vuelto, Controles.Enumerados.FormatoNum_1) & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        End If
        str = str & Chr(13) & Chr(10)
        str = str & Chr(13) & Chr(10)


        str = str & LineaDetalleFacturaX & Chr(13) & Chr(10)
        str = str & Chr(13) & Chr(10)
        str = str & Chr(13) & Chr(10)
        str = str & Chr(13) & Chr(10)
        str = str & Chr(13) & Chr(10)


        AbonoCxC_EscPos = str
    End Function

    ''' <summary>
    ''' Builds the full ESC/POS text for an invoice, or for a pre-bill when EsPrecuenta is set:
    ''' header rows from TMU.Datos, column titles, one row per ordered item, subtotals and total, a
    ''' payment or pre-bill block, footer rows, then paper feeds sized from a centimetre estimate of
    ''' the printed height. New_idCliente goes to TMU.Datos, and New_NombreMesa replaces the table
    ''' value in pre-bill headers.
    ''' </summary>
    Public Function TMU_EscPOS(ByVal New_idCliente As Long, Optional ByVal New_IdTarjeta As Long = 0, Optional ByVal New_idMesa As Long = 0, Optional ByVal EsPrecuenta As Boolean = False, Optional ByVal New_NombreMesa As String = "") As String
        ' Character width of the form: 40 by default and 80 with formato_80col. It sets the rule
        ' length and the padding before the date on the CI/RUC line.
        Dim CantidadDeLineasConsumos As Integer = 40
        If formato_80col Then CantidadDeLineasConsumos = 80
        Dim DesplazamientoClienteManual As String = ""
        Dim DesplazamientoEncabezado As String = ""
        Dim ClienteAdicionalSistema As String = ""
        Dim lbSubTotales As String = ""
        Dim lbSubTotalesValores As String = ""
        Dim totalGravadas As Double = 0
        Dim TotalIva As Double = 0
        Dim newlinea As String = vbCrLf
        ' desplazamiento_pie_factura is a percentage; 25 becomes 0.25. It is the share of the
        ' spare height fed at the very end, while the rest is fed between the item rows and the
        ' totals.
        Dim DesplazamientoPieFactura As Double = desplazamiento_pie_factura / 100
        ' The subtotal and rule padding use 40 even in 80-column mode; that mode adds its own
        ' extra spaces where needed.
        Dim largoTotalDeLinea As Integer = 40
        ' Item names are cut to 21 characters before the accented letters are replaced.
        Dim anchoTextoEnFactura As Integer = 21
        Dim TMU As New Conexiones.TMU
        Dim LineaDetalleFacturaX As String = ""
        Dim LineaDetalleFacturaY As String = ""
        Dim LineaBlanca As String = ""
        Dim LineaBlancaFactura As String = ""
        Dim CantEspDetFacX As Integer = 12
        ' Layout for the five 80-column item columns, with four text fields per column as parsed
        ' below.
        Dim arreglo_str(4, 3) As String
        Dim Linea As String

        Dim CentimetrosDeLaFactura As Integer
        Dim cmDisponible As Double
        Dim cmCorrecion As Double
        Dim cm As Double

        Dim longitudEspaciosALeerDespuesDeFecha As Double
        Dim longitudEspaciosEncabezado As Double
        Dim longitudEspaciosLineasConsumos As Double
        Dim longitudEspaciosTotales As Double
        Dim longitudEspaciosPfactura As Double
        Dim longitudEspaciosAdicionalSistema As Double
        Dim longitudEspaciosAdicionalUsuario As Double
        Dim longitudEspaciosLineaNotaCr As Double

        Dim cmPFactura As Double
        Dim cmLibreBanco As Double
        Dim DesplazamientoPieSistema As String
        Dim lbTotales As String

        If formato_80col Then
            ' encabezados_imp_80col holds five "|"-separated segments of four ":"-separated
            ' fields. For example, "Cantidad:6:X:true" stores name, width, the first
            ' FormacionSrting argument and an include flag. A segment with fewer than four fields
            ' throws. A count other than five leaves the array empty, and non-compound 80-column
            ' rows then print as empty lines.
            Dim elementosEstructuraString As String() = encabezados_imp_80col.Split("|")
            If elementosEstructuraString.Count = 5 Then
                For fila As Integer = 0 To 4
                    Dim elementosColumnaString As String() = elementosEstructuraString(fila).Split(":")
                    For columna As Integer = 0 To 3
                        arreglo_str(fila, columna) = elementosColumnaString(columna)
                    Next
                Next
            End If
        End If

        ' Builds two rules as long as the line width, from two repeated bytes. Only the first
        ' keeps the ESC R 0 prefix as a rule.
        For i = 1 To CantidadDeLineasConsumos
            LineaDetalleFacturaX = LineaDetalleFacturaX & Chr(205)
            LineaDetalleFacturaY = LineaDetalleFacturaY & Chr(196)
        Next
        LineaDetalleFacturaX = Chr(27) & Chr(82) & Chr(0) & LineaDetalleFacturaX
        ' From here on LineaDetalleFacturaY holds the credit-note or invoice note text, printed
        ' later where a rule would go.
        If EsNotaDeCredito Then
            LineaDetalleFacturaY = nota_nc
        Else
            LineaDetalleFacturaY = nota_fc
        End If
        ' Makes 12-byte short rules, right-aligned under the totals column by padding with
        ' largoTotalDeLinea − 12 spaces.
        For i = 1 To CantEspDetFacX
            LineaBlanca = LineaBlanca & Chr(205)
            LineaBlancaFactura = LineaBlancaFactura & Chr(196)
        Next
        LineaBlanca = Chr(27) & Chr(82) & Chr(0) & LineaBlanca
        LineaBlancaFactura = Chr(27) & Chr(82) & Chr(0) & LineaBlancaFactura

        ' A fixed 2.1 cm is reserved for the note line. It is counted in the layout total and fed
        ' again at the very end.
        longitudEspaciosLineaNotaCr = 2.1

        'Espacio que ocupa cada elemento de la fatura (en cm)
        longitudEspaciosEncabezado = TMU.RegisrosEncabezado()
        ' TMU supplies the header and footer heights in centimetres. They are added to the
        ' estimates below.
        longitudEspaciosPfactura = TMU.RegisrosPie()


        ' Leaves 0.9 cm of space after the date, that is, three line heights.
        longitudEspaciosALeerDespuesDeFecha = 3 * AltoLetra 'longitud recomendada

        ''Tres salto de línea adicionales debido a que puede imprimir 3 renglones
        If Not SinEncabezadosNiLineasEnImprsion Then
            ' Title block height: 3 × 0.3 + 0.7 = 1.6 cm at 80 columns and 5 × 0.3 + 0.7 = 2.2 cm
            ' at 40. It is 0 when titles and rules are suppressed.
            If formato_80col Then
                longitudEspaciosAdicionalSistema = 3 * AltoLetra + 0.7
            Else
                longitudEspaciosAdicionalSistema = 5 * AltoLetra + 0.7
            End If
        Else
            longitudEspaciosAdicionalSistema = 0
        End If

        ' Each subtotal row and each consumption record counts as one 0.3 cm line. The record
        ' count comes from PedidosRealizados, not from the rows actually printed below.
        longitudEspaciosTotales = SubTotalesMenu.Count * AltoLetra
        Dim cantidad_detalle_pedidos As Integer = PedidosRealizados.RegistroConsumos()
        longitudEspaciosLineasConsumos = cantidad_detalle_pedidos * AltoLetra
        ' Two line heights (0.6 cm) are reserved for user lines. They are fed at the end together
        ' with the note block.
        longitudEspaciosAdicionalUsuario = AltoLetra * 2

        'Espacio que ocupa cada elemento de la factura (en cm) 
        cm = longitudEspaciosEncabezado + longitudEspaciosALeerDespuesDeFecha + longitudEspaciosAdicionalSistema + longitudEspaciosLineasConsumos + longitudEspaciosTotales + longitudEspaciosPfactura + longitudEspaciosLineaNotaCr
        ' The spare height is the form length minus the estimated content. Example at 40 columns:
        ' header 2 + 0.9 + 2.2 + ten items 3.0 + three subtotals 0.9 + footer 1 + 2.1 = 12.1 cm,
        ' so a 20 cm form leaves 7.9 cm. A negative result is clamped to no feed inside
        ' Desplazamiento.
        CentimetrosDeLaFactura = mod_variables_maquinas.CentimetrosDeLaFactura
        cmDisponible = Math.Round(CentimetrosDeLaFactura - cm, 2)
        ' TMU computes the correction from the form length and the line counts. It is added to the
        ' header feed and the item-area feed, but not to the final feed.
        cmCorrecion = TMU.cmCorreccion(CentimetrosDeLaFactura, cantidad_detalle_pedidos, SubTotalesMenu.Count)

        ' With 7.9 cm spare and a 25% setting, 5.925 cm is fed after the items and 1.975 cm after
        ' the footer.
        cmPFactura = cmDisponible * (1 - DesplazamientoPieFactura)
        cmLibreBanco = cmDisponible - cmPFactura

        ' Passing non-zero line counts makes Desplazamiento also subtract cmCorrecion_TMU once
        ' there is at least one item or subtotal.
        DesplazamientoPieSistema = Desplazamiento(cmLibreBanco, CentimetrosDeLaFactura, cantidad_detalle_pedidos, SubTotalesMenu.Count, 0)
        ' A positive encabezado_pos feeds that many centimetres, plus the correction, before
        ' anything else is printed.
        If encabezado_pos > 0 Then
            DesplazamientoEncabezado = Desplazamiento(encabezado_pos, CentimetrosDeLaFactura, cantidad_detalle_pedidos, SubTotalesMenu.Count, cmCorrecion)
        End If
        DesplazamientoClienteManual = Desplazamiento(cmPFactura, CentimetrosDeLaFactura, cantidad_detalle_pedidos, SubTotalesMenu.Count, cmCorrecion) 'desplaza hasta donde se imprimen los consumos


        'Obtenemos los Datos que se van a imprimir en la factura
        Dim dt As DataTable = TMU.Datos(New_idCliente, Documento, Cajero, caja, 0, 0, NumeroPersonas, Mesa, Pagos, EsPrecuenta, NombreMesa, PedidosRealizados.TotalPuntos, Pagado, Vuelto)


        ' Sorting through a DataView and copying back puts the rows in orden_tmu order, so the
        ' header and footer selections below come out in that order.
        Dim dv As New DataView(dt)
        dv.Sort = "orden_tmu"
        dt = dv.ToTable

        Dim RwEncabezado() As DataRow
        Dim RwPie() As DataRow

        If Not EsPrecuenta Then
            RwEncabezado = dt.Select("encabezado=true")
            RwPie = dt.Select("encabezado=false")
        Else
            ' Pre-bill only: a new table with the same columns gets a centred "Precuenta" title
            ' row first, then copies of the header rows. RwPie is set to Nothing, so no footer
            ' rows are printed.
            Dim dtP As New DataTable
            Dim RwEncabezado1() As DataRow
            Dim RW As DataRow
            RwEncabezado1 = dt.Select("encabezado=true")
            dtP.Columns.Add("id", GetType(Long))
            dtP.Columns.Add("etiqueta", GetType(String))
            dtP.Columns.Add("valor", GetType(String))
            dtP.Columns.Add("formato_etiqueta", GetType(Int32))
            dtP.Columns.Add("formato_valor", GetType(Int32))
            dtP.Columns.Add("orden_tmu", GetType(Int32))
            dtP.Columns.Add("encabezado", GetType(Boolean))
            dtP.Columns.Add("tabla_id", GetType(Int32))
            dtP.Columns.Add("alineacion", GetType(Int32))
            dtP.Columns.Add("retorno", GetType(Boolean))
            dtP.Columns.Add("espacios", GetType(Int32))

            RW = dtP.NewRow
            RW("id") = 0
            RW("etiqueta") = ""
            RW("valor") = "Precuenta"
            RW("formato_etiqueta") = 0
            RW("formato_valor") = 4
            RW("orden_tmu") = 1
            RW("encabezado") = True
            RW("tabla_id") = 2
            RW("alineacion") = 1
            RW("retorno") = False
            RW("espacios") = 0
            dtP.Rows.Add(RW)
            For Each ROWW As DataRow In RwEncabezado1
                RW = dtP.NewRow
                RW("id") = ROWW("id")
                RW("etiqueta") = ROWW("etiqueta")
                ' The header row with id 8 takes the table name passed in, instead of the stored
                ' value.
                If ROWW("id") = 8 Then
                    RW("valor") = New_NombreMesa
                Else
                    RW("valor") = ROWW("valor")
                End If

                RW("formato_etiqueta") = ROWW("formato_etiqueta")
                RW("formato_valor") = ROWW("formato_valor")
                RW("orden_tmu") = ROWW("orden_tmu")
                RW("encabezado") = ROWW("encabezado")
                RW("tabla_id") = ROWW("tabla_id")
                RW("alineacion") = ROWW("alineacion")
                RW("retorno") = ROWW("retorno")
                RW("espacios") = ROWW("espacios")
                dtP.Rows.Add(RW)
            Next
            RwEncabezado = dtP.Select("encabezado=true")
            RwPie = Nothing
        End If

        If RwEncabezado.Length > 0 Then


            Dim etqt As String = ""
            Dim vlr As String = ""

            '' Impresión de encabezados de la factura
            For Each row As DataRow In RwEncabezado

                ' etqt and vlr keep the plain trimmed text before escape codes are added, so the
                ' CI/RUC test below compares clean strings.
                Dim etiqueta As String = row("etiqueta").ToString.Trim
                etqt = etiqueta
                Dim valor As String = row("valor").ToString.Trim
                vlr = valor
                Dim format_etiqueta As Enumerados.FormatosTMU = row("formato_etiqueta")
                Dim format_valor As Enumerados.FormatosTMU = row("formato_valor")
                Dim alineacion As Enumerados.AlinacionTMU = row("alineacion")
                ' When retorno is Boolean, True converts to −1 in VB, which selects a bare
                ' carriage return below.
                Dim retornar As Integer = row("retorno")
                Dim espacioEti_Va = ""
                ' espacios adds that many spaces after the alignment prefix and before the label.
                Dim espaciosAdicionales As Integer = CInt(row("espacios"))

                ' At 80 columns, alignment is done with spaces: 35 for centred, 60 for right, none
                ' for left. At 40 columns, ESC a 1, 2 or 0 sets the printer's own justification,
                ' which stays in force until changed.
                If formato_80col Then
                    If alineacion = 1 Then  'centrado
                        espacioEti_Va = Space(70 / 2)
                    ElseIf alineacion = 2 Then 'Derecha
                        espacioEti_Va = Space(60)
                    Else
                        espacioEti_Va = ""

                    End If
                Else
                    If alineacion = 1 Then  'centrado
                        espacioEti_Va = Chr(27) & "a" & Chr(1)
                    ElseIf alineacion = 2 Then 'Derecha
                        espacioEti_Va = Chr(27) & "a" & Chr(2)
                    Else
                        espacioEti_Va = Chr(27) & "a" & Chr(0)
                    End If
                End If


                If etiqueta <> "" Then
                    ' Every format code begins with ESC !, which replaces the whole print mode and
                    ' clears bold or underline left by the previous field. Code 1 adds ESC E 1
                    ' (bold), 2 adds ESC - 1 (underline), 3 adds both, and 4 and 5 are ESC ! 16
                    ' and ESC ! 24 alone. Other codes add no prefix.
                    If format_etiqueta = 0 Then 'normal
                        etiqueta = Chr(27) & "!" & Chr(1) & etiqueta

                    ElseIf format_etiqueta = 1 Then 'Negrita
                        etiqueta = Chr(27) & "!" & Chr(1) & Chr(27) & "E" & Chr(49) & etiqueta

                    ElseIf format_etiqueta = 3 Then 'Subrayado
                        etiqueta = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & Chr(27) & "E" & Chr(49) & etiqueta

                    ElseIf format_etiqueta = 2 Then 'italico
                        etiqueta = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & etiqueta

                    ElseIf format_etiqueta = 4 Then 'Condensado

                        etiqueta = Chr(27) & "!" & Chr(16) & etiqueta

                    ElseIf format_etiqueta = 5 Then 'Condensado

                        etiqueta = Chr(27) & "!" & Chr(24) & etiqueta

                    End If


                End If
                ' The value is formatted on its own after the label, so a bold label can be
                ' followed by a normal value on the same line.
                If format_valor = 0 Then 'normal
                    valor = Chr(27) & "!" & Chr(1) & valor

                ElseIf format_valor = 1 Then 'Negrita
                    valor = Chr(27) & "!" & Chr(1) & Chr(27) & "E" & Chr(49) & valor
                ElseIf format_valor = 3 Then 'Subrayado
                    valor = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & Chr(27) & "E" & Chr(49) & valor

                ElseIf format_valor = 2 Then 'italico
                    valor = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & valor
                ElseIf format_valor = 4 Then 'Condensado
                    valor = Chr(27) & "!" & Chr(16) & valor
                ElseIf format_valor = 5 Then 'Condensado
                    valor = Chr(27) & "!" & Chr(24) & valor

                End If
                ' Returns the newline choice for this row. It is reassigned on every header row,
                ' so nothing carries over between rows.
                If retornar = -1 Then
                    newlinea = Chr(13)
                Else
                    newlinea = vbCrLf
                End If
                Dim espacio_ruc_Consumidor As String = ""
                Dim espacio_ruc_Consumidor_V As String = ""
                ' Example at 40 columns: a 13-character value is relabelled RUC and padded with 40
                ' − 21 − 16 = 3 spaces. Any other length becomes CI with 6 spaces. The current
                ' date and time follow in dd/MM/yyyy hh:mm, where hh is the 12-hour clock.
                If etqt = "CI/RUC" Then
                    If vlr.Length = 13 Then 'ruc
                        etiqueta = etiqueta.Replace("CI/RUC", "RUC")
                        espacio_ruc_Consumidor = Space(CantidadDeLineasConsumos - 21 - 16)
                    Else
                        etiqueta = etiqueta.Replace("CI/RUC", "CI")
                        espacio_ruc_Consumidor = Space(CantidadDeLineasConsumos - 21 - 13)
                    End If
                    espacio_ruc_Consumidor_V = espacio_ruc_Consumidor & Format(Now, "dd/MM/yyyy hh:mm")
                Else
                    espacio_ruc_Consumidor_V = ""
                End If

                ' Rows with a label print "label:value". Rows whose label is empty print only the
                ' value.
                If etiqueta <> "" Then
                    ClienteAdicionalSistema = ClienteAdicionalSistema & espacioEti_Va & Space(espaciosAdicionales) & etiqueta & ":" & valor & espacio_ruc_Consumidor_V & newlinea

                Else
                    ClienteAdicionalSistema = ClienteAdicionalSistema & espacioEti_Va & Space(espaciosAdicionales) & valor & espacio_ruc_Consumidor_V & newlinea

                End If
            Next
        End If

        ' Returns to the base mode so that the item rows do not inherit the style of the last
        ' header field.
        ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & "!" & Chr(1)


        If formato_80col Then

            'imprimir titulos del registro de consumos
            If Not SinEncabezadosNiLineasEnImprsion Then
                ' The 80-column titles fill the line exactly: 8 + 4 + 11 + 41 + 6 + 5 + 5 = 80
                ' characters, between two rules.
                ClienteAdicionalSistema = ClienteAdicionalSistema & LineaDetalleFacturaX & vbCrLf
                ' TITULOS PARA 80 COLUMNAS
                ClienteAdicionalSistema = ClienteAdicionalSistema & _
                    "CANTIDAD" & Space(4) & _
                    "DESCRIPCION" & Space(41) & _
                    "PRECIO" & Space(5) & _
                    "TOTAL" & vbCrLf

                ClienteAdicionalSistema = ClienteAdicionalSistema & LineaDetalleFacturaX & vbCrLf
            End If
        Else
            ' At 40 columns the titles and rules are printed even when
            ' SinEncabezadosNiLineasEnImprsion is set.
            ClienteAdicionalSistema = ClienteAdicionalSistema & LineaDetalleFacturaX & vbCrLf
            ClienteAdicionalSistema = ClienteAdicionalSistema & "CANT    DESCRIPCION        P.UNI   TOTAL" & vbCrLf
            ClienteAdicionalSistema = ClienteAdicionalSistema & LineaDetalleFacturaX & vbCrLf
        End If

        '''''''''' AHORA SE IMPRIME EL DETALLE DE LOS CONSUMOS
        Linea = ""

        ' Starts true, so zero-quantity items are printed unless imprimir_productos_en_cero is
        ' off.
        Dim imprimir_producto_cero As Boolean = True

        For Each ped As Controles.FormuladoCompuesto In PedidosRealizados.Pedidos


            ' With the setting off, the flag is recomputed for every item, and an item with
            ' quantity 0 is skipped entirely.
            If Not imprimir_productos_en_cero Then
                If CType(ped, FormuladoSimple).Cantidad = 0.0 Then
                    imprimir_producto_cero = False
                Else
                    imprimir_producto_cero = True

                End If
            End If
            If imprimir_producto_cero Then
                Dim cantidad As Double = CType(ped, Controles.FormuladoSimple).Cantidad
                Dim derecha As String = Mid(CType(ped, Controles.FormuladoSimple).Formulado, 1, anchoTextoEnFactura)

                ' The name is cut to 21 characters first. Each accented letter is then replaced by
                ' ESC R 0 followed by one byte from the printer's character table, which adds
                ' three bytes per accented letter.
                Dim izquierda As String = Mid(CType(ped, Controles.FormuladoSimple).Formulado, 1, anchoTextoEnFactura)
                izquierda = derecha.Replace("ñ", Chr(27) & Chr(82) & Chr(0) & ChrW(164))
                izquierda = izquierda.Replace("Ñ", Chr(27) & Chr(82) & Chr(0) & ChrW(165))
                izquierda = izquierda.Replace("á", Chr(27) & Chr(82) & Chr(0) & ChrW(160))
                izquierda = izquierda.Replace("é", Chr(27) & Chr(82) & Chr(0) & ChrW(130))
                izquierda = izquierda.Replace("í", Chr(27) & Chr(82) & Chr(0) & ChrW(161))
                izquierda = izquierda.Replace("ó", Chr(27) & Chr(82) & Chr(0) & ChrW(162))
                izquierda = izquierda.Replace("ú", Chr(27) & Chr(82) & Chr(0) & ChrW(163))
                izquierda = izquierda.Replace("Á", Chr(27) & Chr(82) & Chr(0) & ChrW(160))
                izquierda = izquierda.Replace("É", Chr(27) & Chr(82) & Chr(0) & ChrW(144))
                izquierda = izquierda.Replace("Í", Chr(27) & Chr(82) & Chr(0) & ChrW(161))
                izquierda = izquierda.Replace("Ó", Chr(27) & Chr(82) & Chr(0) & ChrW(162))
                izquierda = izquierda.Replace("Ú", Chr(27) & Chr(82) & Chr(0) & ChrW(163))
                izquierda = izquierda.Replace("ü", Chr(27) & Chr(82) & Chr(0) & ChrW(129))
                izquierda = izquierda.Replace("Ü", Chr(27) & Chr(82) & Chr(0) & ChrW(154))

                ' Compound items pick their unit price by PrecioFormulado: 0 uses the item price
                ' alone, 1 adds the add-ons to it, and 2 uses the add-ons alone. Every mode then
                ' lists the add-ons as indented name-only lines.
                If CType(ped, Controles.FormuladoCompuesto).Compuesto Then
                    If CType(ped, Controles.FormuladoSimple).PrecioFormulado = 0 Then
                        ' Mode 0: unit price is Precio × Multi, and the add-ons add nothing to the
                        ' price.
                        Dim precio As Double = CType(ped, Controles.FormuladoSimple).Precio
                        precio = precio * CType(ped, FormuladoSimple).Multi
                        Dim subtotal As Double = cantidad * precio
                        Dim precio_s As String = Format(precio, Controles.Enumerados.FormatoNum_1)
                        Dim subtotal_s As String = Format(subtotal, Controles.Enumerados.FormatoNum_1)
                        Dim secuencia As New List(Of String)
                        secuencia.Add(cantidad)
                        secuencia.Add(izquierda.Trim)
                        secuencia.Add(precio_s)
                        secuencia.Add(subtotal_s)
                        Linea = Me.Linea(secuencia)
                        ClienteAdicionalSistema = ClienteAdicionalSistema & Linea & vbCrLf
                        For Each agregado As Controles.FormuladoSimple In CType(ped, Controles.FormuladoCompuesto).Agredados
                            Dim nombre_producto As String = agregado.Formulado
                            If nombre_producto.Length > 18 Then nombre_producto = nombre_producto.Substring(0, 18)
                            ' The indent shrinks as the quantity text grows. A quantity of "2"
                            ' gives 4 spaces, then " --> " and at most 18 characters of the add-on
                            ' name. A quantity text longer than five characters makes Space
                            ' receive a negative count, which throws.
                            ClienteAdicionalSistema = ClienteAdicionalSistema & Space(5 - cantidad.ToString.Trim.Length) & " --> " & nombre_producto.Trim & vbCrLf
                        Next

                    ElseIf CType(ped, Controles.FormuladoSimple).PrecioFormulado = 1 Then
                        ' Mode 1 example: Precio 5, Multi 1, add-ons 0.5 × 2 and 1 × 1 give a unit
                        ' price of 7. With a quantity of 2 the subtotal is 14.
                        Dim precio As Double = CType(ped, Controles.FormuladoSimple).Precio
                        precio = precio * CType(ped, FormuladoSimple).Multi
                        Dim precioAgregado As Double = 0
                        For Each agregado As Controles.FormuladoSimple In CType(ped, Controles.FormuladoCompuesto).Agredados
                            precioAgregado = precioAgregado + (agregado.Precio * agregado.Cantidad)
                        Next
                        Dim NuevoPrecio As Double = precio + precioAgregado
                        Dim subtotal As Double = NuevoPrecio * cantidad
                        Dim precio_s As String = Format(NuevoPrecio, Controles.Enumerados.FormatoNum_1)
                        Dim subtotal_s As String = Format(subtotal, Controles.Enumerados.FormatoNum_1)
                        Dim secuencia As New List(Of String)
                        secuencia.Add(cantidad)
                        secuencia.Add(izquierda.Trim)
                        secuencia.Add(precio_s)
                        secuencia.Add(subtotal_s)
                        Linea = Me.Linea(secuencia)
                        ClienteAdicionalSistema = ClienteAdicionalSistema & Linea & vbCrLf
                        For Each agregado As Controles.FormuladoSimple In CType(ped, Controles.FormuladoCompuesto).Agredados
                            Dim nombre_producto As String = agregado.Formulado
                            If nombre_producto.Length > 18 Then nombre_producto = nombre_producto.Substring(0, 18)
                            ClienteAdicionalSistema = ClienteAdicionalSistema & Space(5 - cantidad.ToString.Trim.Length) & " --> " & nombre_producto.Trim & vbCrLf
                        Next
                    ElseIf CType(ped, Controles.FormuladoSimple).PrecioFormulado = 2 Then
                        ' Mode 2 starts from 0, so the unit price is just the sum of each add-on's
                        ' price × quantity.
                        Dim precio As Double = 0 ' precio de la tabla
                        Dim preciocombinado As Double = 0 ' precio de la tabla
                        For Each agregado As Controles.FormuladoSimple In CType(ped, Controles.FormuladoCompuesto).Agredados
                            preciocombinado = preciocombinado + (agregado.Precio * agregado.Cantidad)
                        Next
                        Dim NuevoPrecio As Double = precio + preciocombinado
                        Dim subtotal As Double = NuevoPrecio * cantidad
                        Dim precio_s As String = Format(NuevoPrecio, Controles.Enumerados.FormatoNum_1)
                        Dim subtotal_s As String = Format(subtotal, Controles.Enumerados.FormatoNum_1)
                        Dim secuencia As New List(Of String)
                        secuencia.Add(cantidad)
                        secuencia.Add(izquierda.Trim)
                        secuencia.Add(precio_s)
                        secuencia.Add(subtotal_s)
                        Linea = Me.Linea(secuencia)
                        ClienteAdicionalSistema = ClienteAdicionalSistema & Linea & vbCrLf
                        For Each agregado As Controles.FormuladoSimple In CType(ped, Controles.FormuladoCompuesto).Agredados
                            Dim nombre_producto As String = agregado.Formulado
                            If nombre_producto.Length > 18 Then nombre_producto = nombre_producto.Substring(0, 18)
                            ClienteAdicionalSistema = ClienteAdicionalSistema & Space(5 - cantidad.ToString.Trim.Length) & " --> " & nombre_producto.Trim & vbCrLf
                        Next
                    End If
                Else
                    ' Simple items format their price as text. Prices below 1 keep four decimals;
                    ' the rest keep three or show ",00".
                    Dim precio As String = ""
                    Dim subtotal As String = ""
                    ' Rounds to five places, drops the sign and keeps four digits after the comma.
                    ' For example, 0.123456 becomes "0,12346" and then "0,1234". If the text has
                    ' no comma or fewer than four decimals, the split or Substring throws, and the
                    ' catch uses the five-place value as it is, sign included.
                    If CType(ped, Controles.FormuladoSimple).Precio < 1 Then
                        Dim Preciox As Double = CType(ped, Controles.FormuladoSimple).Precio
                        Preciox = Preciox * CType(ped, FormuladoSimple).Multi
                        Dim precioRedondeado As Double
                        Try
                            precioRedondeado = Math.Round(Preciox, 5, MidpointRounding.ToEven)
                            precio = Math.Abs(precioRedondeado)
                            Dim decSplit As String() = precio.Split(",")
                            precio = decSplit(0) & "," & decSplit(1).Substring(0, 4)
                        Catch ex As Exception
                            precioRedondeado = Math.Round(Preciox, 5, MidpointRounding.ToEven)
                            precio = precioRedondeado
                        End Try

                        ' The subtotal multiplies the quantity by the unrounded price and uses
                        ' FormatoNum_3, not the FormatoNum_1 used elsewhere.
                        Dim Subtotalx As Double = cantidad * Preciox
                        subtotal = Format(Subtotalx, Controles.Enumerados.FormatoNum_3)
                    Else
                        Dim precio1 As Double = CType(ped, Controles.FormuladoSimple).Precio
                        precio1 = precio1 * CType(ped, FormuladoSimple).Multi
                        Dim precioRedondeado As Double

                        Try
                            ' Rounds to four places. A whole number such as 3 becomes "3,00", and
                            ' 3.1416 becomes "3,141". A price with fewer than three decimals, such
                            ' as 2.5, makes Substring throw, and the catch formats it as "0.00".
                            precioRedondeado = Math.Round(precio1, 4, MidpointRounding.ToEven)
                            precio = Math.Abs(precioRedondeado)
                            Dim decSplit As String() = precio.Split(",")
                            If decSplit.Length = 1 Then
                                precio = decSplit(0) & ",00"
                            Else
                                precio = decSplit(0) & "," & decSplit(1).Substring(0, 3)
                            End If
                        Catch ex As Exception
                            precioRedondeado = Math.Round(precio1, 5, MidpointRounding.ToEven)
                            precio = Format(precioRedondeado, "0.00")
                        End Try

                        ' Multiplies by the unrounded unit price, not by the truncated text shown
                        ' in the price column.
                        Dim Subtotal1 As Double = cantidad * precio1
                        subtotal = Format(Subtotal1, Controles.Enumerados.FormatoNum_1)
                    End If
                    ' Each configured column is built by FormacionSrting from its width and first
                    ' field. Only columns flagged "true" are appended, in configuration order. An
                    ' exception leaves Linea with whatever columns were already appended.
                    If formato_80col Then ' impresión para el formato de 80 columnas
                        Try
                            Dim secuencia(4) As String
                            Linea = ""
                            For i = 0 To 4
                                If arreglo_str(i, 0) = "Codigo" Then
                                    secuencia(i) = FormacionSrting(arreglo_str(i, 2), CType(ped, Controles.FormuladoSimple).Codigo, CInt(arreglo_str(i, 1)))
                                ElseIf arreglo_str(i, 0) = "Producto" Then
                                    secuencia(i) = FormacionSrting(arreglo_str(i, 2), CType(ped, Controles.FormuladoSimple).Formulado, CInt(arreglo_str(i, 1)))
                                ElseIf arreglo_str(i, 0) = "Cantidad" Then
                                    secuencia(i) = FormacionSrting(arreglo_str(i, 2), Format(cantidad, "0.00"), CInt(arreglo_str(i, 1)))
                                ElseIf arreglo_str(i, 0) = "Precio" Then
                                    secuencia(i) = FormacionSrting(arreglo_str(i, 2), precio, CInt(arreglo_str(i, 1)))
                                ElseIf arreglo_str(i, 0) = "SubTotal" Then
                                    secuencia(i) = FormacionSrting(arreglo_str(i, 2), subtotal, CInt(arreglo_str(i, 1)))
                                End If

                                If arreglo_str(i, 3) = "true" Then
                                    Linea = Linea & secuencia(i)
                                Else
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                    Else
                        ' At 40 columns the quantity, name, price and subtotal go through Linea,
                        ' which fixes the row at 40 characters.
                        Dim secuencia As New List(Of String)
                        secuencia.Add(cantidad)
                        secuencia.Add(izquierda.Trim)
                        secuencia.Add(precio)
                        secuencia.Add(subtotal)
                        Linea = Me.Linea(secuencia)
                    End If
                    ClienteAdicionalSistema = ClienteAdicionalSistema & Linea & vbCrLf
                End If
            End If
        Next

        ' Feeds the spare height assigned to the item area. The 12-byte rule is then pushed right
        ' by 28 spaces (plus 40 more at 80 columns), so it ends at the last column.
        If formato_80col Then
            ClienteAdicionalSistema = ClienteAdicionalSistema & DesplazamientoClienteManual
            If Not SinEncabezadosNiLineasEnImprsion Then
                ClienteAdicionalSistema = ClienteAdicionalSistema & Space(40) & Space(largoTotalDeLinea - 12) & LineaBlancaFactura & vbCrLf
            End If
        Else
            ClienteAdicionalSistema = ClienteAdicionalSistema & DesplazamientoClienteManual & Space(largoTotalDeLinea - 12) & LineaBlancaFactura & vbCrLf
        End If

        For Each Subt As Entidades.SubTotales In SubTotalesMenu
            ' Normal invoices print every subtotal. Internal invoices print only SubTotal,
            ' Descuento and SubTotalDescuento, by NombreFijo.
            If Not EsFacturaInterna Then

                lbSubTotales = Subt.Nombre
                ' The absolute value is displayed, so negative subtotals print without a sign. The
                ' running totals below still use the signed Valor.
                lbSubTotalesValores = Format(Math.Abs(Subt.Valor), Controles.Enumerados.FormatoNum_1)

                If formato_80col Then


                    Dim lineaSubt As String

                    If sin_titulos_subtotales = False Then
                        lineaSubt = lbSubTotales
                    Else
                        lineaSubt = ""
                    End If
                    ' The 80-column row is 50 spaces, the name padded to 20, and the value
                    ' right-aligned in 10, for 80 characters. A name or value longer than its
                    ' field makes Space receive a negative count and throw.
                    lineaSubt = Space(50) & lineaSubt & Space(20 - lineaSubt.Trim.Length)

                    Dim ValSub As String = lbSubTotalesValores
                    ValSub = Space(10 - lbSubTotalesValores.Trim.Length) & ValSub
                    ClienteAdicionalSistema = ClienteAdicionalSistema & lineaSubt & ValSub & vbCrLf


                Else
                    ' 40-column example: name "IVA" and value "1,20" get 3 spaces, the name, 40 −
                    ' 3 − 7 = 30 spaces, then the value, ending at column 40.
                    ClienteAdicionalSistema = ClienteAdicionalSistema & Space(3) & _
                    lbSubTotales & Space(largoTotalDeLinea - 3 - (lbSubTotales.Length + lbSubTotalesValores.Length)) & _
                    lbSubTotalesValores & vbCrLf

                End If

                ' NoSumar subtotals are shown but not totalled. Negativo subtracts from
                ' totalGravadas only; others add to both. Example: SubTotal 10, IVA 1.2 and a
                ' Negativo discount of 1 give TotalIva 11.2 and totalGravadas 10.2.
                If Not Subt.NoSumar Then

                    If Subt.Negativo Then
                        totalGravadas -= Subt.Valor
                    Else
                        totalGravadas += Subt.Valor
                        TotalIva += Subt.Valor
                    End If
                End If
            Else
                ' Internal invoices show the signed value, not the absolute one, and with 80
                ' columns the subtotal title is printed even when sin_titulos_subtotales is set.
                If Subt.NombreFijo = "SubTotal" Or Subt.NombreFijo = "Descuento" Or Subt.NombreFijo = "SubTotalDescuento" Then

                    lbSubTotales = Subt.Nombre
                    lbSubTotalesValores = Format(Subt.Valor, Controles.Enumerados.FormatoNum_1)
                    If formato_80col Then


                        Dim lineaSubt As String = lbSubTotales

                        lineaSubt = Space(50) & lbSubTotales & Space(20 - lbSubTotales.Trim.Length)

                        Dim ValSub As String = lbSubTotalesValores
                        ValSub = Space(10 - lbSubTotalesValores.Trim.Length) & ValSub
                        ClienteAdicionalSistema = ClienteAdicionalSistema & lineaSubt & ValSub & vbCrLf


                    Else
                        ClienteAdicionalSistema = ClienteAdicionalSistema & Space(3) & _
                        lbSubTotales & Space(largoTotalDeLinea - 3 - (lbSubTotales.Length + lbSubTotalesValores.Length)) & _
                        lbSubTotalesValores & vbCrLf

                    End If


                    If Not Subt.NoSumar Then

                        If Subt.Negativo Then
                            totalGravadas -= Subt.Valor
                        Else
                            totalGravadas += Subt.Valor
                            TotalIva += Subt.Valor
                        End If
                    End If
                End If
            End If
        Next
        If formato_80col Then
            If Not SinEncabezadosNiLineasEnImprsion Then

                ClienteAdicionalSistema = ClienteAdicionalSistema & Space(40) & Space(largoTotalDeLinea - 12) & LineaBlanca & vbCrLf
            End If
        Else
            ClienteAdicionalSistema = ClienteAdicionalSistema & Space(largoTotalDeLinea - 12) & LineaBlanca & vbCrLf
        End If
        ' Rounds TotalIva by formatting it with FormatoNum_1 and converting the text back to
        ' Double.
        TotalIva = Format(TotalIva, Controles.Enumerados.FormatoNum_1)
        Dim lbTotalesValores As String = Format(Math.Abs(TotalIva), Controles.Enumerados.FormatoNum_1)
        If formato_80col Then
            If SinEncabezadosNiLineasEnImprsion Then
                lbTotales = ""
            Else
                lbTotales = Traduccion.Palabra("TOTAL") & ":"
            End If
        Else
            lbTotales = Traduccion.Palabra("TOTAL") & ":"
        End If
        ' Pads the total so it lines up. Example: "TOTAL:" (6 characters) and "12,50" (5
        ' characters) give 33 − 15 = 18 spaces at 40 columns, and 13 after the 50-space indent at
        ' 80. A translated label can change these counts.
        Dim EspVal As Integer = 33 - (lbTotalesValores.ToString.Length + lbTotales.Length + 4)

        If formato_80col Then
            ' ESC ! 24 enlarges the total line, and ESC ! 1 restores the base mode afterwards.
            ClienteAdicionalSistema = ClienteAdicionalSistema & Space(47) & Space(3) & Chr(27) & Chr(33) & Chr(24) & lbTotales & Space(EspVal - 5) & lbTotalesValores & Chr(27) & Chr(33) & Chr(1) & vbCrLf

        Else
            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & Space(3) & Chr(27) & Chr(33) & Chr(24) & lbTotales & Space(EspVal) & lbTotalesValores & Chr(27) & Chr(33) & Chr(1) & vbCrLf

        End If
        ' When ReImpresion is set, adds a bold re-print banner, centred with spaces at 80 columns
        ' or with ESC a 1 at 40.
        If ReImpresion Then
            If formato_80col Then
                ClienteAdicionalSistema = ClienteAdicionalSistema & Space(30) & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "**** " & Traduccion.Palabra("Re Impresion") & " ****" & vbCrLf
            Else
                ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(1) & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "**** " & Traduccion.Palabra("Re Impresion") & " ****" & vbCrLf
            End If
        End If


        ' Invoices end with the note text. At 40 columns, the tendered amount and change come
        ' first, each label on its own line followed by a bare CR and a centred value.
        If Not EsPrecuenta Then
            If formato_80col Then
                ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & LineaDetalleFacturaY & vbCrLf
            Else
                ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & Traduccion.Palabra("Valor") & " :" & Chr(13)
                ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(1) & Format(Pagado, Controles.Enumerados.FormatoNum_1) & vbCrLf
                ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & Traduccion.Palabra("Valor Cambio") & " :" & Chr(13)
                ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(1) & Format(Vuelto, Controles.Enumerados.FormatoNum_1) & vbCrLf
                ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & LineaDetalleFacturaY & vbCrLf
            End If
        Else
            ' Pre-bills print blank fields instead: tip, then a bold underlined "invoice data"
            ' heading with empty Name, CI/RUC, address and phone lines for the customer to fill
            ' in.
            ClienteAdicionalSistema = ClienteAdicionalSistema & vbCrLf
            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & Traduccion.Palabra("Propina") & " :" & vbCrLf & vbCrLf

            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & LineaDetalleFacturaY & vbCrLf
            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & _
                                                Chr(27) & Chr(33) & Chr(1) & _
                                                Chr(27) & Chr(45) & Chr(49) & _
                                                Chr(27) & Chr(69) & Chr(49) & _
                                                Traduccion.Palabra("Datos de la Factura") & Chr(27) & Chr(33) & Chr(1) & vbCrLf & vbCrLf
            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & Traduccion.Palabra("Nombre") & " :" & vbCrLf & vbCrLf
            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & Traduccion.Palabra("CI/RUC") & " :" & vbCrLf
            Dim traduccion_texto As String = Traduccion.Palabra("Dirección")
            ' Translated labels get the same accented-letter replacement as item names, so the
            ' printer receives its own table byte.
            traduccion_texto = traduccion_texto.Replace("ó", Chr(27) & Chr(82) & Chr(0) & ChrW(162))
            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & traduccion_texto & " :" & vbCrLf & vbCrLf

            traduccion_texto = Traduccion.Palabra("Teléfono")
            traduccion_texto = traduccion_texto.Replace("é", Chr(27) & Chr(82) & Chr(0) & ChrW(130))
            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & traduccion_texto & vbCrLf

            ClienteAdicionalSistema = ClienteAdicionalSistema & Chr(27) & Chr(97) & Chr(0) & LineaDetalleFacturaY & vbCrLf

            ClienteAdicionalSistema = ClienteAdicionalSistema & vbCrLf
        End If

        ' Footer rows repeat the header formatting, but always align with ESC a, whatever the line
        ' width. There is no CI/RUC handling here.
        If Not RwPie Is Nothing Then
            If RwPie.Length > 0 Then

                For Each row As DataRow In RwPie

                    Dim etiqueta As String = row("etiqueta").ToString.Trim
                    Dim valor As String = row("valor").ToString.Trim
                    Dim format_etiqueta As Enumerados.FormatosTMU = row("formato_etiqueta")
                    Dim format_valor As Enumerados.FormatosTMU = row("formato_valor")
                    Dim alineacion As Enumerados.AlinacionTMU = row("alineacion")
                    Dim retornar As Integer = row("retorno")
                    Dim espaciosAdicionales As Integer = CInt(row("espacios"))
                    Dim espacioEti_Va = ""

                    If alineacion = 1 Then  'centrado
                        espacioEti_Va = Chr(27) & "a" & Chr(1)
                    ElseIf alineacion = 2 Then 'Derecha
                        espacioEti_Va = Chr(27) & "a" & Chr(2)
                    Else
                        espacioEti_Va = Chr(27) & "a" & Chr(0)
                    End If

                    If etiqueta <> "" Then
                        If format_etiqueta = 0 Then 'normal
                            etiqueta = Chr(27) & "!" & Chr(1) & etiqueta

                        ElseIf format_etiqueta = 1 Then 'Negrita
                            etiqueta = Chr(27) & "!" & Chr(1) & Chr(27) & "E" & Chr(49) & etiqueta

                        ElseIf format_etiqueta = 3 Then 'Subrayado
                            etiqueta = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & Chr(27) & "E" & Chr(49) & etiqueta

                        ElseIf format_etiqueta = 2 Then 'italico
                            etiqueta = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & etiqueta

                        ElseIf format_etiqueta = 4 Then 'Condensado

                            etiqueta = Chr(27) & "!" & Chr(16) & etiqueta

                        ElseIf format_etiqueta = 5 Then 'Condensado

                            etiqueta = Chr(27) & "!" & Chr(24) & etiqueta

                        End If


                    End If
                    If format_valor = 0 Then 'normal
                        valor = Chr(27) & "!" & Chr(1) & valor

                    ElseIf format_valor = 1 Then 'Negrita
                        valor = Chr(27) & "!" & Chr(1) & Chr(27) & "E" & Chr(49) & valor
                    ElseIf format_valor = 3 Then 'Subrayado
                        valor = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & Chr(27) & "E" & Chr(49) & valor

                    ElseIf format_valor = 2 Then 'italico
                        valor = Chr(27) & "!" & Chr(1) & Chr(27) & Chr(45) & Chr(49) & valor
                    ElseIf format_valor = 4 Then 'Condensado
                        valor = Chr(27) & "!" & Chr(16) & valor
                    ElseIf format_valor = 5 Then 'Condensado
                        valor = Chr(27) & "!" & Chr(24) & valor

                    End If
                    If retornar = -1 Then
                        newlinea = Chr(13)
                    Else
                        newlinea = vbCrLf
                    End If
                    If etiqueta <> "" Then

                        ClienteAdicionalSistema = ClienteAdicionalSistema & espacioEti_Va & Space(espaciosAdicionales) & etiqueta & ":" & valor & newlinea

                    Else
                        ClienteAdicionalSistema = ClienteAdicionalSistema & espacioEti_Va & Space(espaciosAdicionales) & valor & newlinea

                    End If
                Next
            End If
        End If


        ' ESC 3 sets the line spacing: 20 when espaciado_impresion is 0, otherwise the configured
        ' value as a single byte.
        Dim espacios_entre_lineas As String = ""
        If espaciado_impresion = 0 Then
            espacios_entre_lineas = Chr(27) & Chr(51) & Chr(20)
        Else
            espacios_entre_lineas = Chr(27) & Chr(51) & ChrW(espaciado_impresion)
        End If

        ' Final order: reset, optional header feed, line spacing, body, footer feed, then a feed
        ' of 0.6 + 2.1 = 2.7 cm with no correction. That last feed becomes one ESC J 125 plus ESC
        ' J 5 for the remaining 0.3 cm.
        ClienteAdicionalSistema = Chr(27) & "@" & DesplazamientoEncabezado & espacios_entre_lineas & ClienteAdicionalSistema & DesplazamientoPieSistema & Desplazamiento(longitudEspaciosAdicionalUsuario + longitudEspaciosLineaNotaCr, 0, 0, 0, 0)

        Return ClienteAdicionalSistema
    End Function


    ''' <summary>
    ''' Builds one 40-character item row: quantity left-aligned in 3 plus a space, name in 40 − (3 +
    ''' 7 + 7 + 3) = 20 plus a space, price right-aligned in 7, and total right-aligned in 7 after a
    ''' space. Campos must hold quantity, name, price and total, in that order.
    ''' </summary>
    Private Function Linea(ByVal Campos As List(Of String)) As String
        Dim Ancho_Total As Integer = 7
        Dim Ancho_Precio As Integer = 7
        Dim Ancho_Cant As Integer = 3
        Dim Ancho_pro As Integer = 40 - (3 + Ancho_Total + Ancho_Precio + Ancho_Cant)
        Dim ValorCant As String = ""
        Dim ValorProducto As String = ""
        Dim ValorPrecio As String = ""
        Dim ValorTotal As String = ""
        Dim Result As String = ""
        Dim CantidadEspacioLinea As Integer = 0

        ' A total longer than 7 characters is kept whole, pushing the row past 40.
        ' CantidadEspacioLinea tallies the overflow but does not shrink other fields.
        Dim LargoTotal As Integer = Campos(3).Trim.Length
        If LargoTotal > Ancho_Total Then
            CantidadEspacioLinea = CantidadEspacioLinea + (LargoTotal - Ancho_Total)
            ValorTotal = " " & Campos(3).Trim
        Else
            Dim Esp As String = Space(Ancho_Total - LargoTotal)
            ValorTotal = " " & Esp & Campos(3).Trim
        End If
        Dim LargoPrecio As Integer = Campos(2).Trim.Length
        If LargoPrecio > Ancho_Precio Then
            CantidadEspacioLinea = CantidadEspacioLinea + (LargoPrecio - Ancho_Precio)
            ValorPrecio = Campos(2).Trim
        Else
            Dim Esp As String = Space(Ancho_Precio - LargoPrecio)
            ValorPrecio = Esp & Campos(2).Trim
        End If

        Dim LargoCantidad As Integer
        Dim Enteros As Integer
        Dim Decimales As Double
        Dim Dec, numero_str As String
        Dim Multi As Integer
        Dim CantidadDecimales As Integer

        Dim Valor_Cant As Double
        LargoCantidad = Campos(0).Length
        Enteros = 0
        Decimales = 0
        Dec = ""

        ' The quantity text may use "," or "." as its separator; "." wins if both appear. Example:
        ' "1,5" splits into 1 and "5", and 5 / 10¹ gives 1.5. Text with neither separator is
        ' converted directly.
        If InStr(Campos(0), ",", CompareMethod.Text) > 0 Then Dec = ","
        If InStr(Campos(0), ".", CompareMethod.Text) > 0 Then Dec = "."
        If Dec = "" Then
            Valor_Cant = CType(Campos(0), Double)
        Else
            Dim split_cantidad As String() = Campos(0).Split(CType(Dec, Char))
            Enteros = CType(split_cantidad(0), Integer)
            CantidadDecimales = split_cantidad(1).Length
            Multi = 10 ^ CantidadDecimales
            Decimales = CType(split_cantidad(1), Integer) / Multi
            Valor_Cant = Enteros + Decimales
        End If

        ' A whole quantity prints with "#0", for example "2". A fractional one prints with at most
        ' two decimals using the current culture's separator, for example 1.5 as "1,5" or "1.5".
        Dim fractionPart As Double = Math.Round(Valor_Cant - Fix(Valor_Cant), 4)

        numero_str = ""

        If fractionPart = 0 Then
            numero_str = Format(Valor_Cant, "#0")
        Else
            numero_str = Format(Valor_Cant, "#.##")
        End If
        LargoCantidad = numero_str.Trim.Length

        ' A quantity of up to 3 characters is padded to 3 and followed by a space. A longer one
        ' overflows the line instead of being cut.
        If LargoCantidad > Ancho_Cant Then
            CantidadEspacioLinea = CantidadEspacioLinea + (LargoCantidad - Ancho_Cant)
            ValorCant = numero_str & " "
        Else

            Dim Esp As String = Space(Ancho_Cant - LargoCantidad)
            ValorCant = numero_str & Esp & " "
        End If

        Dim LargoProducto As Integer = Campos(1).Length
        ' A long name is cut to 20 characters without trimming. A short one is trimmed and padded,
        ' after its length was measured untrimmed.
        If LargoProducto > Ancho_pro Then
            ValorProducto = Campos(1).Substring(0, Ancho_pro) & " "
        Else
            Dim esp As String = Space(Ancho_pro - LargoProducto)
            ValorProducto = Campos(1).Trim & esp & " "
        End If


        ' Example: ("2", "Pollo", "3,50", "7,00") gives "2" and 3 spaces, "Pollo" and 16 spaces, "
        ' 3,50", then "    7,00": 4 + 21 + 7 + 8 = 40 characters.
        Result = ValorCant & ValorProducto & ValorPrecio & ValorTotal
        Return Result
    End Function

    ''' <summary>
    ''' Turns a distance in centimetres into ESC J feed commands. cmLargo is accepted but not read.
    ''' cantConsumo and cantSub matter only through their sum being positive.
    ''' </summary>
    Private Function Desplazamiento(ByVal cm As Double, Optional ByVal cmLargo As Double = 0, Optional ByVal cantConsumo As Integer = 0, Optional ByVal cantSub As Integer = 0, Optional ByVal cmCorrecion As Double = 0) As String

        ' The correction is added and the result clamped at 0 before cmCorrecion_TMU is
        ' subtracted, so the final value can still be negative. In that case no feed is emitted.
        cm = cm + cmCorrecion
        If cm < 0 Then
            cm = 0
        End If
        Dim Data As String
        If (cantConsumo + cantSub) > 0 Then cm = cm - cmCorrecion_TMU
        Data = ""
        cm = Math.Round(cm, 1)

        ' Each full 2.4 cm becomes one ESC J 125, re-rounding to tenths each time. Example: 5.0
        ' goes to 2.6 and then 0.2, giving two ESC J 125 commands and then the 0.2 entry.
        While cm > 2.4
            cm = cm - 2.4
            cm = Math.Round(cm, 1)
            Data = Data & Chr(27) & Chr(74) & Chr(125)
        End While

        ' The remainder is matched against exact tenths from 0.1 to 2.4. A remainder of 0 or below
        ' emits nothing more.
        If cm = 0.1 Then
            Data = Data & Chr(27) & Chr(74) & Chr(0)
        ElseIf cm = 0.2 Then
            Data = Data & Chr(27) & Chr(74) & Chr(5)
        ElseIf cm = 0.3 Then
            Data = Data & Chr(27) & Chr(74) & Chr(5)
        ElseIf cm = 0.4 Then
            Data = Data & Chr(27) & Chr(74) & Chr(10)
        ElseIf cm = 0.5 Then
            Data = Data & Chr(27) & Chr(74) & Chr(15)
        ElseIf cm = 0.6 Then
            Data = Data & Chr(27) & Chr(74) & Chr(20)
        ElseIf cm = 0.7 Then
            Data = Data & Chr(27) & Chr(74) & Chr(25)
        ElseIf cm = 0.8 Then
            Data = Data & Chr(27) & Chr(74) & Chr(30)
        ElseIf cm = 0.9 Then
            Data = Data & Chr(27) & Chr(74) & Chr(35)
        ElseIf cm = 1 Then
            Data = Data & Chr(27) & Chr(74) & Chr(40)
        ElseIf cm = 1.1 Then
            Data = Data & Chr(27) & Chr(74) & Chr(45)
        ElseIf cm = 1.2 Then
            Data = Data & Chr(27) & Chr(74) & Chr(50)
        ElseIf cm = 1.3 Then
            Data = Data & Chr(27) & Chr(74) & Chr(55)
        ElseIf cm = 1.4 Then
            Data = Data & Chr(27) & Chr(74) & Chr(60)
        ElseIf cm = 1.5 Then
            Data = Data & Chr(27) & Chr(74) & Chr(65)
        ElseIf cm = 1.6 Then
            Data = Data & Chr(27) & Chr(74) & Chr(70)
        ElseIf cm = 1.7 Then
            Data = Data & Chr(27) & Chr(74) & Chr(75)
        ElseIf cm = 1.8 Then
            Data = Data & Chr(27) & Chr(74) & Chr(80)
        ElseIf cm = 1.9 Then
            Data = Data & Chr(27) & Chr(74) & Chr(85)
        ElseIf cm = 2 Then
            Data = Data & Chr(27) & Chr(74) & Chr(90)
        ElseIf cm = 2.1 Then
            Data = Data & Chr(27) & Chr(74) & Chr(95)
        ElseIf cm = 2.2 Then
            Data = Data & Chr(27) & Chr(74) & Chr(100)
        ElseIf cm = 2.3 Then
            Data = Data & Chr(27) & Chr(74) & Chr(115)
        ElseIf cm = 2.4 Then
            Data = Data & Chr(27) & Chr(74) & Chr(120)
        End If

        Return Data

    End Function

    ''' <summary>
    ''' Sends one kitchen ticket per kitchen printer that has items. Each ticket is a reset, a
    ''' header with client, cashier, time, order number and table, the printer's item text from
    ''' TMU_EscPOS_Comanda, and a 3.5 cm feed.
    ''' </summary>
    Public Sub ImprimirComandas()
        Dim Comandas() As String = TMU_EscPOS_Comanda()
        Dim i As Integer
        Dim str As String = Chr(27) & Chr(33) & Chr(1)
        Dim LineaBlancaFactura As String
        Dim TextoMesa As String
        Dim Caja As String
        LineaBlancaFactura = ""
        i = 0
        For j = 1 To 40
            LineaBlancaFactura = LineaBlancaFactura & Chr(196)
        Next
        Dim Avance As String
        For Each cmd_impresora As String In ImpresoraComandas
            ' i walks ImpresoraComandas in step with the returned array. Printers whose entry is
            ' Nothing receive nothing.
            If Not Comandas(i) Is Nothing Then
                Caja = ""
                TextoMesa = ""
                If Mesa = "" Then
                    TextoMesa = ""
                Else
                    TextoMesa = "Mesa:" & Mesa
                End If


                Caja = Cajero
                ' The time is assembled from Now's year, month, day, hour and minute without zero
                ' padding. The table is shown only when Mesa is not empty.
                str = Chr(27) & "!" & Chr(1) & "Cliente   :" & Cliente & Chr(13) & Chr(10) & _
                        "Pedido Por:" & Caja & Chr(13) & Chr(10) & "Hora      :" & Now.Year & "-" & Now.Month & "-" & Now.Day & " " & Now.Hour & ":" & Now.Minute & _
                        Chr(13) & Chr(10) & "Orden     :" & NroOrden & Space(8) & TextoMesa & Chr(13) & Chr(10) & _
                        LineaBlancaFactura & Chr(13) & Chr(10) & "Cant" & Space(1) & "Producto" & Chr(13) & Chr(10) & LineaBlancaFactura
                ' 3.5 cm becomes one ESC J 125 for 2.4 cm and ESC J 45 for the remaining 1.1 cm.
                Avance = Desplazamiento(3.5)
                SendStringToPrinter(cmd_impresora, Chr(27) & Chr(64) & str & Comandas(i) & Avance)

            End If
            i = i + 1

        Next

    End Sub


    ''' <summary>
    ''' Prints an exit ticket straight to ImpresoraTicket. It shows client, cashier, card number,
    ''' time, the phrase of the day, the number of people and the men and women counts, then feeds
    ''' 3.5 cm.
    ''' </summary>
    Public Sub ImprimirTicketSalida()
        Dim Str As String = Chr(27) & Chr(33) & Chr(1)

        Dim LineaBlancaFactura As String = ""
        Dim Caja As String
        Dim TextoMesa As String
        Dim Avance As String
        For j = 1 To 40
            LineaBlancaFactura = LineaBlancaFactura & Chr(196)
        Next

        Caja = ""
        TextoMesa = ""
        If Mesa = "" Then
            TextoMesa = ""
        Else
            TextoMesa = "Mesa:" & Mesa
        End If
        Caja = Cajero
        Str = Chr(27) & "!" & Chr(1) & Chr(27) & "!" & Chr(1) & Chr(27) & "E" & Chr(49) & "Ticket de Salida" & Chr(13) & Chr(10) & _
                 Chr(27) & "!" & Chr(0) & Chr(13) & Chr(10) & _
                  "Cliente   :" & Cliente & Chr(13) & Chr(10) & "Cajero    :" & Cajero & Chr(13) & Chr(10) & _
                  "Tarjeta   :" & NoTarjeta & Chr(13) & Chr(10) & _
                 "Hora      :" & Now.Year & "-" & Now.Month & "-" & Now.Day & " " & Now.Hour & ":" & Now.Minute & _
                 Chr(13) & Chr(10) & Chr(27) & "!" & Chr(1) & Chr(27) & "E" & Chr(49) & "Frase       :" & Frase_del_dia & Chr(27) & "!" & Chr(1) & Chr(13) & Chr(10) & _
                LineaBlancaFactura & Chr(27) & "!" & Chr(24) & "Personas  :" & NumeroPersonas & Chr(13) & Chr(10) & _
                Chr(27) & "!" & Chr(1) & Chr(27) & "E" & Chr(49) & "Hombres     :" & Hombres & Chr(13) & Chr(10) & "Mujeres     :" & Mujeres & Chr(13) & Chr(10) & Chr(27) & "!" & Chr(1) & LineaBlancaFactura
        Avance = Desplazamiento(3.5)
        SendStringToPrinter(ImpresoraTicket, Chr(27) & Chr(64) & Str & Avance)
    End Sub
    ''' <summary>
    ''' Passes an already built close-of-till string to the given printer unchanged and returns
    ''' True.
    ''' </summary>
    Public Function TMU_EscPOS_CierreCaja(ByVal stringCierreCaja As StringBuilder, ByVal Impresora As String) As Boolean


        SendStringToPrinter(Impresora, stringCierreCaja.ToString)
        Return True

    End Function

    ''' <summary>
    ''' Builds a cash-out slip: title, date, amount, detail text, a signature line with the employee
    ''' name, blank lines, and a drawer-open command when apertura_cajon is set. It returns the
    ''' string for the caller to send.
    ''' </summary>
    Public Function TmuEscPosEgreso(ByVal valorEgreso As Double, ByVal detalle As String, ByVal Empleado As String) As String
        Dim LineaDetalleFacturaX As String = ""
        Dim LineaDetalleFacturaY As String = ""
        Dim LineaBlanca As String = ""
        Dim LineaBlancaFactura As String = ""
        Dim CantEspDetFacX As Integer = 12
        Dim Data As String
        For i = 1 To 40
            LineaDetalleFacturaX = LineaDetalleFacturaX & Chr(205)
            LineaDetalleFacturaY = LineaDetalleFacturaY & Chr(196)
        Next
        LineaDetalleFacturaX = Chr(27) & Chr(82) & Chr(0) & LineaDetalleFacturaX
        For i = 1 To CantEspDetFacX
            LineaBlanca = LineaBlanca & Chr(205)
            LineaBlancaFactura = LineaBlancaFactura & Chr(196)
        Next
        LineaBlanca = Chr(27) & Chr(82) & Chr(0) & LineaBlanca
        LineaBlancaFactura = Chr(27) & Chr(82) & Chr(0) & LineaBlancaFactura
        Data = ""
        Data = Data & Chr(27) & Chr(33) & Chr(1)
        Data = Data & Chr(27) & Chr(33) & Chr(24) & "Egreso de Efectivo" & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        Data = Data & LineaDetalleFacturaX & Chr(13) & Chr(10)
        ' "dd/MM/yyyy H:m:s" uses the 24-hour clock and unpadded minutes and seconds.
        Data = Data & Chr(27) & Chr(33) & Chr(24) & "Fecha:" & Format(Now, "dd/MM/yyyy H:m:s") & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        Data = Data & Chr(27) & Chr(33) & Chr(24) & "Valor a Egresar:" & valorEgreso & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "Detalle del Egreso" & Chr(27) & Chr(33) & Chr(1) & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        Data = Data & detalle & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        'Firma
        Data = Data & "         " & LineaBlancaFactura & LineaBlancaFactura & Chr(13) & Chr(10)
        Data = Data & "                 " & Empleado & Chr(13) & Chr(10)

        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & LineaDetalleFacturaX & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Dim str As String
        ' ESC p sends a drawer-kick pulse. It is appended after the final blank lines so the slip
        ' is complete before the drawer opens.
        If apertura_cajon = True Then
            str = Chr(27) & Chr(112) & Chr(0) & Chr(25) & Chr(27) & Chr(25)
        Else
            str = ""
        End If

        ' The reset is prepended here, so the slip starts from the printer's default mode.
        Data = Chr(27) & Chr(64) & Data & str

        TmuEscPosEgreso = Data
    End Function
    ''' <summary>
    ''' Cash-in counterpart of TmuEscPosEgreso. The amount arrives in valorEgreso, and no date line
    ''' is printed.
    ''' </summary>
    Public Function TmuEscPosIngreso(ByVal valorEgreso As Double, ByVal detalle As String, ByVal Empleado As String) As String
        Dim LineaDetalleFacturaX As String = ""
        Dim LineaDetalleFacturaY As String = ""
        Dim LineaBlanca As String = ""
        Dim LineaBlancaFactura As String = ""
        Dim CantEspDetFacX As Integer = 12
        Dim Data As String
        For i = 1 To 40
            LineaDetalleFacturaX = LineaDetalleFacturaX & Chr(205)
            LineaDetalleFacturaY = LineaDetalleFacturaY & Chr(196)
        Next
        LineaDetalleFacturaX = Chr(27) & Chr(82) & Chr(0) & LineaDetalleFacturaX
        For i = 1 To CantEspDetFacX
            LineaBlanca = LineaBlanca & Chr(205)
            LineaBlancaFactura = LineaBlancaFactura & Chr(196)
        Next
        LineaBlanca = Chr(27) & Chr(82) & Chr(0) & LineaBlanca
        LineaBlancaFactura = Chr(27) & Chr(82) & Chr(0) & LineaBlancaFactura
        Data = ""
        ' Data already starts with ESC @ here, so the prefix added at the end makes the string
        ' begin with two resets.
        Data = Data & Chr(27) & Chr(64) & Chr(27) & Chr(33) & Chr(1)
        Data = Data & Chr(27) & Chr(33) & Chr(24) & "Ingreso de Efectivo" & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        Data = Data & LineaDetalleFacturaX & Chr(13) & Chr(10)
        Data = Data & Chr(27) & Chr(33) & Chr(24) & "Valor a Ingresar:" & valorEgreso & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(27) & Chr(33) & Chr(1) & Chr(27) & "E" & Chr(49) & "Detalle del Ingreso" & Chr(27) & Chr(33) & Chr(1) & Chr(27) & Chr(33) & Chr(1) & Chr(13) & Chr(10)
        Data = Data & detalle & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        'Firma
        Data = Data & "         " & LineaBlancaFactura & LineaBlancaFactura & Chr(13) & Chr(10)
        Data = Data & "                 " & Empleado & Chr(13) & Chr(10)

        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & LineaDetalleFacturaX & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Data = Data & Chr(13) & Chr(10)
        Dim str As String
        If apertura_cajon = True Then
            str = Chr(27) & Chr(112) & Chr(0) & Chr(25) & Chr(27) & Chr(25)
        Else
            str = ""
        End If

        Data = Chr(27) & Chr(64) & Data & str

        TmuEscPosIngreso = Data
    End Function

    ''' <summary>
    ''' Builds the kitchen text for each kitchen printer from PedidosRealizados, routing items by
    ''' their comandera numbers. Those numbers are 1-based positions in ImpresoraComandas and must
    ''' not exceed its count. It returns one string per printer, with Nothing for printers that
    ''' receive no items.
    ''' </summary>
    Public Function TMU_EscPOS_Comanda() As String()
        Dim Comanda() As String = Nothing
        Dim Nota() As String = Nothing
        ReDim Comanda(ImpresoraComandas.Count - 1)
        ReDim Nota(ImpresoraComandas.Count - 1)
        Dim AnchoCantidad As Integer = 4
        Dim Espacios As String = Space(8)

        ' Index 0 holds an empty symbol, and index n holds the symbol of the n-th size row in id
        ' order. An item's Tamaño is therefore used as a position: 0 means no symbol, and a value
        ' above the row count throws.
        Dim ds_tamanos As DataSet = New cls_conexion().Ds("select * from formulados_tamanos order by id", "tam")
        Dim SimbolosTamanos(ds_tamanos.Tables("tam").Rows.Count) As String
        SimbolosTamanos(0) = ""
        Dim indice As Integer = 0
        For Each row As DataRow In ds_tamanos.Tables(0).Rows
            Dim simbologia As String
            indice = indice + 1
            If row("simbolo") Is DBNull.Value Then simbologia = "" Else simbologia = row("simbolo")
            SimbolosTamanos(indice) = simbologia
        Next

        Dim LargoAlinea As Integer = 21
        ' Prefix for wrapped note lines: six spaces, one fixed separator byte, and a space.
        Dim Linea As String = Space(6) & Chr(186) & " "
        ' The first item's text starts with a reset and ESC ! 0. Later items start from the ESC !
        ' 0 set at the end of the loop.
        Dim detalle As String = Chr(27) & "@" & Chr(27) & "!" & Chr(0)
        Dim Pedido As String = ""
        Dim ind As Integer = 0

        For Each pedi As Controles.FormuladoCompuesto In PedidosRealizados.Pedidos
            Dim cantidad As Double = CType(pedi, Controles.FormuladoSimple).Cantidad
            ' The upper-case name is cut to 21 characters before the size symbol is appended in
            ' parentheses.
            Dim derecha0 As String = Mid(CType(pedi, Controles.FormuladoSimple).Formulado.ToUpper, 1, LargoAlinea)
            If SimbolosTamanos(CType(pedi, Controles.FormuladoSimple).Tamaño) <> "" Then
                derecha0 = derecha0 & " (" & SimbolosTamanos(CType(pedi, Controles.FormuladoSimple).Tamaño) & ")"
            End If

            Dim derecha As String = Mid(CType(pedi, Controles.FormuladoSimple).Formulado, 1, LargoAlinea)

            ''' la solución para imprimir ñ,N,ó,í,Ó, etc, este número es la posición del caracter en la tabla
            ''' de la impresora
            derecha = derecha0.Replace("ñ", Chr(27) & Chr(82) & Chr(0) & ChrW(164))
            derecha = derecha.Replace("Ñ", Chr(27) & Chr(82) & Chr(0) & ChrW(165))
            derecha = derecha.Replace("á", Chr(27) & Chr(82) & Chr(0) & ChrW(160))
            derecha = derecha.Replace("é", Chr(27) & Chr(82) & Chr(0) & ChrW(130))
            derecha = derecha.Replace("í", Chr(27) & Chr(82) & Chr(0) & ChrW(161))
            derecha = derecha.Replace("ó", Chr(27) & Chr(82) & Chr(0) & ChrW(162))
            derecha = derecha.Replace("ú", Chr(27) & Chr(82) & Chr(0) & ChrW(163))
            derecha = derecha.Replace("Á", Chr(27) & Chr(82) & Chr(0) & ChrW(160))
            derecha = derecha.Replace("É", Chr(27) & Chr(82) & Chr(0) & ChrW(144))
            derecha = derecha.Replace("Í", Chr(27) & Chr(82) & Chr(0) & ChrW(161))
            derecha = derecha.Replace("Ó", Chr(27) & Chr(82) & Chr(0) & ChrW(162))
            derecha = derecha.Replace("Ú", Chr(27) & Chr(82) & Chr(0) & ChrW(163))
            derecha = derecha.Replace("ü", Chr(27) & Chr(82) & Chr(0) & ChrW(129))
            derecha = derecha.Replace("Ü", Chr(27) & Chr(82) & Chr(0) & ChrW(154))

            ' Compound non-pizza items get a letter tag and go only to printers that received at
            ' least one of their add-ons.
            If CType(pedi, Controles.FormuladoCompuesto).Compuesto And CType(pedi, Controles.FormuladoSimple).Pizza = 0 Then

                ind = ind + 1
                ' ind counts the compound items in this run, and ChrW(64 + ind) turns 1 into "A",
                ' 2 into "B", and so on.
                Pedido = cantidad & Space(AnchoCantidad - cantidad.ToString.Trim.Length) & derecha.Trim & " [" & ChrW(64 + ind) & "]"
                detalle = detalle & Pedido & vbCrLf
                For Each Agre As Controles.FormuladoSimple In CType(pedi, Controles.FormuladoCompuesto).Agredados
                    Dim Nombre_agregado As String = Agre.Formulado
                    If SimbolosTamanos(Agre.Tamaño) <> "" Then
                        Nombre_agregado = Nombre_agregado & " (" & SimbolosTamanos(Agre.Tamaño) & ")"
                    End If
                    ' Each add-on is appended to every printer listed in its own Comanderas. The
                    ' same item can therefore reach several printers, each showing only its own
                    ' add-ons.
                    For Each comandera As Integer In Agre.Comanderas
                        Comanda(comandera - 1) = Comanda(comandera - 1) & Space(AnchoCantidad - cantidad.ToString.Trim.Length) & " --> " & Nombre_agregado.Trim & vbCrLf
                    Next
                Next
                Dim Nota_x As String = ""
                ' Notes shorter than 26 characters are added without the prefix. Longer notes are
                ' cut into 25-character pieces with the prefix. Example: a 60-character note
                ' prints as 25, 25 and 10 characters. A note of exactly 26 characters prints as
                ' one prefixed line.
                If CType(pedi, Controles.FormuladoSimple).Notas.Count > 0 Then
                    Pedido = ""
                    detalle = detalle & Pedido
                    Dim NotaF As String = ""
                    Dim Entrada As Integer = 0
                    For Each notilla As String In CType(pedi, Controles.FormuladoSimple).Notas
                        If notilla.Length < 26 Then
                            NotaF = NotaF & notilla & vbCrLf
                        Else
                            Do While True
                                Entrada = Entrada + 1
                                If notilla.Length <= 26 Then
                                    NotaF = NotaF & Linea & notilla.Trim & vbCrLf
                                    Exit Do
                                Else
                                    Dim Pri As String = notilla.Substring(0, 25)
                                    Dim Seg As String = notilla.Substring(25, ((notilla.Length - 26) + 1))

                                    If Entrada = 1 Then
                                        NotaF = NotaF & Linea & Pri.Trim & vbCrLf
                                    Else
                                        NotaF = NotaF & Linea & Pri.Trim & vbCrLf
                                    End If
                                    If Seg.Length <= 26 Then
                                        NotaF = NotaF & Linea & Seg.Trim & vbCrLf
                                        Exit Do

                                    Else
                                        notilla = Seg
                                    End If
                                End If
                            Loop
                        End If
                    Next
                    Nota_x = Nota_x & NotaF
                End If
                ' For each printer that collected add-ons, the item line, its add-ons and the
                ' notes are appended together, and that printer's buffer is cleared for the next
                ' item.
                Dim y As Integer = 0
                For Each comandera As String In ImpresoraComandas
                    If Not Comanda(y) Is Nothing Then
                        Nota(y) = Nota(y) & detalle & Comanda(y) & Nota_x
                        Comanda(y) = Nothing
                    End If
                    y = y + 1

                Next

            ElseIf CType(pedi, Controles.FormuladoCompuesto).Compuesto And CType(pedi, Controles.FormuladoSimple).Pizza = 1 Then
                ' Pizza items list all their parts under the item line and go to every printer in
                ' the pizza's own Comanderas.
                Pedido = cantidad & Space(AnchoCantidad - cantidad.ToString.Trim.Length) & derecha.Trim
                detalle = detalle & Pedido & vbCrLf
                Dim Agre As String = ""
                For Each Agres As Controles.FormuladoSimple In CType(pedi, Controles.FormuladoCompuesto).Agredados

                    Dim precio As Double = 0
                    ' Poscion 0 is marked "<-", 2 is marked "->", and any other value "<->". Only
                    ' parts flagged EsAgregado get an arrow. Others show their quantity, except at
                    ' positions other than 0 and 2, where only the name is shown.
                    If Agres.Poscion = 0 Then
                        If Agres.EsAgregado Then
                            precio = Agres.Cantidad * 1
                            Agre = Espacios & "<- x " & precio & " " & Agres.Formulado
                        Else
                            Agre = Espacios & "x " & Agres.Cantidad & " " & Agres.Formulado
                        End If
                    ElseIf Agres.Poscion = 2 Then
                        If Agres.EsAgregado Then
                            precio = Agres.Cantidad * 1
                            Agre = Espacios & "-> x " & precio & " " & Agres.Formulado
                        Else
                            Agre = Espacios & "x " & Agres.Cantidad & " " & Agres.Formulado
                        End If
                    Else
                        If Agres.EsAgregado Then
                            Agre = Espacios & "<-> x " & Agres.Cantidad & " " & Agres.Formulado
                        Else
                            Agre = Espacios & Agres.Formulado
                        End If
                    End If

                    detalle = detalle & Agre & vbCrLf
                Next
                If CType(pedi, Controles.FormuladoSimple).Notas.Count > 0 Then
                    Pedido = ""
                    detalle = detalle & Pedido
                    Dim NotaF As String = ""
                    Dim Entrada As Integer = 0
                    ' Keeps the plain prefix so Linea can be put back once this pizza's notes are
                    ' written.
                    Dim LineaSinComandos As String = Linea
                    For Each notilla As String In CType(pedi, Controles.FormuladoSimple).Notas
                        If notilla.Length < 26 Then
                            NotaF = NotaF & notilla & vbCrLf
                        Else
                            Do While True
                                Entrada = Entrada + 1
                                If notilla.Length <= 26 Then
                                    NotaF = NotaF & Linea & notilla.Trim & vbCrLf
                                    Exit Do
                                Else
                                    Dim Pri As String = notilla.Substring(0, 25)
                                    Dim Seg As String = notilla.Substring(25, ((notilla.Length - 26) + 1))

                                    If Entrada = 1 Then
                                        NotaF = NotaF & Linea & Pri.Trim & vbCrLf
                                        ' The later wrapped note lines of this pizza carry the
                                        ' extra commands; the prefix is restored after its notes.
                                        Linea = Chr(27) & Chr(68) & Chr(0) & Chr(12) & Chr(27) & Chr(72) & Linea
                                    Else
                                        NotaF = NotaF & Linea & Pri.Trim & vbCrLf
                                    End If
                                    If Seg.Length <= 26 Then
                                        NotaF = NotaF & Linea & Seg.Trim & vbCrLf
                                        Exit Do

                                    Else
                                        notilla = Seg
                                    End If
                                End If
                            Loop
                        End If
                    Next
                    detalle = detalle & NotaF
                    Linea = LineaSinComandos
                End If
                For Each comandera As Integer In CType(pedi, Controles.FormuladoSimple).Comanderas
                    Nota(comandera - 1) = Nota(comandera - 1) & detalle
                Next

            Else
                ' Simple items carry their notes and go to every printer in their Comanderas. An
                ' empty Comanderas list drops the item from all tickets.
                Pedido = cantidad & Space(AnchoCantidad - cantidad.ToString.Trim.Length) & derecha.Trim
                detalle = detalle & Pedido & vbCrLf
                If CType(pedi, Controles.FormuladoSimple).Notas.Count > 0 Then
                    Pedido = ""
                    detalle = detalle & Pedido
                    Dim NotaF As String = ""
                    Dim Entrada As Integer = 0
                    For Each notilla As String In CType(pedi, Controles.FormuladoSimple).Notas
                        If notilla.Length < 26 Then
                            NotaF = NotaF & notilla & vbCrLf
                        Else
                            Do While True

                                Entrada = Entrada + 1
                                If notilla.Length <= 26 Then
                                    NotaF = NotaF & Linea & notilla.Trim & vbCrLf
                                    Exit Do
                                Else
                                    Dim Pri As String = notilla.Substring(0, 25)
                                    Dim Seg As String = notilla.Substring(25, ((notilla.Length - 26) + 1))

                                    If Entrada = 1 Then
                                        NotaF = NotaF & Linea & Pri.Trim & vbCrLf
                                    Else
                                        NotaF = NotaF & Linea & Pri.Trim & vbCrLf

                                    End If
                                    If Seg.Length <= 26 Then
                                        NotaF = NotaF & Linea & Seg.Trim & vbCrLf
                                        Exit Do

                                    Else
                                        notilla = Seg
                                    End If
                                End If
                            Loop
                        End If
                    Next
                    detalle = detalle & NotaF

                End If
                For Each comandera As Integer In CType(pedi, Controles.FormuladoSimple).Comanderas
                    Nota(comandera - 1) = Nota(comandera - 1) & detalle
                Next


            End If
            ' Each following item starts from ESC ! 0 instead of the initial reset.
            detalle = Chr(27) & Chr(33) & Chr(0)
        Next

        Return Nota
    End Function

    ''' <summary>
    ''' NroOrden appears in the kitchen ticket header.
    ''' </summary>
    Property NroOrden As Long
    ''' <summary>
    ''' When ReImpresion is true, TMU_EscPOS adds the re-print banner after the total.
    ''' </summary>
    Property ReImpresion As Boolean = False
    ''' <summary>
    ''' NombreMesa is passed to TMU.Datos when building the invoice header.
    ''' </summary>
    Property NombreMesa As String
    ''' <summary>
    ''' Chooses the credit-note text, rather than the invoice text, for the note line of TMU_EscPOS.
    ''' </summary>
    Property EsNotaDeCredito As Boolean
    ''' <summary>
    ''' Limits the invoice's subtotal rows to SubTotal, Descuento and SubTotalDescuento.
    ''' </summary>
    Property EsFacturaInterna As Boolean

End Class
