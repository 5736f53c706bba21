Imports Modulos
Imports Relatorio.UI

''' <summary>
''' Calls the print routines of modImpressao directly, each with a parent form from Pai, seeding
''' tables through Sql and matching the text each call yields. Limpar empties every table these
''' reports read and inserts user 5, whom the reclamation, forwarding and history fixtures use as
''' the attendant. Tests that change shared state restore it in a Finally block so later tests see
''' the original values. This covers config report names, classPrincipal.usuario.nome and
''' classPrincipal.intIdEmpresa. Rows under other protocols, sub-protocols or ids are seeded on
''' purpose to show that each report filters by its keys.
''' </summary>
Public Class LaudoReclamacaoTest
    ''' <summary>
    ''' The tables are emptied before user 5 is inserted, so that user exists exactly once. The nss
    ''' and medicao schema tables are cleared along with the rest.
    ''' </summary>
    Private Shared Sub Limpar()
        Sql("DELETE FROM os", "DELETE FROM uc", "DELETE FROM consumidor", "DELETE FROM reclamante", "DELETE FROM nss.usuarios",
            "DELETE FROM reclamacao_equipamento", "DELETE FROM comunicacao", "DELETE FROM os_conclusao", "DELETE FROM os_cancelamento",
            "DELETE FROM os_historico", "DELETE FROM classificacao_comercial", "DELETE FROM laudo_dano_eletrico", "DELETE FROM analise_perturbacao",
            "DELETE FROM afericao_medidor_laudo", "DELETE FROM laudo_tensao", "DELETE FROM laudo_tensao_det", "DELETE FROM taxa_fase",
            "DELETE FROM os_parcela", "DELETE FROM os_parcela_det", "DELETE FROM medicao.medidor",
            "INSERT INTO nss.usuarios (id, login, nome) VALUES (5, 'maria', 'Maria Silva')")
    End Sub

    <Fact>
    Public Sub LaudoTensaoImprimeOLaudoComAsLeiturasETaxa()
        Limpar()
        ' The taxa_fase row matches both class 20.06 and the MONO phase type of uc 61, which
        ' yields pValorTaxa 45. The detail row for laudo 8 is a distractor.
        Sql("INSERT INTO uc (id, endereco, bairro, cidade, zlc, tipo_fase) VALUES (61, 'Rua das Flores', 'Centro', 'Vila Nova', '01-02-003', 'MONO')",
            "INSERT INTO os (id, id_sub, id_uc, id_class_comercial) VALUES (600, 1, 61, '20.06')",
            "INSERT INTO taxa_fase VALUES ('20.06', 'MONO', 45)",
            "INSERT INTO laudo_tensao (id, protocolo, protocolo_sub, id_uc, nome_uc, nome_colaborador) VALUES (7, 600, 1, 61, 'Ana Souza', 'Técnico Luís')",
            "INSERT INTO laudo_tensao_det (id_laudo, tensao) VALUES (7, 221), (8, 999)")
        ' The protocol is passed with surrounding spaces and still finds os 600.
        Dim texto = Unico(Sub() modImpressao.ImprimeLaudoTensaoFornecimento(Pai(), " 600 ", "1", "7"))
        Assert.StartsWith("Relatório RelLaudoNivelTensao.rpt", texto)
        ' The trailing NewLine pins the value to exactly 45, not a longer number that starts with
        ' it.
        Assert.Contains("pValorTaxa = 45" & Environment.NewLine, texto)
        Assert.Contains("pCodClassificacao = 20.06", texto)
        Assert.Contains("nome_uc = Ana Souza | endereco = Rua das Flores | bairro = Centro | municipio = Vila Nova | id_uc = 61 | zlc = 01-02-003", texto)
        Assert.Contains("nome_colaborador = Técnico Luís", texto)
        ' data_hora prints empty because the seeded detail row gives it no value. Only the row for
        ' laudo 7 follows the subreport heading.
        Assert.Contains("[Sub-relatório] Relatório laudo_tensao_det" & Environment.NewLine & "id_laudo = 7 | data_hora =  | tensao = 221", texto)
        Assert.DoesNotContain("999", texto)
        Assert.Contains("pTitulo = Laudo N.º 7 - Tensão de Fornecimento", texto)

        ' Protocol 601 has no laudo and gives the empty-data message rather than an exception.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() modImpressao.ImprimeLaudoTensaoFornecimento(Pai(), "601", "1", "7")))
        ' Malformed arguments throw ArgumentException naming the offending parameter. The cases
        ' are a letter in the protocol, a negative sub-protocol and an empty laudo number.
        Assert.Equal("pProtocolo", Assert.Throws(Of ArgumentException)(Sub() modImpressao.ImprimeLaudoTensaoFornecimento(Pai(), "6x", "1", "7")).ParamName)
        Assert.Equal("pSubProtocolo", Assert.Throws(Of ArgumentException)(Sub() modImpressao.ImprimeLaudoTensaoFornecimento(Pai(), "600", "-1", "7")).ParamName)
        Assert.Equal("pNumeroLaudo", Assert.Throws(Of ArgumentException)(Sub() modImpressao.ImprimeLaudoTensaoFornecimento(Pai(), "600", "1", "")).ParamName)
    End Sub

    ''' <summary>
    ''' The classe argument is spliced into the os insert so each test can choose the commercial
    ''' class. The equipment row for sub-protocol 2 should never reach the report.
    ''' </summary>
    Private Shared Sub Reclamacao(ByVal classe As String)
        Limpar()
        Sql("INSERT INTO consumidor (id, nome, email, telefone, celular, fax) VALUES (62, 'Bruno Lima', 'bruno@ex.com', '3333-1111', '99999-2222', '3333-4444')",
            "INSERT INTO uc (id, id_consumidor, zlc, endereco, id_medidor) VALUES (63, 62, '07-08-009', 'Linha Sete', 3)",
            "INSERT INTO medicao.medidor (id, numero) VALUES (3, 'MED-77')",
            "INSERT INTO os (id, id_sub, id_uc, id_consumidor, id_usuario, id_class_comercial, descr_class_comercial, sequencia_os, forma_contato, historico) " &
            "VALUES (610, 1, 63, 62, 5, '" & classe & "', 'Dano elétrico', 3, 'Telefone', 'Queimou a geladeira')",
            "INSERT INTO reclamacao_equipamento (protocolo, sub_protocolo, descricao_equipamento, marca, valor_conserto) VALUES " &
            "(610, 1, 'Geladeira', 'Frio', 120), (610, 1, 'Micro-ondas', 'Quente', 30), (610, 2, 'Televisor', 'Tela', 80)")
    End Sub

    <Fact>
    Public Sub ReclamacaoImprimeContatosEquipamentosEAtendente()
        Reclamacao("20.08")
        ' For sub-protocol 1 the repairs add up to 120 + 30 = 150. The 80 televisor belongs to
        ' sub-protocol 2 and is left out of pValorConserto.
        Dim texto = Unico(Sub() modImpressao.ImprimirReclamacao(Pai(), "610", 1))
        Assert.StartsWith("Relatório reclamacao.rpt", texto)
        Assert.Contains("pFormaContato = Telefone", texto)
        Assert.Contains("pEmail = bruno@ex.com", texto)
        Assert.Contains("pTelefone = 3333-1111", texto)
        Assert.Contains("pCelular = 99999-2222", texto)
        Assert.Contains("pFax = 3333-4444", texto)
        Assert.Contains("pValorConserto = 150", texto)
        ' pNomeAtendente is the upper-cased name of user 5, while the data field nome_atendende
        ' keeps the stored casing.
        Assert.Contains("pNomeAtendente = MARIA SILVA", texto)
        Assert.Contains("nome_atendende = Maria Silva", texto)
        Assert.Contains("endereco = Linha Sete", texto)
        Assert.Contains("protocolo = 610-1", texto)
        Assert.Contains("reclamacao = Queimou a geladeira", texto)
        Assert.Contains("numero_medidor = MED-77", texto)
        ' The title joins the class code passed to Reclamacao with descr_class_comercial. The
        ' subtitle pairs protocol-sub with sequencia_os 3.
        Assert.Contains("pTitulo = Reclamação :: 20.08 - Dano elétrico | psubTitulo = Protocolo: 610-1 - Sequência: 3", texto)
        Assert.Contains("[Sub-relatório] Relatório repEquipamentos" & Environment.NewLine & "id_equipamento =  | descricao_equipamento = Geladeira", texto)
        Assert.DoesNotContain("Televisor", texto)
    End Sub

    <Fact>
    Public Sub ReclamacaoSemEquipamentosLayoutFaltandoEProtocoloInvalido()
        Reclamacao("10.01")
        Dim pai1 = Pai()
        ' With class 10.01 the equipment subreport prints no rows, yet pValorConserto still totals
        ' 150. The fourth argument True leads to the parent form being disposed, as the next
        ' assertion checks.
        Dim texto = Unico(Sub() modImpressao.ImprimirReclamacao(pai1, "610", 1, True))
        Assert.EndsWith("[Sub-relatório] Relatório repEquipamentos" & Environment.NewLine, texto)
        Assert.Contains("pValorConserto = 150", texto)
        Assert.True(pai1.IsDisposed)
        ' Unknown protocol 611 produces no output at all, unlike the other routines, which show
        ' the empty-data message.
        Assert.Empty(Executar(Sub() modImpressao.ImprimirReclamacao(Pai(), "611", 1)))
        ' A letter O in place of a zero makes the numeric conversion fail. That failure comes back
        ' as a message with this prefix rather than as a thrown exception.
        Assert.StartsWith("Não foi possível imprimir a reclamação: Valor numérico inválido.", Unico(Sub() modImpressao.ImprimirReclamacao(Pai(), "61O", 1)))
        ' The reclamation layout name is read from this config key, so pointing it at a missing
        ' file makes the message name that file. Finally puts the original value back.
        Sql("UPDATE config SET valor = 'nao_existe.rpt' WHERE chave = 'sistema.rpt.reclamacao'")
        Try
            Assert.Contains("nao_existe.rpt", Unico(Sub() modImpressao.ImprimirReclamacao(Pai(), "610", 1)))
        Finally
            Sql("UPDATE config SET valor = 'reclamacao.rpt' WHERE chave = 'sistema.rpt.reclamacao'")
        End Try
    End Sub

    Private Shared Sub Encaminhamento()
        Limpar()
        ' Protocol 620-1 gets two equipment rows with different suppliers and forwarding dates.
        ' The row for sub-protocol 2 must be left out.
        Sql("INSERT INTO consumidor (id, nome) VALUES (65, 'Carla Dias')",
            "INSERT INTO uc (id, id_consumidor, endereco, bairro, zlc) VALUES (64, 65, 'Av Brasil', 'Norte', '02-03-004')",
            "INSERT INTO os (id, id_sub, id_uc, id_usuario, solicitante, historico) VALUES (620, 1, 64, 5, 'Carla', 'Televisor queimado')",
            "INSERT INTO reclamacao_equipamento (protocolo, sub_protocolo, descricao_equipamento, descricao_fornecedor, data_encaminhamento) VALUES " &
            "(620, 1, 'Televisor', 'Assistência Alfa', '2024-03-10'), (620, 1, 'Rádio', 'Assistência Beta', '2024-03-01'), (620, 2, 'Forno', 'Gama', '2024-05-01')")
    End Sub

    <Fact>
    Public Sub EncaminhamentoAvaliacaoImprimeEquipamentosEDataLimite()
        Encaminhamento()
        ' Communication 77 for 620-1 becomes pIdComunicacao. The next test shows the value without
        ' it.
        Sql("INSERT INTO comunicacao (id, protocolo, protocolo_sub) VALUES (77, 620, 1)")
        Dim texto = Unico(Sub() modImpressao.ImprimirEncaminhamentoAvaliacao(Pai(), "620", 1))
        Assert.StartsWith("Relatório RelEncaminhamentoEquipamento.rpt", texto)
        Assert.Contains("pIdComunicacao = 77", texto)
        Assert.Contains("pResponsavel = MARIA SILVA", texto)
        ' The expected deadline lies fifteen days after the later of the two forwarding dates of
        ' sub-protocol 1.
        Assert.Contains("pDataLimite = " & Convert.ToString(New Date(2024, 3, 25)), texto)
        Assert.Contains("pEmpresa = CEEX", texto)
        Assert.Contains("id = 620 - 1 | id_sub = 1 | solicitante = Carla | endereco = Av Brasil | bairro = Norte", texto)
        Assert.Contains("nome = Carla Dias", texto)
        Assert.Contains("descricao_reclamacao = Televisor queimado", texto)
        ' The first subreport row is Assistência Beta, which has the earlier forwarding date, with
        ' Alfa following it.
        Assert.Contains("[Sub-relatório] Relatório subEquipamentos" & Environment.NewLine & "id_fornecedor =  | descricao_fornecedor = Assistência Beta", texto)
        Assert.Contains("descricao_fornecedor = Assistência Alfa", texto)
        Assert.DoesNotContain("Forno", texto)
        Assert.Contains("pTitulo = Encaminhamento de Equipamento para Avaliação", texto)
    End Sub

    <Fact>
    Public Sub EncaminhamentoAvaliacaoSemComunicacaoEProtocoloDesconhecido()
        Encaminhamento()
        ' Without a comunicacao row, pIdComunicacao falls back to 0 instead of failing. Unknown
        ' protocol 621 gives the empty-data message.
        Assert.Contains("pIdComunicacao = 0", Unico(Sub() modImpressao.ImprimirEncaminhamentoAvaliacao(Pai(), "620", 1)))
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() modImpressao.ImprimirEncaminhamentoAvaliacao(Pai(), "621", 1)))
    End Sub

    <Fact>
    Public Sub OficioAfericaoImprimeOLaudoDaComunicacao()
        Limpar()
        ' Two laudo and communication pairs are seeded: 630-1 with origin type AFERICAO, and 631-1
        ' whose origin type holds an apostrophe, doubled here for SQL.
        Sql("INSERT INTO consumidor (id, nome) VALUES (67, 'Davi Reis')",
            "INSERT INTO uc (id, id_consumidor, endereco, zlc) VALUES (66, 67, 'Rua Oito', '05-06-007')",
            "INSERT INTO afericao_medidor_laudo (id, protocolo, sub_protocolo, motivo_procedencia, id_medidor_retirado) VALUES (9, 630, 1, 'Medidor adiantado', 44)",
            "INSERT INTO comunicacao (id, protocolo, protocolo_sub, id_origem, tipo_origem, id_uc, nome_solicitante) VALUES (88, 630, 1, 9, 'AFERICAO', 66, 'Davi')",
            "INSERT INTO afericao_medidor_laudo (id, protocolo, sub_protocolo) VALUES (10, 631, 1)",
            "INSERT INTO comunicacao (id, protocolo, protocolo_sub, id_origem, tipo_origem, id_uc) VALUES (89, 631, 1, 10, 'AFERICAO D''OFICIO', 66)")
        ' The laudo is reached through comunicacao.id_origem. solicitante comes from
        ' nome_solicitante, and nome comes from the consumer linked through uc 66.
        Dim texto = Unico(Sub() modImpressao.ImprimeOficioAfericaoMedidor(Pai(), "630", "1", "AFERICAO"))
        Assert.StartsWith("Relatório RelOficioAfericaoMedidor.rpt", texto)
        Assert.Contains("id = 630 - 1 | solicitante = Davi | endereco = Rua Oito", texto)
        Assert.Contains("nome = Davi Reis", texto)
        Assert.Contains("motivo_procedencia = Medidor adiantado | id_comunicacao = 88 | id_medidor_retirado = 44", texto)
        Assert.Contains("pTitulo = Ofício Aferição de Medidor", texto)
        ' The origin type is part of the filter, so the same protocol with OUTRA finds nothing.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() modImpressao.ImprimeOficioAfericaoMedidor(Pai(), "630", "1", "OUTRA")))
        ' The type text containing an apostrophe passes through intact and still matches
        ' communication 89.
        Assert.Contains("id = 631 - 1 |", Unico(Sub() modImpressao.ImprimeOficioAfericaoMedidor(Pai(), "631", "1", "AFERICAO D'OFICIO")))
    End Sub

    Private Shared Sub Historico()
        Limpar()
        ' Class 20.08 supplies descricao_solicitacao, and the os_conclusao row supplies
        ' justificativa and hist_conclusao for 640-1.
        Sql("INSERT INTO classificacao_comercial (id, descricao) VALUES ('20.08', 'Dano elétrico')",
            "INSERT INTO os (id, id_sub, id_class_comercial, nome, historico) VALUES (640, 1, '20.08', 'Eva Lopes', 'Aberta por telefone')",
            "INSERT INTO os_conclusao (id, id_sub, historico, justificativa) VALUES (640, 1, 'Ressarcido', 'Laudo procedente')")
    End Sub

    <Fact>
    Public Sub HistoricoCompletoImprimeHistoricoEDatasDoDanoEletrico()
        Historico()
        ' The history row for 641 must be excluded. Rádio has no repair value or dates, so it
        ' exercises the null branches.
        Sql("INSERT INTO os_historico (id_atendimento, id_sub, data, historico) VALUES (640, 1, '2024-01-02 10:00:00', 'Visita técnica'), (641, 1, '2024-01-03', 'Outro')",
            "INSERT INTO reclamacao_equipamento (protocolo, sub_protocolo, descricao_equipamento, tipo_procedencia, valor_conserto, data_entrega, data_encaminhamento) " &
            "VALUES (640, 1, 'Geladeira', 'PROCEDENTE', 150, '2024-02-01', '2024-02-03'), (640, 1, 'Rádio', 'EM ANÁLISE', NULL, NULL, NULL)",
            "INSERT INTO laudo_dano_eletrico (protocolo, data_laudo_assistencia) VALUES (640, '2024-02-10')",
            "INSERT INTO analise_perturbacao (protocolo, data, procedente) VALUES (640, '2024-01-20 08:00:00', 1)")
        ' The DANO_ELETRICO origin is what fills the damage-related parameters checked below.
        Dim texto = Unico(Sub() modImpressao.HistoricoCompletoOS(Pai(), "640", "1", "DANO_ELETRICO"))
        Assert.StartsWith("Relatório RelHistoricoOS.rpt", texto)
        Assert.Contains("pDanoEletrico = DanoEletrico", texto)
        Assert.Contains("pDataEntrega = " & Convert.ToString(New Date(2024, 2, 1)), texto)
        Assert.Contains("pDataEncaminhamento = " & Convert.ToString(New Date(2024, 2, 3)), texto)
        ' The expected dd/MM/yyyy dates are all derived. The deadline is fifteen days after the
        ' delivery date, pLaudoComunica is ten days after the laudo date, and pLaudoConclusao is
        ' thirty calendar days after it.
        Assert.Contains("pDataPrazo = 16/02/2024", texto)
        Assert.Contains("pLaudo = " & Convert.ToString(New Date(2024, 2, 10)), texto)
        Assert.Contains("pLaudoComunica = 20/02/2024", texto)
        Assert.Contains("pLaudoConclusao = 11/03/2024", texto)
        Assert.Contains("pDataPerturbacao = " & Convert.ToString(New Date(2024, 1, 20, 8, 0, 0)), texto)
        Assert.Contains("pStatusPerturbacao = PROCEDENTE", texto)
        ' The Valor Conserto suffix appears only when a value is stored. Rádio, with none, is
        ' followed directly by <br>.
        Assert.Contains("Descrição Laudo: Geladeira - PROCEDENTE - Valor Conserto: R$150", texto)
        Assert.Contains("Descrição Laudo: Rádio - EM ANÁLISE<br>", texto)
        Assert.Contains("nome = Eva Lopes", texto)
        Assert.Contains("descricao_solicitacao = Dano elétrico | justificativa = Laudo procedente | hist_conclusao = Ressarcido", texto)
        Assert.Contains("[Sub-relatório] Relatório repHistorico" & Environment.NewLine & "data = " & Convert.ToString(New Date(2024, 1, 2, 10, 0, 0)) & " | historico = Visita técnica | id_sub = 1", texto)
        Assert.DoesNotContain("Outro", texto)
        Assert.Contains("pTitulo = Histórico de Ordem de Serviço", texto)
    End Sub

    <Fact>
    Public Sub HistoricoCompletoSemHistoricoOutraOrigemEProtocoloDesconhecido()
        Historico()
        ' With another origin the damage parameters print blank. With no os_historico rows,
        ' repHistorico still shows one empty row with id_sub 0.
        Dim texto = Unico(Sub() modImpressao.HistoricoCompletoOS(Pai(), "640", "1", "RECLAMACAO"))
        Assert.Contains("[Sub-relatório] Relatório repHistorico" & Environment.NewLine & "data =  | historico =  | id_sub = 0", texto)
        Assert.Contains("pDanoEletrico =  " & Environment.NewLine, texto)
        Assert.Contains("pLaudo =  " & Environment.NewLine, texto)
        Assert.Contains("pStatusPerturbacao =  " & Environment.NewLine, texto)
        ' Unknown protocol 649 gives the empty-data message.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() modImpressao.HistoricoCompletoOS(Pai(), "649", "1", "DANO_ELETRICO")))
    End Sub

    <Fact>
    Public Sub ContratoParcelamentoImprimeParcelasValorPorExtensoEUsuario()
        Limpar()
        ' Two installments of 617.28 sum to 1234.56, the total written out in words. The detail
        ' row for parcela 6 must be excluded.
        Sql("INSERT INTO consumidor (id, matricula) VALUES (68, 4321)",
            "INSERT INTO uc (id, id_consumidor, cpf_cnpj, endereco, numero, bairro) VALUES (67, 68, '123.456.789-00', 'Rua Nove', '10', 'Sul')",
            "INSERT INTO os_parcela (id, id_uc, zlc, nome, valor_total_divida, quantidade_parcelas, tipo_parcela) VALUES (5, 67, '09-09-009', 'Fábio Souza', 1234.56, 2, 'BOLETO')",
            "INSERT INTO os_parcela_det (id_parcela, numero_parcela, valor) VALUES (5, 1, 617.28), (5, 2, 617.28), (6, 1, 55)")
        ' pUsuario is taken from classPrincipal.usuario.nome at print time, so the name is swapped
        ' here and restored in Finally.
        Dim nome = classPrincipal.usuario.nome
        classPrincipal.usuario.nome = "Gil Atendente"
        Try
            Dim pai1 = Pai()
            Dim texto = Unico(Sub() modImpressao.ImprimirContratoParcelamento(5, pai1, True))
            Assert.True(pai1.IsDisposed)
            Assert.StartsWith("Relatório RelContratoParcelamentoSelritra.rpt", texto)
            Assert.Contains("pValorExtenso = mil duzentos e trinta e quatro reais e cinquenta e seis centavos", texto)
            Assert.Contains("pUsuario = Gil Atendente", texto)
            Assert.Contains("matricula = 4321 | zlc = 09-09-009 | nome = Fábio Souza | cpf = 123.456.789-00", texto)
            ' The address is built from endereco, numero and bairro joined by commas.
            Assert.Contains("endereco = Rua Nove, 10, Sul | titular_cartao =  | tipo_parcela = BOLETO", texto)
            Assert.Contains("[Sub-relatório] Relatório parcelas" & Environment.NewLine & "valor = 617", texto)
            Assert.Contains("parcela = 2", texto)
            Assert.DoesNotContain("valor = 55", texto)
            Assert.Contains("[Sub-relatório] Relatório cab_retrato.rpt", texto)
            Assert.Contains("pTitulo = Confissão e Parcelamento de Dívidas", texto)
        Finally
            classPrincipal.usuario.nome = nome
        End Try
        ' Parcela 6 has a detail row but no os_parcela header, so there is nothing to print.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() modImpressao.ImprimirContratoParcelamento(6, Pai(), False)))
        Sql("UPDATE config SET valor = 'nao_existe.rpt' WHERE chave = 'sistema.rpt.contratoParcelamento'")
        Try
            ' A missing layout file yields this exact message naming the file. The config value is
            ' restored afterwards.
            Assert.Equal("Não foi possível localizar o arquivo `nao_existe.rpt`!", Unico(Sub() modImpressao.ImprimirContratoParcelamento(5, Pai(), False)))
        Finally
            Sql("UPDATE config SET valor = 'RelContratoParcelamentoSelritra.rpt' WHERE chave = 'sistema.rpt.contratoParcelamento'")
        End Try
    End Sub

    <Fact>
    Public Sub CroquiEscolheOLayoutPelaEmpresa()
        Limpar()
        ' Company 201 is deleted before the insert so a leftover row cannot collide with it.
        Sql("INSERT INTO os (id, id_sub, id_class_comercial, descr_class_comercial) VALUES (650, 2, '30.01', 'Ligação nova')",
            "DELETE FROM empresa WHERE id = 201", "INSERT INTO empresa (id, nome) VALUES (201, 'Cooperativa Norte')")
        ' The current company gives the selritra layout. Switching intIdEmpresa to 201 selects the
        ' norsavel layout, which prints that company's name.
        Dim texto = Unico(Sub() modImpressao.ImprimeCroquiOSSelritra(650, 2, Pai(), False))
        Assert.StartsWith("Relatório croquiOS_selritra.rpt", texto)
        Assert.Contains("pTitulo = Croqui - Ordem de Serviço: 30.01 - Ligação nova | psubTitulo = Protocolo: 650 - 2", texto)
        Dim empresa = classPrincipal.intIdEmpresa
        classPrincipal.intIdEmpresa = 201
        Try
            texto = Unico(Sub() modImpressao.ImprimeCroquiOSSelritra(650, 2, Pai(), False))
        Finally
            classPrincipal.intIdEmpresa = empresa
        End Try
        Assert.StartsWith("Relatório croquiOS_norsavel.rpt", texto)
        Assert.Contains("nome = Cooperativa Norte", texto)
    End Sub

    <Fact>
    Public Sub AtendimentoProtocoloImprimeOsParametrosEOUsuario()
        Limpar()
        Sql("INSERT INTO nss.usuarios (id, login, nome) VALUES (7, 'pedro', 'Pedro Alves')")
        Dim nome = classPrincipal.usuario.nome
        classPrincipal.usuario.nome = "Gil Atendente"
        Try
            ' Without id_usuario, pUsuario comes from classPrincipal.usuario.nome, and the
            ' parameters print in argument order.
            Dim texto = Unico(Sub() modImpressao.AtendimentoProtocolo(Pai(), "700", "3", "20.08", "Dano elétrico", False, "Hugo Reis", "987.654.321-00", "Trouxe nota"))
            Assert.StartsWith("Relatório ProtocoloAtendimento.rpt", texto)
            Assert.Contains("pProtocolo = 700" & Environment.NewLine & "pSubProtocolo = 3" & Environment.NewLine & "pCodigoClassComercial = 20.08" & Environment.NewLine &
                            "pDescricaoClassComercial = Dano elétrico" & Environment.NewLine & "pUsuario = Gil Atendente" & Environment.NewLine &
                            "pNome = Hugo Reis" & Environment.NewLine & "pCPF = 987.654.321-00" & Environment.NewLine & "pObs = Trouxe nota", texto)
            Assert.Contains("pTitulo = Atendimento Protocolo", texto)
            ' Passing id_usuario 7 makes pUsuario the nss.usuarios name for that id instead of the
            ' current user.
            Assert.Contains("pUsuario = Pedro Alves", Unico(Sub() modImpressao.AtendimentoProtocolo(Pai(), "700", "3", "20.08", "Dano elétrico", False, "Hugo Reis", id_usuario:="7")))
        Finally
            classPrincipal.usuario.nome = nome
        End Try
    End Sub
End Class
