''' <summary>Las reglas en que descansan los trabajos: entidades, devoluciones, elección de factura, NC y resumen.</summary>
Public Class ReglasTests
    Inherits Base

    ''' <summary>
    ''' Projects the ids in list order, so each Assert.Equal on its result also checks the order in
    ''' which the query returned the invoices.
    ''' </summary>
    Private Shared Function Ids(facturas As List(Of factura)) As IEnumerable(Of Integer)
        Return facturas.Select(Function(f) f.id)
    End Function

    <Fact>
    Public Sub LasVentasSeFiltranPorClienteLibroFechasTipoYAnuladas()
        ' Only S-1 (5 days ago) and S-4 are expected back; S-2 falls outside the 30-day window,
        ' S-3 is reconciled, S-5 is an NC outside the "VENTA" type list and S-6 is voided.
        Dim dentro As Integer = Venta("S-1", Date.Today.AddDays(-5))
        Venta("S-2", Date.Today.AddDays(-40))
        Venta("S-3", Date.Today.AddDays(-5), conciliado:=True)
        ' Today plus 23.5 hours still counts although the upper bound is Date.Today, so the end
        ' date must cover the whole last day.
        Dim ultimoDia As Integer = Venta("S-4", Date.Today.AddHours(23.5))
        Venta("S-5", Date.Today, tipo:="NC")
        Venta("S-6", Date.Today, anulado:=1)
        Dim ventas As List(Of factura) = factura.FillListByParameters(ClsMain.getConn, "", Date.Today.AddDays(-30), Date.Today,
            cli.id, True, "CLIENTE", 0, "NO", False, 0, 0, Nothing, 0, 0, False, 0, 0, Nothing, 0, False, False,
            Nothing, Nothing, Nothing, New List(Of String) From {"VENTA"}, Nothing, Nothing)
        ' The expected order is the older sale first, then the last-day one.
        Assert.Equal({dentro, ultimoDia}, Ids(ventas))
    End Sub

    <Fact>
    Public Sub LoRemanenteDescuentaSoloLasNCNoAnuladasYLaDeudaSaleDeLasCuotas()
        Dim p As Integer = Producto("R1", "Cama")
        Dim f As Integer = Venta("R-1", Date.Today, deuda:=300)
        ' Five units sold: NC-1 returns 2, and the voided NC-2 must not count, so 5 - 2 = 3 remain
        ' and the line is not yet marked returned.
        Dim l As Integer = Linea(f, p, 5, 100)
        Devolucion(l, 2, "NC-1")
        Devolucion(l, 1, "NC-2", anulada:=True)
        Dim lv As factura_linea = factura.GetById(f).lst_FacturaLinea.Single()
        Assert.Equal(3D, lv.v_CantidadRemanente)
        Assert.False(lv.vFueDevuelta())
        ' Returning the last 3 units brings the remainder to 0, which is what flips vFueDevuelta
        ' to True.
        Devolucion(l, 3, "NC-3")
        lv = factura.GetById(f).lst_FacturaLinea.Single()
        Assert.Equal(0D, lv.v_CantidadRemanente)
        Assert.True(lv.vFueDevuelta())
        ' The NCs leave the debt at the 300 set on the sale.
        Assert.Equal(300D, factura.GetById(f).v_DeudaTotal)
        ' Two journal credits for 'VENTA R-1', installment 1: the unreconciled 120 is subtracted
        ' (300 - 120 = 180), while the reconciled 50 is not.
        ClsMain.Ejecutar("INSERT INTO libro_diario (fecha, cuenta_id, entidad_id, nro_comprobante, cuota, conciliado, haber) VALUES (NOW(), 1, @p0, 'VENTA R-1', 1, 0, 120)", cli.id)
        ClsMain.Ejecutar("INSERT INTO libro_diario (fecha, cuenta_id, entidad_id, nro_comprobante, cuota, conciliado, haber) VALUES (NOW(), 1, @p0, 'VENTA R-1', 1, 1, 50)", cli.id)
        Assert.Equal(180D, factura.GetById(f).v_DeudaTotal)
    End Sub

    <Fact>
    Public Sub UnParametroNuevoSeGuardaConSuValorPorDefecto()
        ' A random suffix makes sure the parameter does not exist yet, so the first call has to
        ' create it.
        Dim nombre As String = "PRUEBA " & Guid.NewGuid().ToString("N").Substring(0, 12)
        Assert.Equal("A", parametro.GetValor(nombre, "A", "Descripción", ClsEnumerados.Acceso.TODOS, "VENTA"))
        ' The second call offers default "B" and an empty description, but gets the stored "A",
        ' and the count below shows the description was not overwritten.
        Assert.Equal("A", parametro.GetValor(nombre, "B", "", ClsEnumerados.Acceso.TODOS, "VENTA"))
        Assert.Equal(1D, Escalar("COUNT(*)", "parametro WHERE nombre = @p0 AND descripcion = 'Descripción'", nombre))
    End Sub

    <Fact>
    Public Sub CadaMotivoDeNoDevolucionSeDetectaYSeExplica()
        Dim f As Integer = Venta("M-1", Date.Today)
        ' Each call creates its own product with an empty code and the given name, plus a line
        ' priced 10 on the same invoice, so descriptions are unique keys for the dictionary below.
        Dim vendida = Function(nombre As String, cantidad As Decimal) Linea(f, Producto("", nombre), cantidad, 10)
        Devolucion(vendida("toda", 2), 2, "NC-10")
        Devolucion(vendida("parte", 3), 1, "NC-11")
        Devolucion(vendida("anulada", 2), 2, "NC-12", anulada:=True)
        Remito(vendida("remito", 1), "R-20")
        Remito(vendida("remito anulado", 1), "R-21", anulado:=True)
        OrdenEntrega(vendida("entregada", 1), entregada:=True)
        OrdenEntrega(vendida("pendiente", 1), entregada:=False)
        vendida("sin cantidad", 0)
        ' Each line becomes "available units + reason text", for example the 3-unit line with 1
        ' returned gives "2 Disponible".
        Dim porNombre = Cargado().Lineas.ToDictionary(Function(x) x.Descripcion, Function(x) x.Disponible & " " & x.MotivoTexto)
        Assert.Equal("0 Ya devuelta en NC NC-10", porNombre("toda"))
        Assert.Equal("2 Disponible", porNombre("parte"))
        Assert.Equal("2 Disponible", porNombre("anulada"))
        Assert.Equal("0 Entregada con remito R-20 (anular el remito para devolverla)", porNombre("remito"))
        ' A voided delivery note frees the unit again, just as the voided NC on "anulada" does.
        Assert.Equal("1 Disponible", porNombre("remito anulado"))
        Assert.Equal("0 Orden de entrega ya entregada", porNombre("entregada"))
        ' A pending delivery order keeps the unit available and only adds a note, unlike the
        ' delivered one.
        Assert.Equal("1 Disponible (tiene orden de entrega pendiente)", porNombre("pendiente"))
        Assert.Equal("0 No disponible para devolución", porNombre("sin cantidad"))
    End Sub

    <Fact>
    Public Sub BuscarPrefiereElIdDeUnidadDespuesElCodigoYDespuesElTexto()
        Dim p As Integer = Producto("COD-9", "Sillón")
        Dim u As Integer = Unidad(p)
        ' This second product's code is the unit's id as text, so searching that text shows the
        ' unit id wins over a product code.
        Dim otro As Integer = Producto(u.ToString(), "Otro con código igual al id")
        Dim vieja As Integer = Venta("T-1", Date.Today.AddDays(-9))
        Linea(vieja, p, 1, 10, u)
        Linea(vieja, otro, 1, 10)
        Devolucion(Linea(Venta("T-2", Date.Today), p, 1, 10), 1, "NC-5")
        Linea(Venta("T-3", Date.Today.AddDays(-3)), p, 1, 10)
        Dim cls As ClsDisponibleDevolucion = Cargado()
        Assert.Equal({u}, cls.Buscar(u.ToString()).Select(Function(x) x.ProductoStkId))
        ' The code match ignores case; T-3 (3 days old) comes before T-1 (9 days), and the fully
        ' returned T-2 comes last although it is the newest.
        Assert.Equal({"T-3", "T-1", "T-2"}, cls.Buscar("cod-9").Select(Function(x) x.FacturaNro))
        ' "SILL" matches by description text and finds all three lines of the product.
        Assert.Equal(3, cls.Buscar("SILL").Count)
        Assert.Empty(cls.Buscar("  "))
    End Sub

    <Fact>
    Public Sub AgruparJuntaLasLineasDelMismoArticuloYSeparaLasNoDisponibles()
        Dim p As Integer = Producto("AG", "Taburete")
        Dim f As Integer = Venta("G-1", Date.Today)
        Linea(f, p, 1, 50)
        Linea(f, p, 2, 50)
        Linea(f, p, 1, 60)
        ' Three lines are free: 1 and 2 units at 50 merge into one article of 3, the line at 60
        ' stays apart, and the fully returned line at 50 forms its own entry.
        Devolucion(Linea(f, p, 1, 50), 1, "NC-3")
        Dim articulos = ClsDisponibleDevolucion.Agrupar(Cargado().Lineas)
        ' Cantidad keeps the sold quantity (1) even for the returned entry; ordinal sorting puts
        ' "1 Disponible" before "1 Ya devuelta" and then "3".
        Assert.Equal({"1 Disponible", "1 Ya devuelta en NC NC-3", "3 Disponible"}, articulos.Select(Function(a) a.Cantidad & " " & a.MotivoTexto).OrderBy(Function(s) s))
        Dim tres = articulos.Single(Function(a) a.Disponible = 3)
        Assert.Equal(2, tres.Lineas.Count)
    End Sub

    <Fact>
    Public Sub ElegirFacturaPorCodigoSigueLaListaLaTandaYLaPrioridad()
        Dim p As Integer = Producto("EL", "Biombo")
        Dim vieja As Integer = Venta("V-1", Date.Today.AddDays(-30))
        Dim conDeuda As Integer = Venta("V-2", Date.Today.AddDays(-20), deuda:=100)
        Dim nueva As Integer = Venta("V-3", Date.Today.AddDays(-1))
        For Each f As Integer In {vieja, conDeuda, nueva}
            ' V-1 gets 2 units and the others 1 each, so V-1 is the only invoice that still has a
            ' unit after one is already listed.
            Linea(f, p, If(f = vieja, 2, 1), 40)
        Next
        Dim cls As ClsDisponibleDevolucion = Cargado()
        Dim nada As Func(Of String, Integer) = Function(c) 0
        Dim eleccion = Function(pr As ClsDisponibleDevolucion.PrioridadFactura, enLista As Func(Of String, Integer), tanda As Integer())
                         Dim e = cls.ElegirFacturaPorCodigo("el", pr, enLista, tanda)
                         Return e.FacturaNro & ": " & e.Razon
                     End Function
        Assert.Equal("V-3: la más nueva", eleccion(ClsDisponibleDevolucion.PrioridadFactura.MasNueva, nada, {}))
        Assert.Equal("V-1: la más vieja", eleccion(ClsDisponibleDevolucion.PrioridadFactura.MasVieja, nada, {}))
        Assert.Equal("V-2: tiene saldo en cta cte de " & 100D.ToString("C2"), eleccion(ClsDisponibleDevolucion.PrioridadFactura.ConDeuda, nada, {}))
        ' An invoice that already has an NC in this batch beats the MasVieja priority.
        Assert.Equal("V-3: esa factura ya tiene NC en esta tanda", eleccion(ClsDisponibleDevolucion.PrioridadFactura.MasVieja, nada, {nueva}))
        Dim claveVieja As String = cls.Buscar("EL").First(Function(x) x.FacturaNro = "V-1").Clave
        ' An invoice already in the list beats both the batch and the MasNueva priority.
        Assert.Equal("V-1: ya estaba en la lista", eleccion(ClsDisponibleDevolucion.PrioridadFactura.MasNueva, Function(c) If(c = claveVieja, 1, 0), {nueva}))
        Dim soloLaVieja = Function(c As String) If(c = claveVieja, 0, 1)
        ' Every other key already has its single unit listed, so only V-1, with 2 units and 0
        ' listed, can still give one.
        Assert.Equal("V-1: es la única factura con unidades disponibles", eleccion(ClsDisponibleDevolucion.PrioridadFactura.MasNueva, soloLaVieja, {}))
        ' With 2 listed for every key, even V-1's two units are used up, so nothing can be chosen.
        Assert.Null(cls.ElegirFacturaPorCodigo("EL", ClsDisponibleDevolucion.PrioridadFactura.MasNueva, Function(c) 2, {}))
        Assert.Null(cls.ElegirFacturaPorCodigo("NO-ESTA", ClsDisponibleDevolucion.PrioridadFactura.MasNueva, nada, {}))
    End Sub

    <Fact>
    Public Sub OtrasFacturasDelMismoProductoConUnidadesLibres()
        Dim p As Integer = Producto("OT", "Cómoda")
        Linea(Venta("O-1", Date.Today.AddDays(-5)), p, 1, 10)
        Linea(Venta("O-2", Date.Today.AddDays(-4)), p, 2, 10)
        Linea(Venta("O-3", Date.Today.AddDays(-3)), p, 1, 10)
        ' Same code "OT" but a different product, so O-4 must never be offered as an alternative.
        Linea(Venta("O-4", Date.Today.AddDays(-2)), Producto("OT", "Otro producto con el mismo código"), 1, 10)
        Dim cls As ClsDisponibleDevolucion = Cargado()
        Dim articulos = ClsDisponibleDevolucion.Agrupar(cls.Lineas)
        Dim origen = articulos.Single(Function(a) a.FacturaNro = "O-3")
        Dim enO1 As String = articulos.Single(Function(a) a.FacturaNro = "O-1").Clave
        ' O-3 is the origin, O-1's only unit is already listed and O-4 is another product, which
        ' leaves only O-2.
        Assert.Equal({"O-2"}, cls.OtrasFacturasDe(origen, Function(c) If(c = enO1, 1, 0)).Select(Function(a) a.FacturaNro))
    End Sub

    <Fact>
    Public Sub ResumirNCEstimaLaParteQueBajaLaDeudaYLasLineasEscaneadasVanPrimero()
        Dim p As Integer = Producto("RN", "Placard")
        Dim f As Integer = Venta("N-1", Date.Today, deuda:=600)
        ' Two lines of 2 units at 300 (financed 800 and 400) merge into one article, which
        ' DisponiblesDe returns below from the first line's key.
        Linea(f, p, 2, 300, Unidad(p), financiado:=800)
        Dim escaneada As Integer = Unidad(p)
        Dim l2 As Integer = Linea(f, p, 2, 300, escaneada, financiado:=400)
        Dim cls As ClsDisponibleDevolucion = Cargado()
        Dim art As ClsDisponibleDevolucion.ArticuloEnFactura = cls.DisponiblesDe(cls.Lineas(0).Clave)
        art.Escaneadas.Add(escaneada)
        art.CantidadADevolver = 3
        ' The scanned line is used first and gives its 2 units, then the other line gives 1 for a
        ' total of 3; l2 - 1 relies on the first line's id coming just before l2.
        Assert.Equal({l2, l2 - 1}, art.LineasADevolver().Keys)
        Assert.Equal({2, 1}, art.LineasADevolver().Values)
        Dim r As ClsDisponibleDevolucion.ResumenNC = cls.ResumirNC({art}).Single()
        ' 3 units × 300 = 900, split into 400 toward the current account and 500 as credit (400 +
        ' 500 = 900), with the 400 kept within the 600 debt.
        Assert.Equal(900D, r.Total)
        Assert.Equal(600D, r.Deuda)
        Assert.Equal(400D, r.ACtaCte)
        Assert.Equal(500D, r.ACredito)
    End Sub

    <Fact>
    Public Sub ElResumenConsolidaLosRenglonesYDejaLaPromocionAlFinal()
        Dim p As Integer = Producto("RS", "Silla")
        Dim nc As Integer = Venta("0001-1", Date.Today, tipo:="NC")
        ' With their discounts, the two Silla lines give 100 - 10 = 90 and 200 - 20 = 180, which
        ' merge into "Silla 3 270".
        Linea(nc, p, 1, 100, bonificacion:=10)
        Linea(nc, p, 2, 100, bonificacion:=20)
        Linea(nc, Producto("RS2", "Banco"), 1, 30)
        ' A promotion line with no product and a discount of 15 shows as -15 and goes last, after
        ' Banco and Silla.
        Linea(nc, 0, 0, 0, bonificacion:=15, promocion:=True)
        Dim resumen As New ClsResumenDevolucion
        resumen.Agregar(factura.GetById(nc), factura.GetById(Venta("F-1", Date.Today)))
        Dim nota As ClsResumenDevolucion.NCDelResumen = resumen.NCs.Single()
        Assert.Equal({"Banco 1 30", "Silla 3 270", "Promoción: Promo 0 -15"}, nota.Renglones.Select(Function(x) String.Join(" ", x.Descripcion, x.Cantidad.ToString("0"), x.Importe.ToString("0"))))
        ' 30 + 270 - 15 = 285.
        Assert.Equal(285D, nota.Total)
        Assert.Equal("F-1", nota.NroFactura)
        Dim negativa As Integer = Venta("0001-2", Date.Today, tipo:="NC")
        ' A negative quantity still gives a positive amount: 3 × 10 - 5 = 25; passing Nothing for
        ' the invoice is accepted.
        Linea(negativa, p, -3, 10, bonificacion:=5)
        resumen.Agregar(factura.GetById(negativa), Nothing)
        Assert.Equal(25D, resumen.NCs(1).Renglones.Single().Importe)
    End Sub

    <Fact>
    Public Sub LaNCProrrateaEnlazaAnulaLaOrdenPendienteYBajaLaDeudaHastaLoQueSeDebe()
        Dim p As Integer = Producto("NC", "Escritorio")
        Dim f As Integer = Venta("NC-V1", Date.Today, deuda:=500)
        ' 4 units at 100 with a discount of 40 and 80 financed, so returning 3 should prorate
        ' these to 30 and 60.
        Dim l As Integer = Linea(f, p, 4, 100, bonificacion:=40, financiado:=80)
        OrdenEntrega(l, entregada:=False)
        Dim cfv As New ClsFacturaVta With {.Factura = factura.GetById(f)}
        ' When the confirmation callback returns False, no NC is made and no cred_deb link is
        ' written.
        Assert.Null(cfv.HacerNotaCredito(New Dictionary(Of Integer, Integer) From {{l, 3}}, Function(x) False))
        Assert.Equal(0D, Escalar("COUNT(*)", "cred_deb WHERE factura_linea_id = @p0", l))
        Dim nc As factura = cfv.HacerNotaCredito(New Dictionary(Of Integer, Integer) From {{l, 3}}, Function(x) True)
        Dim guardada As factura_linea = factura.GetById(nc.id).lst_FacturaLinea.Single()
        Assert.Equal({3D, 100D, 30D, 60D}, {guardada.cantidad, guardada.precio, guardada.bonificacion, guardada.adic_importe_financiado})
        Assert.Equal(guardada.id, CInt(Escalar("cred_deb_linea_id", "cred_deb WHERE factura_linea_id = @p0", l)))
        ' 3 × 100 - 30 = 270, and the debt drops from 500 to 230.
        Assert.Equal(270D, nc.v_TotalFactura)
        Assert.Equal(230D, factura.GetById(f).v_DeudaTotal)
        Assert.Equal(1D, Escalar("anulada", "orden_entrega_linea WHERE factura_linea_id = @p0", l))
        ' The invoice is reloaded so the second NC sees the first NC's return.
        cfv.Factura = factura.GetById(f)
        Dim otra As factura = cfv.HacerNotaCredito(New Dictionary(Of Integer, Integer) From {{l, 1}}, Function(x) True)
        Assert.NotEqual(nc.nro_factura, otra.nro_factura)
        ' The last unit is worth 100 - 10 = 90, so the debt goes from 230 to 140 and no units
        ' remain.
        Assert.Equal(140D, factura.GetById(f).v_DeudaTotal)
        Assert.Equal(0D, factura.GetById(f).lst_FacturaLinea.Single().v_CantidadRemanente)
        Dim chica As Integer = Venta("NC-V2", Date.Today, deuda:=50)
        Dim l2 As Integer = Linea(chica, p, 1, 100)
        Call New ClsFacturaVta With {.Factura = factura.GetById(chica)}.HacerNotaCredito(New Dictionary(Of Integer, Integer) From {{l2, 1}}, Function(x) True)
        ' An NC of 100 against a debt of 50 leaves the debt at 0, not negative.
        Assert.Equal(0D, factura.GetById(chica).v_DeudaTotal)
    End Sub
End Class
