''' <summary>Un trabajo de la pantalla de devoluciones por prueba (../shared/JOBS.md), como lo usa el cajero.</summary>
Public Class PantallaTests
    Inherits Base

    <Fact>
    Public Sub Job1_CargaLasVentasDelLibroYLaFechaYPreguntaAntesDeVaciarLaLista()
        ' P-1 is 3 days old with 2 units. P-2 is 13 months old with 5 units. C-1 is conciliated
        ' and dated today with 4 units.
        Dim p As Integer = Producto("A1", "Silla")
        Linea(Venta("P-1", Date.Today.AddDays(-3)), p, 2, 100)
        Linea(Venta("P-2", Date.Today.AddMonths(-13)), p, 5, 100)
        Linea(Venta("C-1", Date.Today, conciliado:=True), p, 4, 100)
        EnPantalla(
            Sub(frm)
                Dim estado As Label = Ctl(Of Label)(frm, "lblEstado")
                ' Only P-1 is expected in the PRUEBA load, so the screen shows 1 sale and its 2
                ' units: the old P-2 and the conciliated C-1 do not count.
                Assert.StartsWith("1 ventas PRUEBA", estado.Text)
                Assert.Contains("2 unidades disponibles", estado.Text)
                Assert.False(Ctl(Of ProgressBar)(frm, "pbProgreso").Visible)
                Buscar(frm, "silla")
                Responder(Escribir("1"))
                Elegir(Ctl(Of DataGridView)(frm, "dgvResultado"), 0)
                Clic(frm, "btnAgregar")
                Ctl(Of RadioButton)(frm, "rbConciliado").Checked = True
                ' Changing the radio button alone does not reload; it only warns that the filters
                ' changed.
                Assert.StartsWith("Cambiaron los filtros", estado.Text)
                ' Refusing to empty the list keeps the added row and sets the filter back to
                ' PRUEBA.
                Responder(No)
                Clic(frm, "btnCargar")
                Assert.True(Ctl(Of RadioButton)(frm, "rbPrueba").Checked)
                Assert.Single(Devolver(frm))
                Ctl(Of RadioButton)(frm, "rbConciliado").Checked = True
                Responder(Si)
                Clic(frm, "btnCargar")
                ' Accepting empties the list and reloads as CONCILIADO, where only C-1 with its 4
                ' units counts.
                Assert.Empty(Devolver(frm))
                Assert.StartsWith("1 ventas CONCILIADO", estado.Text)
                Assert.Contains("4 unidades disponibles", estado.Text)
            End Sub)
    End Sub

    <Fact>
    Public Sub Job2_BuscarListaPorFacturaYDiceElMotivoDeLoQueNoSeDevuelve()
        Dim p As Integer = Producto("B1", "Mesa ratona")
        ' B-1, 10 days old, has one line already returned in NC-77 and one delivered with remito
        ' R-55. B-2, 2 days old, has 2 free units.
        Dim vieja As Integer = Venta("B-1", Date.Today.AddDays(-10))
        Devolucion(Linea(vieja, p, 1, 500), 1, "NC-77")
        Remito(Linea(vieja, p, 1, 450), "R-55")
        Linea(Venta("B-2", Date.Today.AddDays(-2)), p, 2, 500)
        EnPantalla(
            Sub(frm)
                Buscar(frm, "RATONA")
                Dim grilla As DataGridView = Ctl(Of DataGridView)(frm, "dgvResultado")
                grilla.Refresh()
                Dim articulos = Filas(Of ClsDisponibleDevolucion.ArticuloEnFactura)(frm, "dgvResultado")
                ' The search ignores case and lists every line of the product, newest invoice
                ' first, including those that cannot be returned.
                Assert.Equal({"B-2", "B-1", "B-1"}, articulos.Select(Function(a) a.FacturaNro))
                Assert.Equal("Disponible", articulos(0).MotivoTexto)
                Assert.Contains("Ya devuelta en NC NC-77", articulos.Select(Function(a) a.MotivoTexto))
                Assert.Contains("Entregada con remito R-55 (anular el remito para devolverla)", articulos.Select(Function(a) a.MotivoTexto))
                ' The third row is a B-1 line that cannot be returned, and it is shown in gray.
                Assert.Equal(Color.Gray, grilla.Rows(2).DefaultCellStyle.ForeColor)
                ' The summary counts only returnable units, which here means B-2's 2 units.
                Assert.Contains("2 unidades disponibles en 1 factura(s)", Ctl(Of Label)(frm, "lblResumen").Text)
                Buscar(frm, "sofá")
                Assert.Empty(grilla.Rows)
                ' No answer is queued, so the not-found dialog is cancelled; its text is still
                ' recorded.
                Assert.Contains(dialogos, Function(d) d.Contains("No se encontró ""sofá"""))
            End Sub)
    End Sub

    <Fact>
    Public Sub Job3_LaUnidadEscaneadaVaSolaALaListaUnaVez()
        Dim p As Integer = Producto("C1", "Lámpara")
        Dim f As Integer = Venta("C-1", Date.Today.AddDays(-1))
        ' Two stock units of the same product. The second unit's line is returned in NC-9.
        Dim libre As Integer = Unidad(p)
        Dim devuelta As Integer = Unidad(p)
        Linea(f, p, 1, 300, libre)
        Devolucion(Linea(f, p, 1, 300, devuelta), 1, "NC-9")
        EnPantalla(
            Sub(frm)
                Buscar(frm, libre.ToString())
                ' Scanning a unit id adds that unit straight to the return list, without a
                ' quantity dialog.
                Assert.Equal(libre.ToString(), Devolver(frm).Single().IdTexto)
                Buscar(frm, libre.ToString())
                ' A second scan of the same unit only warns, and the quantity stays 1.
                Assert.Equal(1, Devolver(frm).Single().CantidadADevolver)
                Assert.Contains(dialogos, Function(d) d.Contains("La unidad " & libre & " ya se escaneó"))
                Buscar(frm, devuelta.ToString())
                Assert.Contains(dialogos, Function(d) d.Contains("La unidad " & devuelta & " no se puede devolver: Ya devuelta en NC NC-9."))
                ' A unit that was already returned is refused with its reason, and the list keeps
                ' its single row.
                Assert.Single(Devolver(frm))
            End Sub)
    End Sub

    <Fact>
    Public Sub Job4_ElCodigoVaSoloALaFacturaDeLaPrioridadYConElegirSoloLista()
        Dim p As Integer = Producto("D1", "Perchero")
        ' D-1 is 20 days old and D-2 is 2 days old, so D-1 is the oldest invoice.
        Linea(Venta("D-1", Date.Today.AddDays(-20)), p, 1, 70)
        Linea(Venta("D-2", Date.Today.AddDays(-2)), p, 1, 80)
        ClsDisponibleDevolucion.LeerPrioridad()
        Try
            ' The priority is a shared parametro row. Finally puts it back to ELEGIR even if an
            ' assertion fails, so other tests are not affected.
            ClsMain.Ejecutar("UPDATE parametro SET valor = 'Más vieja' WHERE nombre = @p0", ClsDisponibleDevolucion.ParametroPrioridad)
            EnPantalla(
                Sub(frm)
                    Assert.Contains("cada unidad va sola a la más vieja", Ctl(Of Label)(frm, "lblEstado").Text)
                    Buscar(frm, "d1")
                    ' With the oldest-invoice priority, searching the code adds the unit directly
                    ' to D-1.
                    Assert.Equal("D-1", Devolver(frm).Single().FacturaNro)
                    Assert.Contains("(factura D-1: la más vieja)", Ctl(Of Label)(frm, "lblResumen").Text)
                End Sub)
        Finally
            ClsMain.Ejecutar("UPDATE parametro SET valor = 'ELEGIR' WHERE nombre = @p0", ClsDisponibleDevolucion.ParametroPrioridad)
        End Try
        EnPantalla(
            Sub(frm)
                Buscar(frm, "D1")
                ' With ELEGIR, the same search lists both invoices for the cashier to choose from
                ' and adds nothing.
                Assert.Equal(2, Ctl(Of DataGridView)(frm, "dgvResultado").Rows.Count)
                Assert.Empty(Devolver(frm))
            End Sub)
    End Sub

    <Fact>
    Public Sub Job5_LaListaSeArmaAMano()
        Dim p As Integer = Producto("E1", "Banqueta")
        Linea(Venta("E-1", Date.Today), p, 3, 100)
        EnPantalla(
            Sub(frm)
                Buscar(frm, "banqueta")
                ' The line has 3 units, so "9" is refused and the quantity is asked again; "2" is
                ' accepted. That makes exactly two dialogs.
                Responder(Escribir("9"), Escribir("2"))
                Elegir(Ctl(Of DataGridView)(frm, "dgvResultado"), 0)
                Tecla(Ctl(Of DataGridView)(frm, "dgvResultado"), Keys.Enter)
                Assert.Equal(2, dialogos.Count)
                Assert.Equal(2, Devolver(frm).Single().CantidadADevolver)
                Dim dgv As DataGridView = Ctl(Of DataGridView)(frm, "dgvDevolver")
                ' Editing the cell to 3 is accepted. Editing it to 4 is refused, so the row keeps
                ' 3 and the summary shows the allowed range. CancelEdit drops a refused edit so
                ' the next pass can start a new one.
                For Each cant As String In {"3", "4"}
                    dgv.CurrentCell = dgv.Rows(0).Cells("colDevCantidad")
                    dgv.BeginEdit(True)
                    dgv.EditingControl.Text = cant
                    dgv.EndEdit()
                    dgv.CancelEdit()
                Next
                Assert.Equal(3, Devolver(frm).Single().CantidadADevolver)
                Assert.Contains("La cantidad tiene que ser entre 1 y 3", Ctl(Of Label)(frm, "lblResumen").Text)
                dgv.EndEdit()
                Elegir(dgv, 0)
                ' Delete on a selected row removes it from the list.
                Tecla(dgv, Keys.Delete)
                Assert.Empty(Devolver(frm))
            End Sub)
    End Sub

    <Fact>
    Public Sub Job6_UnaFilaPasaAOtraFacturaDelMismoProducto()
        Dim p As Integer = Producto("F1", "Estante")
        ' F-1 is 10 days old with 2 units at 100. F-2 is 3 days old with 3 units at 90. The
        ' newest, F-2, is result row 0, and 2 of its units are added.
        Linea(Venta("F-1", Date.Today.AddDays(-10)), p, 2, 100)
        Linea(Venta("F-2", Date.Today.AddDays(-3)), p, 3, 90)
        EnPantalla(
            Sub(frm)
                Buscar(frm, "Estante")
                Responder(Escribir("2"))
                Elegir(Ctl(Of DataGridView)(frm, "dgvResultado"), 0)
                Clic(frm, "btnAgregar")
                Elegir(Ctl(Of DataGridView)(frm, "dgvDevolver"), 0)
                Clic(frm, "btnCambiarFactura")
                Dim menu As ContextMenuStrip = MenuAbierto()
                ' The menu offers only the product's other invoice, F-1.
                Assert.Contains("Factura F-1", menu.Items.Cast(Of ToolStripItem)().Single().Text)
                Responder(Escribir("1"))
                menu.Items(0).PerformClick()
                Application.DoEvents()
                ' Moving 1 unit splits the row: 1 stays on F-2 and 1 moves to F-1.
                Assert.Equal({"F-2 1", "F-1 1"}, Devolver(frm).Select(Function(a) a.FacturaNro & " " & a.CantidadADevolver))
            End Sub)
    End Sub

    <Fact>
    Public Sub Job7_NCAGenerarMuestraUnaNCPorFacturaConLaDeudaQueBaja()
        Dim p As Integer = Producto("G1", "Colchón")
        ' G-1 is 9 days old with a debt of 300 on CTA CTE; its line has 3 units at 100 with 60
        ' financed. G-2 is 1 day old with 1 unit at 50 and no debt.
        Dim conDeuda As Integer = Venta("G-1", Date.Today.AddDays(-9), deuda:=300)
        Linea(conDeuda, p, 3, 100, financiado:=60)
        Linea(Venta("G-2", Date.Today.AddDays(-1)), p, 1, 50)
        EnPantalla(
            Sub(frm)
                Buscar(frm, "colchón")
                Responder(Escribir("1"))
                ' Both result rows are selected, G-2 first, with a single answer "1" queued.
                Elegir(Ctl(Of DataGridView)(frm, "dgvResultado"), 0, 1)
                Clic(frm, "btnAgregar")
                Dim ncs = Filas(Of ClsDisponibleDevolucion.ResumenNC)(frm, "dgvNC")
                ' One summary per invoice. G-2 has no debt, so its 50 goes entirely to credit. G-1
                ' has a debt of 300, so its unit of 100 lowers the cuenta corriente by 100 and
                ' leaves 0 for credit.
                Assert.Equal({"G-2 1 50 0 0 50", "G-1 1 100 300 100 0"}, ncs.Select(Function(r) String.Join(" ", r.FacturaNro, r.Unidades, CInt(r.Total), CInt(r.Deuda), CInt(r.ACtaCte), CInt(r.ACredito))))
                Dim dgvNC As DataGridView = Ctl(Of DataGridView)(frm, "dgvNC")
                ' A click on the G-1 summary row, raised through the protected OnCellClick,
                ' selects that invoice's rows in the return list.
                GetType(DataGridView).GetMethod("OnCellClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dgvNC, {New DataGridViewCellEventArgs(0, 1)})
                Dim marcadas = Ctl(Of DataGridView)(frm, "dgvDevolver").SelectedRows.Cast(Of DataGridViewRow)()
                Assert.Equal("G-1", CType(marcadas.Single().DataBoundItem, ClsDisponibleDevolucion.ArticuloEnFactura).FacturaNro)
            End Sub)
    End Sub

    <Fact>
    Public Sub Job8_HacerNCGuardaUnaNCPorFacturaYLoNoGuardadoQuedaEnLaLista()
        Dim p As Integer = Producto("H1", "Ropero")
        ' H-1 is 10 days old with a debt of 200 and 2 units at 100 that have a pending delivery
        ' order. H-2 and H-3 have one unit each at 80 and 90.
        Dim vieja As Integer = Venta("H-1", Date.Today.AddDays(-10), deuda:=200)
        Dim lineaVieja As Integer = Linea(vieja, p, 2, 100)
        OrdenEntrega(lineaVieja, entregada:=False)
        Linea(Venta("H-2", Date.Today.AddDays(-2)), p, 1, 80)
        Linea(Venta("H-3", Date.Today.AddDays(-1)), p, 1, 90)
        Dim filasAlPreguntar As Integer
        EnPantalla(
            Sub(frm)
                Buscar(frm, "ropero")
                Responder(Escribir("2"))
                Elegir(Ctl(Of DataGridView)(frm, "dgvResultado"), 0, 1, 2)
                Clic(frm, "btnAgregar")
                ' The dialogs from adding rows are cleared, so only those of saving are checked.
                dialogos.Clear()
                ' H-3 se guarda y sale de la grilla antes de que se pregunte por H-2.
                Responder(Si, Si, Sub(f)
                                      filasAlPreguntar = Ctl(Of DataGridView)(frm, "dgvDevolver").RowCount
                                      f.DialogResult = DialogResult.No
                                  End Sub, Si, Si, No)
                Clic(frm, "btnHacerNC")
                ' Answers and titles line up in order. The pending order is accepted; of the three
                ' credit note questions, the first and third are accepted and the second, which
                ' asks about H-2, is refused; the final summary is declined.
                Assert.Equal({"Orden de entrega pendiente", "Nota de crédito", "Nota de crédito", "NC por devolución", "Nota de crédito", "Resumen de devolución"}, dialogos.Select(Function(d) d.Split(":"c)(0)))
                ' At the moment H-2 is asked about, only H-2 and H-1 remain, because H-3 was
                ' already saved.
                Assert.Equal(2, filasAlPreguntar)
                ' H-3 and H-1 are saved; H-2, which was refused, stays in the list.
                Assert.Equal(2, frm.NotasCreditoGuardadas)
                Assert.Equal("H-2", Devolver(frm).Single().FacturaNro)
                Buscar(frm, "ropero")
                Dim h1 = Filas(Of ClsDisponibleDevolucion.ArticuloEnFactura)(frm, "dgvResultado").Single(Function(a) a.FacturaNro = "H-1")
                ' A new search reports H-1 as returned in the credit note just saved.
                Assert.StartsWith("Ya devuelta en NC 0001-", h1.MotivoTexto)
            End Sub)
        ' Returning both units of H-1, 2 × 100, clears its debt of 200.
        Assert.Equal(0D, factura.GetById(vieja).v_DeudaTotal)
        ' Accepting the pending-order question marks the delivery order line as cancelled.
        Assert.Equal(1D, Escalar("anulada", "orden_entrega_linea WHERE factura_linea_id = @p0", lineaVieja))
    End Sub

    <Fact>
    Public Sub Job9_ElResumenParaElClienteMuestraLasNCGuardadas()
        Dim p As Integer = Producto("I1", "Alfombra")
        ' Two units at 100 with a discount of 20 make the 180 shown on the report line.
        Linea(Venta("I-1", Date.Today), p, 2, 100, bonificacion:=20)
        Dim informe As String = ""
        EnPantalla(
            Sub(frm)
                Buscar(frm, "alfombra")
                Responder(Escribir("2"))
                Elegir(Ctl(Of DataGridView)(frm, "dgvResultado"), 0)
                Clic(frm, "btnAgregar")
                ' The third dialog is the report window. Its viewer text is kept, and the window
                ' is closed directly instead of being given a DialogResult.
                Responder(Si, Si, Sub(f)
                                     informe = CType(f, modReportes.FrmConsultaReports).ReportViewer1.Text
                                     f.Close()
                                 End Sub)
                Clic(frm, "btnHacerNC")
                Assert.True(Ctl(Of Button)(frm, "btnResumen").Enabled)
            End Sub)
        Assert.Contains("Cliente: " & cli.AyNCliente, informe)
        Assert.Contains("TOTAL DEVUELTO: 2 unidad(es) en 1 NC", informe)
        ' The data-source row is printed as property values joined by " | ", so this checks the
        ' description, quantity and amount of the returned line.
        Assert.Contains("Alfombra | 2 | 180.00", informe)
        Assert.Contains("Total NC 0001-", informe)
    End Sub
End Class
