Imports modEntities

''' <summary>
''' La pantalla de facturas del cliente. Aquí solo lo que usa la pantalla de devoluciones: la
''' carga en lote de lo que dice si una línea se puede devolver, y la NC de una devolución.
''' </summary>
Public Class FrmFacturaCliente
    Inherits Form

    ''' <summary>
    ''' Carga de una vez, de a 100 líneas por consulta, las devoluciones de las líneas (con la
    ''' línea y la NC de cada una), sus líneas de remito y, con incluirOrdenesEntrega, sus
    ''' líneas de orden de entrega; y pone a cada línea su factura.
    ''' </summary>
    Public Shared Sub PrecargarRelacionesDevolucion(lineas As List(Of factura_linea), facturasPorId As Dictionary(Of Integer, factura), incluirOrdenesEntrega As Boolean)
        Dim conn = ClsMain.getConn
        For i As Integer = 0 To lineas.Count - 1 Step 100
            Dim lote As List(Of factura_linea) = lineas.GetRange(i, Math.Min(100, lineas.Count - i))
            Dim ids As List(Of Integer) = lote.Select(Function(l) l.id).ToList()
            Dim creds As List(Of cred_deb) = ClsMain.LeerPorIds(Of cred_deb)(conn, "SELECT * FROM cred_deb WHERE factura_linea_id IN ({0})", ids)
            Dim lineasNC As List(Of factura_linea) = ClsMain.LeerPorIds(Of factura_linea)(conn, "SELECT * FROM factura_linea WHERE id IN ({0})", creds.Select(Function(c) c.cred_deb_linea_id))
            Dim ncs As Dictionary(Of Integer, factura) = ClsMain.LeerPorIds(Of factura)(conn, "SELECT * FROM factura WHERE id IN ({0})", lineasNC.Select(Function(l) l.factura_id)).ToDictionary(Function(f) f.id)
            lineasNC.ForEach(Sub(l) l.Factura = ncs(l.factura_id))
            For Each cd As cred_deb In creds
                cd.Cred_Deb_Linea = lineasNC.Find(Function(l) l.id = cd.cred_deb_linea_id)
            Next
            Dim remitos As List(Of remito_linea) = ClsMain.LeerPorIds(Of remito_linea)(conn, remito_linea.Consulta & "rl.factura_linea_id IN ({0})", ids)
            Dim ordenes As List(Of orden_entrega_linea) = If(incluirOrdenesEntrega, ClsMain.LeerPorIds(Of orden_entrega_linea)(conn, "SELECT * FROM orden_entrega_linea WHERE factura_linea_id IN ({0})", ids), Nothing)
            For Each l As factura_linea In lote
                Dim f As factura = Nothing
                If facturasPorId.TryGetValue(l.factura_id, f) Then l.Factura = f
                l.lst_CredDeb = creds.FindAll(Function(c) c.factura_linea_id = l.id)
                l.lst_Remito_Linea = remitos.FindAll(Function(r) r.factura_linea_id = l.id)
                If incluirOrdenesEntrega Then l.lst_OrdenEntregaLinea = ordenes.FindAll(Function(o) o.factura_linea_id = l.id)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Lo que corre "Hacer NC" de la pantalla de devoluciones: muestra la NC de la factura con
    ''' esas líneas y unidades y, si el usuario la acepta, la guarda. Devuelve la NC guardada,
    ''' o Nothing si no se guardó.
    ''' </summary>
    Public Shared Function AbrirNotaCredito(facturaId As Integer, lineas As Dictionary(Of Integer, Integer)) As factura
        Dim venta As factura = factura.GetById(facturaId)
        Return New ClsFacturaVta With {.Factura = venta}.HacerNotaCredito(lineas,
            Function(nc) MessageBox.Show(String.Format("Nota de crédito de la factura {0} del {1:d}: {2} unidad(es), total {3:C2}.{4}¿Guardarla?",
                venta.nro_factura, venta.fecha, nc.lst_FacturaLinea.Sum(Function(l) l.cantidad), nc.v_TotalFactura, vbCrLf),
                "Nota de crédito", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes)
    End Function
End Class
