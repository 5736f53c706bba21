Imports Relatorio.UI

''' <summary>The routines of modImpressao.vb and modImpressao.SociosSuspensoes.vb: vehicles, contract, meter, associates, suspensions, ombudsman.</summary>
Public Class CadastroTest
    ''' <summary>
    ''' Seeds three movements. Movements 1 and 2 are dated March 2024 under ordem 77, with subordens
    ''' 2 and 3, and movement 3 is dated April under ordem 88. Only movement 2 has odd = 1. Field
    ''' services exist only for movement 1 and crew rows only for movements 1 and 2, so the tests
    ''' see both filled and placeholder subreports.
    ''' </summary>
    Private Shared Sub Movimentos()
        Sql("DELETE FROM veiculos.movto_veiculo", "DELETE FROM veiculos.movto_veiculo_os", "DELETE FROM veiculos.movto_veiculo_det",
            "INSERT INTO veiculos.movto_veiculo (id, odd, tipo, indicativo, descricao_veiculo, placa, descricao_motivo_saida, data, ordem, subordem, km_saida) VALUES " &
            "(1, 0, 'Comercial', 'v12', 'Caminhão Munck', 'ABC1D23', 'Poda de árvore', '2024-03-05', '77', '2', 1500), " &
            "(2, 1, 'Obra', 'v30', 'Camionete', 'XYZ9K88', 'Ligação nova', '2024-03-06', '77', '3', 820), " &
            "(3, 0, 'Comercial', 'v40', 'Utilitário', 'JKL4M56', 'Inspeção', '2024-04-01', '88', '1', 10)",
            "INSERT INTO veiculos.movto_veiculo_os VALUES (1, '555', 'Troca de poste')",
            "INSERT INTO veiculos.movto_veiculo_det VALUES (1, 9, 'José Alves'), (2, 4, 'Rui Prado')")
    End Sub

    <Fact>
    Public Sub MovimentoVeiculosMostraOMovimentoComServicosEEquipe()
        Movimentos()
        Dim origem = Pai()
        ' The call with 0 and 1 must show exactly one text, the viewer's rendering, with no
        ' message box beside it, and only movement 1 in it.
        Dim texto = Unico(Sub() ImprimirMovimentoVeiculos(origem, 0, 1))
        ' The indicativo 'v12' comes out upper-cased and joined with the description and plate as
        ' 'V12 - Caminhão Munck (ABC1D23)'. With odd = 0, tipo_ordem shows the stored 'Comercial',
        ' and id_veiculo is empty because the seed sets none.
        Assert.Contains("id_movto = 1 | tipo_ordem = Comercial | id_veiculo =  | descricao_veiculo = V12 - Caminhão Munck (ABC1D23) | motivo_saida = Poda de árvore", texto)
        Assert.Contains("ordem = 77 | subordem = 2", texto)
        Assert.Contains("km_saida = 1500", texto)
        Assert.DoesNotContain("Camionete", texto)
        ' The header reaches the report as a data row with columns pTitulo and psubTitulo, joined
        ' by ' | ' as the stub renders rows. psubTitulo is empty in this call.
        Assert.Contains("pTitulo = Espelho de Movimentação de Veículos | psubTitulo =  |", texto)
        ' Each subreport's name is followed directly by its rows, so only movement 1's service row
        ' and crew row may appear there.
        Assert.Contains("Relatório repOrdemServico" & vbLf & "id_movto = 1 | protocolo = 555 | descricao = Troca de poste", texto)
        Assert.Contains("Relatório repColaborador" & vbLf & "id_movto = 1 | id_colaborador = 9 | nome_colaborador = José Alves", texto)
        ' After printing, the parent form must be enabled again and no waiting window may remain
        ' open.
        Assert.True(origem.Enabled)
        Assert.Empty(Application.OpenForms.OfType(Of Apoio.UI.frmAguarde))
    End Sub

    <Fact>
    Public Sub MovimentoVeiculosPorPeriodoOrdemESubordem()
        Movimentos()
        ' With 1, 0 and the March 2024 dates, movements 1 and 2 are kept and movement 3, dated 1
        ' April, is dropped.
        Dim texto = Unico(Sub() ImprimirMovimentoVeiculos(Pai(), 1, 0, New Date(2024, 3, 1), New Date(2024, 3, 31)))
        Assert.Contains("V12 - Caminhão Munck", texto)
        ' Movement 2 has odd = 1, so its tipo_ordem reads 'ODI/ODD' rather than the stored 'Obra'.
        Assert.Contains("id_movto = 2 | tipo_ordem = ODI/ODD", texto)
        Assert.DoesNotContain("Utilitário", texto)
        Assert.Contains("nome_colaborador = Rui Prado", texto)
        ' Adding ordem '77' and subordem '3' narrows March to movement 2 alone, and the subtitle
        ' gains ' :: Ordem: 77 :: Sub-Ordem: 3'.
        texto = Unico(Sub() ImprimirMovimentoVeiculos(Pai(), 1, 0, New Date(2024, 3, 1), New Date(2024, 3, 31), "77", "3"))
        Assert.Contains("V30 - Camionete (XYZ9K88)", texto)
        Assert.DoesNotContain("Caminhão", texto)
        Assert.Contains(" :: Ordem: 77 :: Sub-Ordem: 3 |", texto)
        ' No field service for movement 2: the placeholder row.
        Assert.Contains("Relatório repOrdemServico" & vbLf & "id_movto =  | protocolo = 0 | descricao = " & vbLf, texto)
        ' Movement 3 has no crew row, so repColaborador shows the placeholder with id_colaborador
        ' 0 and an empty name, as repOrdemServico did above.
        texto = Unico(Sub() ImprimirMovimentoVeiculos(Pai(), 0, 3))
        Assert.Contains("Relatório repColaborador" & vbLf & "id_movto =  | id_colaborador = 0 | nome_colaborador = " & vbLf, texto)
        ' An unknown id, and an ordem whose only movement is dated April, both end in the
        ' no-records message instead of a viewer.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirMovimentoVeiculos(Pai(), 0, 99)))
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirMovimentoVeiculos(Pai(), 1, 0, New Date(2024, 3, 1), New Date(2024, 3, 31), "88")))
    End Sub

    <Fact>
    Public Sub ContratoNovaLigacaoComEmpresaZlcEMatricula()
        ' Unit 5 belongs to consumer 40, whose matricula is 7788. The company's bairro Centro and
        ' the unit's bairro Jardim differ, so the test can tell the two columns apart.
        Sql("DELETE FROM melrelia.uc", "DELETE FROM melrelia.consumidor", "DELETE FROM melrelia.empresa", "DELETE FROM uc",
            "INSERT INTO melrelia.empresa (id, razao_social, bairro, cidade, uf, cnpj) VALUES (1, 'Cooperativa Sul', 'Centro', 'Vale Verde', 'RS', '11.222.333/0001-44')",
            "INSERT INTO melrelia.consumidor (id, matricula) VALUES (40, 7788)",
            "INSERT INTO melrelia.uc (id, id_consumidor, zlc, nome, cpf_cnpj, endereco, numero, bairro) VALUES (5, 40, '12345678901', 'Lia Martins', '123.456.789-00', 'Rua das Flores', '45', 'Jardim')")
        Dim texto = Unico(Sub() ImprimirContratoNovaLigacao(Pai(), False, 5))
        Assert.Contains("pBairroEmpresa = Centro", texto)
        ' The 11-digit zlc 12345678901 is split into 3, 2 and 6 digits as 123.45.678901.
        Assert.Contains("pZLC = 123.45.678901", texto)
        Assert.Contains("pMatricula = 7788", texto)
        ' rg, ie and complemento are not seeded; they still render as columns, with empty values.
        Assert.Contains("nome = Lia Martins | cpf_cnpj = 123.456.789-00 | rg =  | ie =  | endereco = Rua das Flores | numero = 45 | complemento =  | bairro = Jardim | bairro_empresa = Centro", texto)
        Assert.Contains("nome_empresa = Cooperativa Sul | cidade_empresa = Vale Verde | uf_empresa = RS | cnpj_empresa = 11.222.333/0001-44", texto)
        ' Unit 6 does not exist, so the no-records message is expected.
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirContratoNovaLigacao(Pai(), False, 6)))
        ' With 'sem_tabela' as the fourth argument, the routine is expected to report a query
        ' error rather than the no-records message.
        Assert.Equal("Erro ao consultar!", Unico(Sub() ImprimirContratoNovaLigacao(Pai(), False, 5, "sem_tabela")))
    End Sub

    ''' <summary>
    ''' Unit 21 has meter 31 with all its data. Unit 22 points at id_medidor 0, which no meter row
    ''' has, and it also has an empty zlc and a NULL celular.
    ''' </summary>
    Private Shared Sub Unidades()
        Sql("DELETE FROM uc", "DELETE FROM medicao.medidor",
            "INSERT INTO medicao.medidor (id, numero, descricao_fabricante, modelo, const_kwh, ultima_leitura_kwh, lacre_medidor) VALUES (31, 'M-900', 'Eletra', 'E22', 2, 4512, 'L-77')",
            "INSERT INTO uc (id, nome, zlc, endereco, bairro, cidade, id_classe, descricao_classe, rota, sequencia, telefone, celular, id_medidor, numero_medidor) VALUES " &
            "(21, 'Otávio Reis', '55566677788', 'Linha Nova', 'Interior', 'Vale Verde', '2', 'Rural', 4, 120, '3333-1000', '99999-2000', 31, 'M-900'), " &
            "(22, 'Paula Neri', '', 'Rua B', 'Centro', 'Vale Verde', '1', 'Residencial', 4, 121, '3333-1001', NULL, 0, NULL)")
    End Sub

    <Fact>
    Public Sub TrocaDeMedidorMostraAUnidadeESeuMedidor()
        Unidades()
        ' For unit 21 with protocol '500' and sub '2', the service description is fixed text and
        ' the subtitle joins the two as 'Protocolo - 500 / 2'.
        Dim texto = Unico(Sub() ImprimirRegistroDeAcompanhamentoDeServicoDeTrocaDeMedidor(Pai(), 21, "500", "2"))
        Assert.Contains("pDescricaoServico = 30.10 - TROCA DE MEDIDOR", texto)
        Assert.Contains("nome = Otávio Reis | endereco = Linha Nova", texto)
        Assert.Contains("telefone = 3333-1000 | id_medidor = 31 | marca_medidor = Eletra | modelo_medidor = E22 | numero_medidor = M-900", texto)
        Assert.Contains("constante_medidor = 2 | ultima_leitura_medidor = 4512 | lacre_medidor = L-77", texto)
        Assert.Contains("pTitulo = Registro de Acompanhamento de Troca de Medidor | psubTitulo = Protocolo - 500 / 2 |", texto)
        texto = Unico(Sub() ImprimirRegistroDeAcompanhamentoDeServicoDeTrocaDeMedidor(Pai(), 22, "501", "1"))
        Assert.Contains("nome = Paula Neri", texto)
        ' Unit 22 still prints although no meter matches its id_medidor 0. The meter columns come
        ' out empty, and so does id_medidor itself.
        Assert.Contains("telefone = 3333-1001 | id_medidor =  | marca_medidor =  |", texto)
        ' For an unknown unit this routine shows nothing at all, neither a viewer nor a message.
        ' Executar therefore returns an empty list, where other routines give 'Sem registros para
        ' imprimir!'.
        Assert.Empty(Executar(Sub() ImprimirRegistroDeAcompanhamentoDeServicoDeTrocaDeMedidor(Pai(), 99, "1", "1")))
    End Sub

    <Fact>
    Public Sub PadronizacaoMedicaoMostraAUnidadeComOPrazo()
        Unidades()
        ' The unit id is passed as text, then the deadline 15 and protocol 500 with sub 2. pPrazo
        ' carries the 15, and the subtitle reads 'Protocolo: 500 - 2'.
        Dim texto = Unico(Sub() ImprimirPadronizacaoMedicao("21", Pai(), 15, 500, 2))
        Assert.Contains("pPrazo = 15", texto)
        ' telefone1 and telefone2 take the unit's telefone and celular. telefone3 has no seeded
        ' source and is empty, and classe shows the id_classe '2'.
        Assert.Contains("nome = Otávio Reis | id_uc = 21 | zlc = 55566677788 | endereco = Linha Nova | bairro = Interior | cidade = Vale Verde | classe = 2 | descricao_classe = Rural | rota = 4 | sequencia = 120 | telefone1 = 3333-1000 | telefone2 = 99999-2000 | telefone3 =  | numero_medidor = M-900", texto)
        Assert.Contains("pTitulo = 30.13.05 - Padronização em Medição | psubTitulo = Protocolo: 500 - 2 |", texto)
        Assert.Equal("Sem registros para imprimir!", Unico(Sub() ImprimirPadronizacaoMedicao("99", Pai(), 15, 500, 2)))
    End Sub

    ''' <summary>
    ''' Consumers 10 to 12 are associates and 13 is not, and each is tied to billing through
    ''' consreg_fatwin 100 to 103. Consumer 100 has a bill paid on 10 Jan plus a row with flgst 'C'.
    ''' Consumer 101 has an open January bill. Consumer 102 has a January bill paid on 20 Feb and an
    ''' open 202403 bill. Consumer 103 has no bills.
    ''' </summary>
    Private Shared Sub Socios()
        Sql("DELETE FROM consumidor", "DELETE FROM fatwin.nf",
            "INSERT INTO consumidor (matricula, nome, cpf_cnpj, rg, endereco, bairro, municipio, uf, cep, telefone, estado_civil, sexo, descricao_nacionalidade, profissao, nome_pai, nome_mae, associado, consreg_fatwin) VALUES " &
            "(10, 'Zeca Moura', '111.111.111-11', '1010', 'Rua A, 1', 'Centro', 'Vale Verde', 'RS', '95000-000', '3333-0010', 'Casado', 'M', 'Brasileira', 'Agricultor', 'Rui Moura', 'Ana Moura', 1, 100), " &
            "(11, 'Ana Lopes', '222.222.222-22', '2020', 'Rua B, 2', 'Interior', 'Vale Verde', 'RS', '95000-001', '3333-0011', 'Solteira', 'F', 'Brasileira', 'Professora', 'Luiz Lopes', 'Rita Lopes', 1, 101), " &
            "(12, 'Beto Sá', '333.333.333-33', '3030', 'Rua C, 3', 'Centro', 'Vale Verde', 'RS', '95000-002', '3333-0012', 'Casado', 'M', 'Brasileira', 'Pedreiro', '', '', 1, 102), " &
            "(13, 'Caio Dias', '444.444.444-44', '4040', 'Rua D, 4', 'Centro', 'Vale Verde', 'RS', '95000-003', '3333-0013', 'Casado', 'M', 'Brasileira', 'Motorista', '', '', 0, 103)",
            "INSERT INTO fatwin.nf (cons_id, anomes_fat, flgst, datapag) VALUES (100, 202401, 'P', '2024-01-10'), (101, 202401, 'A', NULL), (102, 202401, 'P', '2024-02-20'), (102, 202403, 'A', NULL), (100, 202401, 'C', NULL)")
    End Sub

    <Fact>
    Public Sub SocioEnderecoRodaOSqlDoChamador()
        Socios()
        ' The caller's SQL runs as given, so the rows keep its ORDER BY nome: Ana, Beto, Zeca.
        Dim texto = Unico(Sub() ImprimirSocioEndereco(Pai(), "SELECT matricula, nome, endereco FROM consumidor WHERE associado = 1 ORDER BY nome"))
        Assert.Contains("matricula = 11 | nome = Ana Lopes | endereco = Rua B, 2" & vbLf & "matricula = 12 | nome = Beto Sá | endereco = Rua C, 3" & vbLf & "matricula = 10 | nome = Zeca Moura", texto)
        Assert.DoesNotContain("Caio", texto)
        Assert.Contains("pTitulo = Sócios |", texto)
        ' A column that does not exist makes the query fail, and 'Erro ao consultar!' is expected.
        Assert.Equal("Erro ao consultar!", Unico(Sub() ImprimirSocioEndereco(Pai(), "SELECT nada FROM consumidor")))
    End Sub

    <Fact>
    Public Sub SocioVotacaoMarcaOsAssociadosComRestricao()
        Socios()
        ' Ana's January bill is still open, and Beto's was paid on 20 Feb, after the 31 Jan 2024
        ' date; both are expected to be marked. Zeca, who paid on 10 Jan, is expected unmarked
        ' despite his 'C' row. Caio, not an associate, is absent.
        Dim texto = Unico(Sub() ImprimirSocioVotacao(Pai(), True, 1, New Date(2024, 1, 31), False, "202402"))
        Assert.Contains("pTitulo = Lista de Presença |", texto)
        Assert.Contains("matricula = 11 | cpf_cnpj = 222.222.222-22 | rg = 2020 | nome = Ana Lopes | data_nascimento =  | restricao = ** Associado com Restrições **" & vbLf &
                        "matricula = 12 | cpf_cnpj = 333.333.333-33 | rg = 3030 | nome = Beto Sá | data_nascimento =  | restricao = ** Associado com Restrições **" & vbLf &
                        "matricula = 10 | cpf_cnpj = 111.111.111-11 | rg = 1010 | nome = Zeca Moura | data_nascimento =  | restricao = " & vbLf, texto)
        Assert.DoesNotContain("Caio", texto)
        ' With False, 0 and 29 Feb 2024, Ana, still unpaid, is expected to be left out rather than
        ' marked. Beto, paid on 20 Feb, and Zeca appear unmarked, in matricula order rather than
        ' by nome. Beto's open 202403 bill does not mark him when '202402' is given.
        texto = Unico(Sub() ImprimirSocioVotacao(Pai(), False, 0, New Date(2024, 2, 29), False, "202402"))
        Assert.Contains("matricula = 10 | cpf_cnpj = 111.111.111-11 | rg = 1010 | nome = Zeca Moura | data_nascimento =  | restricao = " & vbLf &
                        "matricula = 12 | cpf_cnpj = 333.333.333-33 | rg = 3030 | nome = Beto Sá | data_nascimento =  | restricao = " & vbLf, texto)
        Assert.DoesNotContain("Ana Lopes", texto)
        Try
            ' An empty integracao.bd.fatwin setting must stop the routine with its own message.
            ' The Finally block puts 'fatwin' back so that later tests still reach the billing
            ' database.
            Sql("UPDATE config SET valor = '' WHERE chave = 'integracao.bd.fatwin'")
            Assert.Equal("Configuração do Faturamento ausente!", Unico(Sub() ImprimirSocioVotacao(Pai(), True, 0, New Date(2024, 1, 31))))
        Finally
            Sql("UPDATE config SET valor = 'fatwin' WHERE chave = 'integracao.bd.fatwin'")
        End Try
    End Sub

    <Fact>
    Public Sub SuspensoesAutomaticasMostraORecordsetDoChamador()
        Unidades()
        ' The caller opens the Recordset itself, and the routine is expected to print it as given,
        ' including unit 22's empty zlc.
        Dim rst As New ADODB.Recordset
        Assert.True(Modulos.classMySQL.Consultar("SELECT id, nome, zlc FROM uc ORDER BY id", rst))
        Dim texto = Unico(Sub() ImprimirSuspensoesAutomaticas(rst, Pai()))
        Assert.Contains("id = 21 | nome = Otávio Reis | zlc = 55566677788" & vbLf & "id = 22 | nome = Paula Neri | zlc = " & vbLf, texto)
        Assert.Contains("pTitulo = Lista de Suspensão Automática |", texto)
    End Sub

    <Fact>
    Public Sub SuspensoesAbertasRodaOSqlDoChamador()
        Unidades()
        Dim texto = Unico(Sub() ImprimirSuspensoesAbertas("SELECT id, nome, rota FROM uc WHERE id = 22", Pai()))
        Assert.Contains("id = 22 | nome = Paula Neri | rota = 4", texto)
        Assert.DoesNotContain("Otávio", texto)
        Assert.Contains("pTitulo = Lista de Suspensões por Inadimplencia em Abertas |", texto)
        ' Unlike ImprimirSocioEndereco, a failing query here gives 'Nenhum dado encontrado'.
        Assert.Equal("Nenhum dado encontrado", Unico(Sub() ImprimirSuspensoesAbertas("SELECT nada FROM uc", Pai())))
    End Sub

    <Fact>
    Public Sub FichaSocioDeTodosDeUmEEmBrancoParaMatriculaDesconhecida()
        Socios()
        ' With no matricula, every associate gets a form: Zeca and Ana appear, and Caio, who is
        ' not an associate, does not.
        Dim texto = Unico(Sub() ImprimirFichaSocio(Pai()))
        Assert.Contains("matricula = 10 | nome = Zeca Moura | cpf = 111.111.111-11 | rg = 1010 | endereco = Rua A, 1 | bairro = Centro | cidade = Vale Verde | estado = RS | cep = 95000-000 | fone = 3333-0010", texto)
        Assert.Contains("estado_civil = Casado | sexo = M | nacionalidade = Brasileira | profissao = Agricultor | nome_pai = Rui Moura | nome_mae = Ana Moura", texto)
        Assert.Contains("nome = Ana Lopes", texto)
        Assert.DoesNotContain("Caio", texto)
        ' psubTitulo reads 'Livro: ' with nothing after it.
        Assert.Contains("pTitulo = Ficha de Associado | psubTitulo = Livro:  |", texto)
        texto = Unico(Sub() ImprimirFichaSocio(Pai(), False, "11"))
        Assert.Contains("matricula = 11 | nome = Ana Lopes", texto)
        Assert.DoesNotContain("Zeca", texto)
        ' Not an associate, or no such matricula: the blank form with its header.
        For Each matricula In {"13", "99"}
            texto = Unico(Sub() ImprimirFichaSocio(Pai(), False, matricula))
            ' The blank line right after the report's name shows that the main report renders no
            ' parameters, formulas or rows. The first thing after it is the cab_retrato subreport,
            ' so the title checked next must come from a subreport.
            Assert.StartsWith("Relatório relFichaSocio.rpt" & vbLf & vbLf & "[Sub-relatório] Relatório cab_retrato.rpt", texto)
            Assert.Contains("pTitulo = Ficha de Associado | psubTitulo = Livro:  |", texto)
            Assert.DoesNotContain("matricula =", texto)
        Next
    End Sub

    <Fact>
    Public Sub ReclamacaoOuvidoriaComSuasOrdens()
        ' Complaint 7 has two orders, with sequences 4 and 5. Complaint 8 has no orders and an
        ' empty conclusao.
        Sql("DELETE FROM ouvidoria", "DELETE FROM ouvidoria_os",
            "INSERT INTO ouvidoria (id, protocolo, protocolo_sub, id_classificacao_comercial, descricao_classificacao_comercial, descricao_ouvidoria_origem, nome_consumidor, conclusao, procedente) VALUES " &
            "(7, 300, 1, '50.01', 'Reclamação de atendimento', 'Telefone', 'Marta Luz', 'Atendida com visita', 1), (8, 301, 2, '50.02', 'Demora', 'Site', 'Nei Rosa', '', 0)",
            "INSERT INTO ouvidoria_os VALUES (7, 900, 1, 4), (7, 901, 3, 5)")
        Dim texto = Unico(Sub() ImprimirReclamacaoOuvidoria(Pai(), 7))
        Assert.Contains("id = 7 | protocolo = 300 | protocolo_sub = 1 | conclusao = Atendida com visita | descricao_ouvidoria_origem = Telefone | id_classificacao_comercial = 50.01 | descricao_classificacao_comercial = Reclamação de atendimento | nome_consumidor = Marta Luz", texto)
        ' Each order gives a row of its own that repeats the complaint's columns, with the order's
        ' sequence, protocolo and sub after procedente.
        Assert.Contains("procedente = 1 | os_sequencia = 4 | os_protocolo = 900 | os_protocolo_sub = 1", texto)
        Assert.Contains("os_sequencia = 5 | os_protocolo = 901 | os_protocolo_sub = 3", texto)
        ' The title takes id_classificacao_comercial, and the subtitle joins protocolo 300, sub 1
        ' and id 7.
        Assert.Contains("pTitulo = Atendimento Ouvidoria: 50.01 | psubTitulo = Protocolo: 300/1 - Sequência: 7 |", texto)
        texto = Unico(Sub() ImprimirReclamacaoOuvidoria(Pai(), 8))
        Assert.Contains("nome_consumidor = Nei Rosa", texto)
        ' Without orders the complaint still prints once, with the order columns shown as 0.
        Assert.Contains("os_sequencia = 0 | os_protocolo = 0 | os_protocolo_sub = 0", texto)
        ' An unknown id shows nothing, neither a viewer nor a message.
        Assert.Empty(Executar(Sub() ImprimirReclamacaoOuvidoria(Pai(), 99)))
    End Sub
End Class
