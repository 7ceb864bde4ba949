''' <summary>Muestra un reporte.</summary>
Public Class FrmConsultaReports
    Inherits Form

    ''' <summary>
    ''' Public and read-only, the viewer can be reached from outside; docked to fill, it resizes
    ''' with the form.
    ''' </summary>
    Public ReadOnly ReportViewer1 As New Telerik.ReportViewer.WinForms.ReportViewer With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Reporte"
        Size = New Size(900, 650)
        StartPosition = FormStartPosition.CenterParent
        Controls.Add(ReportViewer1)
    End Sub
End Class
