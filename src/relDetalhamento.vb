Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Typed wrapper for the embedded relDetalhamento.rpt.
''' </summary>
Public Class relDetalhamento
    Inherits ReportClass

    Public Sub New()
    End Sub

    Public Overrides Property ResourceName() As String
        Get
            Return "relDetalhamento.rpt"
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property

    Public Overrides Property NewGenerator() As Boolean
        Get
            Return True
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Must equal the embedded resource name, namespace plus file name.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Return "Relatorio.UI.relDetalhamento.rpt"
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property
End Class
