' Builds a printable summary of returned goods. Each call to Agregar turns one credit note into
' consolidated lines and a total, and adds them to NCs in call order. Mostrar then builds a
' Telerik report in code and shows it modally, so notes must be added before it is called. Filas
' flattens the notes into one row per line. Each row also carries its note's header and total
' text, so the group header and footer can read them from the data. Cliente is used only in the
' window title and the page header.
Imports System.Drawing.Printing
Imports modEntities

''' <summary>
''' Resumen de devolución de mercadería. Se arma a partir de una o varias
''' notas de crédito y se muestra como un único reporte A4.
''' </summary>
Public Class ClsResumenDevolucion

    ''' <summary>
    ''' One consolidated line of a note; promotion lines keep Cantidad at 0 and a negative Importe.
    ''' </summary>
    Public Class Renglon
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property Cantidad As Decimal
        Public Property Importe As Decimal
    End Class

    ''' <summary>
    ''' When no original invoice is passed, NroFactura stays "" and FechaFactura is Date.MinValue.
    ''' </summary>
    Public Class NCDelResumen
        Public Property NroNC As String
        Public Property NroFactura As String
        Public Property FechaFactura As Date
        Public Property Total As Decimal
        Public Property Renglones As New List(Of Renglon)
    End Class

    ''' <summary>
    ''' Flat row bound by the report; values that belong to the whole note are repeated on every row
    ''' of that note.
    ''' </summary>
    Public Class FilaReporte
        Public Property Orden As Integer
        Public Property NroNC As String
        Public Property CabeceraNC As String
        Public Property TotalNC As Decimal
        Public Property TotalNCTexto As String
        Public Property Codigo As String
        Public Property Descripcion As String
        Public Property CantidadTexto As String
        Public Property Importe As Decimal
    End Class

    Public Property Cliente As String = ""
    Private _NCs As New List(Of NCDelResumen)
    ''' <summary>
    ''' The list itself is returned, so callers can add to or clear it directly.
    ''' </summary>
    Public ReadOnly Property NCs As List(Of NCDelResumen)
        Get
            Return _NCs
        End Get
    End Property

    ''' <summary>
    ''' Does nothing when nc is Nothing, while facturaOriginal may be Nothing. Lines that are
    ''' neither promotions nor carry a product id above zero are dropped.
    ''' </summary>
    Public Sub Agregar(ByVal nc As factura, ByVal facturaOriginal As factura)
        If nc Is Nothing Then Exit Sub
        Dim resumenNC As New NCDelResumen With {
            .NroNC = If(nc.nro_factura, ""),
            .NroFactura = If(facturaOriginal Is Nothing, "", facturaOriginal.nro_factura),
            .FechaFactura = If(facturaOriginal Is Nothing, Date.MinValue, facturaOriginal.fecha)
        }
        Dim lineas = If(nc.lst_FacturaLinea, New List(Of factura_linea))
        ' After the loop the raw lines are grouped. All promotion lines with the same text share
        ' the key "P" and merge. The result lists product lines before promotions (False sorts
        ' before True), then by description.
        Dim renglones As New List(Of Renglon)
        For Each l In lineas
            ' The discount is shown as a negative amount whatever its stored sign, e.g. a
            ' bonificación of 5 or -5 becomes -5.
            If l.vEsLineaPromocion Then
                renglones.Add(New Renglon With {.Codigo = "", .Descripcion = "Promoción: " & (If(l.descripcion, "")).Trim, .Cantidad = 0D, .Importe = -Math.Abs(l.bonificacion)})
            ElseIf l.producto_stk_id > 0 OrElse l.producto_id > 0 Then
                ' Quantity, price × quantity and bonificación are made positive whatever sign the
                ' note stores, and the amount is price × quantity − bonificación, e.g. 3 × 10 − 5 = 25.
                ' Identical items merge only when this amount per unit matches to two decimals.
                renglones.Add(New Renglon With {
                    .Codigo = (If(l.cod_bar, "")).Trim,
                    .Descripcion = (If(l.descripcion, "")).Trim,
                    .Cantidad = Math.Abs(l.cantidad),
                    .Importe = Math.Abs(l.precio * l.cantidad) - Math.Abs(l.bonificacion)
                })
            End If
        Next
        ' Consolidado: se suma por código + descripción + precio unitario.
        resumenNC.Renglones = renglones _
            .GroupBy(Function(x) x.Codigo & "|" & x.Descripcion & "|" & (If(x.Cantidad = 0, "P", (x.Importe / x.Cantidad).ToString("0.00")))) _
            .Select(Function(g) New Renglon With {.Codigo = g.First.Codigo, .Descripcion = g.First.Descripcion, .Cantidad = g.Sum(Function(x) x.Cantidad), .Importe = g.Sum(Function(x) x.Importe)}) _
            .OrderBy(Function(x) x.Cantidad = 0).ThenBy(Function(x) x.Descripcion).ToList
        ' The note's own total is used as a positive value; if reading it throws, the sum of the
        ' consolidated amounts is used instead, and that sum already includes the negative
        ' promotion amounts.
        Try
            resumenNC.Total = Math.Abs(nc.v_TotalFactura)
        Catch
            resumenNC.Total = resumenNC.Renglones.Sum(Function(x) x.Importe)
        End Try
        NCs.Add(resumenNC)
    End Sub

    ''' <summary>Abre el reporte del resumen.</summary>
    Public Sub Mostrar(owner As IWin32Window)
        ' With no notes added, no form is opened.
        If NCs.Count = 0 Then Exit Sub
        ' The form is disposed once the modal dialog closes.
        Using frm As New modReportes.FrmConsultaReports
            frm.Text = "Resumen de devolución - " & Cliente
            frm.ReportViewer1.Report = ArmarReporte()
            frm.ReportViewer1.RefreshReport()
            frm.ShowDialog(owner)
        End Using
    End Sub

    ''' <summary>
    ''' Orden counts across all notes, so it gives one global sequence. The group key prefixes the
    ''' note's position in NCs, e.g. the second note "A-12" becomes "001|A-12". Groups then follow
    ''' the order of addition, and two notes with the same number still stay apart. A note with no
    ''' lines yields no rows and so gets no group.
    ''' </summary>
    Private Function Filas() As List(Of FilaReporte)
        Dim lista As New List(Of FilaReporte)
        Dim orden As Integer = 0
        For Each nc In NCs
            Dim cabecera = "NC " & nc.NroNC
            ' The invoice part is added only when an original invoice was given.
            If nc.NroFactura <> "" Then cabecera += String.Format("   —   de la factura {0} del {1:dd/MM/yyyy}", nc.NroFactura, nc.FechaFactura)
            ' Promotion lines add nothing here because their quantity is 0.
            Dim unidades = nc.Renglones.Sum(Function(x) x.Cantidad)
            For Each r In nc.Renglones
                orden += 1
                ' Quantity 0 prints as blank, and "0.##" trims trailing zeros, e.g. 2.50 prints as
                ' "2.5".
                lista.Add(New FilaReporte With {.Orden = orden, .NroNC = NCs.IndexOf(nc).ToString("000") & "|" & nc.NroNC, .CabeceraNC = cabecera, .TotalNC = nc.Total, .TotalNCTexto = String.Format("Total NC {0} ({1} unidad(es))", nc.NroNC, unidades.ToString("0.##")), .Codigo = r.Codigo, .Descripcion = r.Descripcion, .CantidadTexto = If(r.Cantidad = 0, "", r.Cantidad.ToString("0.##")), .Importe = r.Importe})
            Next
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Places a text box at the given position and size in centimetres. A value starting with "="
    ''' is a report expression evaluated per row, while any other value is shown as literal text.
    ''' CanGrow lets long text wrap by making the box taller.
    ''' </summary>
    Private Shared Function Caja(ByVal valor As String, ByVal x As Double, ByVal y As Double, ByVal ancho As Double, ByVal alto As Double, Optional ByVal puntos As Double = 9, Optional ByVal negrita As Boolean = False, Optional ByVal derecha As Boolean = False, Optional ByVal formato As String = Nothing) As Telerik.Reporting.TextBox
        Dim t As New Telerik.Reporting.TextBox
        t.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(x), Telerik.Reporting.Drawing.Unit.Cm(y))
        t.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(ancho), Telerik.Reporting.Drawing.Unit.Cm(alto))
        t.Value = valor
        t.Style.Font.Name = "Arial"
        t.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(puntos)
        t.Style.Font.Bold = negrita
        t.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        If derecha Then t.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        If formato IsNot Nothing Then t.Format = formato
        t.CanGrow = True
        Return t
    End Function

    ''' <summary>
    ''' Columns span 0 to 18 cm: quantity 0–1.2, code 1.4–4.2, description 4.3–15 and amount 15–18.
    ''' The detail boxes reuse the same x positions and widths so they line up under the headings.
    ''' </summary>
    Private Function ArmarReporte() As Telerik.Reporting.Report
        Dim rpt As New Telerik.Reporting.Report
        rpt.Name = "ResumenDevolucion"
        rpt.PageSettings.PaperKind = PaperKind.A4
        rpt.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.5), Telerik.Reporting.Drawing.Unit.Cm(1.5), Telerik.Reporting.Drawing.Unit.Cm(1.2), Telerik.Reporting.Drawing.Unit.Cm(1.2))
        rpt.Width = Telerik.Reporting.Drawing.Unit.Cm(18)

        Dim sh As New Telerik.Reporting.PageHeaderSection
        sh.Height = Telerik.Reporting.Drawing.Unit.Cm(2.4)
        sh.Items.Add(Caja("Resumen de devolución de mercadería", 0, 0, 13, 0.8, 14, True))
        ' The timestamp is taken when the report is built, not when it is printed.
        sh.Items.Add(Caja(Date.Now.ToString("dd/MM/yyyy HH:mm"), 13, 0, 5, 0.8, 9, False, True))
        sh.Items.Add(Caja("Cliente: " & Cliente, 0, 0.85, 18, 0.55, 10, True))
        sh.Items.Add(Caja(String.Format("Lo devuelto se acreditó en {0} nota(s) de crédito, una por cada factura en la que se había vendido.", NCs.Count), 0, 1.4, 18, 0.5))
        ' The column headings sit in the page header, so they repeat on every page.
        For Each t In {
            Caja("Cant.", 0, 1.9, 1.2, 0.45, 8, True, True),
            Caja("Código", 1.4, 1.9, 2.8, 0.45, 8, True),
            Caja("Descripción", 4.3, 1.9, 10.7, 0.45, 8, True),
            Caja("Importe", 15, 1.9, 3, 0.45, 8, True, True)
        }
            t.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
            sh.Items.Add(t)
        Next

        Dim gh As New Telerik.Reporting.GroupHeaderSection
        gh.Height = Telerik.Reporting.Drawing.Unit.Cm(0.75)
        Dim cajaCabecera = Caja("=Fields.CabeceraNC", 0, 0.15, 18, 0.55, 10, True)
        cajaCabecera.Style.BackgroundColor = Color.Gainsboro
        gh.Items.Add(cajaCabecera)

        Dim gf As New Telerik.Reporting.GroupFooterSection
        gf.Height = Telerik.Reporting.Drawing.Unit.Cm(0.8)
        ' First() reads the value from the group's first row, which is enough because every row of
        ' a note carries the same text and total.
        gf.Items.Add(Caja("=First(Fields.TotalNCTexto)", 6, 0.05, 9, 0.5, 9, True, True))
        Dim cajaTotalNC = Caja("=First(Fields.TotalNC)", 15, 0.05, 3, 0.5, 9, True, True, "{0:C2}")
        cajaTotalNC.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        gf.Items.Add(cajaTotalNC)

        Dim grp As New Telerik.Reporting.Group With {
            .Name = "grpNC",
            .GroupHeader = gh,
            .GroupFooter = gf
        }
        ' Grouping and sorting on the prefixed key keep each note's rows together and in the order
        ' the notes were added.
        grp.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.NroNC"))
        grp.Sortings.Add(New Telerik.Reporting.Sorting("=Fields.NroNC", Telerik.Reporting.SortDirection.Asc))
        rpt.Groups.Add(grp)

        Dim d As New Telerik.Reporting.DetailSection
        d.Height = Telerik.Reporting.Drawing.Unit.Cm(0.5)
        d.Items.Add(Caja("=Fields.CantidadTexto", 0, 0, 1.2, 0.5, 9, False, True))
        d.Items.Add(Caja("=Fields.Codigo", 1.4, 0, 2.8, 0.5))
        d.Items.Add(Caja("=Fields.Descripcion", 4.3, 0, 10.7, 0.5))
        d.Items.Add(Caja("=Fields.Importe", 15, 0, 3, 0.5, 9, False, True, "{0:C2}"))
        ' Sorting on Orden restores the order of lines built in Agregar within each group.
        rpt.Sortings.Add(New Telerik.Reporting.Sorting("=Fields.Orden", Telerik.Reporting.SortDirection.Asc))

        ' The report totals are computed from NCs, not from the rows, so they also count notes
        ' that produced no rows.
        Dim unidadesTotales = NCs.Sum(Function(n) n.Renglones.Sum(Function(r) r.Cantidad))
        Dim f As New Telerik.Reporting.ReportFooterSection
        f.Height = Telerik.Reporting.Drawing.Unit.Cm(3.4)
        Dim cajaTotalTexto = Caja(String.Format("TOTAL DEVUELTO: {0} unidad(es) en {1} NC", unidadesTotales.ToString("0.##"), NCs.Count), 0, 0.3, 13, 0.6, 11, True)
        ' The currency format follows the current culture, as does {0:C2} in the boxes above.
        Dim cajaTotalImporte = Caja(NCs.Sum(Function(n) n.Total).ToString("C2"), 13, 0.3, 5, 0.6, 11, True, True)
        cajaTotalTexto.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        cajaTotalImporte.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        f.Items.Add(cajaTotalTexto)
        f.Items.Add(cajaTotalImporte)
        Dim firmaCliente = Caja("Firma del cliente", 0, 2.6, 6.5, 0.5, 8)
        Dim firmaVendedor = Caja("Firma y aclaración del vendedor", 11.5, 2.6, 6.5, 0.5, 8)
        firmaCliente.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        firmaVendedor.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        f.Items.Add(firmaCliente)
        f.Items.Add(firmaVendedor)

        Dim pf As New Telerik.Reporting.PageFooterSection
        pf.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6)
        ' PageNumber and PageCount are evaluated by the report engine on each page.
        pf.Items.Add(Caja("= ""Página "" + PageNumber + "" de "" + PageCount", 13, 0.05, 5, 0.5, 8, False, True))

        rpt.Items.AddRange(New Telerik.Reporting.ReportItemBase() {sh, gh, d, gf, f, pf})
        ' Fields in the expressions bind to the FilaReporte properties by name.
        rpt.DataSource = Filas()
        Return rpt
    End Function

End Class
