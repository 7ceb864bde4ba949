Imports modEntities

Public Class ClsDisponibleDevolucion
    Inherits modEntities.ClsMain

    ' Parámetro que define de qué factura se descuenta un producto escaneado
    ' por su CÓDIGO cuando está en varias facturas.
    Public Const ParametroPrioridad As String = "NC DEVOLUCION FACTURA POR CODIGO"

    ''' <summary>Criterio para decidir de qué factura se descuenta cuando un
    ''' mismo producto (escaneado por su código) está en varias.</summary>
    Public Enum PrioridadFactura
        Elegir
        MasNueva
        MasVieja
        ConDeuda
    End Enum

    Public Shared Function LeerPrioridad() As PrioridadFactura
        ' Missing values become an empty string via & "". After Trim, ToUpper and turning Á into
        ' A, "Más nueva" reads as MAS NUEVA. Any unrecognised text falls back to Elegir.
        Dim v As String = (parametro.GetValor(ParametroPrioridad, "ELEGIR", "Devolución desde la Gestión de Cliente (buscar artículo en las ventas): al escanear el CÓDIGO de un producto que está en varias facturas, de cuál se descuenta. ELEGIR = el usuario elige la factura; MAS NUEVA; MAS VIEJA; CON DEUDA = primero las que tienen saldo en cta cte y después la más vieja (entre las que deben, también la más vieja). En todos los casos se prefiere una factura que ya está en la tanda, para hacer menos NC. Escaneando el ID de la unidad no se usa.", ClsEnumerados.Acceso.TODOS, "VENTA") & "").Trim().ToUpper().Replace("Á", "A")
        Select Case v
            Case "MAS NUEVA", "NUEVA" : Return PrioridadFactura.MasNueva
            Case "MAS VIEJA", "VIEJA" : Return PrioridadFactura.MasVieja
            Case "CON DEUDA", "DEUDA" : Return PrioridadFactura.ConDeuda
            Case Else : Return PrioridadFactura.Elegir
        End Select
    End Function

    Public Shared Function PrioridadTexto(p As PrioridadFactura) As String
        Select Case p
            Case PrioridadFactura.MasNueva
                Return "la más nueva"
            Case PrioridadFactura.MasVieja
                Return "la más vieja"
            Case PrioridadFactura.ConDeuda
                Return "la que tiene deuda"
            Case Else
                Return "elige el usuario"
        End Select
    End Function

    ''' <summary>Cierto si el texto es el código de algún producto vendido.</summary>
    Public Function EsCodigo(texto As String) As Boolean
        ' Lookup is case-insensitive because _porCodigo uses OrdinalIgnoreCase. Unavailable lines
        ' count too.
        Return texto IsNot Nothing AndAlso _porCodigo.ContainsKey(texto.Trim())
    End Function

    ''' <summary>Cierto si alguna línea con ese código tiene algo para devolver.</summary>
    Public Function HayDisponiblesDeCodigo(codigo As String) As Boolean
        Dim candidatas As List(Of LineaVendida) = Nothing
        ' codigo must not be Nothing, since Trim is called on it.
        If _porCodigo.TryGetValue(codigo.Trim(), candidatas) Then
            Return candidatas.Exists(Function(x) x.Disponible > 0)
        End If
        Return False
    End Function

    ''' <summary>Elige la factura de la que se descuenta un producto escaneado
    ''' por su código. Primero la que ya está en la lista, después la que ya
    ''' tiene NC en la tanda, y después según la prioridad.</summary>
    Public Function ElegirFacturaPorCodigo(codigo As String, prioridad As PrioridadFactura, cantidadEnLista As Func(Of String, Integer), facturasEnTanda As ICollection(Of Integer)) As EleccionFactura
        Dim candidatas As List(Of LineaVendida) = Nothing
        If Not _porCodigo.TryGetValue(codigo.Trim(), candidatas) Then Return Nothing
        ' Only available lines are grouped. Each article then loses what the list already holds
        ' for its Clave, and articles with nothing left after that drop out. Example: Disponible 3
        ' with 3 in the list is excluded.
        Dim articulos As List(Of ArticuloEnFactura) = Agrupar(candidatas.Where(Function(x) x.Disponible > 0)).Where(Function(a) a.Disponible - cantidadEnLista(a.Clave) > 0).ToList()
        If articulos.Count = 0 Then Return Nothing
        ' Booleans sort True first when descending. An article already in the list wins, then one
        ' whose invoice already has an NC in this batch, and only then the configured priority.
        Dim orden As IOrderedEnumerable(Of ArticuloEnFactura) = articulos.OrderByDescending(Function(a) cantidadEnLista(a.Clave) > 0).ThenByDescending(Function(a) facturasEnTanda.Contains(a.Factura.id))
        Select Case prioridad
            Case PrioridadFactura.MasVieja
                orden = orden.ThenBy(Function(a) a.FacturaFecha).ThenBy(Function(a) a.FacturaNro)
            Case PrioridadFactura.ConDeuda
                ' Invoices with debt come first, then the oldest date. FacturaNro is text, so the
                ' last tie-break follows string order, not numeric order.
                orden = orden.ThenByDescending(Function(a) DeudaDe(a.Factura) > 0).ThenBy(Function(a) a.FacturaFecha).ThenBy(Function(a) a.FacturaNro)
            Case Else
                ' This covers both MasNueva and Elegir, so a choice is returned even when the
                ' setting says the user picks.
                orden = orden.ThenByDescending(Function(a) a.FacturaFecha).ThenByDescending(Function(a) a.FacturaNro)
        End Select
        Dim elegido As ArticuloEnFactura = orden.First()
        Dim razon As String
        ' The reason is checked in the same order as the sort keys, so it names the key that
        ' actually decided.
        If articulos.Count = 1 Then
            razon = "es la única factura con unidades disponibles"
        ElseIf cantidadEnLista(elegido.Clave) > 0 Then
            razon = "ya estaba en la lista"
        ElseIf facturasEnTanda.Contains(elegido.Factura.id) Then
            razon = "esa factura ya tiene NC en esta tanda"
        ElseIf prioridad = PrioridadFactura.ConDeuda Then
            Dim deuda As Decimal = DeudaDe(elegido.Factura)
            ' With ConDeuda and no debt on the chosen invoice, no candidate had debt, so the date
            ' order picked the oldest.
            razon = If(deuda > 0, String.Format("tiene saldo en cta cte de {0:C2}", deuda), "ninguna tiene saldo: la más vieja")
        Else
            razon = PrioridadTexto(prioridad)
        End If
        Return New EleccionFactura With {.Clave = elegido.Clave, .FacturaNro = elegido.FacturaNro, .Razon = razon}
    End Function

    ''' <summary>Una "línea de devolución": una línea de una factura, con lo
    ''' que todavía se puede devolver.</summary>
    Public Class LineaVendida
        Public Property Linea As factura_linea
        Public Property Factura As factura
        ''' <summary>Cuánto queda por devolver. 0 si no queda nada.</summary>
        Public Property Disponible As Integer
        ''' <summary>Por qué no queda nada para devolver.</summary>
        Public Property Motivo As ClsFacturaVta.MotivoNoDevolucion
        ''' <summary>Número(s) de la(s) NC donde ya se devolvió, o del remito que
        ''' la entregó, si corresponde.</summary>
        Public Property DetalleMotivo As String = ""
        ''' <summary>Cierto si tiene una orden de entrega posterior pendiente.</summary>
        Public Property ConOrdenEntregaPendiente As Boolean

        Public ReadOnly Property FacturaNro As String
            Get
                Return Factura.nro_factura
            End Get
        End Property
        Public ReadOnly Property FacturaFecha As Date
            Get
                Return Factura.fecha
            End Get
        End Property
        Public ReadOnly Property ProductoStkId As Integer
            Get
                Return Linea.producto_stk_id
            End Get
        End Property
        ''' <summary>PRODUCTO de la línea: el de la unidad de stock si la hay,
        ''' si no el de la línea.</summary>
        Public ReadOnly Property Producto As producto
            Get
                ' A line tied to a stock unit takes the unit's product over the line's own.
                If Linea.producto_stk_id > 0 Then Return Linea.Producto_stk.Producto
                Return Linea.Producto
            End Get
        End Property
        ''' <summary>Código de barras del PRODUCTO, o vacío si no tiene.</summary>
        Public ReadOnly Property Codigo As String
            Get
                Dim prod As producto = Producto
                If Not IsNothing(prod) AndAlso Not String.IsNullOrEmpty(prod.cod_bar) Then Return prod.cod_bar.Trim()
                Return ""
            End Get
        End Property
        ''' <summary>Descripción de la línea. Si está vacía, la del PRODUCTO.</summary>
        Public ReadOnly Property Descripcion As String
            Get
                If Not String.IsNullOrEmpty(Linea.descripcion) AndAlso Linea.descripcion.Trim() <> "" Then Return Linea.descripcion.Trim()
                Dim prod As producto = Producto
                Return If(IsNothing(prod) OrElse String.IsNullOrEmpty(prod.descripcion), "", prod.descripcion.Trim())
            End Get
        End Property
        ''' <summary>PRECIO de la línea (neto de bonificación).</summary>
        Public ReadOnly Property PrecioUnitario As Decimal
            Get
                ' A zero quantity returns the raw price, which avoids dividing by zero.
                If Linea.cantidad = 0 Then Return Linea.precio
                ' bonificacion is the discount for the whole line, spread per unit. Example:
                ' precio 100, bonificacion 30, cantidad 3 gives 90.
                Return Linea.precio - Linea.bonificacion / Linea.cantidad
            End Get
        End Property
        Public ReadOnly Property MotivoTexto As String
            Get
                Select Case Motivo
                    Case ClsFacturaVta.MotivoNoDevolucion.Ninguno
                        Return If(ConOrdenEntregaPendiente, "Disponible (tiene orden de entrega pendiente)", "Disponible")
                    Case ClsFacturaVta.MotivoNoDevolucion.YaDevuelta
                        Return "Ya devuelta" & If(DetalleMotivo <> "", " en NC " & DetalleMotivo, "")
                    Case ClsFacturaVta.MotivoNoDevolucion.EntregadaConRemito
                        Return "Entregada con remito" & If(DetalleMotivo <> "", " " & DetalleMotivo, "") & " (anular el remito para devolverla)"
                    Case ClsFacturaVta.MotivoNoDevolucion.OrdenEntregaYaEntregada
                        Return "Orden de entrega ya entregada"
                    Case Else
                        Return "No disponible para devolución"
                End Select
            End Get
        End Property
        ''' <summary>Clave para "este item de esta factura a este precio".</summary>
        Public ReadOnly Property Clave As String
            Get
                ' The price has four decimals, so prices that differ only beyond that share a
                ' Clave. ToString uses the current culture's decimal separator. Example:
                ' "12|779|Silla|90.0000", or "90,0000" under a comma culture.
                Return Factura.id & "|" & Codigo & "|" & Descripcion & "|" & PrecioUnitario.ToString("0.0000")
            End Get
        End Property
    End Class

    ''' <summary>Agrupa las líneas en artículos por su Clave (factura, código,
    ''' descripción y precio unitario), separando las disponibles de las que no
    ''' lo están según su motivo. Primero las disponibles, después la factura
    ''' más nueva y la descripción.</summary>
    Public Shared Function Agrupar(lineas As IEnumerable(Of LineaVendida)) As List(Of ArticuloEnFactura)
        ' "|" separa las partes de la clave.
        Return lineas.GroupBy(Function(x) x.Clave & "|" & If(x.Disponible > 0, "D", "N" & CInt(x.Motivo)) _
            ).Select(Function(g) New ArticuloEnFactura With {
                .Lineas = g.ToList()
            }).OrderByDescending(Function(a) a.Disponible > 0 _
            ).ThenByDescending(Function(a) a.FacturaFecha _
            ).ThenByDescending(Function(a) a.FacturaNro _
            ).ThenBy(Function(a) a.Descripcion).ToList()
    End Function

    ''' <summary>Un ARTICULO de una factura: un grupo de líneas con el mismo
    ''' código, descripción y precio de la MISMA factura. La cantidad a
    ''' devolver la elige el usuario y se reparte entre las líneas.</summary>
    Public Class ArticuloEnFactura
        ''' <summary>
        ''' Lineas must hold at least one line, because every shared property reads Lineas(0).
        ''' </summary>
        Public Property Lineas As New List(Of LineaVendida)

        ''' <summary>Cantidad a devolver, la que eligió el usuario.</summary>
        Public Property CantidadADevolver As Integer

        ''' <summary>IDs de producto_stk escaneados de este artículo; sus líneas
        ''' se devuelven primero.</summary>
        Public ReadOnly Property Escaneadas As New List(Of Integer)

        Private ReadOnly Property Primera As LineaVendida
            Get
                Return Lineas(0)
            End Get
        End Property
        Public ReadOnly Property Factura As factura
            Get
                Return Primera.Factura
            End Get
        End Property
        Public ReadOnly Property Clave As String
            Get
                Return Primera.Clave
            End Get
        End Property
        Public ReadOnly Property FacturaNro As String
            Get
                Return Primera.FacturaNro
            End Get
        End Property
        Public ReadOnly Property FacturaFecha As Date
            Get
                Return Primera.FacturaFecha
            End Get
        End Property
        ''' <summary>El/los id(s) de producto_stk: los escaneados si los hay, o el
        ''' único id de la línea si es un grupo de una sola línea.</summary>
        Public ReadOnly Property IdTexto As String
            Get
                If Escaneadas.Count > 0 Then Return String.Join(", ", Escaneadas)
                If Lineas.Count = 1 AndAlso Primera.ProductoStkId > 0 Then Return Primera.ProductoStkId.ToString()
                Return ""
            End Get
        End Property
        ''' <summary>Código del PRODUCTO del artículo.</summary>
        Public ReadOnly Property Codigo As String
            Get
                Return Primera.Codigo
            End Get
        End Property
        ''' <summary>Descripción del artículo.</summary>
        Public ReadOnly Property Descripcion As String
            Get
                Return Primera.Descripcion
            End Get
        End Property
        ''' <summary>PRECIO unitario del artículo.</summary>
        Public ReadOnly Property PrecioUnitario As Decimal
            Get
                Return Primera.PrecioUnitario
            End Get
        End Property
        Public ReadOnly Property Disponible As Integer
            Get
                Return Lineas.Sum(Function(x) x.Disponible)
            End Get
        End Property
        ''' <summary>Unidades del artículo: por cada línea, lo vendido o lo
        ''' disponible si es mayor.</summary>
        Public ReadOnly Property Unidades As Integer
            Get
                ' Each line counts the larger of sold and available. CInt rounds a fractional
                ' cantidad.
                Return Lineas.Sum(Function(x) Math.Max(x.Disponible, CInt(x.Linea.cantidad)))
            End Get
        End Property
        ''' <summary>Lo disponible para devolver, mientras quede; si no, las
        ''' unidades del artículo.</summary>
        Public ReadOnly Property Cantidad As Integer
            Get
                Return If(Disponible > 0, Disponible, Unidades)
            End Get
        End Property
        ''' <summary>
        ''' Por qué no quedan unidades para devolver. Si no queda ninguna y se
        ''' devolvió en varias NC, las junta.
        ''' </summary>
        Public ReadOnly Property MotivoTexto As String
            Get
                If Disponible > 0 Then Return Primera.MotivoTexto
                Dim detalles As List(Of String) = Lineas.Select(Function(x) x.DetalleMotivo _
                    ).Where(Function(d) d <> "").Distinct().ToList()
                Dim motivo As String = Primera.MotivoTexto
                ' NC numbers from all lines are joined only when the first line's reason is
                ' YaDevuelta. Other reasons show the first line's text.
                If detalles.Count > 1 AndAlso Primera.Motivo = ClsFacturaVta.MotivoNoDevolucion.YaDevuelta Then
                    motivo = "Ya devuelta en NC " & String.Join(", ", detalles)
                End If
                Return motivo
            End Get
        End Property
        Public ReadOnly Property ImporteADevolver As Decimal
            Get
                Return PrecioUnitario * CantidadADevolver
            End Get
        End Property

        ''' <summary>
        ''' Reparte la cantidad a devolver entre las líneas (id de línea ->
        ''' cantidad). Las escaneadas van primero; las restantes se consumen en
        ''' orden.
        ''' </summary>
        Public Function LineasADevolver() As Dictionary(Of Integer, Integer)
            Dim reparto As New Dictionary(Of Integer, Integer)
            Dim restante As Integer = CantidadADevolver
            ' Scanned lines go first and keep their relative order, then the rest in list order.
            ' Example: wanting 3 from A (2 available), B (1, scanned) and C gives B=1, A=2.
            Dim ordenadas As IEnumerable(Of LineaVendida) = Lineas.Where(Function(x) Escaneadas.Contains(x.ProductoStkId)).Concat(Lineas.Where(Function(x) Not Escaneadas.Contains(x.ProductoStkId)))
            For Each linea As LineaVendida In ordenadas
                ' If CantidadADevolver exceeds the summed Disponible, the excess is left out of
                ' the result. No line ever gets more than its Disponible.
                If restante <= 0 Then Exit For
                Dim cant As Integer = Math.Min(linea.Disponible, restante)
                ' Lines with nothing available never appear in the result.
                If cant > 0 Then
                    reparto(linea.Linea.id) = cant
                    restante -= cant
                End If
            Next
            Return reparto
        End Function
    End Class

    ''' <summary>Factura elegida por el sistema para un código cuando hay
    ''' varias candidatas.</summary>
    Public Class EleccionFactura
        Public Property Clave As String
        Public Property FacturaNro As String
        Public Property Razon As String
    End Class

    ''' <summary>Resumen de lo que cada factura aporta a la nota de crédito,
    ''' para advertir antes de hacerlas.</summary>
    Public Class ResumenNC
        Public Property Factura As factura
        Public Property Unidades As Integer
        Public Property Total As Decimal
        ''' <summary>Deuda de la factura al momento de calcularla.</summary>
        Public Property Deuda As Decimal
        ''' <summary>Hora en que se calculó la Deuda.</summary>
        Public Property DeudaCalculadaA As Date
        ''' <summary>Parte del crédito que se estima que vuelve a la cuenta
        ''' corriente.</summary>
        Public Property ACtaCte As Decimal
        ''' <summary>Parte del crédito que no va a la cuenta corriente.</summary>
        Public ReadOnly Property ACredito As Decimal
            Get
                Return Total - ACtaCte
            End Get
        End Property
        Public ReadOnly Property FacturaNro As String
            Get
                Return Factura.nro_factura
            End Get
        End Property
        Public ReadOnly Property FacturaFecha As Date
            Get
                Return Factura.fecha
            End Get
        End Property
    End Class

    ''' <summary>Deuda de cada factura por id, para no recalcularla.</summary>
    Private ReadOnly _deuda As New Dictionary(Of Integer, Decimal)
    Private ReadOnly _deudaHora As New Dictionary(Of Integer, Date)
    Private ReadOnly _datosCtaCte As New Dictionary(Of Integer, DatosCtaCte)
    Private Class DatosCtaCte
        Public TieneCtaCte As Boolean
        Public Deuda As Decimal
        Public TotalSinDevolver As Decimal
    End Class

    Private _disponiblesPorClave As New Dictionary(Of String, List(Of LineaVendida))
    Private _lineas As List(Of LineaVendida) = New List(Of LineaVendida)
    Private _facturas As List(Of factura) = New List(Of factura)
    Dim _porProductoStk As New Dictionary(Of Integer, List(Of LineaVendida))
    Dim _porCodigo As New Dictionary(Of String, List(Of LineaVendida))(StringComparer.OrdinalIgnoreCase)

    Public Function ResumirNC(items As IEnumerable(Of ArticuloEnFactura)) As List(Of ResumenNC)
        ' Articles with nothing to return are ignored. The rest yield one summary per invoice id.
        Return items.Where(Function(a) a.CantidadADevolver > 0).GroupBy(Function(a) a.Factura.id).Select(Function(g)
                                                                                                             Dim resu As New ResumenNC With {.Factura = g.First().Factura}
                                                                                                             With resu
                                                                                                                 .Unidades = g.Sum(Function(a) a.CantidadADevolver)
                                                                                                                 .Total = g.Sum(Function(a) a.ImporteADevolver)
                                                                                                                 ' DeudaDe must run before the next line reads
                                                                                                                 ' _deudaHora. Only DeudaDe fills that dictionary,
                                                                                                                 ' and the index would throw for an invoice not yet
                                                                                                                 ' computed.
                                                                                                                 .Deuda = DeudaDe(g.First().Factura)
                                                                                                                 .DeudaCalculadaA = _deudaHora(g.First().Factura.id)
                                                                                                                 .ACtaCte = EstimarACtaCte(g.First.Factura, g.ToList(), .Total)
                                                                                                             End With
                                                                                                             Return resu
                                                                                                         End Function).OrderByDescending(Function(r) r.FacturaFecha).ThenByDescending(Function(r) r.FacturaNro).ToList()
    End Function
    ''' <summary>Estima cuánto del crédito vuelve a la cuenta corriente, en
    ''' proporción a lo financiado de los renglones que se devuelven.</summary>
    Private Function EstimarACtaCte(f As factura, items As List(Of ArticuloEnFactura), total As Decimal) As Decimal
        Dim cta As DatosCtaCte = DatosCtaCteDe(f)
        ' No current account, or nothing financed left, means nothing goes back to it. This also
        ' avoids dividing by zero below.
        If Not cta.TieneCtaCte OrElse cta.TotalSinDevolver = 0 Then Return 0
        Dim deudaConInt As Decimal = 0
        Dim lineasConInt As Integer = 0
        For Each a As ArticuloEnFactura In items
            For Each kv As KeyValuePair(Of Integer, Integer) In a.LineasADevolver()
                Dim ln As factura_linea = a.Lineas.Select(Function(x) x.Linea).FirstOrDefault(Function(x) x.id = kv.Key)
                If ln Is Nothing OrElse ln.cantidad = 0 Then Continue For
                ' The financed amount per unit times the units returned from that line. Example:
                ' 300 financed over 3 units, returning 2, adds 200.
                deudaConInt += (Math.Abs(ln.vAdicImporteFinanciado) / Math.Abs(ln.cantidad)) * kv.Value
                lineasConInt += 1
            Next
        Next
        ' The debt is prorated by the financed share being returned. Example: Deuda 600, pending
        ' financed 1200, returning 300 gives 150.
        Dim aCtaCte As Decimal = cta.Deuda * deudaConInt / cta.TotalSinDevolver
        ' A gap of up to one cent per line plus one is treated as rounding and snaps to the full
        ' total. Example: two lines allow 0.03.
        If Math.Abs(total - aCtaCte) <= (lineasConInt + 1) * 0.01D Then aCtaCte = total
        ' The result is held between 0 and the credit total, then rounded to cents.
        Return Math.Round(Math.Max(0, Math.Min(total, aCtaCte)), 2)
    End Function
    Private Function DatosCtaCteDe(f As factura) As DatosCtaCte
        Dim dato As DatosCtaCte = Nothing
        If _datosCtaCte.TryGetValue(f.id, dato) Then Return dato
        dato = New DatosCtaCte
        Try
            ' Only exactly one non-deleted payment of type CTA CTE counts as a current account.
            ' Two or more count as none.
            dato.TieneCtaCte = f.lst_Pago.FindAll(Function(x) x.EstadoFila <> "D" AndAlso x.Forma_pago.tipo.ToUpper().Trim() = "CTA CTE").Count = 1
            If dato.TieneCtaCte Then
                Dim lstLD As List(Of libro_diario) = libro_diario.FillListByCuotasCliente(getConn, f.entidad_id, Nothing, True, f.vNroComprobanteContable, Nothing, f.conciliado, Nothing, Nothing, 0, False, True)
                ' Si el parámetro no es "1", se sacan los asientos de las
                ' cuentas de interés de los planes de financiación.
                If "1" <> parametro.GetValor("NC DEVUELVE INTERESES CTA CTE", "1", "", ClsEnumerados.Acceso.TODOS, "CONTABLE,VENTA") Then
                    Dim ctasInterés As List(Of Integer) = ClsEnumerados.Instancia.lst_PlanesFinanciacion.FindAll(Function(x) x.cuenta_interes_id > 0).Select(Function(x) x.cuenta_interes_id).ToList()
                    lstLD = lstLD.FindAll(Function(x) Not ctasInterés.Contains(x.cuenta_id))
                End If
                ' The negated sum of the creditor amounts of the instalment entries.
                dato.Deuda = -lstLD.Sum(Function(x) x.v_ImporteAcreedor)
                ' Lo financiado de los renglones que quedan sin devolver, más
                ' lo financiado de los impuestos de la factura.
                Dim deudaConInteres As Decimal = f.lst_FacturaLinea.FindAll(Function(x) x.cantidad <> 0 AndAlso Not x.vFueDevuelta()).Sum(Function(x) (Math.Abs(x.vAdicImporteFinanciado) / Math.Abs(x.cantidad)) * x.v_CantidadRemanente)
                deudaConInteres += f.lst_FacturaImpuesto.FindAll(Function(x) x.EstadoFila <> "D").Sum(Function(x) Math.Abs(x.vAdicImporteFinanciado))
                ' Se descuenta lo financiado de los impuestos de las NC en que
                ' ya entraron renglones de esta factura.
                Dim ncsAnteriores As New List(Of factura)
                ' Each NC is collected once, even if several lines of this invoice went into it,
                ' so its taxes are subtracted only once.
                For Each l As factura_linea In f.lst_FacturaLinea.Where(Function(x) x.lst_CredDeb.Any())
                    For Each cd As cred_deb In l.lst_CredDeb
                        If Not ncsAnteriores.Exists(Function(x) x.id = cd.Cred_Deb_Linea.Factura.id) Then ncsAnteriores.Add(cd.Cred_Deb_Linea.Factura)
                    Next
                Next
                dato.TotalSinDevolver = deudaConInteres _
                - ncsAnteriores.Sum(Function(x) x.lst_FacturaImpuesto.Sum(Function(i) Math.Abs(i.vAdicImporteFinanciado)))
            End If
        Catch
            dato.TieneCtaCte = False
        End Try
        ' Results are cached per invoice id and cleared only in Cargar.
        _datosCtaCte(f.id) = dato
        Return dato
    End Function

    ''' <summary>Los OTROS disponibles del mismo producto, en otras facturas.</summary>
    Public Function OtrasFacturasDe(a As ArticuloEnFactura, cantidadEnLista As Func(Of String, Integer)) As List(Of ArticuloEnFactura)
        Dim prod As producto = a.Lineas(0).Producto
        ' Without a product there is nothing to match other invoices against.
        If prod Is Nothing OrElse prod.id <= 0 Then Return New List(Of ArticuloEnFactura)
        ' Matches by product id, not by code, and excludes the article's own invoice and articles
        ' fully taken by the list.
        Return Agrupar(_lineas.Where(Function(x) x.Disponible > 0 AndAlso x.Factura.id <> a.Factura.id AndAlso Not x.Producto Is Nothing AndAlso x.Producto.id = prod.id)).Where(Function(o) o.Disponible - cantidadEnLista(o.Clave) > 0).ToList()
    End Function

    ' Deuda total de la factura, calculada una vez por carga.
    Private Function DeudaDe(f As factura) As Decimal
        Dim d As Decimal
        If Not _deuda.TryGetValue(f.id, d) Then
            Try
                ' If the debt cannot be computed it counts as 0. That zero is cached along with
                ' its time like a real value.
                d = f.v_DeudaTotal
            Catch
                d = 0
            End Try
            _deuda(f.id) = d
            ' Con la hora en que se calculó.
            _deudaHora(f.id) = Date.Now
        End If
        Return d
    End Function

    Public Function DisponiblesDe(clave As String) As ArticuloEnFactura
        Dim disponibles As List(Of LineaVendida) = Nothing
        ' A fresh article over a copy of the list. CantidadADevolver starts at 0 and Escaneadas
        ' empty.
        If Not _disponiblesPorClave.TryGetValue(clave, disponibles) OrElse disponibles.Count = 0 Then Return Nothing
        Return New ArticuloEnFactura With {.Lineas = disponibles.ToList()}
    End Function
    Public ReadOnly Property Lineas As List(Of LineaVendida)
        Get
            Return _lineas
        End Get
    End Property
    Public ReadOnly Property Facturas As List(Of factura)
        Get
            Return _facturas
        End Get
    End Property

    Public Sub Cargar(cliente As cliente, conciliado As Boolean, desde As Date, Optional avance As Action(Of Integer, String) = Nothing)
        ' avance(porcentaje 0 al 100, texto del paso).
        If avance Is Nothing Then
            ' A no-op so the steps below can report progress without checking for Nothing.
            avance = Sub(p, t)
                     End Sub
        End If
        avance(5, "Buscando las ventas del cliente...")
        ' Every index and cache is reset before the client check. An invalid client leaves
        ' everything empty rather than showing the previous client's data.
        _lineas = New List(Of LineaVendida)
        _facturas = New List(Of factura)
        _porProductoStk = New Dictionary(Of Integer, List(Of LineaVendida))
        _porCodigo = New Dictionary(Of String, List(Of LineaVendida))(StringComparer.OrdinalIgnoreCase)
        _disponiblesPorClave = New Dictionary(Of String, List(Of LineaVendida))
        _deuda.Clear()
        _deudaHora.Clear()
        _datosCtaCte.Clear()
        If IsNothing(cliente) OrElse cliente.id <= 0 Then Exit Sub

        ' Sales from the start of desde's day through today.
        _facturas = factura.FillListByParameters(getConn, "", desde.Date, Date.Today,
            cliente.id, True, "CLIENTE", 0, If(conciliado, "SI", "NO"), False, 0, 0, Nothing, 0, 0, False, 0, 0, Nothing, 0, False, False,
            Nothing, Nothing, Nothing, New List(Of String) From {"VENTA"}, Nothing, Nothing)

        If _facturas.Count = 0 Then
            Exit Sub
        End If

        Dim lstFacturaLinea As List(Of factura_linea) = New List(Of factura_linea)

        ' Las líneas se leen de a 100 facturas por consulta.
        Dim lstFacturasId As List(Of Integer) = _facturas.Select(Function(f) f.id).Distinct().ToList()
        ' Batches of at most 100 ids per query. Example: 250 ids read as 100, 100 and 50, with
        ' progress moving from 15 toward 40.
        For i As Integer = 0 To lstFacturasId.Count - 1 Step 100
            avance(15 + CInt(25 * i / lstFacturasId.Count), String.Format("Leyendo las líneas de {0} ventas...", lstFacturasId.Count))
            lstFacturaLinea.AddRange(factura_linea.FillListByFacturaIDS(lstFacturasId.GetRange(i, Math.Min(100, lstFacturasId.Count - i)), getConn))
        Next
        Dim DicFactura As Dictionary(Of Integer, factura) = _facturas.ToDictionary(Function(f) f.id)

        ' Limpia las líneas de cada factura antes de asignarles las leídas.
        For Each f As factura In _facturas
            ' Lines already attached to these invoices are replaced, so they are not counted
            ' twice. Lines whose factura_id is not among the loaded invoices are dropped.
            f.lst_FacturaLinea = New List(Of factura_linea)
        Next
        For Each ln As factura_linea In lstFacturaLinea
            Dim f As factura = Nothing
            If DicFactura.TryGetValue(ln.factura_id, f) Then f.lst_FacturaLinea.Add(ln)
        Next
        ' Devoluciones, entregas y remitos por línea en lote.
        avance(40, String.Format("Revisando devoluciones, entregas y remitos de {0} líneas...", lstFacturaLinea.Count))
        ' Must run before CantidadParaDevolver, which reads the returns, deliveries and delivery
        ' notes loaded here.
        FrmFacturaCliente.PrecargarRelacionesDevolucion(lstFacturaLinea, DicFactura, True)
        avance(85, "Calculando lo disponible para devolver...")
        Dim cfv As New ClsFacturaVta
        For Each fact As factura In _facturas
            ' One ClsFacturaVta is reused. Its Factura must be set before asking about that
            ' invoice's lines.
            cfv.Factura = fact
            For Each l In fact.lst_FacturaLinea
                ' Lines with neither a stock unit nor a product cannot be returned, and promotion
                ' lines are left out.
                If l.producto_stk_id <= 0 AndAlso l.producto_id <= 0 Then Continue For
                If l.vEsLineaPromocion Then Continue For
                Dim vendida As New LineaVendida With {.Linea = l, .Factura = fact}
                Dim motivo As ClsFacturaVta.MotivoNoDevolucion
                Dim cantidadRestante As Integer = cfv.CantidadParaDevolver(l, True, motivo)
                ' Negative results are kept as 0.
                vendida.Disponible = If(cantidadRestante > 0, cantidadRestante, 0)
                ' An unavailable line that comes back with reason Ninguno is reported as SinCantidad.
                vendida.Motivo = If(vendida.Disponible > 0, ClsFacturaVta.MotivoNoDevolucion.Ninguno, If(motivo = ClsFacturaVta.MotivoNoDevolucion.Ninguno, ClsFacturaVta.MotivoNoDevolucion.SinCantidad, motivo))
                ' Una orden de entrega posterior sin entregar.
                vendida.ConOrdenEntregaPendiente = vendida.Disponible > 0 AndAlso l.vTieneEntregaPosterior
                _lineas.Add(vendida)
            Next
        Next
        CargarDetalleMotivos()
        ArmarIndices()
        avance(100, "Listo.")
    End Sub
    ''' <summary>Dice en qué NC se devolvieron las líneas ya devueltas y con
    ''' qué remito se entregaron las entregadas, para mostrarlo en la grilla.</summary>
    Private Sub CargarDetalleMotivos()
        For Each yaDevuelta As LineaVendida In _lineas.Where(Function(x) x.Motivo = ClsFacturaVta.MotivoNoDevolucion.YaDevuelta)
            ' Only NCs with an id and anulado = 0 are listed.
            Dim ncs As List(Of String) = yaDevuelta.Linea.lst_CredDeb.Where(Function(cd) Not IsNothing(cd.Cred_Deb_Linea) AndAlso Not IsNothing(cd.Cred_Deb_Linea.Factura) AndAlso cd.Cred_Deb_Linea.Factura.id > 0 AndAlso cd.Cred_Deb_Linea.Factura.anulado = 0).Select(Function(cd) cd.Cred_Deb_Linea.Factura.nro_factura).Distinct().ToList()
            yaDevuelta.DetalleMotivo = String.Join(", ", ncs)
        Next
        Dim entregadas As List(Of LineaVendida) = _lineas.Where(Function(x) x.Motivo = ClsFacturaVta.MotivoNoDevolucion.EntregadaConRemito).ToList()
        If entregadas.Count = 0 Then Exit Sub
        ' Voided delivery-note lines are ignored. The notes themselves are read in batches of 100.
        Dim remitosId As List(Of Integer) = entregadas.SelectMany(Function(x) x.Linea.lst_Remito_Linea).Where(Function(r) Not r.vEstaAnulada AndAlso r.remito_id > 0).Select(Function(r) r.remito_id).Distinct().ToList()
        Dim remitosPorId As New Dictionary(Of Integer, remito)
        For i As Integer = 0 To remitosId.Count - 1 Step 100
            For Each rto As remito In remito.FillListByIds(remitosId.GetRange(i, Math.Min(100, remitosId.Count - i)), getConn)
                remitosPorId(rto.id) = rto
            Next
        Next
        For Each v As LineaVendida In entregadas
            Dim remitos As List(Of String) = v.Linea.lst_Remito_Linea.Where(Function(r) Not r.vEstaAnulada AndAlso remitosPorId.ContainsKey(r.remito_id)).Select(Function(r) remitosPorId(r.remito_id).num_remito).Distinct().ToList()
            v.DetalleMotivo = String.Join(", ", remitos)
        Next
    End Sub
    ''' <summary>Arma los índices sobre las líneas ya calculadas.</summary>
    Private Sub ArmarIndices()
        ' Only available lines enter this index. The stock-unit and code indexes take every line,
        ' so searches also find what can no longer be returned.
        _disponiblesPorClave = New Dictionary(Of String, List(Of LineaVendida))
        For Each vendida As LineaVendida In _lineas
            If vendida.Disponible > 0 Then
                Dim clave As String = vendida.Clave
                If Not _disponiblesPorClave.ContainsKey(clave) Then _disponiblesPorClave(clave) = New List(Of LineaVendida)
                _disponiblesPorClave(clave).Add(vendida)
            End If
            ' Por id de producto_stk.
            If vendida.Linea.producto_stk_id > 0 Then

                ' _porProductoStk and _porCodigo are not recreated here. This relies on Cargar
                ' having reset them first, or lines would be added twice.
                If Not _porProductoStk.ContainsKey(vendida.Linea.producto_stk_id) Then _porProductoStk(vendida.Linea.producto_stk_id) = New List(Of LineaVendida)
                _porProductoStk(vendida.Linea.producto_stk_id).Add(vendida)
            End If
            ' Por código del producto.
            Dim codigo As String = vendida.Codigo
            If codigo <> "" Then
                If Not _porCodigo.ContainsKey(codigo) Then _porCodigo(codigo) = New List(Of LineaVendida)
                _porCodigo(codigo).Add(vendida)
            End If
        Next
    End Sub
    ''' <summary>Las líneas de las ventas del cliente que coinciden con el
    ''' texto: el id de la unidad (producto_stk), el código del producto, o
    ''' una parte de la descripción. Primero las disponibles, después la
    ''' factura más nueva.</summary>
    Public Function Buscar(texto As String) As List(Of LineaVendida)
        Dim encontradas As List(Of LineaVendida) = New List(Of LineaVendida)
        If texto Is Nothing Then Return encontradas
        texto = texto.Trim()
        If texto = "" Then Return encontradas

        Dim idUnidad As Integer
        Dim linea As List(Of LineaVendida) = Nothing
        ' Numeric text is tried first as a stock-unit id. Only if no unit has that id is it tried
        ' as a product code.
        If Integer.TryParse(texto, idUnidad) AndAlso idUnidad > 0 AndAlso _porProductoStk.TryGetValue(idUnidad, linea) Then
            encontradas.AddRange(linea)
        ElseIf _porCodigo.TryGetValue(texto, linea) Then
            encontradas.AddRange(linea)
        Else
            ' Text that is neither an id nor a code is matched as a case-insensitive part of the
            ' description.
            encontradas.AddRange(_lineas.Where(Function(x) x.Descripcion.IndexOf(texto, StringComparison.OrdinalIgnoreCase) >= 0))
        End If
        ' Available lines come first, then the newest invoice. Invoice number is the last
        ' tie-break, in string order.
        Return encontradas.OrderByDescending(Function(x) x.Disponible > 0).ThenByDescending(Function(x) x.Factura.fecha).ThenByDescending(Function(x) x.Factura.nro_factura).ToList()
    End Function
End Class
