' Exposes relFechamento to the Crystal Reports cache through ICachedReport. The cache reads
' IsCacheable, ShareDBLogonInfo and CacheTimeOut for its policy and gets True, False and the
' library's default timeout. It calls CreateReport whenever it needs a new report instance.
Imports System.ComponentModel
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.[Shared]
Imports CrystalDecisions.CrystalReports.Engine

<ToolboxBitmap(GetType(CrystalDecisions.[Shared].ExportOptions), "report.bmp")> _
Public Class CachedrelFechamento
    Inherits Component
    Implements CrystalDecisions.ReportSource.ICachedReport
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The setter ignores its value, so assigning False in the designer or in code does not stop
    ''' caching; override the property instead.
    ''' </summary>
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

    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
        End Get
        Set(ByVal value As TimeSpan)
            ' do nothing
        End Set
    End Property

    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim currentReport As New relFechamento
        ' The report shares this component's Site; when the component is not sited this copies
        ' Nothing.
        currentReport.Site = Site
        Return currentReport
    End Function

    ''' <summary>
    ''' The request argument is never read here.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.[Shared].RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        'The default cache Key is produced internally 
        'when this function returns null or empty string.
        Return Nothing
    End Function
End Class
