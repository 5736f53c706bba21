' Wraps relOcorrencias as an ICachedReport component so the Crystal Reports cache can build and
' reuse it. Caching is always on, database logon info is not shared and the timeout is the library
' default. CreateReport creates one new report per call and passes on the component's Site.
Imports System.ComponentModel
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.[Shared]
Imports CrystalDecisions.CrystalReports.Engine

<ToolboxBitmap(GetType(CrystalDecisions.[Shared].ExportOptions), "report.bmp")> _
Public Class CachedrelOcorrencias
    Inherits Component
    Implements CrystalDecisions.ReportSource.ICachedReport
    Public Sub New()
    End Sub

    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            ' do nothing
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Return False
        End Get
        Set(ByVal value As Boolean)
            ' do nothing
        End Set
    End Property

    ''' <summary>
    ''' CachedReportConstants.DEFAULT_TIMEOUT is returned on every read, and an assigned TimeSpan is
    ''' dropped, so a different timeout needs an override.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As TimeSpan)
            ' do nothing
        End Set
    End Property

    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim currentReport As New relOcorrencias
        ' Copying Site keeps the report in the same container as this component; an unsited
        ' component passes Nothing.
        currentReport.Site = Site
        Return currentReport
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.[Shared].RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        'The default cache Key is produced internally 
        'when this function returns null or empty string.
        Return Nothing
    End Function
End Class
