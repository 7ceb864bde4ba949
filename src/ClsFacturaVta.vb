Imports modEntities

''' <summary>
''' La factura de venta: cuánto se puede devolver de cada línea y la nota de crédito (NC)
''' que devuelve parte de ella.
''' </summary>
Public Class ClsFacturaVta
    Public Enum MotivoNoDevolucion
        Ninguno = 0
        SinCantidad
        YaDevuelta
        EntregadaConRemito
        OrdenEntregaYaEntregada
    End Enum

    Public Property Factura As factura

    ''' <summary>
    ''' Lo que queda para devolver de una línea vendida (lo no devuelto en NC no anuladas) y,
    ''' si no queda nada, por qué. Con controlarEntregas, una línea entregada con un remito no
    ''' anulado o con su orden de entrega ya entregada no se devuelve.
    ''' </summary>
    Public Function CantidadParaDevolver(linea As factura_linea, controlarEntregas As Boolean, ByRef motivo As MotivoNoDevolucion) As Integer
        motivo = MotivoNoDevolucion.Ninguno
        Dim resto As Integer = CInt(Math.Floor(linea.v_CantidadRemanente))
        If linea.cantidad <= 0 Then
            motivo = MotivoNoDevolucion.SinCantidad
        ElseIf resto <= 0 Then
            motivo = MotivoNoDevolucion.YaDevuelta
        ElseIf controlarEntregas AndAlso linea.lst_Remito_Linea.Exists(Function(r) Not r.vEstaAnulada) Then
            motivo = MotivoNoDevolucion.EntregadaConRemito
        ElseIf controlarEntregas AndAlso linea.lst_OrdenEntregaLinea.Exists(Function(o) o.entregada AndAlso Not o.anulada) Then
            motivo = MotivoNoDevolucion.OrdenEntregaYaEntregada
        Else
            Return resto
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Arma la NC de las líneas de la factura (id de línea -> unidades) al precio vendido,
    ''' con la bonificación y lo financiado en proporción a las unidades, y si confirmar la
    ''' acepta la guarda: cada línea unida a la vendida, las órdenes de entrega pendientes de
    ''' esas líneas anuladas y, si se vendió en CTA CTE, la deuda de la factura baja en lo que
    ''' devuelve la NC, hasta lo que debe. Devuelve la NC guardada, o Nothing.
    ''' </summary>
    Public Function HacerNotaCredito(lineas As Dictionary(Of Integer, Integer), confirmar As Func(Of factura, Boolean)) As factura
        Dim nc As New factura With {.tipo = "NC", .fecha = Date.Now, .entidad_id = Factura.entidad_id, .conciliado = Factura.conciliado, .lst_FacturaLinea = New List(Of factura_linea)}
        Dim vendidas As List(Of factura_linea) = Factura.lst_FacturaLinea.FindAll(Function(l) lineas.ContainsKey(l.id) AndAlso l.cantidad <> 0)
        For Each venta As factura_linea In vendidas
            Dim parte As Decimal = lineas(venta.id) / venta.cantidad
            nc.lst_FacturaLinea.Add(New factura_linea With {.Factura = nc, .producto_id = venta.producto_id, .producto_stk_id = venta.producto_stk_id,
                .cod_bar = venta.cod_bar, .descripcion = venta.descripcion, .cantidad = lineas(venta.id), .precio = venta.precio,
                .bonificacion = Math.Round(venta.bonificacion * parte, 2), .adic_importe_financiado = Math.Round(venta.adic_importe_financiado * parte, 2)})
        Next
        If vendidas.Count = 0 OrElse Not confirmar(nc) Then Return Nothing
        Dim ctaCte As Boolean = Factura.lst_Pago.Exists(Function(p) p.EstadoFila <> "D" AndAlso p.Forma_pago.tipo.ToUpper().Trim() = "CTA CTE")
        ClsMain.Transaccion = ClsMain.getConn.BeginTransaction()
        Try
            Dim ultima As Integer = ClsMain.Leer(Of factura)(ClsMain.getConn, "SELECT * FROM factura WHERE tipo = 'NC' ORDER BY id DESC LIMIT 1").Select(Function(f) CInt(f.nro_factura.Split("-"c).Last())).FirstOrDefault()
            nc.nro_factura = "0001-" & (ultima + 1).ToString("00000000")
            nc.id = ClsMain.Ejecutar("INSERT INTO factura (tipo, nro_factura, fecha, entidad_id, conciliado) VALUES (@p0, @p1, @p2, @p3, @p4)", nc.tipo, nc.nro_factura, nc.fecha, nc.entidad_id, nc.conciliado)
            For i As Integer = 0 To vendidas.Count - 1
                Dim l As factura_linea = nc.lst_FacturaLinea(i)
                l.factura_id = nc.id
                l.id = ClsMain.Ejecutar("INSERT INTO factura_linea (factura_id, producto_id, producto_stk_id, cod_bar, descripcion, cantidad, precio, bonificacion, adic_importe_financiado) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                    l.factura_id, l.producto_id, l.producto_stk_id, l.cod_bar, l.descripcion, l.cantidad, l.precio, l.bonificacion, l.adic_importe_financiado)
                ClsMain.Ejecutar("INSERT INTO cred_deb (factura_linea_id, cred_deb_linea_id) VALUES (@p0, @p1)", vendidas(i).id, l.id)
                ClsMain.Ejecutar("UPDATE orden_entrega_linea SET anulada = 1 WHERE factura_linea_id = @p0 AND entregada = 0", vendidas(i).id)
            Next
            If ctaCte Then AcreditarCtaCte(nc.v_TotalFactura)
            ClsMain.Transaccion.Commit()
        Catch
            ClsMain.Transaccion.Rollback()
            Throw
        Finally
            ClsMain.Transaccion = Nothing
        End Try
        Return nc
    End Function

    ''' <summary>
    ''' Acredita el importe en la cuenta corriente, hasta lo que se debe de la factura, sobre sus
    ''' cuotas de la primera a la última.
    ''' </summary>
    Private Sub AcreditarCtaCte(importe As Decimal)
        Dim asientos As List(Of libro_diario) = libro_diario.FillListByCuotasCliente(ClsMain.getConn, Factura.entidad_id, Nothing, True, Factura.vNroComprobanteContable, Nothing, Factura.conciliado, Nothing, Nothing, 0, False, True)
        importe = Math.Min(importe, -asientos.Sum(Function(x) x.v_ImporteAcreedor))
        For Each cuota In asientos.GroupBy(Function(x) x.cuota)
            If importe <= 0 Then Exit For
            Dim parte As Decimal = Math.Min(importe, -cuota.Sum(Function(x) x.v_ImporteAcreedor))
            If parte <= 0 Then Continue For
            ClsMain.Ejecutar("INSERT INTO libro_diario (fecha, cuenta_id, entidad_id, nro_comprobante, cuota, conciliado, haber) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                Date.Now, cuota.OrderByDescending(Function(x) x.debe).First().cuenta_id, Factura.entidad_id, Factura.vNroComprobanteContable, cuota.Key, Factura.conciliado, parte)
            importe -= parte
        Next
    End Sub
End Class
