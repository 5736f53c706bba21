''' <summary>
''' Lets the user choose a start and end route and shows a Crystal report of the occurrences
''' recorded in readings for that range. On load, route ids from the rota table fill both combo
''' boxes in ascending order. Changing the start route moves the end route to the same index.
''' Printing queries leitura rows whose route lies in the inclusive range, ordered by route and then
''' sequence. It binds them and a header subreport to the report and opens it in a viewer form.
''' </summary>
Public Class frmRelOcorrencia


    Private Sub btImprimir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btImprimir.Click
        Imprimir()
    End Sub

    Private Sub Imprimir()
        Dim Cmd As String = ""
        Dim Rst As New ADODB.Recordset
        Dim rptDoc As CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim frmAguarde As New Apoio.UI.frmAguarde

        ' Both combos stay empty when no routes were loaded, so a missing selection means there is
        ' nothing to query.
        If cmbRotaInicio.SelectedItem Is Nothing OrElse cmbRotaFim.SelectedItem Is Nothing Then
            MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' The form stays disabled while the wait form is up, and every path past this point
        ' re-enables it at the end.
        Me.Enabled = False
        frmAguarde.Show(Me)

        rptDoc = New relOcorrencias

        Cmd = "SELECT `id_uc`, `nome`, `id_rota`, `id_sequencia`, `descricao_ocorrencia` "
        Cmd = Cmd & "FROM `leitura` "
        ' Bounds are inclusive: start 3 and end 5 select routes 3, 4 and 5.
        Cmd = Cmd & "WHERE `id_rota` >= " & cmbRotaInicio.SelectedItem.ToString & " "
        Cmd = Cmd & "AND `id_rota` <= " & cmbRotaFim.SelectedItem.ToString & " "
        Cmd = Cmd & "ORDER BY `id_rota`, `id_sequencia` "

        If Modulos.classMySQL.Consultar(Cmd, Rst, True, True) Then
            If Rst.RecordCount > 0 Then

                ' The header subreport gets the title and the range as the combos display it.
                rptDoc.Subreports("cab_retrato.rpt").SetDataSource(Modulos.classPrincipal.GetCabecalhoRelatorio("Relatorio de Ocorrências", "Rota:" & cmbRotaInicio.Text & " até " & cmbRotaFim.Text & " ", ""))
                rptDoc.SetDataSource(Rst)

                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.cryRpt = rptDoc
                ' The viewer still uses the report after this method returns, so it is disposed
                ' only when the viewer closes.
                AddHandler frmRel.FormClosed, Sub() rptDoc.Dispose()
                frmRel.Show(Me)
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
                rptDoc.Dispose()
            End If
        Else
            MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            rptDoc.Dispose()
        End If

        Me.Enabled = True
        frmAguarde.Close()
    End Sub

    Private Sub btFechar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btFechar.Click
        Me.Close()
    End Sub

    Private Sub btNovo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btNovo.Click
        Modulos.classPrincipal.LimparForm(Me)
    End Sub

    Private Sub CarregaRotas()
        Dim Cmd As String = ""
        Dim Rst As New ADODB.Recordset

        cmbRotaInicio.Items.Clear()
        cmbRotaFim.Items.Clear()

        Cmd = "SELECT `id` "
        Cmd = Cmd & "FROM `rota` "
        Cmd = Cmd & "ORDER BY `id` "

        If Modulos.classMySQL.Consultar(Cmd, Rst, True, True) Then
            While Not Rst.EOF
                cmbRotaInicio.Items.Add(Rst.Fields("id").Value)
                cmbRotaFim.Items.Add(Rst.Fields("id").Value)
                Rst.MoveNext()
            End While
            Rst.Close()
            ' Setting the start index fires its SelectedIndexChanged handler, which sets the end
            ' combo to the same index again.
            If cmbRotaInicio.Items.Count > 0 Then
                cmbRotaInicio.SelectedIndex = 0
                cmbRotaFim.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub frmRelOcorrencia_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CarregaRotas()
    End Sub

    Private Sub cmbRotaInicio_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbRotaInicio.SelectedIndexChanged
        ' Right after the start changes, the range covers one route; the user widens it by picking
        ' a later end route.
        cmbRotaFim.SelectedIndex = cmbRotaInicio.SelectedIndex
    End Sub
End Class
