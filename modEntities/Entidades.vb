' Una clase por tabla de db/schema.sql. Las propiedades con el nombre de una columna se leen
' de ella; las de navegación (Factura, Producto, lst_...) se leen la primera vez que se usan,
' si nadie las cargó antes.

Public Class cliente
    Public Property id As Integer
    Public Property apellido As String = ""
    Public Property nombre As String = ""

    ''' <summary>Apellido y nombre.</summary>
    Public ReadOnly Property AyNCliente As String
        Get
            Return apellido & If(nombre <> "", ", " & nombre, "")
        End Get
    End Property

    Public Shared Function GetById(id As Integer) As cliente
        Return ClsMain.LeerId(Of cliente)("cliente", id)
    End Function
End Class

Public Class producto
    Public Property id As Integer
    Public Property cod_bar As String = ""
    Public Property descripcion As String = ""
End Class

''' <summary>Una unidad de stock de un producto, con su propio id.</summary>
Public Class producto_stk
    Public Property id As Integer
    Public Property producto_id As Integer
    Private _Producto As producto
    Public Property Producto As producto
        Get
            Return ClsMain.SiFalta(_Producto, Function() ClsMain.LeerId(Of producto)("producto", producto_id))
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property
End Class

''' <summary>Ventas (tipo VENTA) y notas de crédito (tipo NC).</summary>
Public Class factura
    Public Property id As Integer
    Public Property tipo As String = "VENTA"
    Public Property nro_factura As String = ""
    Public Property fecha As Date
    Public Property entidad_id As Integer
    Public Property conciliado As Boolean
    ''' <summary>0 = válida.</summary>
    Public Property anulado As Integer

    Private _lineas As List(Of factura_linea)
    Public Property lst_FacturaLinea As List(Of factura_linea)
        Get
            Return ClsMain.SiFalta(_lineas, Function() factura_linea.FillListByFacturaIDS(New List(Of Integer) From {id}, ClsMain.getConn))
        End Get
        Set(value As List(Of factura_linea))
            _lineas = value
        End Set
    End Property

    Private _pagos As List(Of pago)
    Public ReadOnly Property lst_Pago As List(Of pago)
        Get
            Return ClsMain.SiFalta(_pagos, Function() ClsMain.Leer(Of pago)(ClsMain.getConn, "SELECT * FROM pago WHERE factura_id = @p0", id))
        End Get
    End Property

    Private _impuestos As List(Of factura_impuesto)
    Public ReadOnly Property lst_FacturaImpuesto As List(Of factura_impuesto)
        Get
            Return ClsMain.SiFalta(_impuestos, Function() ClsMain.Leer(Of factura_impuesto)(ClsMain.getConn, "SELECT * FROM factura_impuesto WHERE factura_id = @p0", id))
        End Get
    End Property

    ''' <summary>El comprobante que llevan sus asientos en el libro diario.</summary>
    Public ReadOnly Property vNroComprobanteContable As String
        Get
            Return tipo & " " & nro_factura
        End Get
    End Property

    ''' <summary>Las líneas netas de bonificación más los impuestos.</summary>
    Public ReadOnly Property v_TotalFactura As Decimal
        Get
            Return lst_FacturaLinea.Sum(Function(l) l.precio * l.cantidad - l.bonificacion) + lst_FacturaImpuesto.Where(Function(i) i.EstadoFila <> "D").Sum(Function(i) i.importe)
        End Get
    End Property

    ''' <summary>Lo que el cliente todavía debe de ella en su cuenta corriente.</summary>
    Public ReadOnly Property v_DeudaTotal As Decimal
        Get
            Return -libro_diario.FillListByCuotasCliente(ClsMain.getConn, entidad_id, Nothing, True, vNroComprobanteContable, Nothing, conciliado, Nothing, Nothing, 0, False, True).Sum(Function(x) x.v_ImporteAcreedor)
        End Get
    End Property

    Public Shared Function GetById(id As Integer) As factura
        Return ClsMain.LeerId(Of factura)("factura", id)
    End Function

    ''' <summary>
    ''' Los comprobantes del texto (parte del número), de las fechas (el último día entero), de
    ''' la entidad, del libro ("SI" conciliado, "NO" prueba) y de los tipos pedidos; con
    ''' soloValidos, sin los anulados. Los filtroN son filtros de otras pantallas del programa
    ''' que esta capa no usa: quedan para que la llamada conserve su forma.
    ''' </summary>
    Public Shared Function FillListByParameters(conn As MySqlConnection, texto As String, desde As Date, hasta As Date,
            entidad_id As Integer, soloValidos As Boolean, tipoEntidad As String, filtro8 As Integer, conciliado As String,
            filtro10 As Boolean, filtro11 As Integer, filtro12 As Integer, filtro13 As Object, filtro14 As Integer,
            filtro15 As Integer, filtro16 As Boolean, filtro17 As Integer, filtro18 As Integer, filtro19 As Object,
            filtro20 As Integer, filtro21 As Boolean, filtro22 As Boolean, filtro23 As Object, filtro24 As Object,
            filtro25 As Object, tiposComprobante As List(Of String), filtro27 As Object, filtro28 As Object) As List(Of factura)
        Dim valores As New List(Of Object) From {desde.Date, hasta.Date.AddDays(1)}
        Dim sql As String = "SELECT * FROM factura WHERE fecha >= @p0 AND fecha < @p1"
        Dim filtro = Sub(condicion As String, valor As Object)
                         sql &= " AND " & String.Format(condicion, "@p" & valores.Count)
                         valores.Add(valor)
                     End Sub
        If Not String.IsNullOrEmpty(texto) Then filtro("nro_factura LIKE {0}", "%" & texto & "%")
        If entidad_id > 0 Then filtro("entidad_id = {0}", entidad_id)
        If conciliado = "SI" OrElse conciliado = "NO" Then filtro("conciliado = {0}", conciliado = "SI")
        If soloValidos Then sql &= " AND anulado = 0"
        If tiposComprobante IsNot Nothing AndAlso tiposComprobante.Count > 0 Then
            sql &= " AND tipo IN (" & String.Join(",", tiposComprobante.Select(Function(t, i) "@p" & (valores.Count + i))) & ")"
            valores.AddRange(tiposComprobante)
        End If
        Return ClsMain.Leer(Of factura)(conn, sql & " ORDER BY fecha, id", valores.ToArray())
    End Function
End Class

Public Class factura_linea
    Public Property id As Integer
    Public Property factura_id As Integer
    Public Property producto_id As Integer
    Public Property producto_stk_id As Integer
    Public Property cod_bar As String = ""
    Public Property descripcion As String = ""
    Public Property cantidad As Decimal
    Public Property precio As Decimal
    ''' <summary>Bonificación de toda la línea.</summary>
    Public Property bonificacion As Decimal
    ''' <summary>Recargo por financiación de toda la línea.</summary>
    Public Property adic_importe_financiado As Decimal
    Public Property es_promocion As Boolean

    Private _Factura As factura
    Public Property Factura As factura
        Get
            Return ClsMain.SiFalta(_Factura, Function() factura.GetById(factura_id))
        End Get
        Set(value As factura)
            _Factura = value
        End Set
    End Property

    Private _Producto As producto
    Public Property Producto As producto
        Get
            Return ClsMain.SiFalta(_Producto, Function() If(producto_id > 0, ClsMain.LeerId(Of producto)("producto", producto_id), Nothing))
        End Get
        Set(value As producto)
            _Producto = value
        End Set
    End Property

    Private _Producto_stk As producto_stk
    Public Property Producto_stk As producto_stk
        Get
            Return ClsMain.SiFalta(_Producto_stk, Function() If(producto_stk_id > 0, ClsMain.LeerId(Of producto_stk)("producto_stk", producto_stk_id), Nothing))
        End Get
        Set(value As producto_stk)
            _Producto_stk = value
        End Set
    End Property

    Private _CredDeb As List(Of cred_deb)
    ''' <summary>Las líneas de NC que la devolvieron.</summary>
    Public Property lst_CredDeb As List(Of cred_deb)
        Get
            Return ClsMain.SiFalta(_CredDeb, Function() ClsMain.Leer(Of cred_deb)(ClsMain.getConn, "SELECT * FROM cred_deb WHERE factura_linea_id = @p0", id))
        End Get
        Set(value As List(Of cred_deb))
            _CredDeb = value
        End Set
    End Property

    Private _RemitoLinea As List(Of remito_linea)
    Public Property lst_Remito_Linea As List(Of remito_linea)
        Get
            Return ClsMain.SiFalta(_RemitoLinea, Function() ClsMain.Leer(Of remito_linea)(ClsMain.getConn, remito_linea.Consulta & "rl.factura_linea_id = @p0", id))
        End Get
        Set(value As List(Of remito_linea))
            _RemitoLinea = value
        End Set
    End Property

    Private _OrdenEntregaLinea As List(Of orden_entrega_linea)
    Public Property lst_OrdenEntregaLinea As List(Of orden_entrega_linea)
        Get
            Return ClsMain.SiFalta(_OrdenEntregaLinea, Function() ClsMain.Leer(Of orden_entrega_linea)(ClsMain.getConn, "SELECT * FROM orden_entrega_linea WHERE factura_linea_id = @p0", id))
        End Get
        Set(value As List(Of orden_entrega_linea))
            _OrdenEntregaLinea = value
        End Set
    End Property

    Public ReadOnly Property vAdicImporteFinanciado As Decimal
        Get
            Return adic_importe_financiado
        End Get
    End Property
    Public ReadOnly Property vEsLineaPromocion As Boolean
        Get
            Return es_promocion
        End Get
    End Property
    ''' <summary>Tiene una orden de entrega posterior todavía sin entregar.</summary>
    Public ReadOnly Property vTieneEntregaPosterior As Boolean
        Get
            Return lst_OrdenEntregaLinea.Exists(Function(o) Not o.entregada AndAlso Not o.anulada)
        End Get
    End Property
    ''' <summary>Lo vendido menos lo devuelto en NC no anuladas.</summary>
    Public ReadOnly Property v_CantidadRemanente As Decimal
        Get
            Return cantidad - lst_CredDeb.Where(Function(cd) cd.Cred_Deb_Linea IsNot Nothing AndAlso cd.Cred_Deb_Linea.Factura.anulado = 0).Sum(Function(cd) cd.Cred_Deb_Linea.cantidad)
        End Get
    End Property
    ''' <summary>Cierto si las NC no anuladas ya devolvieron toda la línea.</summary>
    Public Function vFueDevuelta() As Boolean
        Return lst_CredDeb.Count > 0 AndAlso v_CantidadRemanente <= 0
    End Function

    Public Shared Function FillListByFacturaIDS(ids As List(Of Integer), conn As MySqlConnection) As List(Of factura_linea)
        Return ClsMain.LeerPorIds(Of factura_linea)(conn, "SELECT * FROM factura_linea WHERE factura_id IN ({0}) ORDER BY id", ids)
    End Function
End Class

''' <summary>Une una línea vendida con la línea de NC que la devolvió.</summary>
Public Class cred_deb
    Public Property id As Integer
    Public Property factura_linea_id As Integer
    Public Property cred_deb_linea_id As Integer
    Private _linea As factura_linea
    Public Property Cred_Deb_Linea As factura_linea
        Get
            Return ClsMain.SiFalta(_linea, Function() ClsMain.LeerId(Of factura_linea)("factura_linea", cred_deb_linea_id))
        End Get
        Set(value As factura_linea)
            _linea = value
        End Set
    End Property
