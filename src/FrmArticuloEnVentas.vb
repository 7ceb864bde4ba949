Imports modEntities
Imports modEstilos
Imports modFunciones

''' <summary>
''' Pantalla de devoluciones: arma una LISTA de todo lo que el cliente devuelve de una vez.
''' Se filtra con PRUEBA/CONCILIADO y fecha, se cargan las ventas del cliente, y por cada
''' artículo se escanea una unidad o se elige la cantidad.
'''
''' El cuadro "NC a generar" muestra las notas de crédito que se van a hacer (una por
''' factura) y "Para devolver" el detalle de qué lleva cada NC.
''' </summary>
Public Class FrmArticuloEnVentas
    ' Cliente elegido y si se trae CONCILIADO (True) o PRUEBA (False).
    Private ReadOnly clienteElegido As cliente
    Private ReadOnly ventas As New ClsDisponibleDevolucion

    Private cargado As Boolean = False
    Private ultimaBusqueda As String = ""

    ' Lo que el cliente va a devolver. Se vacía al cambiar los filtros (se avisa antes)
    ' y se quita lo que ya tiene NC guardada.
    Private ReadOnly paraDevolver As New List(Of ClsDisponibleDevolucion.ArticuloEnFactura)
    Private ReadOnly bsDevolver As New BindingSource()
    Private revirtiendoFiltros As Boolean = False

    ' Filtros con los que está cargada la lista de ventas.
    Private conciliadoCargado As Boolean
    Private desdeCargado As DateTime
    Private estadoCargado As String = ""

    ' Prioridad de factura configurada para agregar sola una unidad al escanear un código.
    Private ReadOnly prioridad As ClsDisponibleDevolucion.PrioridadFactura =
        ClsDisponibleDevolucion.LeerPrioridad()

    ''' <summary>
    ''' Abre la NC de una factura (por id) con las líneas y cantidades a devolver.
    ''' Devuelve la NC guardada, o Nothing si no se guardó.
    ''' </summary>
    Public Property AbrirNotaCredito As Func(Of Integer, Dictionary(Of Integer, Integer), factura)

    Private ReadOnly resumenCliente As New ClsResumenDevolucion
    Private _ncGuardadas As Integer = 0

    ''' <summary>Cuántas NC se guardaron desde esta pantalla.</summary>
    Public ReadOnly Property NotasCreditoGuardadas As Integer
        Get
            Return _ncGuardadas
        End Get
    End Property

    ' "Para devolver" y "NC a generar" dentro de un SplitContainer arrastrable.
    Private splitDevolverNC As SplitContainer

    ''' <summary>
    ''' Pone a "Para devolver" y "NC a generar" una al lado de la otra dentro de un
    ''' SplitContainer arrastrable para acomodar el reparto a lo que necesite el cajero.
    ''' </summary>
    Private Sub ArmarDivisionGrillasDeAbajo()
        Dim panel = gbxDevolver.Parent
        ' This is read before gbxNC is redocked to Fill, while it still has its design width.
        Dim anchoNC = gbxNC.Width

        splitDevolverNC = New SplitContainer With {
            .Name = "splitDevolverNC",
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .FixedPanel = FixedPanel.None,
            .SplitterWidth = 6,
            .BackColor = SystemColors.ControlDark
        }
        ' The panels would otherwise take the split container's dark BackColor as an ambient
        ' value. Using the parent's colour leaves only the splitter bar dark.
        splitDevolverNC.Panel1.BackColor = panel.BackColor
        splitDevolverNC.Panel2.BackColor = panel.BackColor

        ' Se sacan los dos cuadros del panel de abajo y se pasan a cada lado del split.
        panel.SuspendLayout()
        panel.Controls.Remove(gbxDevolver)
        panel.Controls.Remove(gbxNC)
        panel.Controls.Add(splitDevolverNC)
        splitDevolverNC.BringToFront()   ' Dock=Fill no pisa los de arriba (pnlAccionesLista)
        gbxDevolver.Dock = DockStyle.Fill
        gbxNC.Dock = DockStyle.Fill
        splitDevolverNC.Panel1.Controls.Add(gbxDevolver)
        splitDevolverNC.Panel2.Controls.Add(gbxNC)
        panel.ResumeLayout(True)

        ' "NC a generar" arranca con el ancho que tenía en el diseño.
        Try
            ' Example: 1084 wide, NC box 470 and splitter 6 give 608 for "Para devolver". The
            ' distance is set before the minimum sizes, and either setter can throw when the
            ' current width leaves no valid range.
            splitDevolverNC.SplitterDistance =
                Math.Max(150, splitDevolverNC.Width - anchoNC - splitDevolverNC.SplitterWidth)
            splitDevolverNC.Panel1MinSize = 150
            splitDevolverNC.Panel2MinSize = 150
        Catch
            ' Si la ventana todavía es muy chica no hay rango para partir.
        End Try
    End Sub

    ' Leyendas que se parten en varias líneas cuando se hace angosta la ventana.
    Private lblNCEstimado As Label
    Private ReadOnly altoOriginal As New Dictionary(Of Control, Integer)
    Private ajustandoLeyendas As Boolean

    ''' <summary>
    ''' Agrega el total estimado debajo del título de "NC a generar", hace que los totales
    ''' de "Para devolver" ocupen el pie, y recalcula el alto de las leyendas cuando cambia
    ''' su texto o el tamaño de los paneles.
    ''' </summary>
    Private Sub PrepararLeyendas()
        ' Total estimado de las NC arriba del cuadro "NC a generar".
        lblNCEstimado = New Label With {
            .Name = "lblNCEstimado", .AutoSize = False, .Dock = DockStyle.Top,
            .Font = New Font(gbxNC.Font, FontStyle.Bold), .Padding = New Padding(3, 2, 3, 2)}
        gbxNC.Controls.Add(lblNCEstimado)

        ' Los totales ocupan el pie al lado del botón y se parten en líneas si no entran.
        lblTotales.AutoSize = False
        lblTotales.Dock = DockStyle.Fill
        lblTotales.TextAlign = ContentAlignment.MiddleLeft
        lblTotales.Padding = New Padding(6, 2, 4, 2)
        ' The front-most control docks last, so Fill takes the space left beside
        ' btnCambiarFactura, which is docked Right.
        lblTotales.BringToFront()

        ' Recordar el alto con el que quedó el diseño para no achicar de más
        For Each c As Control In New Control() {pnlFiltros, pnlAccionesLista, pnlDevolverPie, lblNCAyuda}
            ' These design heights are the floor each panel returns to when the text gets shorter.
            ' AjustarLeyendas reads them, so they must be stored before the handlers below are
            ' wired.
            altoOriginal(c) = c.Height
        Next

        ' Se recalcula cada vez que una leyenda cambia de texto y cuando cambia el ancho.
        For Each lbl As Label In New Label() {lblNCEstimado, lblNCAyuda, lblTotales, lblEstado, lblAyudaLista}
            AddHandler lbl.TextChanged, AddressOf AjustarLeyendas
        Next
        For Each p As Control In New Control() {pnlFiltros, pnlAccionesLista, pnlDevolverPie, gbxNC}
            AddHandler p.SizeChanged, AddressOf AjustarLeyendas
        Next

        AjustarLeyendas(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Ajusta el alto de las leyendas para que el texto se vea entero, partido en palabras.
    ''' </summary>
    Private Sub AjustarLeyendas(sender As Object, e As EventArgs)
        ' Setting heights raises SizeChanged on the same panels wired to this handler, and the
        ' flag stops that re-entry. The handler also does nothing until lblNCEstimado exists.
        If ajustandoLeyendas OrElse lblNCEstimado Is Nothing Then Return
        ajustandoLeyendas = True
        Try
            lblNCEstimado.Height = AltoParaTexto(lblNCEstimado, lblNCEstimado.ClientSize.Width, 0)
            lblNCAyuda.Height = AltoParaTexto(lblNCAyuda, lblNCAyuda.ClientSize.Width, 0)
            pnlDevolverPie.Height = AltoParaTexto(lblTotales, lblTotales.ClientSize.Width,
                                                  altoOriginal(pnlDevolverPie))
            ' Leyendas sueltas: el panel crece para que entren.
            AjustarLeyendaSuelta(lblEstado, pnlFiltros)
            AjustarLeyendaSuelta(lblAyudaLista, pnlAccionesLista)
        Finally
            ajustandoLeyendas = False
        End Try
    End Sub

    Private Shared Function AltoParaTexto(lbl As Label, ancho As Integer,
                                          altoMinimo As Integer) As Integer
        ' With no text, or 10 px or less of usable width, the height is kept as it is and is never
        ' below the minimum.
        If lbl.Text = "" OrElse ancho - lbl.Padding.Horizontal <= 10 Then Return Math.Max(altoMinimo, lbl.Height)
        Dim h = TextRenderer.MeasureText(lbl.Text, lbl.Font,
            New Size(ancho - lbl.Padding.Horizontal, Integer.MaxValue),
            TextFormatFlags.WordBreak Or TextFormatFlags.TextBoxControl).Height
        ' Example: text measuring 26 px with 2 + 2 padding gives 26 + 4 + 4 = 34.
        Return Math.Max(altoMinimo, h + lbl.Padding.Vertical + 4)
    End Function

    ''' <summary>
    ''' Leyendas sueltas: se limitan al ancho del panel (con margen) y el panel crece para
    ''' abajo hasta mostrarlas enteras.
    ''' </summary>
    Private Sub AjustarLeyendaSuelta(lbl As Label, panel As Control)
        ' An AutoSize label with a maximum width wraps its text, and height 0 leaves the height
        ' unlimited. The width is at least 60 px and ends 8 px before the panel's right edge.
        lbl.MaximumSize = New Size(Math.Max(60, panel.ClientSize.Width - lbl.Left - 8), 0)
        ' Example: lblEstado at Top 38 wrapping to 26 px ends at 64, so pnlFiltros grows to 68.
        ' Its design height of 64 is the floor.
        panel.Height = Math.Max(altoOriginal(panel), lbl.Bottom + 4)
    End Sub

    Public Sub New(cli As cliente, conciliado As Boolean)
        InitializeComponent()

        clienteElegido = cli
        rbConciliado.Checked = conciliado
        rbPrueba.Checked = Not conciliado
        dtpDesde.Value = Date.Today.AddMonths(-12)

        ' List(Of T) raises no change notices. Every change to paraDevolver is followed by
        ' bsDevolver.ResetBindings so the grid shows it.
        bsDevolver.DataSource = paraDevolver
        dgvDevolver.DataSource = bsDevolver
    End Sub

    Private Sub FrmArticuloEnVentas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ClsEstilo.AplicarEstilo(Me, ClsVariablesSesion.Instancia)

        ' La cantidad a devolver se edita: columna destacada para que se entienda que se cambia.
        With colDevCantidad.DefaultCellStyle
            .BackColor = Color.LightYellow
            .ForeColor = Color.Black
            .Font = New Font(dgvDevolver.Font, FontStyle.Bold)
        End With

        ' El estado son frases largas: que se partan en líneas en vez de cortarse.
        colEstado.DefaultCellStyle.WrapMode = DataGridViewTriState.True
        colEstado.MinimumWidth = 200
        ' El crédito a favor deja de llenar el ancho y toma un ancho fijo.
        colNCCredito.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
        colNCCredito.Width = 90
        ' Barras de desplazamiento cuando la grilla de NC no entra en el cuadro.
        dgvNC.ScrollBars = ScrollBars.Both
        ' Ancho mínimo de las descripciones.
        colDescripcion.MinimumWidth = 150
        colDevDescripcion.MinimumWidth = 150

        ' "Para devolver" y "NC a generar" lado a lado en un split arrastrable.
        ArmarDivisionGrillasDeAbajo()

        ' Las leyendas largas se parten en líneas al angostar la ventana.
        PrepararLeyendas()

        ' El alto de cada fila de la grilla de arriba se acomoda a su contenido.
        dgvResultado.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders

        lblCliente.Text = "Cliente: " & If(clienteElegido Is Nothing, "", clienteElegido.AyNCliente)
        ActualizarTotales()
    End Sub

    Private Sub FrmArticuloEnVentas_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Loading starts in Shown, so the window is already on screen during the slow load.
        CargarVentas()
    End Sub

    Private Sub btnCargar_Click(sender As Object, e As EventArgs) Handles btnCargar.Click
        If Not ConfirmarCambioFiltros() Then Return
        CargarVentas()
    End Sub

    ''' <summary>
    ''' Cambiar PRUEBA/CONCILIADO o la fecha no carga nada solo: hay que elegir "Cargar
    ''' ventas" (así el cajero no pierde sin querer la lista que armó).
    ''' </summary>
    Private Sub Filtros_Changed(sender As Object, e As EventArgs) _
        Handles rbPrueba.CheckedChanged, rbConciliado.CheckedChanged, dtpDesde.ValueChanged
        ' Changes are ignored while VolverFiltrosCargados restores the controls, and before the
        ' first load. That covers the constructor setting the radio buttons and the date.
        If revirtiendoFiltros OrElse Not cargado Then Return
        lblEstado.Text = If(FiltrosCambiados(),
                            "Cambiaron los filtros: tocar ""Cargar ventas"" para buscar con los nuevos.",
                            estadoCargado)
    End Sub

    Private Function FiltrosCambiados() As Boolean
        ' Only the date part counts, so the time inside dtpDesde.Value never makes the filters
        ' look changed.
        Return cargado AndAlso
               ((rbConciliado.Checked <> conciliadoCargado) OrElse dtpDesde.Value.Date <> desdeCargado.Date)
    End Function

    ''' <summary>
    ''' Si hay cosas armadas en "Para devolver" y el cajero quiere cambiar PRUEBA/CONCILIADO
    ''' o la fecha, se avisa antes de vaciar la lista.
    ''' </summary>
    Private Function ConfirmarCambioFiltros() As Boolean
        ' True means go ahead, because nothing changed or there is nothing to lose. On No the
        ' controls go back to the loaded filters and the caller stops.
        If Not FiltrosCambiados() OrElse paraDevolver.Count = 0 Then Return True
        If MessageBox.Show(Me, String.Format(
                "Hay {0} unidad(es) en ""Para devolver"". Al cambiar PRUEBA/CONCILIADO o la " &
                "fecha se vacía la lista. ¿Continuar?", paraDevolver.Sum(Function(x) x.CantidadADevolver)),
                "Atención", MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            VolverFiltrosCargados()
            Return False
        End If
        paraDevolver.Clear()
        bsDevolver.ResetBindings(False)
        ActualizarTotales()
        Return True
    End Function

    Private Sub VolverFiltrosCargados()
        ' The flag keeps Filtros_Changed from rewriting lblEstado while the controls are set back.
        ' The loaded status text is restored afterwards.
        revirtiendoFiltros = True
        rbConciliado.Checked = conciliadoCargado
        rbPrueba.Checked = Not conciliadoCargado
        dtpDesde.Value = desdeCargado
        revirtiendoFiltros = False
        lblEstado.Text = estadoCargado
    End Sub

    ''' <summary>
    ''' Progreso de la carga de ventas y de las NC que se abren. Refresca el pie para que
    ''' se vea mientras dura el proceso.
    ''' </summary>
    Private Sub MostrarProgreso(porcentaje As Integer, texto As String)
        pbProgreso.Visible = True
        ' ProgressBar.Value throws outside Minimum..Maximum, which is 0..100 by default here, so
        ' the percentage is clamped.
        pbProgreso.Value = Math.Max(0, Math.Min(100, porcentaje))
        lblProgreso.Text = texto
        ' The work runs on the UI thread, so the footer is repainted now instead of after the work
        ' ends.
        pnlPie.Refresh()
    End Sub

    Private Sub OcultarProgreso()
        pbProgreso.Visible = False
        lblProgreso.Text = ""
        pnlPie.Refresh()
    End Sub

    Private Sub CargarVentas()
        Dim sw = Stopwatch.StartNew()
        Cursor = Cursors.WaitCursor
        lblEstado.Text = "Cargando las ventas del cliente..."
        ' This is painted now because ventas.Cargar holds the UI thread until it returns.
        lblEstado.Refresh()
        Try
            ventas.Cargar(clienteElegido, rbConciliado.Checked, dtpDesde.Value.Date,
                          AddressOf MostrarProgreso)
            ' cargado and the loaded filters are set only after Cargar succeeds. On an exception
            ' cargado goes False, and the next search loads again.
            cargado = True
            conciliadoCargado = rbConciliado.Checked
            desdeCargado = dtpDesde.Value
            ' Lines with zero or negative Disponible are left out of the count.
            Dim unidades = ventas.Lineas.Where(Function(x) x.Disponible > 0).Sum(Function(x) x.Disponible)
            lblEstado.Text = $"{ventas.Facturas.Count} ventas {If(rbConciliado.Checked, "CONCILIADO", "PRUEBA")} " &
                             $"desde el {dtpDesde.Value.Date:d}: {unidades} unidades disponibles para " &
                             $"devolver ({sw.Elapsed.TotalSeconds:0.0} seg)."
            If prioridad <> ClsDisponibleDevolucion.PrioridadFactura.Elegir Then
                lblEstado.Text &= " Al escanear un código, cada unidad va sola a " &
                                  ClsDisponibleDevolucion.PrioridadTexto(prioridad) & "."
            End If
            estadoCargado = lblEstado.Text
        Catch ex As Exception
            cargado = False
            lblEstado.Text = "No se pudieron cargar las ventas."
            MessageBox.Show("No se pudieron cargar las ventas del cliente: " & ex.Message,
                            "Atención", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            OcultarProgreso()
            Cursor = Cursors.Default
        End Try

        If cargado Then
            ActualizarListaDespuesDeCargar()
            ' The last search is repeated only to refresh the grid. agregarSiEsUnaUnidad is False
            ' so a scanned ID is not added a second time.
            If ultimaBusqueda <> "" Then MostrarResultado(ultimaBusqueda, agregarSiEsUnaUnidad:=False)
        End If
        txtBuscar.Focus()
    End Sub

    ''' <summary>
    ''' Al volver a cargar las ventas, la lista se actualiza con lo disponible ahora: la
    ''' cantidad no pasa de lo disponible y lo que ya no está disponible se quita con un aviso.
    ''' </summary>
    Private Sub ActualizarListaDespuesDeCargar()
        If paraDevolver.Count = 0 Then Return
        Dim reemplazo As New List(Of ClsDisponibleDevolucion.ArticuloEnFactura)
        Dim quitados = 0
        For Each anterior In paraDevolver
            Dim actual = ventas.DisponiblesDe(anterior.Clave)
            ' When DisponiblesDe gives Nothing, the row is dropped and counted for the notice at
            ' the end.
            If actual Is Nothing Then
                quitados += 1
                Continue For
            End If
            ' Las unidades escaneadas se conservan si siguen en esa venta.
            Dim ids = actual.Lineas.Select(Function(x) x.ProductoStkId).ToList()
            ' actual is a new instance from DisponiblesDe. Only IDs still among its lines carry
            ' over, so an ID no longer in that sale is dropped.
            actual.Escaneadas.AddRange(anterior.Escaneadas.Where(Function(id) ids.Contains(id)))
            ' The quantity is clamped to what is available now. Example: 4 in the list and 2 still
            ' available after reloading leaves 2.
            actual.CantidadADevolver = Math.Min(anterior.CantidadADevolver, actual.Disponible)
            reemplazo.Add(actual)
        Next
        paraDevolver.Clear()
        paraDevolver.AddRange(reemplazo)
        bsDevolver.ResetBindings(False)
        ActualizarTotales()
        If quitados > 0 Then
            lblEstado.Text &= $" Se quitaron de la lista {quitados} artículo(s) que ya no están disponibles."
        End If
    End Sub

    Private Sub txtBuscar_KeyDown(sender As Object, e As KeyEventArgs) Handles txtBuscar.KeyDown
        If e.KeyCode = Keys.Enter Then
            ' Enter = buscar.
            e.SuppressKeyPress = True
            ' Enter runs the search. SuppressKeyPress also stops the TextBox beep on Enter.
            btnBuscar_Click(sender, e)
        ElseIf e.KeyCode = Keys.Down AndAlso dgvResultado.RowCount > 0 Then
            e.SuppressKeyPress = True
            ' Down moves into the results only when there are rows.
            dgvResultado.Focus()
        End If
    End Sub

    Private Sub btnBuscar_Click(sender As Object, e As EventArgs) Handles btnBuscar.Click
        If FiltrosCambiados() Then
            If Not ConfirmarCambioFiltros() Then Return
            CargarVentas()
        End If
        If Not cargado Then CargarVentas()
        If cargado Then
            MostrarResultado(txtBuscar.Text, agregarSiEsUnaUnidad:=True)
            txtBuscar.SelectAll()
            txtBuscar.Focus()
        End If
    End Sub

    ' agregarSiEsUnaUnidad = True cuando el cajero escribe y aprieta Enter/Buscar (un ID
    ' se agrega solo); False cuando viene de recargar las ventas y solo se refresca.
    Private Sub MostrarResultado(texto As String, agregarSiEsUnaUnidad As Boolean)
        ultimaBusqueda = If(texto, "").Trim()
        Dim lineas = ventas.Buscar(ultimaBusqueda)
        Dim resultado = ClsDisponibleDevolucion.Agrupar(lineas)
        dgvResultado.DataSource = resultado

        If ultimaBusqueda = "" Then
            Informar("")
            ActualizarBotones()
            Return
        End If

        If resultado.Count = 0 Then
            Dim msg = $"No se encontró ""{ultimaBusqueda}"" en las ventas " &
                      $"{If(rbConciliado.Checked, "CONCILIADO", "PRUEBA")} desde el {desdeCargado:d}. " &
                      $"Si la venta es anterior, cambiar la fecha ""desde"" (o probar con " &
                      $"{If(rbConciliado.Checked, "PRUEBA", "CONCILIADO")}) y volver a cargar las ventas."
            Avisar(msg, agregarSiEsUnaUnidad)
            ActualizarBotones()
            Return
        End If

        Dim idUnidad As Integer
        Dim disponibles = resultado.Where(Function(x) x.Disponible > 0).ToList()
        Informar($"{disponibles.Sum(Function(x) x.Disponible)} unidades disponibles en " &
                 $"{disponibles.Select(Function(x) x.Factura.id).Distinct().Count()} factura(s). " &
                 "Doble clic o Enter sobre una fila disponible para agregarla.")

        ' La lectora manda un ID + Enter: si la búsqueda fue un único ID, se agrega esa
        ' unidad a "Para devolver" sola.
        If agregarSiEsUnaUnidad AndAlso Integer.TryParse(ultimaBusqueda, idUnidad) AndAlso
           lineas.All(Function(lv) lv.ProductoStkId = idUnidad) Then
            ' Auto-add happens only when every line found carries that exact unit ID, so a number
            ' that also matches a code or a text only lists results. With more than one available
            ' line nothing is added, and the cashier picks from the grid.
            Dim encontrada = lineas.Where(Function(lv) lv.Disponible > 0).ToList()
            If encontrada.Count = 1 Then
                AgregarUnidadEscaneada(encontrada(0))
            ElseIf encontrada.Count = 0 Then
                Avisar("La unidad " & idUnidad & " no se puede devolver: " & lineas(0).MotivoTexto & ".")
            End If
        ElseIf agregarSiEsUnaUnidad AndAlso prioridad <> ClsDisponibleDevolucion.PrioridadFactura.Elegir AndAlso
           ventas.EsCodigo(ultimaBusqueda) Then
            ' Un código: va solo a la factura que toca según la prioridad configurada.
            AgregarPorCodigo(ultimaBusqueda)
        End If
        ActualizarBotones()
    End Sub

    ''' <summary>
    ''' Elige la factura que toca para un código según la prioridad, contando lo que ya está
    ''' en "Para devolver", y suma una unidad sin preguntar la cantidad.
    ''' </summary>
    Private Sub AgregarPorCodigo(codigo As String)
        ' The callback reports how many units of each Clave are already listed, 0 when none, and
        ' the ids of invoices already in the list go along with it.
        Dim eleccion = ventas.ElegirFacturaPorCodigo(
            codigo, prioridad,
            Function(clave)
                Dim n = EnLista(clave)
                If n IsNot Nothing Then Return n.CantidadADevolver
                Return 0
            End Function,
            paraDevolver.Select(Function(x) x.Factura.id).Distinct().ToList())
        ' Nothing means no invoice was chosen. HayDisponiblesDeCodigo only selects which message
        ' is shown.
        If eleccion Is Nothing Then
            If ventas.HayDisponiblesDeCodigo(codigo) Then
                Avisar("Ya están en la lista todas las unidades disponibles de " & codigo & ".",
                       emergente:=True)
            Else
                Avisar("No hay unidades de " & codigo & " para devolver (el motivo está en la grilla).",
                       emergente:=True)
            End If
            Return
        End If

        Dim fila = EnLista(eleccion.Clave)
        If fila Is Nothing Then
            fila = ventas.DisponiblesDe(eleccion.Clave)
            If fila Is Nothing Then Return
            ' A code scan adds one unit without the quantity dialog. A later scan of the same code
            ' may add one more to this row.
            fila.CantidadADevolver = 1
            paraDevolver.Add(fila)
        Else
            fila.CantidadADevolver += 1
        End If
        RefrescarLista(fila)
        AvisarOk($"Agregado: {fila.CantidadADevolver} x {fila.Descripcion} (factura {fila.FacturaNro}: {eleccion.Razon}).")
    End Sub

    ' Las filas que no tienen ni una unidad para devolver van en gris.
    Private Sub dgvResultado_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) _
        Handles dgvResultado.RowPrePaint
        If e.RowIndex < 0 Then Return
        Dim fila = TryCast(dgvResultado.Rows(e.RowIndex).DataBoundItem, ClsDisponibleDevolucion.ArticuloEnFactura)
        If fila IsNot Nothing Then
            ' Color.Empty puts the row back on the grid's default colour when it has units
            ' available.
            dgvResultado.Rows(e.RowIndex).DefaultCellStyle.ForeColor =
                If(fila.Disponible <= 0, Color.Gray, Color.Empty)
        End If
    End Sub

    ' La columna "Cant." muestra lo que queda si en la lista ya hay unidades de esa compra.
    Private Sub dgvResultado_CellFormatting(sender As Object,
                                            e As DataGridViewCellFormattingEventArgs) _
        Handles dgvResultado.CellFormatting
        If e.RowIndex < 0 OrElse dgvResultado.Columns(e.ColumnIndex) IsNot colDisponible Then Return
        Dim fila = TryCast(dgvResultado.Rows(e.RowIndex).DataBoundItem, ClsDisponibleDevolucion.ArticuloEnFactura)
        If fila IsNot Nothing AndAlso fila.Disponible > 0 Then
            Dim enLista = CantidadEnLista(fila.Clave)
            If enLista > 0 Then
                ' Example: 5 available with 2 in the list shows "3 (2 en la lista)". Rows not in
                ' the list keep the plain number. RefrescarLista invalidates this grid so the text
                ' follows list changes.
                e.Value = $"{Math.Max(0, fila.Disponible - enLista)} ({enLista} en la lista)"
                e.FormattingApplied = True
            End If
        End If
    End Sub

    Private Sub dgvResultado_SelectionChanged(sender As Object, e As EventArgs) _
        Handles dgvResultado.SelectionChanged
        ActualizarBotones()
    End Sub

    Private Shared Function FilasSeleccionadas(dgv As DataGridView) As List(Of ClsDisponibleDevolucion.ArticuloEnFactura)
        ' Rows are sorted by index so they are processed top to bottom whatever order they were
        ' clicked in. Rows without an ArticuloEnFactura are skipped.
        Return dgv.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index) _
                                 .Select(Function(r) TryCast(r.DataBoundItem,
                                                             ClsDisponibleDevolucion.ArticuloEnFactura)) _
                                 .Where(Function(x) x IsNot Nothing).ToList()
    End Function

    Private Function EnLista(clave As String) As ClsDisponibleDevolucion.ArticuloEnFactura
        ' The list holds at most one row per Clave, and every add path checks here first.
        Return paraDevolver.Find(Function(x) x.Clave = clave)
    End Function

    ' --- Avisos -------------------------------------------------------------------
    ' La franja de abajo de la grilla de resultados cuenta lo que va pasando. Los avisos
    ' destacados van con letra más grande y titilan unos instantes.
    Private Sub MostrarAviso(texto As String, colorTexto As Color, destacado As Boolean)
        ' The first call keeps the label's own font and background as the normal look.
        If fuenteAvisoNormal Is Nothing Then
            fuenteAvisoNormal = lblResumen.Font
            fuenteAvisoDestacado = New Font(lblResumen.Font.FontFamily, 11, FontStyle.Bold)
            fondoAvisoOriginal = lblResumen.BackColor
        End If
        ' Any blink from the previous notice is stopped so it cannot repaint the new text with old
        ' colours.
        tmrTitilar.Stop()
        fuenteAvisoBase = If(destacado, fuenteAvisoDestacado, fuenteAvisoNormal)
        lblResumen.ForeColor = colorTexto
        lblResumen.BackColor = fondoAvisoOriginal
        lblResumen.Text = texto
        AjustarLetraAviso()
        If destacado AndAlso texto <> "" Then
            colorAviso = colorTexto
            fondoAvisoFuerte = colorTexto
            ' Mixes the notice colour with four parts white per channel: (4 × 255 + c) \ 5.
            ' Firebrick (178, 34, 34) gives (239, 210, 210), a pale tint that the coloured text
            ' stays readable on.
            fondoAvisoSuave = Color.FromArgb(255, (1020 + colorTexto.R) \ 5, (1020 + colorTexto.G) \ 5, (1020 + colorTexto.B) \ 5)
            ' Six steps are the immediate call plus five 200 ms ticks. Counts 5, 3 and 1 show the
            ' strong background and 4, 2 and 0 the soft one, so it blinks three times in about a
            ' second and ends on the soft background.
            pasosTitilar = 6
            TitilarPaso()
            tmrTitilar.Start()
        End If
    End Sub

    Private fuenteAvisoNormal As Font
    Private fuenteAvisoDestacado As Font
    Private fuenteAvisoBase As Font
    Private fuenteAvisoAjustada As Font

    ''' <summary>
    ''' El aviso tiene que entrar en el ancho de la franja: achica la letra mientras no
    ''' haya lugar (hasta un mínimo legible) y la vuelve a su tamaño normal cuando entra.
    ''' </summary>
    Private Sub AjustarLetraAviso()
        If fuenteAvisoBase Is Nothing Then Return
        Dim anchoTexto = lblResumen.ClientSize.Width - lblResumen.Padding.Horizontal - 4
        Dim tamaño = fuenteAvisoBase.Size
        If anchoTexto > 0 AndAlso lblResumen.Text <> "" Then
            ' The font shrinks in 0.5 pt steps, for example 11, 10.5, 10 for the bold notice,
            ' until the text fits. 7 pt is used even if the text still does not fit.
            While tamaño > 7
                Using prueba As New Font(fuenteAvisoBase.FontFamily, tamaño, fuenteAvisoBase.Style)
                    If TextRenderer.MeasureText(lblResumen.Text, prueba).Width <= anchoTexto Then Exit While
                End Using
                tamaño -= 0.5F
            End While
        End If
        If tamaño = fuenteAvisoBase.Size Then
            lblResumen.Font = fuenteAvisoBase
        ElseIf fuenteAvisoAjustada Is Nothing OrElse fuenteAvisoAjustada.Size <> tamaño OrElse
               fuenteAvisoAjustada.Style <> fuenteAvisoBase.Style Then
            ' The previous adjusted font is disposed only after the label has switched to the new
            ' one. The base fonts are never disposed here.
            Dim liberar = fuenteAvisoAjustada
            fuenteAvisoAjustada = New Font(fuenteAvisoBase.FontFamily, tamaño, fuenteAvisoBase.Style)
            lblResumen.Font = fuenteAvisoAjustada
            liberar?.Dispose()
        Else
            lblResumen.Font = fuenteAvisoAjustada
        End If
    End Sub

    Private Sub lblResumen_SizeChanged(sender As Object, e As EventArgs) _
        Handles lblResumen.SizeChanged
        AjustarLetraAviso()
    End Sub

    ' Titilado del aviso: alterna fondo fuerte con texto blanco y fondo suave con el color
    ' del aviso, y termina en el fondo suave.
    Private WithEvents tmrTitilar As New Timer With {.Interval = 200}
    Private pasosTitilar As Integer
    Private colorAviso As Color
    Private fondoAvisoOriginal As Color
    Private fondoAvisoFuerte As Color
    Private fondoAvisoSuave As Color

    Private Sub tmrTitilar_Tick(sender As Object, e As EventArgs) Handles tmrTitilar.Tick
        TitilarPaso()
    End Sub

    Private Sub TitilarPaso()
        pasosTitilar -= 1
        If pasosTitilar > 0 AndAlso pasosTitilar Mod 2 = 1 Then
            lblResumen.BackColor = fondoAvisoFuerte
            lblResumen.ForeColor = Color.White
        Else
            lblResumen.BackColor = fondoAvisoSuave
            lblResumen.ForeColor = colorAviso
        End If
        If pasosTitilar <= 0 Then tmrTitilar.Stop()
    End Sub

    Private Sub FrmArticuloEnVentas_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        tmrTitilar.Stop()
        ' tmrTitilar is created with New and is not added to components, so the designer's Dispose
        ' does not release it.
        tmrTitilar.Dispose()
    End Sub

    ' Aviso de algo que salió mal: titila y, si es emergente, además muestra un mensaje;
    ' si no, suena un aviso.
    Private Sub Avisar(texto As String, Optional emergente As Boolean = True)
        MostrarAviso(texto, Color.Firebrick, True)
        If emergente Then
            MessageBox.Show(Me, texto, "Atención", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            System.Media.SystemSounds.Beep.Play()
        End If
    End Sub

    Private Sub AvisarOk(texto As String)
        MostrarAviso("✔  " & texto, Color.SeaGreen, True)
    End Sub

    Private Sub Informar(texto As String)
        MostrarAviso(texto, Color.Black, False)
    End Sub

    Private Sub AvisarAgregado(articulo As ClsDisponibleDevolucion.ArticuloEnFactura)
        AvisarOk($"Agregado: {articulo.CantidadADevolver} x {articulo.Descripcion} (factura {articulo.FacturaNro}).")
    End Sub

    ' --- Agregar a "Para devolver" -------------------------------------------------

    Private Function PreguntarCantidad(articulo As ClsDisponibleDevolucion.ArticuloEnFactura) As Integer
        ' There is no dialog with 0 or 1 available. The answer is clamped to 0..Disponible, and a
        ' cancel gives 0, which callers treat as not added.
        If articulo.Disponible <= 1 Then Return articulo.Disponible
        Using frm As New FrmIngresar(
            $"{articulo.Descripcion}{vbCrLf}Factura {articulo.FacturaNro}: se pueden devolver {articulo.Disponible} unidades. " &
            "¿Cuántas devuelve?",
            "Cantidad", articulo.Disponible.ToString(), "I"c, articulo.Disponible, True, False)
            ClsEstilo.AplicarEstilo(frm, ClsVariablesSesion.Instancia)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return 0
            Return Math.Max(0, Math.Min(CInt(frm.Tag), articulo.Disponible))
        End Using
    End Function

    ' Agrega UNA fila a "Para devolver" preguntando la cantidad si tiene varias unidades.
    ' Devuelve True si quedó efectivamente en la lista.
    Private Function AgregarALista(fila As ClsDisponibleDevolucion.ArticuloEnFactura,
                                   avisarSiNo As Boolean) As Boolean
        If fila Is Nothing Then Return False
        If fila.Disponible <= 0 Then
            If avisarSiNo Then Avisar("No se puede devolver: " & fila.MotivoTexto & ".")
            Return False
        End If
        If EnLista(fila.Clave) IsNot Nothing Then
            If avisarSiNo Then Avisar(fila.Descripcion & " de la factura " & fila.FacturaNro &
                      " ya está en la lista: cambiar ahí la cantidad (columna Cant.).")
            Return False
        End If
        ' Se vuelve a pedir la versión actual del artículo y recién ahí se elige la cantidad.
        Dim actual = ventas.DisponiblesDe(fila.Clave)
        If actual Is Nothing Then Return False
        Dim cant = PreguntarCantidad(actual)
        If cant <= 0 Then Return False
        actual.CantidadADevolver = cant
        paraDevolver.Add(actual)
        Return True
    End Function

    ''' <summary>
    ''' Una unidad escaneada (ID) suma una unidad a su fila de "Para devolver". La misma
    ''' unidad no se cuenta dos veces y no se pasa de lo disponible.
    ''' </summary>
    Private Sub AgregarUnidadEscaneada(lv As ClsDisponibleDevolucion.LineaVendida)
        Dim fila = EnLista(lv.Clave)
        If fila Is Nothing Then
            ' Primera unidad de esa compra: se agrega la fila con una unidad.
            fila = ventas.DisponiblesDe(lv.Clave)
            If fila Is Nothing Then Return
            fila.Escaneadas.Add(lv.ProductoStkId)
            fila.CantidadADevolver = 1
            paraDevolver.Add(fila)
        Else
            ' La lectora repitió la misma unidad: no se cuenta dos veces.
            If fila.Escaneadas.Contains(lv.ProductoStkId) Then
                Avisar("La unidad " & lv.ProductoStkId & " ya se escaneó (factura " & lv.FacturaNro & ").")
                Return
            End If
            ' Si ya están todas las unidades disponibles, se avisa y no se suma más
            If fila.CantidadADevolver >= fila.Disponible Then
                Avisar($"Ya están en la lista las {fila.Disponible} unidades de {fila.Descripcion} de la " &
                       $"factura {fila.FacturaNro}.")
                Return
            End If
            fila.Escaneadas.Add(lv.ProductoStkId)
            ' The quantity never drops below the number of scanned IDs. A row added by hand with 3
            ' and no scans goes to Max(4, 1) = 4 on a scan. A row started by a scan with 1 goes to
            ' Max(2, 2) = 2 on the second scan.
            fila.CantidadADevolver = Math.Max(fila.CantidadADevolver + 1, fila.Escaneadas.Count)
        End If
        RefrescarLista(fila)
        AvisarAgregado(fila)
    End Sub

    Private Sub RefrescarLista(Optional irA As ClsDisponibleDevolucion.ArticuloEnFactura = Nothing)
        bsDevolver.ResetBindings(False)
        If irA IsNot Nothing Then
            Dim i = paraDevolver.IndexOf(irA)
            If i >= 0 Then bsDevolver.Position = i
        End If
        dgvResultado.Invalidate()
        ActualizarTotales()
        ActualizarBotones()
    End Sub

    Private Sub AgregarSeleccionadas()
        Dim elegidas = FilasSeleccionadas(dgvResultado)
        If elegidas.Count = 0 Then Return
        If elegidas.Count = 1 Then
            If AgregarALista(elegidas(0), avisarSiNo:=True) Then
                Dim fila = EnLista(elegidas(0).Clave)
                RefrescarLista(fila)
                AvisarAgregado(fila)
            End If
            Return
        End If
        Dim agregadas = 0
        For Each fila In elegidas
            ' Multi-add stays silent per row and reports one count at the end. A cancelled
            ' quantity dialog counts as not added.
            If AgregarALista(fila, avisarSiNo:=False) Then agregadas += 1
        Next
        ' La grilla "Para devolver" se posiciona en la última fila de la lista
        RefrescarLista(If(paraDevolver.Count > 0, paraDevolver.Last(), Nothing))
        If agregadas = elegidas.Count Then
            AvisarOk($"Se agregaron las {agregadas} filas seleccionadas.")
        Else
            Avisar($"Se agregaron {agregadas} de las {elegidas.Count} filas seleccionadas (las otras " &
                   "ya estaban en la lista, no se pueden devolver o se canceló la cantidad).")
        End If
    End Sub

    Private Sub btnAgregar_Click(sender As Object, e As EventArgs) Handles btnAgregar.Click
        AgregarSeleccionadas()
        ' Que quede listo para escanear el próximo artículo
        txtBuscar.SelectAll()
        txtBuscar.Focus()
    End Sub

    Private Sub dgvResultado_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) _
        Handles dgvResultado.CellDoubleClick
        If e.RowIndex >= 0 Then btnAgregar_Click(sender, e)
    End Sub

    Private Sub dgvResultado_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvResultado.KeyDown
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            btnAgregar_Click(sender, e)
        End If
    End Sub

    ' --- Quitar de la lista --------------------------------------------------------

    Private Sub Quitar()
        Dim elegidas = FilasSeleccionadas(dgvDevolver)
        If elegidas.Count = 0 Then Return
        For Each art In elegidas : paraDevolver.Remove(art) : Next
        RefrescarLista()
        AvisarOk(If(elegidas.Count = 1, "Se quitó de la lista: " & elegidas(0).Descripcion & ".",
                   $"Se quitaron {elegidas.Count} filas de la lista."))
    End Sub

    Private Sub btnQuitar_Click(sender As Object, e As EventArgs) Handles btnQuitar.Click
        Quitar()
    End Sub

    Private Sub dgvDevolver_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvDevolver.KeyDown
        ' Delete while a cell is being edited is left to the cell editor.
        If e.KeyCode = Keys.Delete AndAlso Not dgvDevolver.IsCurrentCellInEditMode Then
            e.SuppressKeyPress = True
            Quitar()
        End If
    End Sub

    ' --- El detalle para devolver --------------------------------------------------

    Private Sub dgvDevolver_SelectionChanged(sender As Object, e As EventArgs) _
        Handles dgvDevolver.SelectionChanged
        ActualizarBotones()
    End Sub

    ' Solo la cantidad cuando la línea tiene más de una unidad: el resto queda fijo
    Private Sub dgvDevolver_CellBeginEdit(sender As Object, e As DataGridViewCellCancelEventArgs) _
        Handles dgvDevolver.CellBeginEdit
        If dgvDevolver.Columns(e.ColumnIndex) IsNot colDevCantidad Then
            e.Cancel = True
            Return
        End If
        Dim fila = TryCast(dgvDevolver.Rows(e.RowIndex).DataBoundItem, ClsDisponibleDevolucion.ArticuloEnFactura)
        ' Single-unit rows cannot be edited. Removing the row is the only way not to return that
        ' unit.
        If fila Is Nothing OrElse fila.Disponible <= 1 Then
            e.Cancel = True
            Avisar("Es una sola unidad: si no se devuelve, quitarla de la lista.")
        End If
    End Sub

    Private Sub dgvDevolver_CellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs) _
        Handles dgvDevolver.CellValidating
        ' CellValidating fires for every cell the user leaves, so only an edited quantity is
        ' checked.
        If Not dgvDevolver.IsCurrentCellInEditMode OrElse dgvDevolver.Columns(e.ColumnIndex) IsNot colDevCantidad _
        Then Return
        Dim fila = TryCast(dgvDevolver.Rows(e.RowIndex).DataBoundItem, ClsDisponibleDevolucion.ArticuloEnFactura)
        If fila Is Nothing Then Return
        Dim cant As Integer
        If Not Integer.TryParse(CStr(e.FormattedValue), cant) OrElse cant < 1 OrElse cant > fila.Disponible Then
            e.Cancel = True
            ' This beeps instead of opening a dialog. With e.Cancel the editor stays open until
            ' the value is valid.
            Avisar($"La cantidad tiene que ser entre 1 y {fila.Disponible} " &
                   "(lo disponible de ese artículo en esa factura).", False)
        End If
    End Sub

    Private Sub dgvDevolver_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) _
        Handles dgvDevolver.CellEndEdit
        ' A quantity change alters the upper grid's "Cant." text and the totals.
        dgvDevolver.InvalidateRow(e.RowIndex)
        dgvResultado.Invalidate()
        ActualizarTotales()
    End Sub

    ''' <summary>
    ''' Cuánto lleva la lista: unidades, importe y cuántas notas de crédito se van a hacer
    ''' (una por factura).
    ''' </summary>
    Private Sub ActualizarTotales()
        Dim unidades = paraDevolver.Sum(Function(x) x.CantidadADevolver)
        Dim importe = paraDevolver.Sum(Function(x) x.ImporteADevolver)
        ' There is one NC per invoice. Example: 3 rows from 2 invoices give "Hacer las 2 NC".
        Dim ncs = paraDevolver.Select(Function(x) x.Factura.id).Distinct().Count()
        gbxDevolver.Text = $"Para devolver ({unidades})"
        lblTotales.Text = If(unidades = 0,
                             "Escanear o elegir lo que devuelve el cliente.",
                             $"{unidades} unidad(es) · {importe:C2} · {ncs} factura(s) = {ncs} NC")
        btnHacerNC.Text = If(ncs <= 1, "Hacer NC", $"Hacer las {ncs} NC")
        RefrescarCuadroNC()
    End Sub

    ''' <summary>
    ''' Resumen estimado de las NC a generar (una por factura) con los totales de deuda que
    ''' baja y crédito a favor.
    ''' </summary>
    Private Sub RefrescarCuadroNC()
        Dim resumen = ventas.ResumirNC(paraDevolver)
        dgvNC.DataSource = resumen
        ' Nothing is selected after rebinding, so only a click marks rows in "Para devolver".
        dgvNC.ClearSelection()
        gbxNC.Text = If(resumen.Count = 0, "NC a generar",
                                      $"NC a generar ({resumen.Count}) · ESTIMADO")
        If lblNCEstimado IsNot Nothing Then
            lblNCEstimado.Text = If(resumen.Count = 0, "Importes estimados.",
                $"Baja deuda {resumen.Sum(Function(r) r.ACtaCte):C2} · " &
                $"crédito a favor {resumen.Sum(Function(r) r.ACredito):C2}")
        End If
    End Sub

    Private Sub dgvNC_CellToolTipTextNeeded(sender As Object,
                                            e As DataGridViewCellToolTipTextNeededEventArgs) _
        Handles dgvNC.CellToolTipTextNeeded
        If e.RowIndex < 0 OrElse dgvNC.Columns(e.ColumnIndex) IsNot colNCDeuda Then Return
        Dim r = TryCast(dgvNC.Rows(e.RowIndex).DataBoundItem, ClsDisponibleDevolucion.ResumenNC)
        If r IsNot Nothing Then
            e.ToolTipText = $"Saldo calculado a las {r.DeudaCalculadaA:HH:mm}." & vbCrLf &
                            "Si después se hizo otra NC de esta factura, volver a cargar las ventas."
        End If
    End Sub

    Private Sub dgvNC_CellClick(sender As Object, e As DataGridViewCellEventArgs) _
        Handles dgvNC.CellClick
        If e.RowIndex < 0 Then Return
        Dim r = TryCast(dgvNC.Rows(e.RowIndex).DataBoundItem, ClsDisponibleDevolucion.ResumenNC)
        If r Is Nothing Then Return
        ' Se marcan en "Para devolver" los artículos que lleva esa NC.
        dgvDevolver.ClearSelection()
        Dim primera As DataGridViewRow = Nothing
        For Each fila As DataGridViewRow In dgvDevolver.Rows
            Dim art = TryCast(fila.DataBoundItem, ClsDisponibleDevolucion.ArticuloEnFactura)
            If art IsNot Nothing AndAlso art.Factura.id = r.Factura.id Then
                fila.Selected = True
                If primera Is Nothing Then primera = fila
            End If
        Next
        If primera IsNot Nothing Then dgvDevolver.FirstDisplayedScrollingRowIndex = primera.Index
        ActualizarBotones()
    End Sub

    ''' <summary>
    ''' Cuántas unidades de esa venta están en "Para devolver".
    ''' </summary>
    Private Function CantidadEnLista(clave As String) As Integer
        Dim art = EnLista(clave)
        Return If(art IsNot Nothing, art.CantidadADevolver, 0)
    End Function

    ''' <summary>
    ''' Pasa la fila marcada de "Para devolver" a otra factura con unidades libres del mismo
    ''' artículo, mostrando fecha, precio y unidades libres de cada una. Las unidades
    ''' escaneadas por su ID no se pueden pasar.
    ''' </summary>
    Private Sub btnCambiarFactura_Click(sender As Object, e As EventArgs) Handles btnCambiarFactura.Click
        Dim elegidas = FilasSeleccionadas(dgvDevolver)
        If elegidas.Count <> 1 Then
            Avisar("Elegir en la lista UNA fila para pasarla a otra factura.")
            Return
        End If
        Dim origen = elegidas(0)
        ' Only units not tied to a scanned ID can move. With 3 to return and 2 scanned, 1 can
        ' move; with 2 to return and 2 scanned, none can.
        If origen.CantidadADevolver - origen.Escaneadas.Count <= 0 Then
            Avisar("Esas unidades se escanearon por su ID: salieron de la factura " & origen.FacturaNro &
                   " y no se pueden pasar a otra.")
            Return
        End If
        Dim otras = ventas.OtrasFacturasDe(origen, AddressOf CantidadEnLista)
        If otras.Count = 0 Then
            Avisar(origen.Descripcion & " no tiene unidades libres en otras facturas de las ventas cargadas.")
            Return
        End If
        Dim menu As New ContextMenuStrip()
        For Each destino In otras
            Dim disponible = destino.Disponible - CantidadEnLista(destino.Clave)
            Dim yaEnLista = paraDevolver.Exists(Function(x) x.Factura.id = destino.Factura.id)
            Dim item = menu.Items.Add(
                $"Factura {destino.FacturaNro} del {destino.FacturaFecha:d} · {destino.PrecioUnitario:C2} c/u · " &
                $"{disponible} libre(s){If(yaEnLista, "  (ya está en la tanda)", "")}")
            AddHandler item.Click, Sub() PasarAFactura(origen, destino)
        Next
        ' Once closed, the menu is released after the closing message, not inside its own Closed event.
        AddHandler menu.Closed, Sub() BeginInvoke(New MethodInvoker(AddressOf menu.Dispose))
        menu.Show(btnCambiarFactura, New Point(0, btnCambiarFactura.Height))
    End Sub

    Private Sub PasarAFactura(origen As ClsDisponibleDevolucion.ArticuloEnFactura,
                              destino As ClsDisponibleDevolucion.ArticuloEnFactura)
        Dim f = EnLista(destino.Clave)
        If f Is Nothing Then f = ventas.DisponiblesDe(destino.Clave)
        If f Is Nothing Then Return
        ' Destination units already in the list are subtracted, so the move cannot push the
        ' destination above its Disponible. Example: the destination has 4 available with 1
        ' listed, and the origin has 3 movable, so at most 3 move.
        Dim libres = f.Disponible - CantidadEnLista(destino.Clave)
        Dim libresOrigen = origen.CantidadADevolver - origen.Escaneadas.Count
        Dim cant = Math.Min(libresOrigen, libres)
        If cant <= 0 Then Return
        If cant > 1 Then
            Using frm As New FrmIngresar(
                $"{origen.Descripcion}{vbCrLf}Se pueden pasar hasta {cant} unidad(es) de la factura " &
                $"{origen.FacturaNro} a la {f.FacturaNro}. ¿Cuántas?",
                "Pasar a otra factura", cant.ToString(), "I"c, cant, True, False)
                ClsEstilo.AplicarEstilo(frm, ClsVariablesSesion.Instancia)
                If frm.ShowDialog(Me) <> DialogResult.OK Then Return
                cant = Math.Max(0, Math.Min(CInt(frm.Tag), cant))
            End Using
            If cant = 0 Then Return
        End If
        ' cant never exceeds the origin's unscanned units, so the origin keeps at least its
        ' scanned count. It leaves the list only when it reaches zero.
        origen.CantidadADevolver -= cant
        If origen.CantidadADevolver <= 0 Then paraDevolver.Remove(origen)
        ' f is the listed instance when the destination was already in the list. Otherwise it is a
        ' new one from DisponiblesDe and has to be added here.
        If paraDevolver.Contains(f) Then
            f.CantidadADevolver += cant
        Else
            f.CantidadADevolver = cant
            paraDevolver.Add(f)
        End If
        RefrescarLista(f)
        AvisarOk($"Se pasaron {cant} x {f.Descripcion} de la factura {origen.FacturaNro} " &
                 $"({origen.PrecioUnitario:C2} c/u) a la {f.FacturaNro} ({f.PrecioUnitario:C2} c/u).")
    End Sub

    Private Sub ActualizarBotones()
        Dim agregables = FilasSeleccionadas(dgvResultado).
            Where(Function(x) x.Disponible > 0 AndAlso EnLista(x.Clave) Is Nothing).Count()
        btnAgregar.Enabled = agregables > 0
        btnAgregar.Text = If(agregables > 1,
            $"▼  Agregar a la lista las {agregables} filas seleccionadas",
            "▼  Agregar a la lista la fila seleccionada")
        ' With an empty list the selection count is forced to 0.
        Dim quitables = If(paraDevolver.Count > 0, FilasSeleccionadas(dgvDevolver).Count, 0)
        btnQuitar.Enabled = quitables > 0
        btnQuitar.Text = If(quitables > 1,
            $"▲  Quitar de la lista las {quitables} filas seleccionadas (Supr)",
            "▲  Quitar de la lista la fila seleccionada (Supr)")
        ' The button also needs AbrirNotaCredito to be set by whoever opens the form.
        btnHacerNC.Enabled = paraDevolver.Count > 0 AndAlso AbrirNotaCredito IsNot Nothing
        ' Moving to another invoice needs exactly one selected row.
        btnCambiarFactura.Enabled = quitables = 1
        ' The button stays enabled once any NC was saved, even after the list is emptied.
        btnResumen.Enabled = resumenCliente.NCs.Count > 0
    End Sub

    ''' <summary>
    ''' Genera las notas de crédito de toda la lista: una NC por cada factura, abierta con
    ''' las líneas y cantidades a devolver. Lo que no se guarda queda en la lista.
    ''' </summary>
    Private Sub btnHacerNC_Click(sender As Object, e As EventArgs) Handles btnHacerNC.Click
        If paraDevolver.Count = 0 OrElse AbrirNotaCredito Is Nothing Then Return

        ' Las líneas con orden de entrega pendiente se anulan al hacer la NC: se avisa antes.
        Dim conPendiente = paraDevolver.SelectMany(
            Function(art)
                ' LineasADevolver maps line id to quantity. The warning adds those quantities,
                ' only for lines with a pending delivery order.
                Dim lineas = art.LineasADevolver()
                Return art.Lineas.Where(Function(lv) lv.ConOrdenEntregaPendiente AndAlso
                                                     lineas.ContainsKey(lv.Linea.id)).
                    Select(Function(lv) New With {.FacturaNro = art.FacturaNro, .Cant = lineas(lv.Linea.id)})
            End Function).ToList()
        If conPendiente.Count > 0 Then
            Dim pendientes = String.Join(", ", conPendiente.Select(Function(x) x.FacturaNro).Distinct())
            If MessageBox.Show(Me, String.Format(
                    "{0} unidad(es) de lo que se devuelve tienen una orden de entrega pendiente " &
                    "(factura(s) {1})." & vbCrLf &
                    "Al hacer las NC se anulan esas líneas de la orden de entrega. ¿Continuar?",
                    conPendiente.Sum(Function(x) x.Cant), pendientes),
                    "Orden de entrega pendiente", MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                    MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Avisar("No se hicieron las NC. Si esas unidades no se devuelven, quitarlas de la lista.", False)
                Return
            End If
        End If

        ' Una NC por factura, de la más nueva a la más vieja.
        Dim grupos = paraDevolver.GroupBy(Function(x) x.Factura.id).
            OrderByDescending(Function(g) g.First().Factura.fecha).
            ThenByDescending(Function(g) g.First().FacturaNro).ToList()
        Dim facturas As New List(Of String)

        Cursor = Cursors.WaitCursor
        Try
            For i = 0 To grupos.Count - 1
                Dim grupo = grupos(i)
                ' Example with 3 invoices: 0, 33 and 67 percent. The bar is hidden before it
                ' reaches 100.
                MostrarProgreso(
                    CInt(100 * i / grupos.Count),
                    $"Abriendo la NC {i + 1} de {grupos.Count} (factura {grupo.First().FacturaNro})...")
                ' The lines of every row of the same invoice go into one dictionary keyed by line
                ' id.
                Dim lineas As New Dictionary(Of Integer, Integer)
                For Each art In grupo
                    For Each s In art.LineasADevolver()
                        lineas(s.Key) = s.Value
                    Next
                Next
                Dim fac = AbrirNotaCredito.Invoke(grupo.Key, lineas)
                ' Nothing means the NC was not saved, so that invoice's rows stay in the list.
                If fac IsNot Nothing Then
                    facturas.Add(grupo.First().FacturaNro)
                    resumenCliente.Agregar(fac, grupo.First().Factura)
                    ' NC guardada: sus artículos salen de la lista.
                    paraDevolver.RemoveAll(Function(x) x.Factura.id = grupo.Key)
                    bsDevolver.ResetBindings(False)
                ElseIf i < grupos.Count - 1 AndAlso
                    MessageBox.Show(String.Format(
                        "No se guardó la NC de la factura {0}. ¿Seguir con la próxima ({1} pendiente(s))?",
                        grupo.First().FacturaNro, grupos.Count - 1 - i), "NC por devolución",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                    ' The question is asked only when more invoices remain. Stopping leaves the
                    ' rest of the list untouched.
                    Exit For
                End If
            Next
        Finally
            OcultarProgreso()
            Cursor = Cursors.Default
        End Try

        ' Only NCs actually saved are counted.
        _ncGuardadas += facturas.Count
        bsDevolver.ResetBindings(False)
        ActualizarTotales()

        ' Si se guardó alguna NC se vuelven a cargar las ventas con los filtros cargados,
        ' para que lo ya devuelto no figure como disponible.
        If facturas.Count > 0 Then
            ' The search is cleared so CargarVentas does not run it again. The filters are
            ' reverted so the reload uses the ones the list was built with, and
            ' ActualizarListaDespuesDeCargar then drops what is no longer available.
            ultimaBusqueda = ""
            txtBuscar.Clear()
            dgvResultado.DataSource = Nothing
            If FiltrosCambiados() Then VolverFiltrosCargados()
            CargarVentas()
        End If

        Dim resumen = If(facturas.Count = 0, "No se guardó ninguna NC.",
            $"Se guardaron {facturas.Count} NC (facturas {String.Join(", ", facturas)}).")
        If paraDevolver.Count > 0 Then resumen &= $" Quedan {paraDevolver.Count} fila(s) en la lista sin NC."
        If paraDevolver.Count = 0 Then AvisarOk(resumen) Else Avisar(resumen, False)
        ActualizarBotones()
        If facturas.Count > 0 AndAlso MessageBox.Show(Me,
                "¿Ver el resumen de la devolución para el cliente? (desde ahí se descarga en PDF o se imprime)",
                "Resumen de devolución", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ImprimirResumen()
        End If
        txtBuscar.Focus()
    End Sub

    ''' <summary>Muestra el resumen de las notas de crédito guardadas para el cliente.</summary>
    Private Sub ImprimirResumen()
        If resumenCliente.NCs.Count = 0 Then
            Avisar("Todavía no se guardó ninguna NC desde esta pantalla.")
            Return
        End If
        resumenCliente.Cliente = If(clienteElegido Is Nothing, "", clienteElegido.AyNCliente)
        Try
            resumenCliente.Mostrar(Me)
        Catch ex As Exception
            MessageBox.Show("No se pudo armar el resumen: " & ex.Message,
                            "Atención", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub btnResumen_Click(sender As Object, e As EventArgs) Handles btnResumen.Click
        ImprimirResumen()
    End Sub

End Class
