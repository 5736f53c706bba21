Imports CrystalDecisions.Windows.Forms

Namespace UI
    ''' <summary>Shows a report in a viewer that fills the window.</summary>
    Public Class frmRelatorio
        Inherits Form

        ''' <summary>
        ''' The viewer is the only place the report is kept: cryRpt reads and writes its
        ''' ReportSource directly, so assigning a new report changes what is displayed.
        ''' </summary>
        Private ReadOnly visualizador As New CrystalReportViewer With {.Dock = DockStyle.Fill}

        ''' <summary>When True, the owner form is closed once the viewer opens.</summary>
        Public fecharTelaOrigem As Boolean

        ''' <summary>
        ''' Only the viewer is added to the window. Every routine in modImpressao replaces this
        ''' caption with its own after construction.
        ''' </summary>
        Public Sub New()
            Text = "Relatório"
            Size = New Drawing.Size(900, 650)
            Controls.Add(visualizador)
        End Sub

        Public Property cryRpt As CrystalDecisions.CrystalReports.Engine.ReportDocument
            Get
                Return CType(visualizador.ReportSource, CrystalDecisions.CrystalReports.Engine.ReportDocument)
            End Get
            Set(ByVal value As CrystalDecisions.CrystalReports.Engine.ReportDocument)
                visualizador.ReportSource = value
            End Set
        End Property

        ''' <summary>
        ''' Runs after the window first appears. Closing a form also closes the forms it owns, so
        ''' the owner is detached and the handle rebuilt before the old owner is closed. This keeps
        ''' the viewer open on its own.
        ''' </summary>
        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            MyBase.OnShown(e)
            If fecharTelaOrigem AndAlso Owner IsNot Nothing Then
                Dim origem = Owner
                Owner = Nothing
                RecreateHandle()
                origem.Close()
            End If
        End Sub
    End Class

    ''' <summary>A small "Aguarde..." window shown while a query runs.</summary>
    Public Class frmAguarde
        Inherits Form

        Public Sub New()
            Text = "Aguarde..."
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            ControlBox = False
            Size = New Drawing.Size(260, 90)
            Controls.Add(New Label With {.Text = "Aguarde...", .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleCenter})
        End Sub
    End Class
End Namespace