End Class

Public Class remito
    Public Property id As Integer
    Public Property num_remito As String = ""
    Public Property anulado As Integer

    Public Shared Function FillListByIds(ids As List(Of Integer), conn As MySqlConnection) As List(Of remito)
        Return ClsMain.LeerPorIds(Of remito)(conn, "SELECT * FROM remito WHERE id IN ({0})", ids)
    End Function
End Class

''' <summary>Una línea de remito: está anulada cuando se anuló su remito.</summary>
Public Class remito_linea
    Public Const Consulta As String = "SELECT rl.*, r.anulado FROM remito_linea rl JOIN remito r ON r.id = rl.remito_id WHERE "
    Public Property id As Integer
    Public Property remito_id As Integer
    Public Property factura_linea_id As Integer
    Public Property cantidad As Decimal
    Public Property anulado As Integer
    Public ReadOnly Property vEstaAnulada As Boolean
        Get
            Return anulado <> 0
        End Get
    End Property
End Class

''' <summary>Una línea de la orden de entrega posterior de una línea vendida.</summary>
Public Class orden_entrega_linea
    Public Property id As Integer
    Public Property factura_linea_id As Integer
    Public Property cantidad As Decimal
    Public Property entregada As Boolean
    Public Property anulada As Boolean
End Class

