Imports Modulos
Imports Relatorio.UI

Public Class TermosFichasTest
    ''' <summary>Runs a routine that leaves one viewer open; gives its title, a line feed and its text.</summary>
    Private Shared Function Janela(ByVal acao As Action) As String
        acao()
        Dim f = Application.OpenForms.OfType(Of Apoio.UI.frmRelatorio).Single()
        Dim texto = f.Text & vbLf & TextoDe(f)
        f.Close()
        Return texto
    End Function

    <Fact>
    Public Sub TermoDoacaoMostraANovaLigacaoComOCabecalho()
        ' Order 12/1 points at new connection 41 and attendant 6, the data the donation term joins
        ' together.
        Sql("DELETE FROM uc_nova_ligacao", "DELETE FROM os", "DELETE FROM nss.usuarios",
            "INSERT INTO uc_nova_ligacao (id, nome, cpf_cnpj, rg, endereco, cidade, bairro, cep, telefone, orgao_expedicao, doacao_material_ramal, doacao_material_kit) VALUES (41, 'Rui Prado', '111.222.333-44', '9087', 'Linha Sete', 'Vila Nova', 'Interior', '95000-000', '5133', 'SSP', 1, 0)",
            "INSERT INTO os (id, id_sub, id_uc, id_usuario) VALUES (12, 1, 41, 6)",
            "INSERT INTO nss.usuarios (id, nome) VALUES (6, 'Lia Atendente')")
        Dim texto = Janela(Sub() ImprimirTermoDoacaoDeMateriais(Pai(), "12", "1", 41, "RelTermoDoacaoMateriais.rpt"))
        Assert.StartsWith("Termo de Doação de Materiais" & vbLf & "Relatório RelTermoDoacaoMateriais.rpt", texto)
        Assert.Contains("nome = Rui Prado | cpf = 111.222.333-44 | rg = 9087 | endereco = Linha Sete | cidade = Vila Nova | bairro = Interior | cep = 95000-000 | telefone = 5133", texto)
        ' Default company layout adds the standard header with class 30.01 and "Protocolo:" with
        ' no space.
        Assert.Contains("pTitulo = 30.01 - Nova Ligação | psubTitulo = Protocolo:12 - 1 |", texto)

        ' Company 204 gets a different layout with no header. The Finally block sets the company
        ' back to 1 so other tests keep the default.
        classPrincipal.intIdEmpresa = 204
        Try
            texto = Janela(Sub() ImprimirTermoDoacaoDeMateriais(Pai(), "12", "1", 41, "RelTermoDoacaoMateriais.rpt"))
            Assert.Contains("nome = Rui Prado |", texto)
            Assert.Contains("| protocolo = 12-1 | orgao = SSP |", texto)
            ' Flags come out as S/N: ramal 1 → S, kit 0 → N, and padrao, which is never set here,
            ' → N.
            Assert.Contains("| ramal = S | padrao = N | kit = N | usuario = Lia Atendente", texto)
            Assert.DoesNotContain("pTitulo", texto)
            ' Sub-protocol 2 has no order row, so nothing is printed.
            Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirTermoDoacaoDeMateriais(Pai(), "12", "2", 41, "RelTermoDoacaoMateriais.rpt")))
        Finally
            classPrincipal.intIdEmpresa = 1
        End Try
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirTermoDoacaoDeMateriais(Pai(), "12", "1", 99, "RelTermoDoacaoMateriais.rpt")))
        ' A missing report file is reported by name.
        Assert.Equal("Não foi possível localizar o arquivo `Nada.rpt`!", Unico(Sub() ImprimirTermoDoacaoDeMateriais(Pai(), "12", "1", 41, "Nada.rpt")))
    End Sub

    ''' <summary>
    ''' Id 21 exists in both consumer and complainant tables with different data, so the tests can
    ''' tell which table was read. Id 22 has matricula 0 and no registration date.
    ''' </summary>
    Private Shared Sub Consumidores()
        Sql("DELETE FROM consumidor", "DELETE FROM reclamante",
            "INSERT INTO consumidor (id, matricula, nome, tipo, rg, ie, profissao, municipio, data_cadastro) VALUES (21, 555, 'Ivo Matos', 'F', '7788', '', 'Agricultor', 'Rio Claro', '2023-04-05'), (22, 0, 'Sem Matrícula', 'F', '', '', '', '', NULL)",
            "INSERT INTO reclamante (id, matricula, nome, tipo, rg, ie, profissao) VALUES (21, 777, 'Olga Reclamante', 'J', '', '55/66', 'Comerciante')")
    End Sub

    <Fact>
    Public Sub FichaMatriculaMostraOConsumidorNaViaPedida()
        Consumidores()
        ' Third argument chooses the complainant table and fourth the copy number, which sets both
        ' the window title and pVia.
        Dim texto = Janela(Sub() ImprimirFichaMatricula(Pai(), 21, False, 1, False, False))
        Assert.StartsWith("Ficha de Matrícula (Primeira Via)" & vbLf & "Relatório FichaMatriculaPrincipal.rpt" & vbLf & "pVia = 1", texto)
        Assert.Contains("matricula = 555 | nome = Ivo Matos |", texto)
        Assert.Contains("| profissao = Agricultor |", texto)
        Assert.Contains("| municipio = Rio Claro |", texto)

        texto = Janela(Sub() ImprimirFichaMatricula(Pai(), 21, True, 2, False, False))
        Assert.StartsWith("Ficha de Matrícula (Segunda Via)", texto)
        Assert.Contains("pVia = 2", texto)
        Assert.Contains("matricula = 777 | nome = Olga Reclamante |", texto)
        ' Matricula 0 counts as having no membership number.
        Assert.Equal("O consumidor selecionado não possui matrícula!", Unico(Sub() ImprimirFichaMatricula(Pai(), 22, False, 1, False, False)))
        Assert.Equal("O consumidor de código 99 não está cadastrado!", Unico(Sub() ImprimirFichaMatricula(Pai(), 99, False, 1, False, False)))
    End Sub

    <Fact>
    Public Sub FichaMatriculaPropostaMostraOsTresLayouts()
        Consumidores()
        ' Proposal mode yields three reports in order: front, back and proposal.
        Dim textos = Executar(Sub() ImprimirFichaMatricula(Pai(), 21, False, 1, False, True))
        Assert.Equal(3, textos.Count)
        Assert.StartsWith("Relatório FichaMatriculaPrincipal.rpt", textos(0))
        Assert.Contains("matricula = 555 | nome = Ivo Matos |", textos(0))
        ' Back page carries only the registration date, formatted as day/month/year.
        Assert.Equal("Relatório FichaMatriculaVerso.rpt" & vbLf & "pDataSubscricao = 05/04/2023" & vbLf, textos(1))
        Assert.StartsWith("Relatório FichaMatriculaProposta.rpt", textos(2))
        Assert.Contains("matricula = 555 | nome = Ivo Matos |", textos(2))
        Assert.Contains("| numero_cotas = 0 |", textos(2))
        Assert.Contains("| rg_ie = 7788", textos(2))
        Assert.Contains("| rg_ie = 55/66", Executar(Sub() ImprimirFichaMatricula(Pai(), 21, True, 1, False, True))(2))
        ' A null registration date prints a fixed placeholder date and does not fail.
        Assert.Contains("pDataSubscricao = 01/01/1900", Executar(Sub() ImprimirFichaMatricula(Pai(), 22, False, 1, False, True))(1))

        Sql("UPDATE config SET valor = 'Nada.rpt' WHERE chave = 'cooperativa.rpt.fichamatricula.verso'")
        Try
            ' A missing back-page file gives one message naming the member form, and the Finally
            ' block restores the setting.
            Assert.Equal("Não foi possível localizar o arquivo de impressão da ficha de sócio!", Unico(Sub() ImprimirFichaMatricula(Pai(), 21, False, 1, False, True)))
        Finally
            Sql("UPDATE config SET valor = 'FichaMatriculaVerso.rpt' WHERE chave = 'cooperativa.rpt.fichamatricula.verso'")
        End Try
    End Sub

    <Fact>
    Public Sub ConclusaoParcelamentoMostraNotasEParcelas()
        Sql("DELETE FROM os", "DELETE FROM os_parcela", "DELETE FROM os_parcela_nf", "DELETE FROM os_parcela_det", "DELETE FROM nss.usuarios",
            "INSERT INTO os (id, id_sub, id_uc, nome) VALUES (300, 2, 61, 'Ana Parcelada')",
            "INSERT INTO nss.usuarios (id, nome) VALUES (8, 'Caixa Um')",
            "INSERT INTO os_parcela (id, protocolo, sub_protocolo, zlc, id_usuario, valor_entrada, valor_total_divida, valor_parcelado, quantidade_parcelas, tipo_parcela) VALUES (9, 300, 2, '1234', 8, 50, 350, 300, 3, 'Boleto')",
            "INSERT INTO os_parcela_nf (id_parcela, numero_nf, mesano, valor) VALUES (9, 'NF-881', '03/2024', 350)",
            "INSERT INTO os_parcela_det (id_parcela, numero_parcela, valor) VALUES (9, 1, 100), (9, 2, 100), (9, 3, 100)")
        ' Parcel 9 links order 300/2, the cashier and one invoice with three instalments; money
        ' values show two decimals.
        Dim texto = Janela(Sub() ImprimirConclusaoParcelamento(Pai(), 9, False))
        Assert.StartsWith("Conclusão de Parcelamento de Dívidas" & vbLf & "Relatório relParcelamentoConclusao.rpt", texto)
        Assert.Contains("protocolo = 300 | sub_protocolo = 2 | id_uc = 61 | zlc = 1234 | nome = Ana Parcelada | valor_entrada = 50.00 | valor_total_divida = 350.00 | valor_parcelado = 300.00 | quantidade_parcelas = 3", texto)
        Assert.Contains("| nome_usuario = Caixa Um |", texto)
        Assert.Contains("| tipo_parcela = Boleto |", texto)
        ' Header class is fixed at 30.12.08 and the subtitle uses the parcel's protocol and
        ' sub-protocol.
        Assert.Contains("pTitulo = 30.12.08 - Parcelamento de Dívidas | psubTitulo = Protocolo:300 - 2 |", texto)
        Assert.Contains("Relatório relParcelamentoConclusaoNF" & vbLf & "id_parcela = 9 | numero_nf = NF-881 | mesano = 03/2024", texto)
        Assert.Contains("Relatório relParcalementoConclusaoParc" & vbLf & "parcela = 1 | valor = 100.00" & vbLf & "parcela = 2 | valor = 100.00" & vbLf & "parcela = 3 | valor = 100.00", texto)
        ' Unknown parcel id gives the no-records message.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirConclusaoParcelamento(Pai(), 10, False)))
    End Sub

    <Fact>
    Public Sub RequisicaoAlmoxMostraSaidaItensERegional()
        ' The doubled quote in the setor value is SQL escaping, and it prints as a single
        ' apostrophe.
        Sql("DELETE FROM almox.saida", "DELETE FROM almox.saida_det", "DELETE FROM almox.setor", "DELETE FROM almox.centro_custo", "DELETE FROM almox.regional",
            "INSERT INTO almox.setor (id, descricao) VALUES (3, 'Obras d''Água')",
            "INSERT INTO almox.centro_custo (id, descricao) VALUES (4, 'Manutenção Rede')",
            "INSERT INTO almox.regional (id, descricao) VALUES (2, 'Regional Norte')",
            "INSERT INTO almox.saida (id, protocolo, sub_protocolo, sequencia_os, id_setor, id_centro_custo, beneficiado, requisitante) VALUES (70, 123, 1, 2, 3, 4, 'Sítio Bom', 'Téo'), (71, 0, 0, 0, 3, 4, 'Sem Protocolo', ''), (72, 5, 0, 0, 3, 4, 'Sem Itens', ''), (73, 6, 0, 0, 9, 4, 'Sem Setor', '')",
            "INSERT INTO almox.saida_det (id_saida, descricao, quantidade) VALUES (70, 'Poste', 2), (70, 'Cabo', 40), (71, 'Isolador', 6), (73, 'Fio', 1)")
        ' Fourth argument picks the regional and the last one is appended to the subtitle after
        ' the regional's description.
        Dim texto = Janela(Sub() ImprimirRequisicaoMaterialAlmox(70, False, Pai(), 2, " - Obra 9"))
        Assert.StartsWith("Requisição de Materiais" & vbLf & "Relatório repRequisicao.rpt" & vbLf & "pProtocolo = 123-1/2", texto)
        Assert.Contains("| setor = Obras d'Água |", texto)
        Assert.Contains("| descr_centrocusto = Manutenção Rede | beneficiado = Sítio Bom |", texto)
        Assert.Contains("| requisitante = Téo | recebedor =  | almoxarife = Almoxarife |", texto)
        Assert.Contains("pTitulo = Requisição de Materiais | psubTitulo = Regional: Regional Norte - Obra 9 |", texto)
        ' Items come out sorted by description, not by insertion order.
        Assert.True(texto.IndexOf("descricao = Cabo") < texto.IndexOf("descricao = Poste"))
        Assert.DoesNotContain("Isolador", texto)

        texto = Janela(Sub() ImprimirRequisicaoMaterialAlmox(71, False, Pai(), 2))
        Assert.Contains("pProtocolo = " & vbLf, texto)
        Assert.Contains("descricao = Isolador", texto)
        ' Exit 72 has no items and exit 73 has an unknown setor; neither prints anything.
        Assert.Empty(Executar(Sub() ImprimirRequisicaoMaterialAlmox(72, False, Pai(), 2)))
        Assert.Empty(Executar(Sub() ImprimirRequisicaoMaterialAlmox(73, False, Pai(), 2)))
    End Sub

    <Fact>
    Public Sub AutorizacaoTransferenciaMostraDeParaDaAuditoria()
        ' Audit rows come in pairs per protocol: 'O' holds the old values and 'U' the new ones.
        Sql("DELETE FROM uc_auditoria", "DELETE FROM os", "DELETE FROM uc", "DELETE FROM consumidor", "DELETE FROM medicao.medidor",
            "INSERT INTO consumidor (id, matricula, nome) VALUES (31, 4321, 'Novo Dono')",
            "INSERT INTO uc (id, id_consumidor) VALUES (345, 31)",
            "INSERT INTO medicao.medidor (id, numero) VALUES (8, 'MD-990')",
            "INSERT INTO os (id, id_sub, id_uc, id_class_comercial, descricao_motivo) VALUES (600, 1, 345, '30.12.01', 'Venda do imóvel')",
            "INSERT INTO uc_auditoria (id_auditoria, evento_auditoria, id, protocolo, id_class_comercial, zlc, nome, id_medidor, endereco, numero, complemento, bairro) VALUES " &
            "(1, 'O', 345, 600, '30.12.01', '12', 'Velho Dono', 8, 'Rua A', '10', '', 'Centro'), (2, 'U', 345, 600, '30.12.01', '12', 'Novo Dono', 8, 'Rua A', '10', '', 'Centro'), " &
            "(5, 'O', 345, 601, '30.12.01', '12', 'Outro', 8, 'Rua A', '', '', ''), (7, 'U', 345, 601, '30.12.01', '12', 'Mais Outro', 8, 'Rua A', '', '', '')")
        Dim texto = Janela(Sub() ImprimirAutorizacaoTransferencia(345, 600, Pai()))
        Assert.StartsWith("30.12.01 - Transferência de Titularidade" & vbLf & "Relatório RelAutorizacaoTransferencia.rpt" & vbLf & "pCidadeEmpresa = Cidade Exemplo - RS" & vbLf & "pMatricula = 4321", texto)
        ' zlc is joined to the unit id with "-", and the empty complement is left out of the
        ' address.
        Assert.Contains("zlc = 12-345 | de = Velho Dono | para = Novo Dono | motivo = Venda do imóvel | numero_medidor = MD-990 | endereco = Rua A, 10, Centro", texto)
        Assert.Contains("pTitulo = 30.12.01 - Transferência de Titularidade | psubTitulo = Protocolo: 600 |", texto)
        ' Protocol 601 has audit rows but no order row, and it yields no records.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirAutorizacaoTransferencia(345, 601, Pai())))
        ' A consumer without matricula prints it blank.
        Sql("UPDATE consumidor SET matricula = NULL")
        Assert.Contains("pMatricula = " & vbLf, Janela(Sub() ImprimirAutorizacaoTransferencia(345, 600, Pai())))
    End Sub

    <Fact>
    Public Sub TransferenciaTitularidadeMostraAuditoriaDoProtocolo()
        Sql("DELETE FROM uc_auditoria",
            "INSERT INTO uc_auditoria (id_auditoria, evento_auditoria, id, protocolo, nome) VALUES (4, 'U', 51, 700, 'Depois'), (3, 'O', 51, 700, 'Antes'), (6, 'O', 52, 701, 'Outro Protocolo')")
        ' Only protocol 700's audit rows are read.
        Dim texto = Janela(Sub() ImprimirTranseferenciaTitularidade(700, Pai()))
        Assert.StartsWith("Transferência de Titularidade - Protocolo 700" & vbLf & "Relatório alteracao_cad_norsavel.rpt" & vbLf & "pImprimirAnterior = 1" & vbLf & "pCidadeDataHora = ", texto)
        Assert.Contains("id_auditoria = 3 | evento_auditoria = O | id = 51 | protocolo = 700 |", texto)
        ' Rows are ordered by id_auditoria (3 before 4) even though 4 was inserted first.
        Assert.True(texto.IndexOf("nome = Antes") < texto.IndexOf("nome = Depois"))
        Assert.DoesNotContain("Outro Protocolo", texto)
        Assert.Contains("pTitulo = 30.12.01 - Transferência de Titularidade | psubTitulo = Protocolo: 700 |", texto)
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirTranseferenciaTitularidade(702, Pai())))
    End Sub

    <Fact>
    Public Sub AutorizacaoDebitoLeATabelaPedida()
        Sql("DELETE FROM banco_uc",
            "INSERT INTO banco_uc (id, zlc, nome, descricao_banco, agencia, conta_corrente) VALUES (81, '5566', 'Edu Conta', 'Banco Rural', '0042', '12345-6')")
        ' The first argument names the table the authorization is read from.
        Dim texto = Janela(Sub() ImprimirAutorizacaoDebito("banco_uc", "81", Pai()))
        Assert.StartsWith("AUTORIZAÇÃO DE DÉBITO EM CONTA" & vbLf & "Relatório AutorizacaoDebitoCC.rpt", texto)
        Assert.Contains("zlc = 5566 | nome = Edu Conta | banco = Banco Rural | conta_corrente = 12345-6 | agencia = 0042", texto)
        Assert.Contains("pTitulo = Documento de Autorização |", texto)
        ' Missing id prints nothing and gives no message.
        Assert.Empty(Executar(Sub() ImprimirAutorizacaoDebito("banco_uc", "82", Pai())))
    End Sub

    <Fact>
    Public Sub TermoAdesaoMostraAUcComODominio()
        Sql("DELETE FROM uc",
            "INSERT INTO uc (id, id_consumidor, zlc, nome) VALUES (91, 17, '12345678', 'Gil Digital')")
        Dim texto = Unico(Sub() ImprimirTermoAdesaoRecebimentoDocumentoMeioEletronico(Pai(), "17", "91"))
        ' zlc 12345678 is shown in groups of 3, 2 and 3 digits. config_dominio is the part of the
        ' email.Endereco setting after the at sign.
        Assert.Contains("uc_id = 91 | uc_codigo = 17 | uc_zlc = 123.45.678 | uc_nome = Gil Digital | config_dominio = coop.example", texto)
        Assert.Contains("pTitulo = Termo de adesão para recebimento da fatura ou nota fiscal de energia elétrica e demais documentos por meio eletrônico. |", texto)
        Assert.Contains("Relatório rodape_retrato.rpt" & vbLf & "id = 1 |", texto)
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirTermoAdesaoRecebimentoDocumentoMeioEletronico(Pai(), "18", "91")))
        ' Blank email setting leaves the domain empty; the Finally block restores it.
        Sql("UPDATE config SET valor = '' WHERE chave = 'email.Endereco'")
        Try
            Assert.Contains("uc_nome = Gil Digital | config_dominio = " & vbLf, Unico(Sub() ImprimirTermoAdesaoRecebimentoDocumentoMeioEletronico(Pai(), "17", "91")))
        Finally
            Sql("UPDATE config SET valor = 'contato@coop.example' WHERE chave = 'email.Endereco'")
        End Try
    End Sub

    <Fact>
    Public Sub LGPDMostraCadaUcDoConsumidor()
        Sql("DELETE FROM uc", "DELETE FROM consumidor",
            "INSERT INTO consumidor (id, nome, cpf_cnpj, rg, endereco, numero, complemento, cep) VALUES (33, 'Bia Dados', '999.888.777-66', '4455', 'Rua B', '5', 'Apto 2', '96000-000'), (34, 'Caio Casa', '', '', 'Rua C', '8', '', '')",
            "INSERT INTO uc (id, id_consumidor, zlc, nome) VALUES (101, 33, '11122233', 'Casa'), (102, 33, '44455566', 'Galpão'), (103, 34, '77788899', 'Outra')")
        Dim texto = Unico(Sub() ImprimirLGPD(Pai(), "33"))
        ' Company fields come from the configuration. The address is "endereco, numero -
        ' complemento".
        Assert.Contains("uc_id = 101 | uc_codigo = 33 | uc_zlc = 111.22.233 | uc_nome = Casa | con_id = 33 | con_nome = Bia Dados | con_cpf = 999.888.777-66 | con_rg = 4455 | con_logradouro = Rua B, 5 - Apto 2 | con_cep = 96000-000 | emp_razaosocial = Cooperativa de Eletrificação Exemplo Ltda | emp_sigla = CEEX | emp_cnpj = 00.000.000/0001-00 | emp_inscriestadual = 000/0000000 | config_sac = sac@coop.example", texto)
        ' Every unit of the consumer is listed, one row each.
        Assert.Contains("uc_id = 102 | uc_codigo = 33 | uc_zlc = 444.55.566 | uc_nome = Galpão |", texto)
        Assert.DoesNotContain("Outra", texto)
        ' An empty complement drops the " - " part.
        Assert.Contains("con_logradouro = Rua C, 8 |", Unico(Sub() ImprimirLGPD(Pai(), "34")))
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirLGPD(Pai(), "35")))
    End Sub

    <Fact>
    Public Sub UCsCortadasFiltraPeriodoZlcERota()
        Sql("DELETE FROM uc",
            "INSERT INTO uc (id, zlc, nome, rota, grupo, descricao_classe, numero_medidor, numero_caixa, endereco, numero, complemento, tipo_fase, situacao, data_corte) VALUES " &
            "(111, '10120030', 'Corte Março', 4, 'B', 'Rural', 'M-1', 'CX-1', 'Linha 1', '7', '', 'Monofásico', 'C', '2024-03-10'), " &
            "(112, '20220040', 'Corte Abril', 6, 'B', 'Residencial', 'M-2', '', 'Rua 2', '9', 'Fundos', 'Trifásico', 'C', '2024-04-02'), " &
            "(113, '10120050', 'Ligada', 4, 'B', 'Rural', '', '', 'Linha 3', '1', '', '', 'L', NULL)")
        ' Only units with situacao 'C' are listed. Empty filters leave the subtitle blank.
        Dim texto = Unico(Sub() ImprimirRelatorioUCsCortadas(Pai(), "", "", "", ""))
        ' uc_nota carries the route number.
        Assert.Contains("uc_id = 111 | uc_zlc = 101.20.030 | uc_nome = Corte Março | uc_nota = 4 | uc_grupo = B | uc_descrclasse = Rural | uc_medidor = M-1 | uc_numcaixa = CX-1 | uc_endereco = Linha 1, 7 | uc_tipofase = Monofásico | uc_situaçao = C |", texto)
        Assert.Contains("uc_endereco = Rua 2, 9 - Fundos |", texto)
        Assert.DoesNotContain("Ligada", texto)
        Assert.Contains("pTitulo = Relatório UCs Cortadas | psubTitulo =  |", texto)

        texto = Unico(Sub() ImprimirRelatorioUCsCortadas(Pai(), "2024-03-01", "2024-03-31", "", ""))
        ' With both dates, the cut date must fall inside the period, and the subtitle shows it as
        ' day/month/year.
        Assert.Contains("psubTitulo = Período de 01/03/2024 até 31/03/2024 |", texto)
        Assert.Contains("Corte Março", texto)
        Assert.DoesNotContain("Corte Abril", texto)
        ' With only a start date the subtitle has no period. The zlc filter 2022 matches only unit
        ' 112.
        texto = Unico(Sub() ImprimirRelatorioUCsCortadas(Pai(), "2024-03-01", "", "2022", ""))
        Assert.Contains("Corte Abril", texto)
        Assert.DoesNotContain("Corte Março", texto)
        Assert.DoesNotContain("Período", texto)
        ' Route 4 keeps the cut unit 111. Unit 113 is also on route 4 but is not cut, so it stays
        ' out.
        texto = Unico(Sub() ImprimirRelatorioUCsCortadas(Pai(), "", "", "", "4"))
        Assert.Contains("Corte Março", texto)
        Assert.DoesNotContain("Corte Abril", texto)
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirRelatorioUCsCortadas(Pai(), "", "", "", "9")))
    End Sub
End Class
