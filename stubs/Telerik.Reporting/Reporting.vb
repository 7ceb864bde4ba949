' STAND-IN for the Telerik Reporting library, which no package registry here serves. It holds
' only the members this program calls. Its ReportViewer shows plainly what a report holds: the
' text of its boxes, section by section, and the rows of its data source. It has no page
' layout, no expression engine, no export and no printing.

Namespace Telerik.Reporting.Drawing
    Public Structure Unit
        Public ReadOnly Property Value As Double
        Public ReadOnly Property Type As String

        Private Sub New(value As Double, type As String)
            Me.Value = value
            Me.Type = type
        End Sub

        Public Shared Function Cm(value As Double) As Unit
            Return New Unit(value, "cm")
        End Function

        Public Shared Function Point(value As Double) As Unit
            Return New Unit(value, "pt")
        End Function
    End Structure

    Public Structure PointU
        Public ReadOnly Property X As Unit
        Public ReadOnly Property Y As Unit
        Public Sub New(x As Unit, y As Unit)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure SizeU
        Public ReadOnly Property Width As Unit
        Public ReadOnly Property Height As Unit
        Public Sub New(width As Unit, height As Unit)
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

    Public Structure MarginsU
        Public ReadOnly Property Left As Unit
        Public ReadOnly Property Right As Unit
        Public ReadOnly Property Top As Unit
        Public ReadOnly Property Bottom As Unit
        Public Sub New(left As Unit, right As Unit, top As Unit, bottom As Unit)
            Me.Left = left
            Me.Right = right
            Me.Top = top
            Me.Bottom = bottom
        End Sub
    End Structure

    Public Enum BorderType
        None
        Solid
    End Enum

    Public Enum HorizontalAlign
        Left
        Center
        Right
    End Enum

    Public Enum VerticalAlign
        Top
        Middle
        Bottom
    End Enum

    Public Class Font
        Public Property Name As String
        Public Property Size As Unit
        Public Property Bold As Boolean
    End Class

    Public Class BorderStyle
        Public Property Top As BorderType
        Public Property Bottom As BorderType
    End Class

    Public Class Style
        Public ReadOnly Property Font As New Font
        Public ReadOnly Property BorderStyle As New BorderStyle
        Public Property VerticalAlign As VerticalAlign
        Public Property TextAlign As HorizontalAlign
        Public Property BackgroundColor As System.Drawing.Color
    End Class
End Namespace

Namespace Telerik.Reporting
    Public MustInherit Class ReportItemBase
        Public Property Name As String = ""
        Public ReadOnly Property Items As New List(Of ReportItemBase)
    End Class

    Public Class TextBox
        Inherits ReportItemBase
        Public Property Location As Drawing.PointU
        Public Property Size As Drawing.SizeU
        Public Property Value As String = ""
        Public ReadOnly Property Style As New Drawing.Style
        Public Property Format As String
        Public Property CanGrow As Boolean
    End Class

    Public MustInherit Class ReportSection
        Inherits ReportItemBase
        Public Property Height As Drawing.Unit
    End Class

    Public Class PageHeaderSection
        Inherits ReportSection
    End Class
    Public Class PageFooterSection
        Inherits ReportSection
    End Class
    Public Class GroupHeaderSection
        Inherits ReportSection
    End Class
    Public Class GroupFooterSection
        Inherits ReportSection
    End Class
    Public Class DetailSection
        Inherits ReportSection
    End Class
    Public Class ReportFooterSection
        Inherits ReportSection
    End Class

    Public Enum SortDirection
        Asc
        Desc
    End Enum

    Public Class Grouping
        Public ReadOnly Property Expression As String
        Public Sub New(expression As String)
            Me.Expression = expression
        End Sub
    End Class

    Public Class Sorting
        Public ReadOnly Property Expression As String
        Public ReadOnly Property Direction As SortDirection
        Public Sub New(expression As String, direction As SortDirection)
            Me.Expression = expression
            Me.Direction = direction
        End Sub
    End Class

    Public Class Group
        Public Property Name As String = ""
        Public Property GroupHeader As GroupHeaderSection
        Public Property GroupFooter As GroupFooterSection
        Public ReadOnly Property Groupings As New List(Of Grouping)
        Public ReadOnly Property Sortings As New List(Of Sorting)
    End Class

    Public Class PageSettings
        Public Property PaperKind As System.Drawing.Printing.PaperKind
        Public Property Margins As Drawing.MarginsU
    End Class

    Public Class Report
        Inherits ReportItemBase
        Public ReadOnly Property PageSettings As New PageSettings
        Public Property Width As Drawing.Unit
        Public ReadOnly Property Groups As New List(Of Group)
        Public ReadOnly Property Sortings As New List(Of Sorting)
        Public Property DataSource As Object
    End Class
End Namespace

Namespace Telerik.ReportViewer.WinForms
    ''' <summary>Shows, as plain text, the literal text boxes of each section and the data rows.</summary>
    Public Class ReportViewer
        Inherits System.Windows.Forms.UserControl

        Private ReadOnly txtReporte As New System.Windows.Forms.TextBox With {.Multiline = True, .ReadOnly = True, .WordWrap = False,
            .ScrollBars = System.Windows.Forms.ScrollBars.Both, .Dock = System.Windows.Forms.DockStyle.Fill,
            .Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 9)}

        Public Property Report As Telerik.Reporting.Report

        Public Sub New()
            Controls.Add(txtReporte)
        End Sub

        ''' <summary>
        ''' Unlike the Telerik viewer, which lays out and renders the report, this stub only writes
        ''' lines of text. Each section gives a line with its type name, followed by the values of
        ''' its direct TextBox items. Values starting with "=" are dropped here, although Telerik
        ''' would evaluate them as expressions. If DataSource is enumerable, each row becomes one
        ''' line: its public property values joined by " | ", with decimals formatted N2.
        ''' </summary>
        Public Sub RefreshReport()
            Dim lineas As New List(Of String)
            If Report IsNot Nothing Then
                For Each seccion As Telerik.Reporting.ReportItemBase In Report.Items
                    lineas.Add("[" & seccion.GetType().Name & "]")
                    lineas.AddRange(seccion.Items.OfType(Of Telerik.Reporting.TextBox)().Where(Function(t) Not t.Value.StartsWith("=")).Select(Function(t) t.Value))
                Next
                Dim filas = TryCast(Report.DataSource, System.Collections.IEnumerable)
                If filas IsNot Nothing Then
                    lineas.Add("[DataSource]")
                    For Each fila As Object In filas
                        lineas.Add(String.Join(" | ", fila.GetType().GetProperties().Select(Function(p) Texto(p.GetValue(fila)))))
                    Next
                End If
            End If
            txtReporte.Lines = lineas.ToArray()
            ' The same text also goes into the control's Text, which the real viewer does not fill
            ' with report content; the tests read the shown report from here.
            Text = String.Join(Environment.NewLine, lineas)
        End Sub

        Private Shared Function Texto(valor As Object) As String
            If TypeOf valor Is Decimal Then Return CDec(valor).ToString("N2")
            Return If(valor, "").ToString()
        End Function
    End Class
End Namespace