Public Class forma_pago
    Public Property id As Integer
    Public Property nombre As String = ""
    ''' <summary>Por ejemplo "CTA CTE".</summary>
    Public Property tipo As String = ""
End Class

Public Class pago
    Public Property id As Integer
    Public Property factura_id As Integer
    Public Property forma_pago_id As Integer
    Public Property importe As Decimal
    ''' <summary>"D" = borrada en la pantalla que la edita; lo leído de la base no lo está.</summary>
    Public Property EstadoFila As String = ""
    Private _Forma_pago As forma_pago
    Public ReadOnly Property Forma_pago As forma_pago
        Get
            Return ClsMain.SiFalta(_Forma_pago, Function() ClsMain.LeerId(Of forma_pago)("forma_pago", forma_pago_id))
        End Get
    End Property
End Class

Public Class factura_impuesto
    Public Property id As Integer
    Public Property factura_id As Integer
    Public Property importe As Decimal
    Public Property adic_importe_financiado As Decimal
    ''' <summary>"D" = borrada en la pantalla que la edita; lo leído de la base no lo está.</summary>
    Public Property EstadoFila As String = ""
    Public ReadOnly Property vAdicImporteFinanciado As Decimal
        Get
            Return adic_importe_financiado
        End Get
    End Property
End Class

''' <summary>Un asiento del libro diario. cuota > 0: una cuota de la cuenta corriente del cliente.</summary>
Public Class libro_diario
    Public Property id As Integer
    Public Property fecha As Date
    Public Property cuenta_id As Integer
    Public Property entidad_id As Integer
    Public Property nro_comprobante As String = ""
    Public Property cuota As Integer
    Public Property conciliado As Boolean
    Public Property debe As Decimal
    Public Property haber As Decimal

    ''' <summary>El haber menos el debe.</summary>
    Public ReadOnly Property v_ImporteAcreedor As Decimal
        Get
            Return haber - debe
        End Get
    End Property

    ''' <summary>
    ''' Los asientos de la entidad con ese comprobante en ese libro; con soloCuotas, los de sus
    ''' cuotas. Los filtroN son filtros de otras pantallas del programa que esta capa no usa.
    ''' </summary>
    Public Shared Function FillListByCuotasCliente(conn As MySqlConnection, entidad_id As Integer, filtro3 As Object, soloCuotas As Boolean,
            nro_comprobante As String, filtro6 As Object, conciliado As Boolean, filtro8 As Object, filtro9 As Object,
            filtro10 As Integer, filtro11 As Boolean, filtro12 As Boolean) As List(Of libro_diario)
        Return ClsMain.Leer(Of libro_diario)(conn, "SELECT * FROM libro_diario WHERE entidad_id = @p0 AND nro_comprobante = @p1 AND conciliado = @p2" &
                                            If(soloCuotas, " AND cuota > 0", "") & " ORDER BY cuota, id", entidad_id, nro_comprobante, conciliado)
    End Function
End Class

Public Class plan_financiacion
    Public Property id As Integer
    Public Property nombre As String = ""
    ''' <summary>La cuenta a la que van sus intereses.</summary>
    Public Property cuenta_interes_id As Integer
