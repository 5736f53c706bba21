' Plain stand-in for the Crystal Reports runtime: the types that the typed reports name.
Namespace CrystalDecisions.Shared
    Public Interface IParameterField
        ReadOnly Property Name As String
    End Interface

    Public Class RequestContext
    End Class

    Public Class ExportOptions
    End Class
End Namespace

Namespace CrystalDecisions.ReportSource
    Public Interface ICachedReport
        Property IsCacheable As Boolean
        Property ShareDBLogonInfo As Boolean
        Property CacheTimeOut As TimeSpan
        Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String
    End Interface

    Public Class CachedReportConstants
        Public Shared ReadOnly DEFAULT_TIMEOUT As TimeSpan = TimeSpan.FromMinutes(10)
    End Class
End Namespace

Namespace CrystalDecisions.Windows.Forms
    ''' <summary>Shows the plain-text rendering of its ReportSource, read-only.</summary>
    Public Class CrystalReportViewer
        Inherits UserControl

        Private ReadOnly texto As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Both, .WordWrap = False, .Dock = DockStyle.Fill, .Font = New Drawing.Font(Drawing.FontFamily.GenericMonospace, 9)}
        Private _reportSource As Object

        Public Sub New()
            Controls.Add(texto)
        End Sub

        Public Property ReportSource As Object
            Get
                Return _reportSource
            End Get
            Set(ByVal value As Object)
                _reportSource = value
                ' Any ReportSource that is not a ReportDocument throws here, while Crystal's
                ' viewer also takes a report file path.
                texto.Text = If(value Is Nothing, "", CType(value, CrystalDecisions.CrystalReports.Engine.ReportDocument).Renderizar())
            End Set
        End Property
    End Class
End Namespace
