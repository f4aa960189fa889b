' Turns the current order into ESC/POS text and sends it to the configured receipt printers, for
' final invoices, pre-bills and cash withdrawal slips. The two order print methods first fill
' MultiplesPedidos, either directly with PedidosRealizados or through RevisarFacturasMultiples
' when a non-zero invoice length is configured. They then render each entry with a fresh
' Cls_Impresion and send the text mod_variables_maquinas.copias_TMU times. PedidosRealizados,
' IdCliente, DescuentoGlobal and ReImpresion are read at print time, so they must hold the current
' order's values before a print call. AgregarDescuentoPor separately builds an order's subtotal,
' tax and discount lines through one grouped SQL query.
Imports Conexiones.RawPrinterHelper
Imports Conexiones
Imports Variables
Imports Errores
Public Class Imprimir
    ''' <summary>
    ''' Rebuilt at the start of each print call and then iterated, one entry per document to print;
    ''' when it is left empty, nothing is printed.
    ''' </summary>
    Dim MultiplesPedidos As List(Of Controles.PedidosMenu)
    Public PedidosRealizados As New Controles.PedidosMenu
    ''' <summary>
    ''' Defaults to 1. Both print methods concatenate it into the client-field query and pass it to
    ''' TMU_EscPOS.
    ''' </summary>
    Public Property IdCliente As Long = 1
    Public Property TipoDescuentoGlobal As Controles.Enumerados.Tipo_Descuento
    ''' <summary>
    ''' Passed to NumMultiples when deciding whether the order yields any document to print.
    ''' </summary>
    Public Property DescuentoGlobal As Double
    ''' <summary>
    ''' Optional Long and Double arguments declared as Nothing default to 0, and the Boolean ones to
    ''' False, so an omitted EsInterna counts as a non-internal invoice.
    ''' </summary>
    Public Sub ImpresionTMU(ByVal New_NroFactura As String, Optional New_FomasDePago As String = "", Optional New_IdMesa As Long = Nothing, Optional ByVal New_NombreCajero As String = "", Optional ByVal New_NumTarjetaConsumo As Long = Nothing, Optional New_Vuelto As Double = Nothing, Optional New_Pagado As Double = Nothing, Optional ByVal New_NumPersonas As String = "1", Optional New_Mesero As String = "", Optional ByVal New_NombreMesa As String = "", Optional ByVal New_IdFactura As Long = Nothing, Optional ByVal EsNotaCredito As Boolean = Nothing, Optional ByVal EsInterna As Boolean = Nothing)
        Dim DsCamposCliente As DataSet
        Dim IMP As Cls_Impresion
        Dim Pedido_List As Controles.PedidosMenu
        Dim Direccion, Telefono, Cadena As String
        Dim Posicion As Integer
        ' With no invoice length configured, the whole order prints as one document. Otherwise
        ' non-internal invoices go through RevisarFacturasMultiples, which may leave the list
        ' empty, while internal invoices always print as one.
        If mod_variables_maquinas.CentimetrosDeLaFactura = 0 Then
            MultiplesPedidos = New List(Of Controles.PedidosMenu)
            MultiplesPedidos.Add(PedidosRealizados)
        Else
            If EsInterna = False Then
                RevisarFacturasMultiples()
            Else
                MultiplesPedidos = New List(Of Controles.PedidosMenu)
                MultiplesPedidos.Add(PedidosRealizados)
            End If
        End If
        Dim cont As Integer = 0
        For Each Pedido_List In MultiplesPedidos
            cont += 1
            Telefono = ""
            Direccion = ""
            DsCamposCliente = Nothing
            IMP = New Cls_Impresion
            Cadena = ""
            ' The left join returns every client field even when this client has no value for it,
            ' which is why dato_cliente can come back empty and is checked below.
            DsCamposCliente = (New cls_conexion).Ds("select  * from clientes_campos cc left join clientes_datos cd on  cd.id_cliente_campo=cc.id and cd.id_cliente=" & IdCliente & "", "datoscliente")
            ' Rows are scanned in query order, and a blank Direccion or Telefono value is replaced
            ' with the translated word.
            For Posicion = 0 To DsCamposCliente.Tables(0).Rows.Count - 1
                If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("descripcion") = "Direccion" Then
                    If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString.Trim.Length > 0 Then
                        Direccion = DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString
                    Else
                        Direccion = Traductor.Diccionario.Traduccion.Palabra("Direccion")
                    End If
                Else
                    If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("descripcion") = "Telefono" Then
                        If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString.Trim.Length > 0 Then
                            Telefono = DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString
                        Else
                            Telefono = Traductor.Diccionario.Traduccion.Palabra("Telefono")
                        End If
                    Else
                        If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("descripcion") = "Celular" Then
                            ' A Celular row overwrites the phone found so far unless that value is
                            ' exactly the text "Telefono", so the result depends on whether the
                            ' Telefono row came first.
                            If Telefono <> "Telefono" Then
                                If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString.Trim.Length > 0 Then
                                    Telefono = DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString
                                Else
                                    Telefono = Traductor.Diccionario.Traduccion.Palabra("Teléfono")
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            IMP.Documento = New_NroFactura
            IMP.ReImpresion = ReImpresion
            IMP.Mesa = New_IdMesa
            IMP.NombreMesa = New_NombreMesa
            IMP.Pagos = New_FomasDePago
            IMP.Mesero = New_Mesero
            IMP.Cajero = New_NombreCajero
            IMP.PedidosRealizados = Pedido_List
            IMP.EsNotaDeCredito = EsNotaCredito
            IMP.EsFacturaInterna = EsInterna
            ' For a reprint, the subtotals come from the stored rows for New_IdFactura rather than
            ' from the in-memory order.
            If ReImpresion = True Then
                IMP.SubTotalesMenu = SubTotalesReimpresion(New_IdFactura)
            Else
                IMP.SubTotalesMenu = Pedido_List.ListaDeSubtotales
            End If
            IMP.NoTarjeta = New_NumTarjetaConsumo
            IMP.Vuelto = New_Vuelto
            IMP.Pagado = New_Pagado
            IMP.NumeroPersonas = New_NumPersonas
            ' Zero card and table ids are passed and the fourth argument is omitted, unlike the
            ' pre-bill path, which passes its own ids and True.
            Cadena = IMP.TMU_EscPOS(IdCliente, 0, 0, , New_NombreMesa)
            ' From the second document on, the user is told which document is next, e.g. "2 de 3",
            ' and must dismiss the box before it is sent.
            If cont > 1 Then
                MsgBox("Se Imprimira la factura " & cont & " de " & MultiplesPedidos.Count)
            End If
            ' A copias_TMU of 0 or less sends nothing; otherwise the same text is sent once per
            ' copy.
            For i As Integer = 1 To mod_variables_maquinas.copias_TMU
                SendStringToPrinter(mod_variables_maquinas.ImpresoraFacturacion, Cadena)
            Next
        Next
        EndPagePrinter(New IntPtr(-1))
    End Sub
    ''' <summary>
    ''' Rebuilds the subtotal lines saved for an invoice, in id order. Column values are assigned
    ''' directly, so a DBNull in any of them throws. Any exception is logged, and the rows read so
    ''' far are returned, possibly none.
    ''' </summary>
    Private Function SubTotalesReimpresion(ByVal new_idFactura As Long) As List(Of Entidades.SubTotales)
        Dim SubTotales_list As New List(Of Entidades.SubTotales)
        Dim item As Object
        Dim dstotales As DataSet
        Try
            Dim Sql As String = "Select * from facturacion_sub_total where id_factura=" & new_idFactura & " order by id"
            dstotales = (New cls_conexion).Ds(Sql, "subtotales")
            SubTotales_list.Clear()
            For Each item In dstotales.Tables("subtotales").Rows
                Dim subTot As New Entidades.SubTotales
                subTot.Nombre = item("Nombre")
                subTot.NombreFijo = item("nombre_fijo")
                subTot.NoSumar = item("No_sumar")
                subTot.Negativo = item("negativo")
                subTot.Id_Impuesto = item("id_impuesto")
                subTot.Valor = item("valor")
                SubTotales_list.Add(subTot)
            Next
        Catch ex As Exception
            mod_errores.SaveError("Impresion", "Imprimir", "SubTotalesReimpresion", "Function", "System.Collections.Generic.List(Of Entidades.SubTotales)", "Err.Erl", ex, "")
        End Try
        Return SubTotales_list
    End Function

    ''' <summary>
    ''' Prints a pre-bill for the current order on the pre-bill printer. Unlike ImpresionTMU there
    ''' is no internal-invoice case, so a non-zero invoice length always goes through
    ''' RevisarFacturasMultiples.
    ''' </summary>
    Public Sub ImpresionTMUPrecuenta(ByVal New_idCliente As Long, Optional New_IdTarjeta As Long = Nothing, Optional New_idMesa As Long = Nothing, Optional ByVal New_Mesero As String = "", Optional New_NombreMesa As String = "")
        Dim DsCamposCliente As DataSet
        Dim IMP As Cls_Impresion
        Dim Pedido_List As Controles.PedidosMenu
        Dim Direccion, Telefono, Cadena As String
        Dim Posicion As Integer
        If mod_variables_maquinas.CentimetrosDeLaFactura = 0 Then
            MultiplesPedidos = New List(Of Controles.PedidosMenu)
            MultiplesPedidos.Add(PedidosRealizados)
        Else
            RevisarFacturasMultiples()
        End If

        Dim cont As Integer = 0
        For Each Pedido_List In MultiplesPedidos
            cont += 1
            Telefono = ""
            Direccion = ""
            DsCamposCliente = Nothing
            IMP = New Cls_Impresion
            Cadena = ""
            DsCamposCliente = (New cls_conexion).Ds("select  * from clientes_campos cc left join clientes_datos cd on  cd.id_cliente_campo=cc.id and cd.id_cliente=" & IdCliente & "", "datoscliente")
            For Posicion = 0 To DsCamposCliente.Tables(0).Rows.Count - 1
                If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("descripcion") = "Direccion" Then
                    If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString.Trim.Length > 0 Then
                        Direccion = DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString
                    Else
                        Direccion = Traductor.Diccionario.Traduccion.Palabra("Direccion")
                    End If
                Else
                    If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("descripcion") = "Telefono" Then
                        If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString.Trim.Length > 0 Then
                            Telefono = DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString
                        Else
                            Telefono = Traductor.Diccionario.Traduccion.Palabra("Telefono")
                        End If
                    Else
                        If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("descripcion") = "Celular" Then
                            If Telefono <> "Telefono" Then
                                If DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString.Trim.Length > 0 Then
                                    Telefono = DsCamposCliente.Tables("datoscliente").Rows(Posicion).Item("dato_cliente").ToString
                                Else
                                    Telefono = Traductor.Diccionario.Traduccion.Palabra("Teléfono")
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' Always printed as a new document with the order's in-memory subtotals, never as a
            ' reprint.
            IMP.Documento = "PRECUENTA"
            IMP.ReImpresion = False
            IMP.Mesa = New_idMesa
            IMP.Mesero = New_Mesero
            IMP.PedidosRealizados = Pedido_List
            IMP.SubTotalesMenu = Pedido_List.ListaDeSubtotales
            ' Card id, table id and True are passed here, whereas the invoice path passes zeros.
            Cadena = IMP.TMU_EscPOS(IdCliente, New_IdTarjeta, New_idMesa, True, New_NombreMesa)
            If cont > 1 Then
                MsgBox("Se Imprimira la factura " & cont & " de " & MultiplesPedidos.Count)
            End If
            For i As Integer = 1 To mod_variables_maquinas.copias_TMU
                SendStringToPrinter(mod_variables_maquinas.Impresora_Precuenta, Cadena)
            Next

        Next
    End Sub

    ''' <summary>
    ''' Renders a cash withdrawal slip and sends it copias_TMU times to the cash-closing printer. It
    ''' returns True no matter how the sends went.
    ''' </summary>
    Public Function EgresoEfectivo(ByVal valor As Double, ByVal empleado As String, ByVal detalle As String) As Boolean

        Dim IMP As New Cls_Impresion
        Dim datos As String
        datos = IMP.TmuEscPosEgreso(valor, detalle, empleado)
        For i As Integer = 1 To mod_variables_maquinas.copias_TMU
            SendStringToPrinter(mod_variables_maquinas.ImpresoraCierreCaja, datos)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Asks the order, via NumMultiples with DescuentoGlobal, for a reply of at least two
    ''' comma-separated fields: a group count and a Boolean flag. For example, "2,False" gives
    ''' NumGrupos 2. A count of 0 leaves MultiplesPedidos empty, so the callers print nothing; any
    ''' other count adds PedidosRealizados once.
    ''' </summary>
    Private Sub RevisarFacturasMultiples()

        MultiplesPedidos = New List(Of Controles.PedidosMenu)
        Dim query As String = PedidosRealizados.NumMultiples(0, DescuentoGlobal)

        Dim Items() As String = query.Split(",")
        ' These are implicit string conversions. A non-numeric count, a second field that is not
        ' Boolean text, or a reply without a comma throws here.
        Dim NumGrupos As Integer = Items(0)
        Dim EsTokens As Boolean = Items(1)

        If NumGrupos = 0 Then
        Else
            MultiplesPedidos.Add(PedidosRealizados)
        End If
    End Sub

    ''' <summary>
    ''' Appends the rows computed by the database function SubTotal to the list read from the
    ''' order's ListaDeSubtotales, stores that list back on the order and returns the same order.
    ''' Without DatosPedidoMenu, the list is stored back unchanged.
    ''' </summary>
    Private Function SubTotalesAux(ByVal NewPedi As Controles.PedidosMenu) As Controles.PedidosMenu
        Dim dsNewSub As DataSet
        Dim WPedidosRealizados As List(Of Entidades.SubTotales) = NewPedi.ListaDeSubtotales
        Dim Subtotal As Double
        Dim NewPedMenu As List(Of Entidades.DatosPedidos) = NewPedi.DatosPedidoMenu
        If NewPedMenu Is Nothing Then
        Else
            If WPedidosRealizados.Count > 0 Then
                Subtotal = WPedidosRealizados.Item(0).Valor
            End If
            Dim PrimerFormuladoString As String = ""
            Dim SegundoFormuladoString As String = ""
            Dim SubTotalString As String = ""
            Dim CantidadTokens As String = ""
            Dim DatosPedidosImp As Entidades.DatosPedidos

            ' Builds four parallel comma-separated lists with one entry per order line in the same
            ' position. For example, two lines with quantities 1 and 2,5 give "1,2.5".
            For Each DatosPedidosImp In NewPedMenu
                PrimerFormuladoString += DatosPedidosImp.IdFormulado1 & ","
                SegundoFormuladoString += DatosPedidosImp.IdFormulado2 & ","
                ' Decimal commas become dots so that the numbers read as SQL numeric literals
                ' whatever the machine's culture is.
                SubTotalString += DatosPedidosImp.SubTotal.ToString.Replace(",", ".") & ","
                CantidadTokens += DatosPedidosImp.Cantidad.ToString.Replace(",", ".") & ","

            Next
            ' Only an order with lines reaches the query. The last character, a trailing comma, is
            ' cut from each list.
            If PrimerFormuladoString.Length > 0 Then
                PrimerFormuladoString = PrimerFormuladoString.Substring(0, PrimerFormuladoString.Length - 1)
                SegundoFormuladoString = SegundoFormuladoString.Substring(0, SegundoFormuladoString.Length - 1)
                SubTotalString = SubTotalString.Substring(0, SubTotalString.Length - 1)
                CantidadTokens = CantidadTokens.Substring(0, CantidadTokens.Length - 1)

                ' The column definition list gives the record shape of SubTotal's result; only
                ' nombre, total and sumar are read back.
                Dim sql As String = "Select * from SubTotal(" & _
                        "array[" & PrimerFormuladoString & "]," & _
                        "array[" & SegundoFormuladoString & "]," & _
                        "array[" & SubTotalString & "]," & _
                        "array[" & CantidadTokens & "]" & _
                        ") as x(Nombre text,Total double precision,orden integer,sumar integer,impuesto integer);"
                dsNewSub = (New cls_conexion).Ds(sql, "imp")
                For Each Row As DataRow In dsNewSub.Tables("imp").Rows
                    Dim ItemPedido As New Entidades.SubTotales
                    ItemPedido.Nombre = Row.Item("nombre")
                    ItemPedido.NombreFijo = Row.Item("nombre")
                    ItemPedido.Valor = Row.Item("total")
                    ItemPedido.Negativo = False
                    ' A sumar value of 0 marks a line that is not to be summed.
                    If Row.Item("sumar") = 0 Then ItemPedido.NoSumar = True Else ItemPedido.NoSumar = False
                    WPedidosRealizados.Add(ItemPedido)
                Next
            End If
        End If
        NewPedi.ListaDeSubtotales = WPedidosRealizados
        Return NewPedi

    End Function
    ''' <summary>
    ''' Computes an order's subtotal lines with a percentage discount applied: per-tax amounts,
    ''' optional per-tax subtotals, difference lines, the plain subtotal and, when discounting, the
    ''' discount and the discounted subtotal. Every line is written as a SELECT fragment, the
    ''' fragments are joined with union, and one query sums them by name. It also sets the global
    ''' Con_Descuento flag.
    ''' </summary>
    Public Function AgregarDescuentoPor(ByVal ValorDescPor As Double, ByVal TipoDes As Controles.Enumerados.DescuentoSobre, ByVal Pedidos As Controles.PedidosMenu) As List(Of Entidades.SubTotales)
        Dim SubTotalesList As New List(Of Entidades.SubTotales)
        Dim dsSubTotales As DataSet
        Dim dsImpuestos As DataSet
        Dim IdImp As Long
        Dim SumaTotal As Double = Pedidos.SubtotalNeto
        ' The share kept after the discount; for example, 10 gives 0.9.
        Dim por As Double = 1 - ValorDescPor / 100
        Dim CondicionFormulados As String = ""
        For Each item As Controles.FormuladoSimple In Pedidos.Pedidos
            CondicionFormulados += "fi.id_formulado=" & item.IdFormulado & " or "
        Next
        ' Drops the trailing "or ". Pedidos must hold at least one line, because an empty
        ' condition makes this Substring throw.
        CondicionFormulados = CondicionFormulados.Substring(0, CondicionFormulados.Length - 3)
        Dim sql As String = "select * from formulados_impuestos fi, impuestos i where i.id=fi.id_impuesto and fi.activo=true and (" & CondicionFormulados & ")"
        Dim SqlImp As String = "select id_impuesto from formulados_impuestos fi, impuestos i where i.id=fi.id_impuesto and fi.activo=true and (" & CondicionFormulados & ")" & "  group by id_impuesto"
        ' Both queries fill one DataSet: impgrp holds each distinct tax id used by these
        ' formulados, and impu holds one row per formulado and active tax.
        dsImpuestos = (New cls_conexion).Ds(SqlImp, sql, "impgrp", "impu")
        Dim strSql As String = ""
        For Each FilaGrupo As DataRow In dsImpuestos.Tables("impgrp").Rows
            Dim rws() As DataRow
            ' Rows for this tax only, one for each formulado that carries it.
            rws = dsImpuestos.Tables("impu").Select("id_impuesto=" & FilaGrupo.Item("id_impuesto"))
            IdImp = FilaGrupo.Item("id_impuesto")
            Dim TotDescPor As Double = 0
            Dim SumTotalCalc As Double = 0
            For Each row As DataRow In rws
                Dim IdForm As Long = row("id_Formulado")
                ' The orden column sets this tax line's position in the final ordering.
                Dim CantidadFormulado As Integer = row("orden")
                Dim NomFormulado As String = row("nombre")
                Dim ImpFijo As Boolean = row("fijo")
                Dim ImpSubTotal As Boolean = row("con_subtotal")
                Dim Imp_OrdSub As Integer = row("orden_sub")
                Dim ImpSubTotalDif As Boolean = row("sub_diferencia")
                Dim Imp_OrdDif As Integer = row("orden_diferencia")
                Dim val As Double = row("valor")
                Dim NomDif As Object = row("nombre_dif")
                ' Single quotes are doubled so that the names can sit inside SQL string literals.
                NomFormulado = NomFormulado.Replace("'", "''")
                NomDif = NomDif.ToString.Replace("'", "''")
                ' Reset for each formulado row, so each difference line covers one row's pass over
                ' the order.
                SumTotalCalc = 0
                For Each pedido As Controles.FormuladoSimple In Pedidos.Pedidos
                    Dim Suma As Double = 0
                    Dim TotalConImp As Double = 0
                    Dim stotstring As String = ""
                    Dim ArrayImp As String = pedido.IdImpuestos.Trim()
                    Dim impuestosarray As Object() = Nothing
                    ' IdImpuestos is expected to end with a comma; for example, "3,5," becomes the
                    ' array 3 and 5. A text of one character or less leaves the array empty.
                    If ArrayImp.Length > 1 Then
                        ArrayImp = ArrayImp.Substring(0, ArrayImp.ToString.Length - 1)
                        impuestosarray = ArrayImp.Split(",")
                    End If
                    If pedido.IdFormulado = IdForm Then
                        ' A fixed tax is val per unit, so 3 units at val 2 give 6. Otherwise the
                        ' tax is val times the discounted line base; for example, quantity 2,
                        ' price 10, Multi 1 and a 10% discount give a base of 18.
                        If ImpFijo Then
                            Suma = pedido.Cantidad * val
                            TotalConImp = pedido.Cantidad * val
                            stotstring = TotalConImp.ToString.Replace(",", ".")
                            strSql = strSql & "(Select '" & NomFormulado & " (" & val & " $)' as nombre ," & _
                                stotstring & " as total," & _
                                CantidadFormulado & " As orden," & _
                                0 & " As sumar) union"
                            ' Zeroing first means TotDescPor holds the base of the latest matching
                            ' line rather than a running sum.
                            TotDescPor = 0
                            TotDescPor = TotDescPor + Suma
                        Else
                            Suma = pedido.Cantidad * pedido.Precio * pedido.Multi * por
                            TotalConImp = pedido.Cantidad * pedido.Precio * pedido.Multi * por * val
                            stotstring = TotalConImp.ToString.Replace(",", ".")
                            strSql = strSql & "(Select '" & NomFormulado & " (" & val & "%)' as nombre ," & _
                                stotstring & " as total," & _
                                CantidadFormulado & " As orden," & _
                                0 & " As sumar) union"
                            TotDescPor = 0
                            TotDescPor = TotDescPor + Suma
                        End If
                    End If
                    ' Difference lines add up the discounted base of every order line, matched or
                    ' not, whose own tax list lacks this tax. A line with no tax list always
                    ' counts.
                    If ImpSubTotalDif Then
                        Dim esta As Boolean = True
                        If Not impuestosarray Is Nothing Then
                            For Each o As Object In impuestosarray
                                If o = IdImp.ToString Then
                                    esta = False
                                End If
                            Next
                        End If


                        If esta Then

                            SumTotalCalc = SumTotalCalc + (pedido.Cantidad * pedido.Precio * pedido.Multi * por)

                        End If
                    End If

                Next
                ' The per-tax subtotal row is marked with sumar 1.
                If ImpSubTotal Then
                    strSql = strSql & "(Select 'SubTotal " & NomFormulado & "' as nombre ," & _
                        TotDescPor.ToString.Replace(",", ".") & " as total," & _
                        Imp_OrdSub & " As orden," & _
                        1 & " As sumar) union"
                End If
                ' Written only when some order lines lack this tax.
                If SumTotalCalc > 0 Then

                    strSql = strSql & "(Select '" & NomDif & "' as nombre ," & _
                        SumTotalCalc.ToString.Replace(",", ".") & " as total," & _
                        Imp_OrdDif & " As orden," & _
                        1 & " As sumar) union"

                End If

            Next
        Next
        ' Fixed rows use a negative orden so they sort ahead of the tax lines: SubTotal -3,
        ' Descuento -2 and Subtotal-Descuento -1. For example, a SumaTotal of 200 with a 10%
        ' discount gives 20 and 180.
        strSql = strSql & "(Select 'SubTotal' as nombre ," & _
            SumaTotal.ToString.Replace(",", ".") & " as total,-3 As orden," & _
            1 & " As sumar) union"


        If Not ValorDescPor = 0 Then
            strSql = strSql & "(Select 'Descuento (" & (1 - por) * 100 & "%)' as nombre ," & _
                (SumaTotal * (1 - por)).ToString.Replace(",", ".") & " as total,-2 As orden," & _
                1 & " As sumar) union"

            strSql = strSql & "(Select 'Subtotal-Descuento' as nombre ," & _
                (SumaTotal * por).ToString.Replace(",", ".") & " as total,-1 As orden," & _
                0 & " As sumar) union"
        End If


        ' Removes the final "union" left by the last fragment.
        strSql = strSql.Substring(0, strSql.Length - 5)
        ' Grouping by nombre merges lines with the same text, such as one tax rate charged on
        ' several formulados, and sums their totals into one row.
        strSql = "Select Max(nombre) as nombre , sum(total) as total,max(orden) as orden,max(sumar) as sumar from (" & strSql & ") as foo group by nombre order by orden "
        dsSubTotales = (New cls_conexion).Ds(strSql, "subtotales")
        SubTotalesList.Clear()
        For Each item As Object In dsSubTotales.Tables("subtotales").Rows
            Dim subTot As New Entidades.SubTotales
            subTot.Nombre = item("Nombre")
            subTot.NombreFijo = item("Nombre")
            ' The discount rows keep the fixed names that internal invoices print and sum.
            If subTot.Nombre.StartsWith("Descuento (") Then subTot.NombreFijo = "Descuento"
            If subTot.Nombre = "Subtotal-Descuento" Then subTot.NombreFijo = "SubTotalDescuento"
            ' A sumar of 1 becomes NoSumar True. The plain SubTotal row is summed only when there
            ' is no discount; with a discount, Subtotal-Descuento (sumar 0) is the one summed.
            If subTot.NombreFijo = "SubTotal" And ValorDescPor = 0 Then subTot.NoSumar = False Else subTot.NoSumar = item("sumar")
            subTot.Negativo = False
            subTot.Valor = item("total")
            SubTotalesList.Add(subTot)
        Next
        ' Records in shared state whether the last computed subtotals included a discount.
        If Not ValorDescPor = 0 Then mod_variablesglobales.Con_Descuento = True Else mod_variablesglobales.Con_Descuento = False
        Return SubTotalesList
    End Function

    Dim _ReImpresion As Boolean
    ''' <summary>
    ''' When True, ImpresionTMU reads the subtotals from the stored invoice instead of the current
    ''' order; the pre-bill path does not read it.
    ''' </summary>
    Property ReImpresion() As Boolean
        Get
            Return _ReImpresion
        End Get
        Set(ByVal value As Boolean)
            _ReImpresion = value
        End Set
    End Property

End Class
