Imports Relatorio.UI

''' <summary>
''' Tests the UI report routines for service-order croquis, conclusion and analysis reports,
''' consumer-unit inspections, customer letters and supply-voltage notices against a freshly seeded
''' database. Each test calls Dados first, so no test depends on rows another test left behind; the
''' croqui tests also call Listas to fill the medicao lookup tables. Each routine runs through Unico
''' or Executar. The resulting text is then searched for "field = value" fragments, for a titled
''' sub-report section, or for the "Sem registros para imprimir!" message when the arguments match
''' no rows.
''' </summary>
Public Class VistoriaPerturbacaoTest
    ''' <summary>
    ''' Every table is emptied before the inserts, so the fixed ids (consumer 31, units 21 and 22,
    ''' orders 900 and 901) never collide. Order 900 is the electrical-damage case with laudo 41,
    ''' analysis 51, equipment 71 and one inspection. Order 901 is class 20.06 and has comunicacao
    ''' 63 with no origin, which the voltage tests use. Unit 22 belongs to the same consumer but is
    ''' Trifásico, so taxa_fase gives 45.5 for unit 21 and 80 for unit 22.
    ''' </summary>
    Private Shared Sub Dados()
        ' Comunicacao rows 61 and 62 carry origin types LAUDO and ANALISE with the ids of laudo 41
        ' and analysis 51; the tests expect exactly these ids under each report type.
        Sql("DELETE FROM consumidor", "DELETE FROM uc", "DELETE FROM os", "DELETE FROM comunicacao", "DELETE FROM laudo_dano_eletrico",
            "DELETE FROM analise_perturbacao", "DELETE FROM vistoria_unidade_consumidora", "DELETE FROM os_conclusao",
            "DELETE FROM reclamacao_equipamento", "DELETE FROM taxa_fase",
            "INSERT INTO consumidor (id, nome) VALUES (31, 'Maria Fonseca')",
            "INSERT INTO uc (id, id_consumidor, nome, zlc, rota, endereco, numero, complemento, bairro, cidade, uf, tipo_fase) VALUES " &
            "(21, 31, 'Maria Fonseca', '12345678', 7, 'Rua das Flores', '45', '', 'Centro', 'Vila Nova', 'RS', 'Bifásico'), " &
            "(22, 31, 'João Prado', '87654321', 9, 'Linha Sete', '3', 'Fundos', 'Interior', 'Vila Nova', 'RS', 'Trifásico')",
            "INSERT INTO os (id, id_sub, id_uc, id_consumidor, id_class_comercial, descr_class_comercial, nome, solicitante, ti, prazo, descricao_motivo, historico, data, data_agendamento) VALUES " &
            "(900, 1, 21, 31, '20.08', 'Dano elétrico', 'Maria Fonseca', 'Pedro Fonseca', 'U', 5, 'Queima de aparelho', 'Cliente relata queima', '2026-03-02 08:00', '2026-03-10 09:00'), " &
            "(901, 1, 21, 31, '20.06', 'Nível de tensão', 'Maria Fonseca', 'Pedro Fonseca', 'U', 3, 'Tensão baixa', '', '2026-03-02 08:00', NULL)",
            "INSERT INTO laudo_dano_eletrico (id, protocolo, sub_protocolo, id_uc, nome_uc, procedente, nome_colaborador) VALUES (41, 900, 1, 21, 'Maria Fonseca', 1, 'Técnico Silva')",
            "INSERT INTO analise_perturbacao (id, protocolo, sub_protocolo, id_uc, nome_solicitante, observacao_analise, numero_ocorrencia, nome_colaborador, descricao_causa, descricao_servico) VALUES " &
            "(51, 900, 1, 21, 'Pedro Fonseca', 'Oscilação na rede', 'OC-77', 'Eng. Costa', 'Descarga atmosférica', 'Troca de fusível')",
            "INSERT INTO comunicacao (id, protocolo, protocolo_sub, id_origem, tipo_origem, id_uc, nome_uc, nome_colaborador, observacao) VALUES " &
            "(61, 900, 1, 41, 'LAUDO', 21, 'Maria Fonseca', 'Técnico Silva', 'Aviso enviado'), (62, 900, 1, 51, 'ANALISE', 21, 'Maria Fonseca', 'Eng. Costa', ''), " &
            "(63, 901, 1, NULL, NULL, 21, 'Maria Fonseca', 'Eng. Costa', 'Medição 198 V')",
            "INSERT INTO os_conclusao (id, id_sub, historico) VALUES (900, 1, 'Conserto aprovado')",
            "INSERT INTO reclamacao_equipamento (protocolo, sub_protocolo, id_equipamento, descricao_equipamento, descricao, marca, tipo_procedencia) VALUES (900, 1, 71, 'Geladeira', 'Não liga', 'Frio', 'PROCEDENTE')",
            "INSERT INTO vistoria_unidade_consumidora (protocolo, sub_protocolo, id_equipamento, nome_equipamento, impedimento_acesso, equipamento_encontrado, procedente, observacao_vistoria, id_colaborador, nome_colaborador, data_hora_ultima_atualizacao) VALUES " &
            "(900, 1, 71, 'Geladeira', 0, 1, 1, 'Compressor queimado', 8, 'Técnico Silva', '2026-03-05 14:00')",
            "INSERT INTO taxa_fase (id_class_comercial, tipo_fase, valor) VALUES ('20.06', 'Bifásico', 45.5), ('20.06', 'Trifásico', 80)")
    End Sub

    ''' <summary>
    ''' Each medicao table gets one row with croqui 1 (text ending in "sim") and one with croqui 0
    ''' (ending in "não"), so the croqui report can be checked for filtering on that flag.
    ''' </summary>
    Private Shared Sub Listas()
        For Each tabela In {"tipo_fase", "tipo_medidor", "grandeza_medida", "tipo_padrao_medicao", "fabricante"}
            Sql("DELETE FROM medicao." & tabela, "INSERT INTO medicao." & tabela & " (id, descricao, croqui) VALUES (1, '" & tabela & " sim', 1), (2, '" & tabela & " não', 0)")
        Next
    End Sub

    <Fact>
    Public Sub CroquiOSMostraAOrdemAUnidadeEAsListas()
        Dados()
        Listas()
        ' A unit argument of 0 makes the report use the order's own unit, 21, as the next
        ' assertions show.
        Dim texto = Unico(Sub() ImprimeCroquiOS("900", 1, 0, Pai(), False))
        Assert.Contains("id = 900 | id_uc = 21 | id_consumidor = 31", texto)
        Assert.Contains("pTitulo = Ordem de Serviço - 20.08 - Dano elétrico | psubTitulo = Protocolo - 900 - 1", texto)
        ' The unit sub-report header is followed directly by its first row, joined by vbLf.
        Assert.Contains("Relatório unidb" & vbLf & "zlc = 12345678 | rota = 7 | id = 21 | id_consumidor = 31 | nome = Maria Fonseca", texto)
        ' Only rows with croqui = 1 may appear, so every "sim" text must be present and every
        ' "não" text absent.
        For Each tabela In {"tipo_fase", "tipo_medidor", "grandeza_medida", "tipo_padrao_medicao", "fabricante"}
            Assert.Contains("descricao = " & tabela & " sim", texto)
            Assert.DoesNotContain(tabela & " não", texto)
        Next
    End Sub

    <Fact>
    Public Sub CroquiOSRamos()
        Dados()
        Listas()
        ' With fabricante emptied, the fabricantes section must still be printed, as a header
        ' followed by an empty line and no rows.
        Sql("DELETE FROM medicao.fabricante")
        Dim origem = Pai()
        ' Unit 22 overrides the order's unit 21, and passing True is expected to leave origem
        ' disposed once the routine returns.
        Dim texto = Unico(Sub() ImprimeCroquiOS("900", 1, 22, origem, True))
        Assert.Contains("nome = João Prado", texto)
        Assert.Contains("Relatório fabricantes" & vbLf & vbLf, texto)
        Assert.True(origem.IsDisposed)
        ' Order 999 does not exist; for this routine the expected result is no output at all,
        ' rather than the "Sem registros" message the other routines give.
        Assert.Empty(Executar(Sub() ImprimeCroquiOS("999", 1, 0, Pai(), False)))
        ' The Finally block restores the croqui RPT name even if an assertion fails; otherwise the
        ' later croqui tests would run against a broken setting.
        Try
            Sql("UPDATE config SET valor = 'nada.rpt' WHERE chave = 'sistema.rpt.croqui'")
            ' The message includes the configured file name, so the text starts with the name
            ' "nada.rpt".
            Assert.StartsWith("Não foi possível localizar o arquivonada.rpt!", Unico(Sub() ImprimeCroquiOS("900", 1, 0, Pai(), False)))
            ' A name made only of a space counts as not configured and gives a different message
            ' than a missing file.
            Sql("UPDATE config SET valor = ' ' WHERE chave = 'sistema.rpt.croqui'")
            Assert.StartsWith("O nome do RPT da Ordem de Serviço não está configurado!", Unico(Sub() ImprimeCroquiOS("900", 1, 0, Pai(), False)))
        Finally
            Sql("UPDATE config SET valor = 'croquiOS.rpt' WHERE chave = 'sistema.rpt.croqui'")
        End Try
    End Sub

    <Fact>
    Public Sub ConclusaoEncaminhamentoMostraOLaudoEOsEquipamentos()
        Dados()
        ' This equipment sits on sub-protocol 2, so it must not appear in the report for
        ' sub-protocol 1.
        Sql("INSERT INTO reclamacao_equipamento (protocolo, sub_protocolo, id_equipamento, descricao_equipamento) VALUES (900, 2, 72, 'Secador')")
        ' With "LAUDO" the report takes laudo 41 and comunicacao 61, and shows the order's name as
        ' solicitante. The analysis report, by contrast, shows nome_solicitante.
        Dim texto = Unico(Sub() ImprimeConclusaoEncaminhamento(Pai(), "900", "1", "LAUDO"))
        Assert.Contains("id = 900 - 1 | solicitante = Maria Fonseca | endereco = Rua das Flores | bairro = Centro | cidade = Vila Nova | zlc = 12345678 | id_uc = 21 | rota = 7 | nome = Maria Fonseca", texto)
        Assert.Contains("procedente = 1 | historico_conclusao = Conserto aprovado", texto)
        Assert.Contains("nome_colaborador = Técnico Silva | id_comunicacao = 61", texto)
        Assert.Contains("pTitulo = Laudo de Danos Elétricos", texto)
        Assert.Contains("Relatório rodape_retrato.rpt" & vbLf & "id = 1 | nome = Cooperativa de Eletrificação Exemplo", texto)
        ' defeito_informado comes from the descricao column of reclamacao_equipamento.
        Assert.Contains("id_equipamento = 71 | descricao_equipamento = Geladeira | defeito_informado = Não liga | marca = Frio", texto)
        Assert.DoesNotContain("Secador", texto)
    End Sub

    <Fact>
    Public Sub AnalisePerturbacaoMostraAAnalise()
        Dados()
        ' With "ANALISE", procedente comes out 0 and historico_conclusao holds the analysis
        ' observacao, not the os_conclusao text.
        Dim texto = Unico(Sub() ImprimeAnalisePerturbacao(Pai(), "900", "1", "ANALISE"))
        Assert.Contains("id = 900 - 1 | solicitante = Pedro Fonseca | endereco = Rua das Flores", texto)
        Assert.Contains("procedente = 0 | historico_conclusao = Oscilação na rede", texto)
        Assert.Contains("nome_colaborador = Eng. Costa | id_comunicacao = 62 | numero_ocorrencia = OC-77", texto)
        Assert.Contains("pTitulo = Laudo de Análise de Perturbação", texto)
    End Sub

    <Fact>
    Public Sub VistoriaFichaMostraAOrdemEOEquipamentoDado()
        Dados()
        ' The equipment is passed as "id - nome" text and shows up unchanged in
        ' id_nome_equipamento_vuc. The fields ending in _ap come from analysis 51.
        Dim texto = Unico(Sub() ImprimeVistoriaUnidadeConsumidoraFicha(Pai(), "900", "1", "", "71 - Geladeira"))
        Assert.Contains("protocolo_os = 900 - 1", texto)
        Assert.Contains("id_descr_class_comercial_os = 20.08 - Dano elétrico | solicitante_os = Pedro Fonseca | motivo_os = Queima de aparelho | id_uc_nome_os = 21 - Maria Fonseca | ti_os = U | prazo_os = 5 | historico_os = Cliente relata queima", texto)
        Assert.Contains("num_ocorrencia_ap = OC-77", texto)
        Assert.Contains("colaborador_ap = Eng. Costa | causa_ap = Descarga atmosférica | servico_ap = Troca de fusível | observacao_ap = Oscilação na rede | id_nome_equipamento_vuc = 71 - Geladeira", texto)
        Assert.Contains("pTitulo = Ficha Vistoria Unidade Consumidora", texto)
    End Sub

    <Fact>
    Public Sub VistoriaRelatorioMostraAVistoriaDoEquipamento()
        Dados()
        ' Here the equipment is passed by id alone. equipamento_funcionando prints blank because
        ' the inspection row leaves that column unset.
        Dim texto = Unico(Sub() ImprimeVistoriaUnidadeConsumidoraRelatorio(Pai(), "900", "1", "", "71"))
        Assert.Contains("protocolo_os = 900 - 1", texto)
        Assert.Contains("id_nome_equipamento_vuc = 71 - Geladeira | impedimento_acesso = 0 | equipamento_encontrado = 1 | equipamento_funcionando =  |", texto)
        Assert.Contains("procedente = 1 | observacao_vistoria = Compressor queimado | id_nome_colaborador_vuc = 8 - Técnico Silva", texto)
        Assert.Contains("pTitulo = Relatório Vistoria Unidade Consumidora", texto)
        ' Equipment 72 has no inspection row for order 900, so the routine reports that there is
        ' nothing to print.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimeVistoriaUnidadeConsumidoraRelatorio(Pai(), "900", "1", "", "72")))
    End Sub

    <Fact>
    Public Sub CartaProtocoloSuspensaoMostraADataDaSuspensao()
        Dados()
        ' The requested date is the order's data in day/month/year form, and the suspension date
        ' is the inspection's last update. The zlc 12345678 is shown grouped as 123.45.678, and
        ' the street line joins endereco and numero with a comma.
        Dim texto = Unico(Sub() ImprimeVistoriaCartaProtocoloSuspensao(Pai(), "900", "1", "", "71"))
        Assert.Contains("os_protocolo = 900 - 1 | uc_nome = Maria Fonseca | uc_logradouro = Rua das Flores, 45 | uc_bairro = Centro | uc_cidade_uf = Vila Nova - RS | uc_zlc = 123.45.678 | dt_atend_solicitado = 02/03/2026 | dt_atend_suspenso = 05/03/2026 | rel_responsavel = Cooperativa Eletrificação Exemplo Ltda", texto)
        Assert.Contains("pTitulo = Carta de Adiamento", texto)
        Assert.Contains("Relatório rodape_retrato.rpt" & vbLf & "id = 1 |", texto)
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimeVistoriaCartaProtocoloSuspensao(Pai(), "900", "1", "", "72")))
    End Sub

    ''' <summary>
    ''' Runs one of the four letter routines that share this signature for order 900-1, checks the
    ''' header, unit and company fields they all share, and returns the text for letter-specific
    ''' checks.
    ''' </summary>
    Private Shared Function Carta(ByVal rotina As Action(Of Form, String, String, String), ByVal titulo As String) As String
        Dim texto = Unico(Sub() rotina(Pai(), "900", "1", ""))
        Assert.Contains("os_protocolo = 900 - 1 | os_nome = Maria Fonseca | os_id_uc = 21", texto)
        Assert.Contains("uc_zlc = 123.45.678 | uc_nome = Maria Fonseca | uc_logradouro = Rua das Flores, 45 | uc_bairro = Centro | uc_cidade_uf = Vila Nova - RS", texto)
        Assert.Contains("em_nome = Cooperativa Eletrificação Exemplo Ltda | em_telefone = (51) 3000-0000 | param_sac = sac@coop.example | param_0800 = 0800 000 0000", texto)
        Assert.Contains("pTitulo = " & titulo, texto)
        Assert.Contains("Relatório rodape_retrato.rpt" & vbLf & "id = 1 |", texto)
        Return texto
    End Function

    <Fact>
    Public Sub CartaInformacaoClienteMostraOAgendamento()
        Dados()
        Dim texto = Carta(AddressOf ImprimeCartaInformacaoClienteAnalisePerturbacao, "Carta de Aviso de Inspeção")
        ' The scheduling date comes from the order's data_agendamento.
        Assert.Contains("os_data_agendamento = 10/03/2026", texto)
        Assert.Contains("em_sigla = COOPERATIVA DE ELETRIFICAÇÃO EXEMPLO", texto)
    End Sub

    <Fact>
    Public Sub CartaInstrucoesConsumidorMostraAOrdem()
        Dados()
        Carta(AddressOf ImprimeCartaInstrucoesConsumidorAnalisePerturbacao, "Carta de Instruções ao Requerente para Ressarcimento de Danos Elétricos")
    End Sub

    <Fact>
    Public Sub CartaImprocedenciaMostraASigla()
        Dados()
        Dim texto = Carta(AddressOf ImprimeCartaImprocedenciaAnalisePerturbacao, "Carta de Improcedente – Não Houve Nexo de Causalidade")
        ' Only the improcedência letter shows this short sigla; the other letters print the
        ' company name in uppercase.
        Assert.Contains("em_sigla = Ceex", texto)
    End Sub

    <Fact>
    Public Sub LaudoTecnicoMostraAOrdem()
        Dados()
        Dim texto = Carta(AddressOf ImprimeLaudoTecnicoAnalisePerturbacao, "Analise Perturbação - Laudo Técnico")
        Assert.Contains("em_sigla = COOPERATIVA DE ELETRIFICAÇÃO EXEMPLO", texto)
    End Sub

    <Fact>
    Public Sub ComunicacaoTensaoFornecimentoMostraATaxaEGravaNaOrdem()
        Dados()
        ' Order 901 is class 20.06 and unit 21 is Bifásico, which matches the 45.5 taxa row. The
        ' "15" argument becomes the notice number in the title, and the record shown is
        ' comunicacao 63.
        Dim texto = Unico(Sub() ImprimeComunicacaoTensaoFornecimento(Pai(), "901", "1", "15", 21))
        Assert.Contains("pValorTaxa = 45.5", texto)
        Assert.Contains("pTipoComunicacao = TENSAO_FORNECIMENTO", texto)
        Assert.Contains("pTitulo = Comunicação N.º 15 - Tensão de Fornecimento", texto)
        Assert.Contains("id = 63 | protocolo = 901 | subprotocolo = 1 |", texto)
        Assert.Contains("nome = Maria Fonseca | endereco = Rua das Flores | bairro = Centro | municipio = Vila Nova | id_uc = 21 | zlc = 12345678 |", texto)
        Assert.Contains("nome_colaborador = Eng. Costa | obs = Medição 198 V", texto)
        ' The routine also stores the fee in the order's valor column, which reads back with two
        ' decimals as "45.50".
        Assert.Equal("45.50", Modulos.classPrincipal.GetValorCampoTabela("valor", "os", "id = 901 AND id_sub = 1").ToString())
    End Sub

    <Fact>
    Public Sub ComunicacaoTensaoFornecimentoRamos()
        Dados()
        ' Order 900 is class 20.08, yet unit 22 (Trifásico) still yields 80. pTipoComunicacao
        ' comes out empty here, while order 901 gets TENSAO_FORNECIMENTO.
        Dim texto = Unico(Sub() ImprimeComunicacaoTensaoFornecimento(Pai(), "900", "1", "16", 22))
        Assert.Contains("pValorTaxa = 80", texto)
        Assert.Contains("pTipoComunicacao = " & vbLf, texto)
        Assert.Equal("80.00", Modulos.classPrincipal.GetValorCampoTabela("valor", "os", "id = 900 AND id_sub = 1").ToString())
        ' Once order 901 has no comunicacao, the notice has nothing to print.
        Sql("DELETE FROM comunicacao WHERE protocolo = 901")
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimeComunicacaoTensaoFornecimento(Pai(), "901", "1", "17", 21)))
        ' The lookup is expected to return the "-" passed as its last argument, which shows that
        ' no fee was written to order 901.
        Assert.Equal("-", Modulos.classPrincipal.GetValorCampoTabela("valor", "os", "id = 901 AND id_sub = 1", , , "-").ToString())
    End Sub

    <Fact>
    Public Sub RotinasAvisamQuandoNaoHaRegistros()
        Dados()
        ' Each call gets arguments that match nothing: a report type that does not fit the order's
        ' comunicacao, sub-protocol 2, or the missing order 999.
        Dim rotinas As New List(Of Action) From {
            Sub() ImprimeConclusaoEncaminhamento(Pai(), "900", "1", "ANALISE"),
            Sub() ImprimeAnalisePerturbacao(Pai(), "900", "1", "LAUDO"),
            Sub() ImprimeVistoriaUnidadeConsumidoraFicha(Pai(), "900", "2", "", "71 - Geladeira"),
            Sub() ImprimeCartaInformacaoClienteAnalisePerturbacao(Pai(), "999", "1", ""),
            Sub() ImprimeCartaInstrucoesConsumidorAnalisePerturbacao(Pai(), "999", "1", ""),
            Sub() ImprimeCartaImprocedenciaAnalisePerturbacao(Pai(), "999", "1", ""),
            Sub() ImprimeLaudoTecnicoAnalisePerturbacao(Pai(), "999", "1", "")}
        For Each rotina In rotinas
            Assert.Equal("Sem registros para imprimir!", Unico(rotina))
        Next
    End Sub
End Class
