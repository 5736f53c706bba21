' Supplies relLivrodeLeituras instances to the Crystal Reports cache by implementing ICachedReport
' with fixed answers: cacheable, no shared database logon, default timeout. Every property setter
' is a no-op, so the policy holds for each instance unless a subclass overrides the Overridable
' members.
Imports System.ComponentModel
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.[Shared]
Imports CrystalDecisions.CrystalReports.Engine

<ToolboxBitmap(GetType(CrystalDecisions.[Shared].ExportOptions), "report.bmp")> _
Public Class CachedrelLivrodeLeituras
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

    ''' <summary>
    ''' Reads back False whatever is assigned, so this report never asks to share database logon
    ''' info.
    ''' </summary>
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
        Dim currentReport As New relLivrodeLeituras
        ' Each call builds a separate relLivrodeLeituras and hands it this component's Site.
        currentReport.Site = Site
        Return currentReport
    End Function

    ''' <summary>
    ''' Because Nothing is returned for every request, the library's own key is used each time.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.[Shared].RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        'The default cache Key is produced internally 
        'when this function returns null or empty string.
        Return Nothing
    End Function
End Class
