' Builds Crystal Reports documents for registration paperwork and shows them in an
' Apoio.UI.frmRelatorio viewer over the calling form: material donation terms, membership forms,
' installment conclusions, warehouse requisitions, ownership transfers and direct-debit
' authorizations. Each routine builds a MySQL query by string concatenation and runs it through
' classMySQL.Consultar into an ADODB Recordset. It then loads a .rpt file from the "rel" folder
' under the application directory. Next it binds the recordset to the report, and in most routines
' fills a header subreport from classPrincipal.GetCabecalhoRelatorio. Most failures are reported
' through message boxes, though some paths simply return without showing anything.
Imports Apoio
Imports System.Windows.Forms
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports ADODB
Imports Apoio.UI
Imports Modulos

Partial Public Module modImpressao

    ''' <summary>
    ''' Prints the material donation term for a new-connection UC. pNome_Rpt is only a file name,
    ''' resolved under the "rel" folder. The report layout must match the column set of whichever
    ''' query branch runs below.
    ''' </summary>
    Public Sub ImprimirTermoDoacaoDeMateriais(ByVal pFormOrigem As Form, ByVal pProtocolo As String, ByVal pSubProtocolo As String, ByVal pId_UC As Double, ByVal pNome_Rpt As String)
        Dim Rpt As New ReportDocument
        Dim sComando As String = ""
        Dim rs As New Recordset

        ' Company 204 gets a richer query that joins the service order (os) to bring the protocol,
        ' donation flags and the name of the user who opened the order. Every other company gets
        ' only the basic contact fields of the UC, looked up by id.
        If classPrincipal.intIdEmpresa = 204 Then
            sComando = "select uc_nova_ligacao.nome, data, cpf_cnpj as cpf, rg, endereco, bairro,"
            sComando = sComando & "concat(os.id,'-',os.id_sub) protocolo,"
            sComando = sComando & " orgao_expedicao orgao,"
            sComando = sComando & " descricao_nacionalidade nacionalidade,"
            sComando = sComando & " estado_civil,"
            ' MySQL IF yields 'S' only when the flag equals 1. A 0 or NULL flag yields 'N',
            ' because a NULL comparison counts as false.
            sComando = sComando & " if(doacao_material_ramal=1,'S','N') ramal,"
            sComando = sComando & " if(doacao_material_padrao=1,'S','N') padrao,"
            sComando = sComando & " if(doacao_material_kit=1,'S','N') kit,"
            sComando = sComando & " (select nss.usuarios.nome from nss.usuarios where nss.usuarios.id=os.id_usuario) as usuario"
            ' Val turns the protocol strings into numbers, so "1532" becomes 1532 and a
            ' non-numeric text becomes 0. A 0 matches no os row, and the user then sees "Sem
            ' registros".
            sComando = sComando & " from uc_nova_ligacao,os where uc_nova_ligacao.id=" & pId_UC & " and os.id_uc=uc_nova_ligacao.id and os.id=" & Val(pProtocolo) & " and os.id_sub=" & Val(pSubProtocolo)
        Else
            sComando = "SELECT nome,cpf_cnpj cpf,rg,endereco,cidade,bairro,cep,telefone from uc_nova_ligacao where id=" & pId_UC
        End If

        If classMySQL.Consultar(sComando, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    ' For pNome_Rpt = "termo.rpt" the path is "<app folder>\rel\termo.rpt". A
                    ' missing file ends the routine after the message, without opening a viewer.
                    Rpt.Load(My.Application.Info.DirectoryPath & "\rel\" & pNome_Rpt)
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `" & pNome_Rpt & "`!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Exit Sub
                End Try

                ' Only the non-204 layout binds a header to its first subreport, by index. The 204
                ' layout is bound without touching any subreport.
                If classPrincipal.intIdEmpresa <> 204 Then
                    Rpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("30.01 - Nova Ligação", "Protocolo:" & pProtocolo & " - " & pSubProtocolo, ""))
                End If
                Rpt.SetDataSource(rs)

                ' Opened non-modally and owned by pFormOrigem. fecharTelaOrigem is False, so the
                ' calling form is not asked to close.
                With New Apoio.UI.frmRelatorio
                    .Text = "Termo de Doação de Materiais"
                    .cryRpt = Rpt
                    .fecharTelaOrigem = False
                    .Show(pFormOrigem)
                    .BringToFront()
                End With
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Prints the membership form of a consumer or a complainant. It has two modes. A single
    ''' principal report, with a via number, is shown only when the person has a matricula. In
    ''' proposal mode, three reports are shown modally one after another.
    ''' </summary>
    Public Sub ImprimirFichaMatricula(ByVal pFormOrigem As Form, ByVal pIdConsumidor As Integer, ByVal pReclamante As Boolean, ByVal pVia As Integer, ByVal pFechaTela As Boolean, ByVal pProposta As Boolean)
        Dim lMatricula As Long = 0
        Dim dDataCadastro As Date = DateValue("01/01/1900")
        Dim sComando As String = ""
        Dim rs As New Recordset
        ' The three report file names come from configuration. An empty or wrong name makes Load
        ' throw inside the Try below, and that ends in the "file not found" message.
        Dim sRptPrincipal As String = classPrincipal.GetConfig("cooperativa.rpt.fichamatricula.principal", "", "", "")
        Dim sRptVerso As String = classPrincipal.GetConfig("cooperativa.rpt.fichamatricula.verso", "", "", "")
        Dim sRptProposta As String = classPrincipal.GetConfig("cooperativa.rpt.fichamatricula.proposta", "", "", "")
        Dim RptPrincipal As New ReportDocument
        Dim RptVerso As New ReportDocument
        Dim RptProposta As New ReportDocument
        Dim frm As New Apoio.UI.frmRelatorio

        If Not pProposta Then
            sComando = "SELECT `matricula`, `nome`, `data_nascimento`, `estado_civil`, `profissao`, `descricao_nacionalidade`, `cpf_cnpj`, `endereco`, `numero`, `complemento`, `bairro`, `municipio`, `uf`, `cep`, `data_cadastro` "
        Else
            ' The proposal query adds zero-valued placeholder columns for quota count and total,
            ' which the proposal layout expects. It returns RG for tipo 'F' and IE for any other
            ' type, in a single rg_ie column.
            sComando = "SELECT `matricula`, `nome`, `data_nascimento`, `estado_civil`, `profissao`, `descricao_nacionalidade`, `endereco`, `numero`, `bairro`, `municipio`, `uf`, 0 AS `numero_cotas`, 0.0 AS `valor_total_cotas`, `data_cadastro`, `cpf_cnpj`, IF(`tipo` = 'F', `rg`, `ie`) AS `rg_ie` "
        End If

        ' The same column list is read from either the reclamante or the consumidor table. The id
        ' must therefore refer to the table chosen by pReclamante.
        If pReclamante Then
            sComando = sComando & "FROM `reclamante` "
        Else
            sComando = sComando & "FROM `consumidor` "
        End If
        sComando = sComando & "WHERE `id` = " & pIdConsumidor & " "

        If classMySQL.Consultar(sComando, rs, True, True) Then
            If rs.RecordCount > 0 Then
                ' A NULL matricula becomes 0, which later blocks the non-proposal print.
                lMatricula = IIf(IsDBNull(rs.Fields("matricula").Value), 0, rs.Fields("matricula").Value)
                ' A NULL registration date falls back to 01/01/1900. The string is converted to
                ' Date on assignment.
                dDataCadastro = IIf(IsDBNull(rs.Fields("data_cadastro").Value), "01/01/1900", rs.Fields("data_cadastro").Value)

                Try
                    If Not pProposta Then
                        If lMatricula > 0 Then
                            With RptPrincipal
                                .Load(My.Application.Info.DirectoryPath & "\rel\" & sRptPrincipal)
                                .SetDataSource(rs)
                                ' pVia feeds the report parameter as is. The title below says
                                ' "Primeira Via" only for 1, and "Segunda Via" for any other
                                ' value.
                                .SetParameterValue("pVia", pVia)
                            End With

                            With frm
                                .Text = "Ficha de Matrícula (" & IIf(pVia = 1, "Primeira Via", "Segunda Via") & ")"
                                .cryRpt = RptPrincipal
                                .fecharTelaOrigem = pFechaTela
                                .Show(pFormOrigem)
                                .BringToFront()
                                .Select()
                            End With
                        Else
                            ' The proposal branch below has no matricula check. Only the plain
                            ' form needs a matricula.
                            MsgBox("O consumidor selecionado não possui matrícula!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, classPrincipal.strTituloMensagem)
                        End If
                    Else
                        RptPrincipal.Load(My.Application.Info.DirectoryPath & "\rel\" & sRptPrincipal)
                        RptVerso.Load(My.Application.Info.DirectoryPath & "\rel\" & sRptVerso)
                        RptProposta.Load(My.Application.Info.DirectoryPath & "\rel\" & sRptProposta)

                        ' The back page gets no data source, only the subscription date, formatted
                        ' as dd/MM/yyyy. For 05/03/2021, that is "05/03/2021".
                        RptVerso.SetParameterValue("pDataSubscricao", Format(dDataCadastro, "dd/MM/yyyy"))
                        RptPrincipal.SetDataSource(rs)
                        RptProposta.SetDataSource(rs)

                        With frm
                            frm = New Apoio.UI.frmRelatorio
                            .cryRpt = RptPrincipal
                            ' ShowDialog blocks until the viewer closes. The principal, back and
                            ' proposal pages are therefore displayed strictly in that order.
                            .ShowDialog(pFormOrigem)

                            frm = New Apoio.UI.frmRelatorio
                            .cryRpt = RptVerso
                            .ShowDialog(pFormOrigem)

                            frm = New Apoio.UI.frmRelatorio
                            .cryRpt = RptProposta
                            .ShowDialog(pFormOrigem)
                        End With
                    End If
                Catch ex As Exception
                    ' Any exception in this Try ends up with this same message, including one from
                    ' SetDataSource or from showing the form, not only from Load.
                    MsgBox("Não foi possível localizar o arquivo de impressão da ficha de sócio!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, classPrincipal.strTituloMensagem)
                End Try
            Else
                ' The query succeeded but found no row with this id in the chosen table.
                MsgBox("O consumidor de código " & pIdConsumidor & " não está cadastrado!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, classPrincipal.strTituloMensagem)
            End If
        Else
            MsgBox("Ocorreu um erro ao pesquisar os dados do consumidor!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, classPrincipal.strTituloMensagem)
        End If
    End Sub

    ''' <summary>
    ''' Prints the conclusion of a debt installment agreement. It binds a main record plus
    ''' subreports for the related invoices and for the per-installment values.
    ''' </summary>
    Public Sub ImprimirConclusaoParcelamento(ByVal pFormOrigem As Form, ByVal id_parcelamento As Double, ByVal pFechaTela As Boolean)
        Dim Rpt As New ReportDocument
        Dim sComando As String = ""
        Dim rs As New Recordset
        Dim rsNF As New Recordset
        Dim rsParcelas As New Recordset

        ' os_parcela links to its service order through protocolo = os.id and sub_protocolo =
        ' os.id_sub. nome_usuario is looked up with os_parcela.id_usuario, while the id_usuario
        ' column itself is taken from os.
        sComando = "SELECT       `os_parcela`.`protocolo`" & _
                   "     , `os_parcela`.`sub_protocolo`" & _
                   "     , `os`.`id_uc`" & _
                   "     , `os_parcela`.`zlc`" & _
                   "     , `os`.`nome`" & _
                   "     , `os_parcela`.`valor_entrada`" & _
                   "     , `os_parcela`.`valor_total_divida`" & _
                   "     , `os_parcela`.`valor_parcelado`" & _
                   "     , `os_parcela`.`quantidade_parcelas`" & _
                   "     , `os`.`id_usuario`" & _
                   "     , `os`.`data_hora_usuario`" & _
                   "     , (SELECT `nome` FROM `nss`.`usuarios` WHERE `nss`.`usuarios`.`id` = `os_parcela`.`id_usuario`) `nome_usuario`" & _
                   "     , `os`.`data` `data_solicitacao`" & _
                   "     , `os`.`data_conclusao`" & _
                   "     , `os_parcela`.`tipo_parcela`" & _
                   "     , `os_parcela`.`titular_cartao`" & _
                   "     , `os_parcela`.`numero_cartao`" & _
                   "  FROM `os_parcela`, `os`" & _
                   " WHERE `os_parcela`.`protocolo` = `os`.`id`" & _
                   "    AND `os_parcela`.`sub_protocolo` = `os`.`id_sub`" & _
                   "    AND `os_parcela`.`id` = " & id_parcelamento

        If classMySQL.Consultar(sComando, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    Rpt.Load(My.Application.Info.DirectoryPath & "\rel\relParcelamentoConclusao.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `relParcelamentoConclusao.rpt`!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Exit Sub
                End Try

                ' The header subtitle uses the first row. For protocol 1532 and sub-protocol 2 it
                ' reads "Protocolo:1532 - 2".
                Rpt.Subreports("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio("30.12.08 - Parcelamento de Dívidas", "Protocolo:" & rs.Fields("protocolo").Value.ToString & " - " & rs.Fields("sub_protocolo").Value.ToString, ""))

                ' The invoice subreport is bound only when its query succeeds. An empty result is
                ' still bound, so the subreport just prints no rows.
                If classMySQL.Consultar("SELECT * FROM `os_parcela_nf` WHERE `id_parcela` = " & id_parcelamento, rsNF, True, True) Then
                    Rpt.Subreports("relParcelamentoConclusaoNF").SetDataSource(rsNF)
                End If

                ' numero_parcela is aliased to parcela, the field name the installment subreport
                ' reads.
                If classMySQL.Consultar("SELECT `numero_parcela` `parcela`, `valor` FROM `os_parcela_det` WHERE `id_parcela` = " & id_parcelamento, rsParcelas, True, True) Then
                    Rpt.Subreports("relParcalementoConclusaoParc").SetDataSource(rsParcelas)
                End If

                ' The main data source is bound after the subreports. The viewer then shows the
                ' call's own window title and closes the origin form according to pFechaTela.
                Rpt.SetDataSource(rs)

                With New Apoio.UI.frmRelatorio
                    .cryRpt = Rpt
                    .Text = "Conclusão de Parcelamento de Dívidas"
                    .fecharTelaOrigem = pFechaTela
                    .Show(pFormOrigem)
                    .BringToFront()
                    .Select()
                End With
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End If
    End Sub

#Region "Impressão de requisição para almoxarifado"
    ''' <summary>
    ''' Prints a warehouse material requisition from the warehouse database (strBD_Almox).
    ''' pSubTitulo is appended directly after the regional name in the header. The routine returns
    ''' silently when data is missing.
    ''' </summary>
    Public Sub ImprimirRequisicaoMaterialAlmox(ByVal id As Double, ByVal pFecharJanela As Boolean, ByVal pFormOrigem As Form, ByVal pRegional As Integer, Optional ByVal pSubTitulo As String = "")

        Dim Rpt As New ReportDocument
        Dim sComando As String = ""
        Dim sComando2 As String = ""
        Dim rs As New Recordset
        Dim rs2 As New Recordset
        Dim strProtocolo As String = ""

        sComando = "SELECT setor.descricao as sDescr,centro_custo.descricao as cDescr FROM " & classPrincipal.strBD_Almox & ".saida," & classPrincipal.strBD_Almox & ".setor," & classPrincipal.strBD_Almox & ".centro_custo WHERE saida.id=" & id & " AND setor.id=saida.id_setor  AND centro_custo.id=saida.id_centro_custo"
        ' This first query only resolves the sector and cost-center descriptions. It exits quietly
        ' if the query fails or the saida has no matching sector or cost center.
        If Not classMySQL.Consultar(sComando, rs, True, True) OrElse rs.RecordCount = 0 Then Exit Sub

        ' The two descriptions and the configured warehouse-keeper name are embedded as quoted
        ' literal columns. Concatenating with "" turns a DBNull into an empty string before it is
        ' escaped.
        sComando = "SELECT `id`, protocolo,sub_protocolo,sequencia_os,`data_requisicao`, `almox`, `natureza`, '" & EscaparTextoSQL(rs.Fields("sDescr").Value & "") & "' AS `setor`, `id_orcamento`, `ordem`, `subordem`," & _
                        " `conta_deb`, '" & EscaparTextoSQL(rs.Fields("cDescr").Value & "") & "' AS `descr_centrocusto`, `beneficiado`, `endereco`, `descricao`, `numero_circuito`, " & _
                        "`chave`, `numero_ligacao`, `requisitante`, `recebedor`, '" & EscaparTextoSQL(classPrincipal.GetConfig("empresa.Almoxarife", Nothing, "", "") & "") & "' AS `almoxarife`, `posto_transformador`," & _
                        "`ponto_orcamento` "
        sComando = sComando & "FROM " & classPrincipal.strBD_Almox & ".`saida` "
        sComando = sComando & "WHERE `id` = " & id & " "
        ' The recordset is closed so it can be reused for the main query.
        rs.Close()

        sComando2 = "SELECT * "
        sComando2 = sComando2 & "FROM " & classPrincipal.strBD_Almox & ".`saida_det` "
        sComando2 = sComando2 & "WHERE `id_saida` = " & id & " "
        sComando2 = sComando2 & " order by `descricao`"

        If classMySQL.Consultar(sComando, rs, True, True) And classMySQL.Consultar(sComando2, rs2, True, True) Then
            If rs.RecordCount > 0 And rs2.RecordCount > 0 Then
                Try
                    Rpt.Load(My.Application.Info.DirectoryPath & "\rel\repRequisicao.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `repRequisicao.rpt`!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Exit Sub
                End Try

                ' The requisition is tied to a protocol only when protocolo is positive. Protocol
                ' 1532, sub 2 and sequence 3 give "1532-2/3". Otherwise the pProtocolo parameter
                ' stays an empty string.
                If rs.Fields("protocolo").Value > 0 Then
                    strProtocolo = rs.Fields("protocolo").Value.ToString & "-" & rs.Fields("sub_protocolo").Value.ToString & "/" & rs.Fields("sequencia_os").Value.ToString
                End If

                Rpt.SetDataSource(rs)
                Rpt.Subreports("repRequisicaoDet").SetDataSource(rs2)

                ' GetRegional resolves the regional name against the warehouse database. The
                ' subtitle is then "Regional: " followed by that name and pSubTitulo.
                Rpt.Subreports("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio("Requisição de Materiais", "Regional: " & classPrincipal.GetRegional(pRegional, False, classPrincipal.strBD_Almox) & pSubTitulo, ""))
                Rpt.SetParameterValue("pProtocolo", strProtocolo)

                With New Apoio.UI.frmRelatorio
                    .cryRpt = Rpt
                    .fecharTelaOrigem = pFecharJanela
                    .Text = "Requisição de Materiais"
                    .Show(pFormOrigem)
                    .BringToFront()
                    .Select()
                End With
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Prints the authorization for an ownership transfer (class 30.12.01). The matricula of the
    ''' current consumer and the company's "city - UF" text are fetched beforehand and sent as
    ''' report parameters.
    ''' </summary>
    Public Sub ImprimirAutorizacaoTransferencia(ByVal id_uc As Double, ByVal protocolo As Double, ByVal pFormOrigem As Form)
        Dim Rpt As New ReportDocument
        Dim sComando As String = ""
        Dim rs As New Recordset
        Dim sMatricula As String = classPrincipal.GetValorCampoTabela("matricula", "consumidor, uc", "uc.id=" & id_uc & " and uc.id_consumidor=consumidor.id", 0, True, "")
        Dim sCidadeData As String = classPrincipal.GetValorCampoTabela("cidade", "empresa", "", "", True, "") & " - " & classPrincipal.GetValorCampoTabela("uf", "empresa", "", "", True, "")

        ' uc1 is the audit row with event 'O' and uc2 the row with event 'U' whose id_auditoria is
        ' exactly one higher for the same UC. The name therefore goes from the uc1 value (de) to
        ' the uc2 value (para).
        sComando = "SELECT CONVERT(CONCAT(uc1.zlc,'-',uc1.id) USING utf8) AS zlc,uc1.nome AS de, uc2.nome AS para, "
        ' This scalar subquery must return at most one os row for this UC, protocol and class.
        ' Otherwise MySQL raises an error and Consultar fails.
        sComando = sComando & "(select descricao_motivo from os where id_uc=" & id_uc & " and id=" & protocolo & " and id_class_comercial='30.12.01') as motivo,"
        sComando = sComando & " (SELECT numero FROM " & classPrincipal.strBD_Medicao & ".medidor WHERE uc1.id_medidor=medidor.id) AS numero_medidor,"
        ' Number, complement and neighborhood are appended with ", " only when not empty. For "Rua
        ' A", "10", "" and "Centro" the result is "Rua A, 10, Centro".
        sComando = sComando + " CONCAT(uc1.`endereco`, IF(uc1.numero<>'',CONCAT(', ',uc1.numero),''), IF(uc1.complemento<>'',CONCAT(', ',uc1.complemento),''),IF(uc1.bairro<>'',CONCAT(', ',uc1.bairro),'')) AS endereco"
        sComando = sComando & " FROM uc_auditoria uc1, uc_auditoria uc2"
        sComando = sComando & " WHERE uc2.id = uc1.id"
        sComando = sComando & " AND uc1.evento_auditoria = 'O'"
        sComando = sComando & " AND uc2.evento_auditoria = 'U'"
        sComando = sComando & " AND uc2.id_auditoria = uc1.id_auditoria+1"
        sComando = sComando & " AND uc1.protocolo=" & protocolo
        sComando = sComando & " AND uc1.id_class_comercial='30.12.01'"
        sComando = sComando & " AND uc1.id=" & id_uc

        If classMySQL.Consultar(sComando, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    Rpt.Load(My.Application.Info.DirectoryPath & "\rel\RelAutorizacaoTransferencia.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelAutorizacaoTransferencia.rpt`!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Exit Sub
                End Try

                ' The header goes to the first subreport by index, not by name as in other
                ' routines.
                Rpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("30.12.01 - Transferência de Titularidade", "Protocolo: " & protocolo, ""))
                Rpt.SetDataSource(rs)
                Rpt.SetParameterValue("pCidadeEmpresa", sCidadeData)
                Rpt.SetParameterValue("pMatricula", sMatricula)

                With New Apoio.UI.frmRelatorio
                    .Text = "30.12.01 - Transferência de Titularidade"
                    .cryRpt = Rpt
                    .fecharTelaOrigem = True
                    .Show(pFormOrigem)
                End With
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Prints every audit row of a protocol, one after another, using the registration-change
    ''' layout.
    ''' </summary>
    Public Sub ImprimirTranseferenciaTitularidade(ByVal pProtocolo As Double, ByVal pFormOrigem As Form)
        Dim Rpt As New ReportDocument
        Dim sComando As String = ""
        Dim rs As New Recordset
        Dim sImprimirAnterior As String = classPrincipal.GetConfig("atendimento.ImprimirAlteracaoCadastralAnterior", Nothing, "", "")

        sComando = "SELECT * "
        sComando = sComando & "FROM `uc_auditoria` "
        sComando = sComando & "WHERE `protocolo` = " & pProtocolo & " "
        ' Ordering by id_auditoria keeps each change's rows in the order they were recorded, which
        ' the report depends on.
        sComando = sComando & "ORDER BY id_auditoria "

        If classMySQL.Consultar(sComando, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    Rpt.Load(My.Application.Info.DirectoryPath & "\rel\alteracao_cad_norsavel.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `alteracao_cad_norsavel.rpt`!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Exit Sub
                End Try

                Rpt.SetDataSource(rs)
                Rpt.Subreports("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio("30.12.01 - Transferência de Titularidade", "Protocolo: " & pProtocolo, ""))
                ' The configuration text is passed through unchanged. How it controls printing of
                ' the previous values is up to the report.
                Rpt.SetParameterValue("pImprimirAnterior", sImprimirAnterior)
                Rpt.SetParameterValue("pCidadeDataHora", Format(Now, "dd/MM/yyyy HH:mm:ss"))

                With New Apoio.UI.frmRelatorio
                    .fecharTelaOrigem = True
                    .Text = "Transferência de Titularidade - Protocolo " & pProtocolo
                    .cryRpt = Rpt
                    .Show(pFormOrigem)
                End With
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End If
    End Sub

    ''' <summary>
    ''' Prints a direct-debit authorization. banco_uc is the table name placed in FROM, and id_uc is
    ''' converted with Val, so a non-numeric id becomes 0.
    ''' </summary>
    Public Sub ImprimirAutorizacaoDebito(ByVal banco_uc As String, ByVal id_uc As String, ByVal pFormOrigem As Form, Optional ByVal pFecharFormOrigem As Boolean = False)
        Dim Rpt As New ReportDocument
        Dim sComando As String = "select zlc,nome,descricao_banco banco, conta_corrente,agencia from " & banco_uc & " where id=" & Val(id_uc)
        Dim rs As New ADODB.Recordset

        If classMySQL.Consultar(sComando, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    Rpt.Load(My.Application.Info.DirectoryPath & "\rel\AutorizacaoDebitoCC.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `\rel\AutorizacaoDebitoCC.rpt`!", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
                    Exit Sub
                End Try

                Rpt.SetDataSource(rs)
                Rpt.Subreports("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio("Documento de Autorização", "", ""))

                With New Apoio.UI.frmRelatorio
                    .fecharTelaOrigem = pFecharFormOrigem
                    .Text = "AUTORIZAÇÃO DE DÉBITO EM CONTA"
                    .cryRpt = Rpt
                    .Show(pFormOrigem)
                End With
            End If
            ' The recordset is closed whenever the query succeeded, including when it found no
            ' rows. In that case nothing is shown and no message appears.
            rs.Close()
        End If

    End Sub

End Module