End Class

Public Class parametro
    Public Property id As Integer
    Public Property nombre As String = ""
    Public Property valor As String = ""

    ''' <summary>
    ''' El valor guardado del parámetro. Si todavía no está, se guarda con su valor por
    ''' defecto y su descripción, y se devuelve el valor por defecto.
    ''' </summary>
    Public Shared Function GetValor(nombre As String, valorDefecto As String, descripcion As String, acceso As ClsEnumerados.Acceso, modulos As String) As String
        Dim guardado As parametro = ClsMain.Leer(Of parametro)(ClsMain.getConn, "SELECT * FROM parametro WHERE nombre = @p0", nombre).FirstOrDefault()
        If guardado IsNot Nothing Then Return guardado.valor
        ClsMain.Ejecutar("INSERT INTO parametro (nombre, valor, descripcion, acceso, modulos) VALUES (@p0, @p1, @p2, @p3, @p4)", nombre, valorDefecto, descripcion, CInt(acceso), modulos)
        Return valorDefecto
    End Function
End Class

Public Class ClsEnumerados
    ''' <summary>Quién puede cambiar un parámetro.</summary>
    Public Enum Acceso
        TODOS
    End Enum

    Public Shared ReadOnly Property Instancia As New ClsEnumerados

    Private _planes As List(Of plan_financiacion)
    Public ReadOnly Property lst_PlanesFinanciacion As List(Of plan_financiacion)
        Get
            Return ClsMain.SiFalta(_planes, Function() ClsMain.Leer(Of plan_financiacion)(ClsMain.getConn, "SELECT * FROM plan_financiacion"))
        End Get
    End Property
End Class
