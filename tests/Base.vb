Imports System.Reflection
Imports System.Threading

''' <summary>
''' Base de las pruebas: la base base_test de MariaDB (hecha con db/schema.sql), un cliente
''' nuevo por prueba con sus propias filas, y la pantalla abierta en su propio hilo con los
''' cuadros de diálogo contestados por la prueba.
''' </summary>
Public MustInherit Class Base
    ''' <summary>
    ''' Runs once, before the first test class that derives from Base is used, so every test shares
    ''' one connection setting: BASE_TEST_DB when it is set, otherwise the local default.
    ''' </summary>
    Shared Sub New()
        ClsMain.Conectar(If(Environment.GetEnvironmentVariable("BASE_TEST_DB"), "Server=localhost;Database=base_test;User ID=base;Password=base"))
    End Sub

    Protected ReadOnly cli As cliente
    ''' <summary>
    ''' Account id written on both libro_diario rows that Venta creates for a sale with debt.
    ''' </summary>
    Protected ReadOnly cuentaCtaCte As Integer = 1100

    Protected Sub New()
        ' xUnit builds a new instance for every test, so each test inserts and uses its own
        ' cliente row, whose nombre is the concrete test class name. The Integer from Ejecutar is
        ' taken as the new row's id.
        Dim id As Integer = ClsMain.Ejecutar("INSERT INTO cliente (apellido, nombre) VALUES ('Prueba', @p0)", [GetType]().Name)
        cli = cliente.GetById(id)
    End Sub

    ' --- Filas ----------------------------------------------------------------------
    Protected Function Producto(codigo As String, descripcion As String) As Integer
        Return ClsMain.Ejecutar("INSERT INTO producto (cod_bar, descripcion) VALUES (@p0, @p1)", codigo, descripcion)
    End Function

    Protected Function Unidad(productoId As Integer) As Integer
        Return ClsMain.Ejecutar("INSERT INTO producto_stk (producto_id) VALUES (@p0)", productoId)
    End Function

    ''' <summary>Una venta del cliente; con deuda > 0, en CTA CTE con esa deuda en dos cuotas.</summary>
    Protected Function Venta(nro As String, fecha As Date, Optional conciliado As Boolean = False, Optional deuda As Decimal = 0, Optional tipo As String = "VENTA", Optional anulado As Integer = 0) As Integer
        ' The invoice always belongs to this test's client. The anulado flag is stored as the
        ' integer given, not as a Boolean.
        Dim id As Integer = ClsMain.Ejecutar("INSERT INTO factura (tipo, nro_factura, fecha, entidad_id, conciliado, anulado) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", tipo, nro, fecha, cli.id, conciliado, anulado)
        If deuda > 0 Then
            ' A new CTA CTE forma_pago row is made for every sale with debt. The whole debt is
            ' then recorded as one pago on it.
            Dim ctaCte As Integer = ClsMain.Ejecutar("INSERT INTO forma_pago (nombre, tipo) VALUES ('Cuenta corriente', 'CTA CTE')")
            ClsMain.Ejecutar("INSERT INTO pago (factura_id, forma_pago_id, importe) VALUES (@p0, @p1, @p2)", id, ctaCte, deuda)
            ' The debt is split into two equal libro_diario debits. For example, deuda 300 on
            ' VENTA G-1 gives two rows of 150 with comprobante "VENTA G-1", cuota 1 and 2.
            For cuota As Integer = 1 To 2
                ClsMain.Ejecutar("INSERT INTO libro_diario (fecha, cuenta_id, entidad_id, nro_comprobante, cuota, conciliado, debe) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", fecha, cuentaCtaCte, cli.id, tipo & " " & nro, cuota, conciliado, deuda / 2)
            Next
        End If
        Return id
    End Function

    Protected Function Linea(facturaId As Integer, productoId As Integer, cantidad As Decimal, precio As Decimal, Optional unidadId As Integer = 0, Optional bonificacion As Decimal = 0, Optional financiado As Decimal = 0, Optional promocion As Boolean = False) As Integer
        ' When the product is not found, for example productoId 0, the line gets an empty cod_bar
        ' and the description "Promo". unidadId 0 means the line is not tied to a stock unit.
        Dim prod As producto = ClsMain.LeerId(Of producto)("producto", productoId)
        Return ClsMain.Ejecutar("INSERT INTO factura_linea (factura_id, producto_id, producto_stk_id, cod_bar, descripcion, cantidad, precio, bonificacion, adic_importe_financiado, es_promocion) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)",
            facturaId, productoId, unidadId, If(prod Is Nothing, "", prod.cod_bar), If(prod Is Nothing, "Promo", prod.descripcion), cantidad, precio, bonificacion, financiado, promocion)
    End Function

    ''' <summary>Una NC con una línea que devuelve unidades de la línea vendida.</summary>
    Protected Function Devolucion(lineaId As Integer, cantidad As Decimal, nro As String, Optional anulada As Boolean = False) As Integer
        ' The credit note is a factura of tipo "NC" dated today, made through Venta with no debt.
        ' With anulada it is stored with anulado 1.
        Dim nc As Integer = Venta(nro, Date.Today, tipo:="NC", anulado:=If(anulada, 1, 0))
        ' The returning line has only a quantity and price 0. The cred_deb row links it to the
        ' sold line, which is how the sold line counts as returned.
        Dim l As Integer = ClsMain.Ejecutar("INSERT INTO factura_linea (factura_id, cantidad, precio) VALUES (@p0, @p1, 0)", nc, cantidad)
        ClsMain.Ejecutar("INSERT INTO cred_deb (factura_linea_id, cred_deb_linea_id) VALUES (@p0, @p1)", lineaId, l)
        Return nc
    End Function

    Protected Sub Remito(lineaId As Integer, nro As String, Optional anulado As Boolean = False)
        ' Each call creates its own remito with a single line of quantity 1 for the given invoice
        ' line.
        Dim r As Integer = ClsMain.Ejecutar("INSERT INTO remito (num_remito, anulado) VALUES (@p0, @p1)", nro, If(anulado, 1, 0))
        ClsMain.Ejecutar("INSERT INTO remito_linea (remito_id, factura_linea_id, cantidad) VALUES (@p0, @p1, 1)", r, lineaId)
    End Sub

    Protected Sub OrdenEntrega(lineaId As Integer, entregada As Boolean)
        ClsMain.Ejecutar("INSERT INTO orden_entrega_linea (factura_linea_id, cantidad, entregada) VALUES (@p0, 1, @p1)", lineaId, entregada)
    End Sub

    Protected Function Cargado(Optional conciliado As Boolean = False) As ClsDisponibleDevolucion
        Dim cls As New ClsDisponibleDevolucion
        ' Loads availability for this client, passing a cut-off date twelve months before today.
        cls.Cargar(cli, conciliado, Date.Today.AddMonths(-12))
        Return cls
    End Function

    Protected Shared Function Escalar(expresion As String, desde As String, ParamArray valores() As Object) As Decimal
        ' The expression is aliased "debe" so its value can be read through the libro_diario
        ' mapping. Only the first row is used, so the query must return at least one. The table
        ' text is pasted into the SQL as is; only valores go in as @p0, @p1 and so on.
        Return ClsMain.Leer(Of libro_diario)(ClsMain.getConn, "SELECT " & expresion & " AS debe FROM " & desde, valores)(0).debe
    End Function

    ' --- La pantalla -----------------------------------------------------------------
    Private ReadOnly respuestas As New Queue(Of Action(Of Form))
    ''' <summary>Título y texto de los cuadros que se abrieron.</summary>
    Protected ReadOnly dialogos As New List(Of String)

    ''' <summary>Las respuestas, en orden, a los próximos cuadros; sin respuesta, se cancelan.</summary>
    Protected Sub Responder(ParamArray acciones() As Action(Of Form))
        ' Answers are queued in call order. Contestar uses one for each modal dialog it finds, so
        ' the order must match the order in which the screen opens its dialogs.
        Array.ForEach(acciones, AddressOf respuestas.Enqueue)
    End Sub

    ''' <summary>
    ''' Setting DialogResult on a form shown modally closes it with that result.
    ''' </summary>
    Protected Shared ReadOnly Si As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.Yes
    Protected Shared ReadOnly No As Action(Of Form) = Sub(f) f.DialogResult = DialogResult.No

    ''' <summary>Escribe en el cuadro de FrmIngresar y acepta.</summary>
    Protected Shared Function Escribir(valor As String) As Action(Of Form)
        ' Only the form's top-level controls are searched, and the first TextBox gets the text.
        ' The AcceptButton must be a Button, or the cast fails.
        Return Sub(f)
                   f.Controls.OfType(Of TextBox)().First().Text = valor
                   CType(f.AcceptButton, Button).PerformClick()
               End Sub
    End Function

    Protected Sub EnPantalla(prueba As Action(Of FrmArticuloEnVentas), Optional conciliado As Boolean = False)
        Dim errorUI As Exception = Nothing
        ' The screen gets its own STA thread because Windows Forms needs a single-threaded
        ' apartment.
        Dim hilo As New Thread(
            Sub()
                Try
                    ' The timer ticks on this same thread every 50 ms. Its ticks are also
                    ' dispatched inside the message loop of any dialog shown modally, so Contestar
                    ' can answer a dialog while prueba is still blocked in the call that opened
                    ' it.
                    Using tmr As New System.Windows.Forms.Timer With {.Interval = 50}, frm As New FrmArticuloEnVentas(cli, conciliado) With {.AbrirNotaCredito = AddressOf FrmFacturaCliente.AbrirNotaCredito}
                        AddHandler tmr.Tick, Sub() Contestar(frm)
                        tmr.Start()
                        ' Show rather than ShowDialog, so control returns here and prueba can
                        ' drive the form. DoEvents lets the form finish loading before the test
                        ' starts.
                        frm.Show()
                        Application.DoEvents()
                        prueba(frm)
                        frm.Close()
                    End Using
                Catch ex As Exception
                    ' An exception on the UI thread would not reach xUnit, so it is kept and
                    ' rethrown below. ToString keeps the UI thread's stack trace in the message.
                    errorUI = ex
                End Try
            End Sub)
        hilo.SetApartmentState(ApartmentState.STA)
        hilo.Start()
        hilo.Join()
        If errorUI IsNot Nothing Then Throw New Exception(errorUI.ToString())
        ' Every queued answer must have been used. A test fails if fewer dialogs opened than it
        ' expected.
        Assert.Empty(respuestas)
    End Sub

    Private Sub Contestar(principal As Form)
        ' Only modal forms other than the main screen count. ToList takes a snapshot, because
        ' answering closes forms and changes OpenForms while the loop runs.
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Modal AndAlso x IsNot principal).ToList()
            ' The text is read through reflection from a private msgbox_text field. Forms without
            ' that field are recorded with their title only.
            Dim texto = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            dialogos.Add(f.Text & ": " & If(texto Is Nothing, "", CStr(texto.GetValue(f))))
            ' A dialog with no queued answer is cancelled, so a test never hangs on an unexpected
            ' dialog.
            If respuestas.Count > 0 Then respuestas.Dequeue()(f) Else f.DialogResult = DialogResult.Cancel
        Next
    End Sub

    Protected Shared Function Ctl(Of T As Control)(frm As Form, nombre As String) As T
        ' All nested controls are searched and the first match is returned. An unknown name throws
        ' an index error.
        Return CType(frm.Controls.Find(nombre, True)(0), T)
    End Function

    ''' <summary>Una tecla sobre el control, como la manda el teclado.</summary>
    Protected Shared Sub Tecla(c As Control, tecla As Keys)
        ' Calls the protected OnKeyDown directly, so the control's KeyDown handlers run. The
        ' form's key preview and command-key handling are bypassed.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {New KeyEventArgs(tecla)})
        Application.DoEvents()
    End Sub

    ''' <summary>Escribe en "Buscar" y da Enter.</summary>
    Protected Shared Sub Buscar(frm As Form, texto As String)
        Ctl(Of TextBox)(frm, "txtBuscar").Text = texto
        Tecla(Ctl(Of TextBox)(frm, "txtBuscar"), Keys.Enter)
    End Sub

    Protected Shared Sub Clic(frm As Form, boton As String)
        Ctl(Of Button)(frm, boton).PerformClick()
        Application.DoEvents()
    End Sub

    Protected Shared Sub Elegir(dgv As DataGridView, ParamArray filas() As Integer)
        ' Clears the grid's selection first, so only the listed row indexes end up selected.
        dgv.ClearSelection()
        For Each i As Integer In filas
            dgv.Rows(i).Selected = True
        Next
        Application.DoEvents()
    End Sub

    Protected Shared Function Filas(Of T)(frm As Form, grilla As String) As List(Of T)
        ' Each row's bound object is cast to T, so the grid must be bound to objects of that type.
        Return Ctl(Of DataGridView)(frm, grilla).Rows.Cast(Of DataGridViewRow)().Select(Function(r) CType(r.DataBoundItem, T)).ToList()
    End Function

    Protected Shared Function Devolver(frm As Form) As List(Of ClsDisponibleDevolucion.ArticuloEnFactura)
        Return Filas(Of ClsDisponibleDevolucion.ArticuloEnFactura)(frm, "dgvDevolver")
    End Function

    ''' <summary>El menú contextual que está abierto.</summary>
    Protected Shared Function MenuAbierto() As ContextMenuStrip
        ' Reads the private static "toolstrips" list of Windows Forms' ToolStripManager. It holds
        ' weak references to the ToolStrips it tracks.
        Dim lista = CType(GetType(ToolStripManager).GetField("toolstrips", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
        ' Takes the most recently registered ContextMenuStrip that is still alive and visible, and
        ' throws if none is open.
        Return lista.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Last(Function(m) m IsNot Nothing AndAlso m.Visible)
    End Function
End Class
