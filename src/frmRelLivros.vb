' Prints a reading-book report for a range of routes picked in two combo boxes. Loading the form
' fills both lists with route ids. Printing builds a query joining leitura with uc over that
' range, filtered by the status check boxes, and binds the rows to a report shown in a preview
' form. A wait form stays open and this form stays disabled while the query runs.
Imports ADODB
Imports System.Windows.Forms
Imports Modulos.classPrincipal
Imports Modulos.classMySQL

Public Class frmRelLivros

    Private Sub frmRelLivros_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        CarregaRotas()
    End Sub

    Private Sub btImprimir_Click(sender As System.Object, e As System.EventArgs) Handles btImprimir.Click
        Imprimir()
    End Sub

    ''' <summary>
    ''' Doubles backslashes, double quotes and single quotes so typed text can sit inside the
    ''' double-quoted literals below; for example R"1 becomes R""1.
    ''' </summary>
    Private Function EscapaSQL(ByVal valor As String) As String
        Return valor.Replace("\", "\\").Replace("""", """""").Replace("'", "''")
    End Function

    Private Sub Imprimir()
        Dim strSQL As String = ""
        Dim rsTemp As Recordset = New Recordset()

        Dim frmA As New Apoio.UI.frmAguarde

        ' Disabled here and re-enabled after the query in both the success and the failure
        ' branches, so the button cannot start a second print meanwhile.
        Me.Enabled = False
        frmA.Show(Me) 'Esta linha apresenta o formulário de aguarde

        Dim relLivro As New relLivrodeLeituras

        strSQL = "SELECT leitura.nome,leitura.leitura_kwh_anterior,leitura.leitura_kwh_atual,leitura.numero_medidor," & _
                        "leitura.id_uc,leitura.id_sequencia,leitura.constante_kwh,leitura.leitura_kvarh_atual," & _
                        "uc.classe ,uc.sequencia ,uc.endereco ,uc.numero ,uc.complemento ,uc.tipo_fase as fase"
        strSQL = strSQL & "  FROM leitura, uc  "
        ' Both bounds are inclusive: start 3 and end 5 select routes 3, 4 and 5.
        strSQL = strSQL & " WHERE leitura.id_rota >= """ & EscapaSQL(Trim(cmbRotaInicio.Text)) & """ "
        strSQL = strSQL & "   AND leitura.id_rota <= """ & EscapaSQL(Trim(cmbRotaFim.Text)) & """ "
        strSQL = strSQL & "   AND leitura.id_uc = uc.id  "

        ' Each unchecked box excludes one situacao code; with all four checked no status filter is
        ' added.
        If Not chkDesligados.Checked Then
            strSQL = strSQL & " AND leitura.situacao <> 'D' "
        End If

        If Not chkCortados.Checked Then
            strSQL = strSQL & " AND leitura.situacao <> 'C' "
        End If

        If Not ChkDestaivados.Checked Then
            strSQL = strSQL & " AND leitura.situacao <> 'I' "
        End If

        If Not chkNaoLigados.Checked Then
            strSQL = strSQL & " AND leitura.situacao <> 'N' "
        End If

        strSQL = strSQL & "ORDER BY leitura.id_rota ASC,leitura.id_sequencia, leitura.id_rota ASC "

        If Consultar(strSQL, rsTemp, True, True) Then

            If rsTemp.RecordCount > 0 Then
                ' The header subreport gets its title and route-range text before the main
                ' recordset is bound.
                relLivro.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Livro de Leituras", "Rota:" & cmbRotaInicio.Text & " até " & cmbRotaFim.Text & " ", ""))


                relLivro.SetDataSource(rsTemp)

                Dim frmTela As New Apoio.UI.frmRelatorio
                frmTela.cryRpt = relLivro
                frmTela.Show(Me)
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If

        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If

        Me.Enabled = True
        'este método fechará o formulário aguarde
        frmA.Close()
    End Sub

    Private Sub CarregaRotas()
        cmbRotaInicio.Items.Clear()
        cmbRotaFim.Items.Clear()

        Dim rsTemp As Recordset = New Recordset()
        Dim strSQL As String

        strSQL = "select `id` from `rota` order by `id`"
        If Consultar(strSQL, rsTemp, True, True) Then
            If rsTemp.RecordCount > 0 Then
                ' Each id goes into both lists in the same order, so equal indexes mean equal
                ' routes, which the start-list handler relies on.
                Do Until rsTemp.EOF
                    cmbRotaInicio.Items.Add(rsTemp.Fields("id").Value)
                    cmbRotaFim.Items.Add(rsTemp.Fields("id").Value)
                    rsTemp.MoveNext()
                Loop
            End If
            If cmbRotaInicio.Items.Count > 0 Then
                ' Setting the start index raises its change handler, which also moves the end
                ' list.
                cmbRotaInicio.SelectedIndex = 0
                cmbRotaFim.SelectedIndex = 0
            End If
        End If
    End Sub

    Private Sub btNovo_Click(sender As System.Object, e As System.EventArgs) Handles btNovo.Click
        LimparForm(Me)
    End Sub

    Private Sub btFechar_Click(sender As System.Object, e As System.EventArgs) Handles btFechar.Click
        Me.Close()
    End Sub

    Private Sub cmbRotaInicio_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbRotaInicio.SelectedIndexChanged
        ' Any change of start resets end to the same route, so the range becomes a single route
        ' until end is changed again.
        cmbRotaFim.SelectedIndex = cmbRotaInicio.SelectedIndex
    End Sub
End Class
