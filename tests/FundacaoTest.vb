Imports CrystalDecisions.CrystalReports.Engine

''' <summary>
''' Drives the route-range report forms as a user would, through their combo boxes and toolbar
''' buttons, and checks the text each print produces against rows seeded by Rotas. Rotas wipes and
''' refills rota, uc and leitura before each form test, so every assertion depends on that fixed
''' data set. Botao looks up a toolbar item by name on the first ToolStrip among the form's
''' controls, and Lista finds a combo box anywhere in the control tree. The last test only builds
''' the cached report classes and inspects their typed sections, parameters and subreports.
''' </summary>
Public Class FundacaoTest
    ''' <summary>
    ''' Seeds three routes and five readings. The situacao values L, C and D let the Livros test see
    ''' which statuses are filtered out, and Eva Lopes is given an empty occurrence description.
    ''' </summary>
    Private Shared Sub Rotas()
        Sql("DELETE FROM rota", "DELETE FROM leitura", "DELETE FROM uc",
            "INSERT INTO rota (id) VALUES (3), (5), (8)",
            "INSERT INTO uc (id, classe, endereco) VALUES (11, 'Residencial', 'Rua A'), (12, 'Rural', 'Linha B'), (13, 'Comercial', 'Av C'), (14, 'Rural', 'Linha D'), (15, 'Rural', 'Linha E')",
            "INSERT INTO leitura (id_uc, nome, id_rota, id_sequencia, descricao_ocorrencia, situacao) VALUES " &
            "(11, 'Ana Souza', 3, 1, 'Cão bravo', 'L'), (12, 'Bruno Lima', 5, 2, 'Medidor quebrado', 'C'), (13, 'Carla Dias', 8, 1, 'Portão fechado', 'L'), (14, 'Davi Reis', 5, 3, 'Sem acesso', 'D'), (15, 'Eva Lopes', 5, 4, '', 'L')")
    End Sub

    Private Shared Function Botao(ByVal f As Form, ByVal nome As String) As ToolStripItem
        ' First throws if the form holds no ToolStrip, so a missing toolbar fails the test at once
        ' rather than returning Nothing.
        Return Controles(f).OfType(Of ToolStrip).First().Items(nome)
    End Function

    Private Shared Function Lista(ByVal f As Form, ByVal nome As String) As ComboBox
        ' Find with searchAllChildren set to True reaches combos nested in panels, and indexing
        ' (0) throws when no control has that name.
        Return CType(f.Controls.Find(nome, True)(0), ComboBox)
    End Function

    <Fact>
    Public Sub RelOcorrenciaImprimeAsLeiturasDasRotasEscolhidas()
        Rotas()
        Dim f As New Relatorio.UI.frmRelOcorrencia
        f.Show()
        Assert.Equal({3, 5, 8}, Lista(f, "cmbRotaInicio").Items.Cast(Of Integer))
        Assert.Equal({3, 5, 8}, Lista(f, "cmbRotaFim").Items.Cast(Of Integer))
        ' Index 1 is route 5, so the printed range is 3 to 5. Ana (route 3) and Bruno (route 5)
        ' appear, and Carla (route 8) does not.
        Lista(f, "cmbRotaFim").SelectedIndex = 1
        Dim texto = Unico(Sub() Botao(f, "btImprimir").PerformClick())
        Assert.Contains("id_uc = 11 | nome = Ana Souza | id_rota = 3 | id_sequencia = 1 | descricao_ocorrencia = Cão bravo", texto)
        Assert.Contains("Bruno Lima", texto)
        Assert.DoesNotContain("Carla Dias", texto)
        Assert.Contains("pTitulo = Relatorio de Ocorrências | psubTitulo = Rota:3 até 5 ", texto)
        ' btNovo clears the selection, after which printing yields the empty-data message instead
        ' of a report.
        Botao(f, "btNovo").PerformClick()
        Assert.Equal(-1, Lista(f, "cmbRotaInicio").SelectedIndex)
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() Botao(f, "btImprimir").PerformClick()))
        Botao(f, "btFechar").PerformClick()
        Assert.True(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub RelLivrosDeixaDeForaOsStatusDesmarcados()
        Rotas()
        Dim f As New Relatorio.UI.frmRelLivros
        f.Show()
        ' Only the start is set, to route 5, and the subtitle still reads 5 até 5.
        Lista(f, "cmbRotaInicio").SelectedIndex = 1
        Dim texto = Unico(Sub() Botao(f, "btImprimir").PerformClick())
        Assert.Contains("pTitulo = Livro de Leituras | psubTitulo = Rota:5 até 5 ", texto)
        Assert.Contains("nome = Eva Lopes", texto)
        Assert.DoesNotContain("Bruno Lima", texto)
        Assert.DoesNotContain("Davi Reis", texto)
        ' Checking chkCortados lets status C (Bruno) through, while status D (Davi) stays
        ' excluded.
        CType(f.Controls.Find("chkCortados", True)(0), CheckBox).Checked = True
        texto = Unico(Sub() Botao(f, "btImprimir").PerformClick())
        Assert.Contains("nome = Bruno Lima", texto)
        Assert.Contains("classe = Rural", texto)
        Assert.DoesNotContain("Davi Reis", texto)
        ' With the routes deleted, a fresh form has nothing to select, and printing reports no
        ' records.
        Sql("DELETE FROM rota")
        f.Close()
        f = New Relatorio.UI.frmRelLivros
        f.Show()
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() Botao(f, "btImprimir").PerformClick()))
        f.Close()
    End Sub

    <Fact>
    Public Sub CreateReportDevolveORelatorioTipadoComOLayout()
        ' The cast fails unless CreateReport returns the typed relFechamento, whose named sections
        ' and parameter fields are then read directly.
        Dim fechamento = CType(New Relatorio.UI.CachedrelFechamento().CreateReport(), Relatorio.UI.relFechamento)
        Assert.Equal("PageFooterSection1", fechamento.PageFooterSection1.Name)
        Assert.Equal("DetailSection1", fechamento.DetailSection1.Name)
        Assert.Equal("pReferencia", fechamento.Parameter_cab_paisagemrpt_pReferencia.Name)
        Assert.Equal("teste", fechamento.Parameter_teste.Name)
        Assert.IsType(Of Relatorio.UI.relDetalhamento)(New Relatorio.UI.CachedrelDetalhamento().CreateReport())
        Assert.NotNull(New Relatorio.UI.CachedrelLivrodeLeituras().CreateReport().Subreports("cab_retrato.rpt"))
        Assert.NotNull(New Relatorio.UI.CachedrelOcorrencias().CreateReport().Subreports("cab_retrato.rpt"))
    End Sub
End Class
