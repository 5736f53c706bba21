Imports System.IO
Imports Relatorio.UI

Public Class OrdemServicoTest
    ''' <summary>
    ''' Expected texts join fields with Environment.NewLine, so building the assertions with NL
    ''' keeps them matching whatever line ending the platform uses.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine

    ''' <summary>
    ''' Clears every table the order reports read, then seeds order 100/1 of the given commercial
    ''' class for unit 10. Unit 10 sits on route 7 between unit 12 (sequence 10) and unit 11
    ''' (sequence 30), and unit 13 is on route 8. The seed also adds the consumer, meters, the
    ''' attendant and one installed-load item. Each test calls this first so UPDATEs from earlier
    ''' tests don't leak in. The config table is not reset here, so tests that change config restore
    ''' it themselves.
    ''' </summary>
    Private Shared Sub Ordem(ByVal classe As String)
        ' Unit 10's zlc 00102000345 is the value the reports split into zona 001, livro 02 and
        ' conta 000345; unit 12 has meter id 0 and unit 11 meter 4, which is why only
        ' medidor_proximo gets a number.
        Sql("DELETE FROM os", "DELETE FROM classificacao_comercial", "DELETE FROM uc", "DELETE FROM uc_nova_ligacao", "DELETE FROM consumidor",
            "DELETE FROM medicao.medidor", "DELETE FROM nss.usuarios", "DELETE FROM carga", "DELETE FROM carga_det", "DELETE FROM os_corte_nf",
            "INSERT INTO os (id, id_sub, id_uc, id_consumidor, id_usuario, id_class_comercial, sequencia_os, solicitante, tipo_fase, ti, data, descricao_motivo, observacao) VALUES " &
            "(100, 1, 10, 20, 5, '" & classe & "', 45, 'Joana Prado', 'Bifásico', 'U', '2026-03-02 08:00:00', 'Falta de pagamento', 'Cão no pátio')",
            "INSERT INTO classificacao_comercial (id, prazo_urbano, prazo_rural, unidade, prazo_uteis, imprime_apr) VALUES ('" & classe & "', 3, 9, 'dias', 1, 1)",
            "INSERT INTO uc (id, id_consumidor, nome, zlc, rota, sequencia, id_medidor, endereco, rg, descricao_classe) VALUES " &
            "(10, 20, 'Ana Souza', '00102000345', 7, 20, 3, 'Rua das Flores', '1234567', 'Residencial'), " &
            "(11, 21, 'Bruno Lima', '00102000346', 7, 30, 4, 'Rua B', '', ''), (12, 22, 'Carla Dias', '00102000344', 7, 10, 0, 'Rua C', '', ''), " &
            "(13, 23, 'Outra Rota', '00202000001', 8, 25, 0, 'Rua D', '', '')",
            "INSERT INTO consumidor (id, matricula, nome, nome_mae, nome_pai, telefone, celular) VALUES (20, 9, 'Ana Souza', 'Maria', 'José', '3333-1111', '9999-2222')",
            "INSERT INTO medicao.medidor (id, numero, modelo) VALUES (3, 'M-77', 'Trifásico X'), (4, 'M-88', '')",
            "INSERT INTO nss.usuarios (id, login, nome) VALUES (5, 'pedro', 'Pedro Atendente')",
            "INSERT INTO carga (id, id_uc) VALUES (1, 10)",
            "INSERT INTO carga_det (id, item, descricao, quantidade, potencia, potencia_total) VALUES (1, 1, 'Chuveiro', 2, 5500, 11000)")
    End Sub

    ''' <summary>
    ''' Prints order 100 for unit 10 with fixed service texts, and pTabelaUc picks the table the
    ''' unit is read from. The list Executar returns is what the tests read as report texts and
    ''' messages, in the order they appear.
    ''' </summary>
    Private Shared Function OS(Optional ByVal pTabelaUc As String = "uc") As List(Of String)
        Return Executar(Sub() ImprimeOS("100", 10, "Trocar medidor", "Troca de Medidor", Pai(), False, "1", pTabelaUc))
    End Function

    Private Shared Function Impresso(ByVal impressora As String, ByVal acao As Action) As String
        ' The printed output is expected in a temp file named after the printer, so each printer
        ' name used by a test must be unique to that test.
        Dim arquivo = Path.Combine(Path.GetTempPath(), impressora & ".txt")
        ' Deleting first means a file left by an earlier run can't satisfy the read below; if
        ' nothing is printed, ReadAllText throws and the test fails.
        File.Delete(arquivo)
        ' Printing straight to a printer must not also produce previews or messages, so the
        ' collected list has to be empty.
        Assert.Empty(Executar(acao))
        Return File.ReadAllText(arquivo)
    End Function

    <Fact>
    Public Sub ImprimeOSMostraAOrdemComAsUnidadesVizinhasEACarga()
        Ordem("30.05")
        ' Assert.Single also proves that no warning message came out alongside the report.
        Dim texto = Assert.Single(OS())
        Assert.StartsWith("Relatório os.rpt", texto)
        ' The parameters come out in this order and on consecutive lines, and pDataDesligamento
        ' stays blank because class 30.05 doesn't read a disconnection date.
        Assert.Contains("pIdUc = 10" & NL & "pDataDesligamento = " & NL & "pTipoFase = Bifásico" & NL & "pClassComercial = 30.05", texto)
        ' Limit date is the order's timestamp plus prazo_urbano 3, keeping the 08:00 time;
        ' prazo_rural 9 would give a different value, so this pins the urban deadline for ti 'U'.
        Assert.Contains("pDataLimite = " & CStr(New Date(2026, 3, 5, 8, 0, 0)), texto)
        Assert.Contains("f_visualizar_apr = 1", texto)
        Assert.Contains("protocolo = 100 | sub_protocolo = 1 | zona = 001 | livro = 02 | conta = 000345 | iduc_proximo = 11 | iduc_anterior = 12 | zlc = 00102000345 | zlc_proximo = 00102000346 | zlc_anterior = 00102000344 | medidor_proximo = M-88", texto)
        Assert.Contains("rota = 7 | sequencia = 20 | id_consumidor = 20 | nome = Ana Souza | nome_proximo = Bruno Lima | nome_anterior = Carla Dias | endereco = Rua das Flores", texto)
        ' Phone and mobile are joined with " / ".
        Assert.Contains("telefone_consumidor = 3333-1111 / 9999-2222", texto)
        Assert.Contains("medidor = M-77 | classe = Residencial", texto)
        Assert.Contains("servsolv = Troca de Medidor | descr_serv = Trocar medidor | prioridade = NORMAL", texto)
        Assert.Contains("atendente = Pedro Atendente", texto)
        Assert.Contains("nome_soli = Joana Prado", texto)
        Assert.Contains("modelo = Trifásico X", texto)
        ' The order's observacao field is printed as historico.
        Assert.Contains("historico = Cão no pátio | cpf =  | servsol = Troca de Medidor", texto)
        Assert.Contains("[Sub-relatório] Relatório cab_paisagem.rpt", texto)
        ' Subtitle combines order id and sub id, sequencia_os 45 and the consumer's matricula 9.
        Assert.Contains("pTitulo = Troca de Medidor | psubTitulo = Protocolo: 100-1 / Sequencial OS: 45 / Matrícula: 9", texto)
        ' Quantities and power in the preview use two decimals with a dot.
        Assert.Contains("[Sub-relatório] Relatório Carga Instalada" & NL & "descricao = Chuveiro | quantidade = 2.00 | potencia_total = 11000.00", texto)
        Assert.DoesNotContain("Outra Rota", texto)
    End Sub

    <Fact>
    Public Sub ImprimeOSEscolheOLayoutPelaClasse()
        Ordem("30.01")
        ' Turning off imprime_apr must show up as f_visualizar_apr = 0; Ordem rewrites
        ' classificacao_comercial, so the next class in this test starts from 1 again.
        Sql("UPDATE classificacao_comercial SET imprime_apr = 0")
        Dim texto = Assert.Single(OS())
        Assert.StartsWith("Relatório MovCad_PRITAVEX.rpt", texto)
        ' Parents' names are joined with "  |  " and each keeps a trailing space.
        Assert.Contains("pSiglaEmpresa = CEEX" & NL & "pMunicipio = Cidade Exemplo" & NL & "pUf = RS" & NL & "pFiliacao = Maria  |  José " & NL, texto)
        Assert.Contains("f_visualizar_apr = 0", texto)
        Assert.Contains("atendente = Pedro Atendente", texto)
        Assert.Contains("[Sub-relatório] Relatório cab_retrato.rpt", texto)
        Assert.Contains("psubTitulo = Protocolo: 100-1 / Sequencial OS: 45 / Matrícula: 9", texto)
        Assert.DoesNotContain("Chuveiro", texto)

        Ordem("30.13.25")
        texto = Assert.Single(OS())
        ' Class 30.13.25 uses the works layout, which has no deadline parameter but does carry the
        ' load.
        Assert.StartsWith("Relatório os_obras.rpt", texto)
        Assert.Contains("pClassComercial = 30.13.25" & NL & "pNomeEmpresa = Cooperativa de Eletrificação Exemplo", texto)
        Assert.DoesNotContain("pDataLimite", texto)
        Assert.Contains("descricao = Chuveiro", texto)

        ' A sibling class under 30.13 that isn't 30.13.25 falls back to the default os.rpt layout.
        Ordem("30.13.29")
        Assert.StartsWith("Relatório os.rpt", Assert.Single(OS()))
    End Sub

    <Fact>
    Public Sub ImprimeOSMudaADescricaoELeODesligamentoPelaClasse()
        Ordem("30.08")
        ' For 30.08 the service description is replaced by the order's reason alone.
        Assert.Contains("descr_serv = Falta de pagamento |", Assert.Single(OS()))
        Ordem("30.10")
        ' For 30.10 the given description and the reason are joined with " - ".
        Assert.Contains("descr_serv = Trocar medidor - Falta de pagamento |", Assert.Single(OS()))
        Ordem("30.12.06")
        ' Class 30.12.06 reads the disconnection date from the order row itself, printed as a date
        ' with no time.
        Sql("UPDATE os SET data_desligamento = '2026-03-10'")
        Assert.Contains("pDataDesligamento = " & CStr(New Date(2026, 3, 10)) & NL, Assert.Single(OS()))
        Ordem("30.12.08")
        ' Class 30.12.08 takes the date from the child sub-order (id_sub 2 whose id_sub_parent is
        ' 1), not from order 100/1.
        Sql("INSERT INTO os (id, id_sub, id_sub_parent, data_desligamento) VALUES (100, 2, 1, '2026-04-20')")
        Assert.Contains("pDataDesligamento = " & CStr(New Date(2026, 4, 20)) & NL, Assert.Single(OS()))
    End Sub

    <Fact>
    Public Sub ImprimeOSPreencheACargaConformeAConfiguracaoEOReclamante()
        Ordem("30.05")
        ' The config switch is restored right after the call, before any assertion, so a failing
        ' assertion can't leave it off for other tests.
        Sql("UPDATE config SET valor = '0' WHERE chave = 'sistema.rpt.os.imprimirCargaInstalada'")
        Dim texto = Assert.Single(OS())
        Sql("UPDATE config SET valor = '1' WHERE chave = 'sistema.rpt.os.imprimirCargaInstalada'")
        ' With the switch off the sub-report heading is still printed, but with no rows.
        Assert.EndsWith("[Sub-relatório] Relatório Carga Instalada" & NL, texto)
        Sql("DELETE FROM carga")
        ' With no load rows the sub-report keeps one blank row, and its zeros are printed without
        ' decimals.
        Assert.Contains("Relatório Carga Instalada" & NL & "descricao =  | quantidade = 0 | potencia_total = 0", Assert.Single(OS()))
        ' Once the order has a complainant, the load linked to complainant 30 is used in place of
        ' unit 10's load, even though unit 10's load is inserted again.
        Sql("UPDATE os SET id_reclamante = 30", "INSERT INTO carga (id, id_uc) VALUES (1, 10)", "INSERT INTO carga (id, id_reclamante) VALUES (2, 30)",
            "INSERT INTO carga_det (id, descricao, quantidade, potencia_total) VALUES (2, 'Forno', 1, 2000)")
        texto = Assert.Single(OS())
        Assert.Contains("descricao = Forno | quantidade = 1.00 | potencia_total = 2000.00", texto)
        Assert.DoesNotContain("Chuveiro", texto)
    End Sub

    ''' <summary>Runs acao where the decimal separator is a comma.</summary>
    Private Shared Function EmPortugues(ByVal acao As Func(Of String)) As String
        ' The caller's culture is saved so that the Finally block can put it back even if acao
        ' throws; otherwise pt-BR would leak into later tests on this thread.
        Dim cultura = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        Try
            Return acao()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Function

    <Fact>
    Public Sub ImprimeOSImprimeNaImpressoraDada()
        Ordem("30.05")
        ' Meter reading 4512.5 has a fractional part, so the decimal separator shows up in the
        ' output.
        Sql("UPDATE medicao.medidor SET ultima_leitura_kwh = 4512.5 WHERE id = 3")
        Dim texto = EmPortugues(Function() Impresso("Impressora OS 4", Sub() ImprimeOS("100", 10, "Trocar medidor", "Troca de Medidor", Pai(), False, "1", "uc", True, "Impressora OS 4")))
        ' Printed output follows the thread culture (comma), unlike the preview rows checked
        ' elsewhere, which use a dot.
        Assert.Contains("ultima_leitura_kwh = 4512,5 |", texto)
        Assert.StartsWith("Relatório os.rpt", texto)
        Assert.Contains("protocolo = 100 | sub_protocolo = 1 | zona = 001", texto)
        Assert.Contains("nome = Ana Souza | nome_proximo = Bruno Lima | nome_anterior = Carla Dias", texto)
        Assert.Contains("descricao = Chuveiro", texto)
    End Sub

    <Fact>
    Public Sub ImprimeOSAvisaDosEnganos()
        Ordem("30.05")
        ' Each config change is undone before the assertions, so a failure here leaves the report
        ' name valid for the other tests.
        Sql("UPDATE config SET valor = '' WHERE chave = 'sistema.rpt.os'")
        Dim textos = OS()
        Sql("UPDATE config SET valor = 'nao_existe.rpt' WHERE chave = 'sistema.rpt.os'")
        Dim semArquivo = OS()
        Sql("UPDATE config SET valor = 'os.rpt' WHERE chave = 'sistema.rpt.os'")
        ' Blank report name gives a single message and no report.
        Assert.Equal({"O nome do RPT da Ordem de Serviço não está configurado!"}, textos)
        Assert.Equal({"Não foi possível localizar o arquivo `nao_existe.rpt`!"}, semArquivo)
        ' An unknown protocol gives nothing at all, neither a report nor a message.
        Assert.Empty(Executar(Sub() ImprimeOS("999", 10, "", "", Pai(), False, "1")))

        ' Unit 99 doesn't exist, so both neighbour lookups fail. Each failure adds one message,
        ' yet the report is still produced as the third entry.
        Sql("UPDATE os SET id_uc = 99")
        textos = OS()
        Assert.Equal({"Erro ao consultar a Unidade Consumidora anterior!", "Erro ao consultar a Unidade Consumidora posterior!"}, textos.Take(2))
        Assert.Contains("pTitulo = Troca de Medidor", textos(2))

        Sql("UPDATE os SET id_uc = 10")
        textos = OS("uc_nova_ligacao")
        ' When read from uc_nova_ligacao with no row for unit 10, the reference-unit lookup fails,
        ' and that message comes first.
        Assert.Equal("Erro ao consultar a Unidade Consumidora de Referencia!", textos(0))
        ' The new connection points to reference unit 12, which becomes the previous neighbour
        ' with its zlc and name, while the next neighbour stays blank.
        Sql("INSERT INTO uc_nova_ligacao (id, nome, zlc, rota, sequencia, id_uc_referencia) VALUES (10, 'Ana Nova', '00300000001', 7, 20, 12)")
        Dim texto = Assert.Single(OS("uc_nova_ligacao"))
        Assert.Contains("iduc_proximo =  | iduc_anterior = 12", texto)
        Assert.Contains("zlc = 00300000001 | zlc_proximo =  | zlc_anterior = 00102000344", texto)
        Assert.Contains("nome_proximo =  | nome_anterior = Carla Dias", texto)
    End Sub

    <Fact>
    Public Sub ImprimeCargaInstaladaMostraAUnidadeESuaCarga()
        Ordem("30.05")
        ' Load report uses its own cadastral layout and a subtitle with " - " separators instead
        ' of the order's Protocolo/Sequencial form.
        Dim texto = Unico(Sub() ImprimeCargaInstalada("100", 10, "Levantamento", "Carga Instalada", Pai(), False, "1"))
        Assert.StartsWith("Relatório MovCadCarga_PRITAVEX.rpt" & NL & "pSiglaEmpresa = CEEX" & NL & "pMunicipio = Cidade Exemplo" & NL & "pUf = RS", texto)
        Assert.Contains("protocolo = 100 | sub_protocolo = 1 | zona = 001 | livro = 02 | conta = 000345 | zlc = 00102000345 | rota = 7 | id_consumidor = 20 | nome = Ana Souza | endereco = Rua das Flores", texto)
        Assert.Contains("medidor = M-77", texto)
        Assert.Contains("servsolv = Carga Instalada | descr_serv = Levantamento | prioridade = NORMAL", texto)
        Assert.Contains("atendente = Pedro Atendente", texto)
        ' Here the requester's name and RG come from the unit (uc.nome, uc.rg), not from the
        ' order's solicitante.
        Assert.Contains("nome_soli = Ana Souza | rg_soli = 1234567", texto)
        Assert.Contains("modelo = Trifásico X", texto)
        Assert.Contains("pTitulo = Carga Instalada | psubTitulo = Protocolo - 100 - 1", texto)
        ' This sub-report lists every load column, including id, item and power.
        Assert.Contains("[Sub-relatório] Relatório Carga Instalada" & NL & "id = 1 | item = 1 | descricao = Chuveiro | quantidade = 2.00 | potencia = 5500.00 | potencia_total = 11000.00", texto)

        Sql("UPDATE medicao.medidor SET ultima_leitura_kwh = 4512.5 WHERE id = 3")
        Assert.Contains("ultima_leitura_kwh = 4512,5 |", EmPortugues(Function() Unico(Sub() ImprimeCargaInstalada("100", 10, "", "", Pai(), False, "1"))))
    End Sub

    <Fact>
    Public Sub ImprimeCargaInstaladaSemProtocoloOuDeOutraTabela()
        Ordem("30.05")
        ' Protocol "0" means no order: generic title, "Sem Protocolo" subtitle, blank attendant
        ' and one empty load row with unformatted zeros.
        Dim texto = Unico(Sub() ImprimeCargaInstalada("0", 10, "", "", Pai(), False, "1"))
        Assert.Contains("pTitulo = Ordem de Serviço | psubTitulo = Sem Protocolo", texto)
        Assert.Contains("atendente =  |", texto)
        Assert.Contains("Relatório Carga Instalada" & NL & "id = 0 | item = 0 | descricao =  | quantidade = 0 | potencia = 0 | potencia_total = 0", texto)

        Sql("UPDATE os SET id_reclamante = 30", "INSERT INTO uc_nova_ligacao (id, nome, zlc) VALUES (10, 'Ana Nova', '00300000001')",
            "INSERT INTO carga (id, id_consumidor) VALUES (2, 20)", "INSERT INTO carga (id, id_reclamante) VALUES (3, 30)",
            "INSERT INTO carga_det (id, descricao) VALUES (2, 'Geladeira'), (3, 'Forno')")
        ' The two trailing arguments pick the owner of the load (consumer 20 → Geladeira,
        ' complainant 30 → Forno) and the table the unit is read from, which is why the name shown
        ' is the uc_nova_ligacao row's.
        texto = Unico(Sub() ImprimeCargaInstalada("100", 10, "", "", Pai(), False, "1", "consumidor", "uc_nova_ligacao"))
        Assert.Contains("nome = Ana Nova", texto)
        Assert.Contains("descricao = Geladeira", texto)
        Assert.DoesNotContain("Chuveiro", texto)
        texto = Unico(Sub() ImprimeCargaInstalada("100", 10, "", "", Pai(), False, "1", "reclamante", "uc_nova_ligacao"))
        Assert.Contains("descricao = Forno", texto)
        Assert.DoesNotContain("Geladeira", texto)

        ' Unknown unit gives no output and no message.
        Assert.Empty(Executar(Sub() ImprimeCargaInstalada("100", 99, "", "", Pai(), False, "1")))
    End Sub

    <Fact>
    Public Sub ImprimeReprovacaoVistoriaMarcaOsMotivosDaOrdem()
        Ordem("30.05")
        Sql("DELETE FROM motivo_reprovacao", "DELETE FROM os_reprovacao_motivo",
            "INSERT INTO motivo_reprovacao (id, descricao, ativo) VALUES (1, 'Padrão fora da norma', 1), (2, 'Sem aterramento', 1), (3, 'Inativo', 0), (4, 'Outros', 1)",
            "INSERT INTO os_reprovacao_motivo (protocolo, sub_protocolo, id_motivo) VALUES (100, 1, 2), (101, 1, 1)")
        ' Attendant on this report is the current session login upper-cased, so the login is
        ' swapped for the call and put back afterwards.
        Dim login = Modulos.classPrincipal.usuario.login
        Modulos.classPrincipal.usuario.login = "vistoriador"
        Dim texto = Unico(Sub() ImprimeReprovacaoVistoriaNovaLigacao("100", 10, "Reprovada", "Vistoria", Pai(), False, "1"))
        Modulos.classPrincipal.usuario.login = login
        Assert.StartsWith("Relatório RelReprVistoriaNL_PRITAVEX.rpt" & NL & "pSiglaEmpresa = CEEX" & NL & "pMunicipio = Cidade Exemplo" & NL & "pUf = RS", texto)
        Assert.Contains("zona = 001 | livro = 02 | conta = 000345 | nome = Ana Souza | endereco = Rua das Flores | numero =  | bairro =  | cidade =  | complem =  | atendente = VISTORIADOR | nome_soli = Ana Souza | protocolo = 100", texto)
        Assert.Contains("pTitulo = Vistoria | psubTitulo = Protocolo - 100 - 1", texto)
        ' Only active reasons are listed and "Outros" is left out. The order's own reason (2) is
        ' marked with X and comes first; reason 1 is unmarked because its link belongs to protocol
        ' 101.
        Assert.Contains("[Sub-relatório] Relatório repMotivos" & NL & "motivo = (  X  ) Sem aterramento" & NL & "motivo = (       ) Padrão fora da norma", texto)
        Assert.DoesNotContain("Inativo", texto)
        Assert.DoesNotContain("Outros", texto)
    End Sub

    <Fact>
    Public Sub ImprimeReprovacaoVistoriaSemMotivosOuSemUnidade()
        Ordem("30.05")
        Sql("DELETE FROM motivo_reprovacao")
        ' With no reasons registered the report still prints, with an empty motives sub-report at
        ' the very end.
        Dim texto = Unico(Sub() ImprimeReprovacaoVistoriaNovaLigacao("100", 10, "", "", Pai(), False, "1"))
        Assert.Contains("pTitulo = Ordem de Serviço", texto)
        Assert.EndsWith("[Sub-relatório] Relatório repMotivos" & NL, texto)
        Assert.Empty(Executar(Sub() ImprimeReprovacaoVistoriaNovaLigacao("100", 99, "", "", Pai(), False, "1")))
    End Sub

    <Fact>
    Public Sub ImprimeOSAvisoCorteMostraAsFaturasEmAberto()
        Ordem("30.12.01")
        ' Only invoices for this order and unit 10 are kept; NF-999 belongs to unit 11 and must
        ' not appear.
        Sql("INSERT INTO os_corte_nf (id, id_sub, id_uc, numero_nf, mesano, datavenc, valor) VALUES (100, 1, 10, 'NF-555', '02/2026', '2026-02-10', 187.45), (100, 1, 11, 'NF-999', '01/2026', '2026-01-10', 50)")
        Dim texto = Unico(Sub() ImprimeOS_Aviso_Corte("100", 10, "Corte d'água", "Aviso de Corte", Pai(), False, "1"))
        Assert.StartsWith("Relatório os_aviso_corte.rpt", texto)
        Assert.Contains("protocolo = 100 | sub_protocolo = 1 | zona = 001 | livro = 02 | conta = 000345 | iduc_proximo = 11 | iduc_anterior = 12", texto)
        Assert.Contains("nome = Ana Souza | nome_proximo = Bruno Lima | nome_anterior = Carla Dias", texto)
        Assert.Contains("telefone_consumidor = 3333-1111 / 9999-2222", texto)
        Assert.Contains("servsolv = Aviso de Corte | descr_serv = Corte d'água | prioridade = NORMAL", texto)
        Assert.Contains("atendente = Pedro Atendente", texto)
        ' Requester name comes from the order, while the RG comes from the unit.
        Assert.Contains("nome_soli = Joana Prado | rg_soli = 1234567", texto)
        Assert.Contains("medidor = M-77", texto)
        Assert.Contains("[Sub-relatório] Relatório cab_retrato.rpt", texto)
        Assert.Contains("[Sub-relatório] Relatório cab_retrato_01.rpt", texto)
        ' Splitting on the subtitle and subtracting one counts its occurrences, proving that both
        ' headers carry the same subtitle.
        Assert.Equal(2, texto.Split({"psubTitulo = Protocolo: 100-1 / Sequencial OS: 45 / Matrícula: 9"}, StringSplitOptions.None).Length - 1)
        Assert.Contains("[Sub-relatório] Relatório os_corte_nf" & NL & "id = 100 | id_sub = 1 | id_uc = 10 | numero_nf = NF-555 | mesano = 02/2026", texto)
        ' The same invoices feed a second sub-report, presumably one per copy of the notice.
        Assert.Contains("[Sub-relatório] Relatório os_corte_nf1" & NL & "id = 100 | id_sub = 1 | id_uc = 10 | numero_nf = NF-555", texto)
        Assert.Contains("valor = 187.45", texto)
        Assert.DoesNotContain("NF-999", texto)
    End Sub

    <Fact>
    Public Sub ImprimeOSAvisoCorteImprimeOuSaiSemFaturasESemUnidade()
        Ordem("30.12.01")
        Sql("UPDATE medicao.medidor SET ultima_leitura_kwh = 4512.5 WHERE id = 3")
        Dim texto = EmPortugues(Function() Impresso("Impressora Corte 4", Sub() ImprimeOS_Aviso_Corte("100", 10, "Corte", "", Pai(), False, "1", "uc", True, "Impressora Corte 4")))
        Assert.Contains("ultima_leitura_kwh = 4512,5 |", texto)
        Assert.StartsWith("Relatório os_aviso_corte.rpt", texto)
        Assert.Contains("nome = Ana Souza | nome_proximo = Bruno Lima", texto)
        Assert.Contains("pTitulo = Ordem de Serviço", texto)
        ' With no invoices both invoice sub-reports are printed empty and close the output, with a
        ' blank line between them.
        Assert.EndsWith("[Sub-relatório] Relatório os_corte_nf" & NL & NL & "[Sub-relatório] Relatório os_corte_nf1" & NL, texto)
        ' An unknown unit prints nothing, so Executar stays empty.
        Assert.Empty(Executar(Sub() ImprimeOS_Aviso_Corte("100", 99, "", "", Pai(), False, "1")))
    End Sub
End Class
