Option Strict Off
Option Explicit On

Imports Modulos
Imports Modulos.classPrincipal

Partial Public Module modImpressao

    ' Funcao: Imprimir o comprovante de Encaminhamento de Equipamento para Avaliação
    Public Sub ImprimirEncaminhamentoAvaliacao(frmOrigem As Form, protocolo As String, id_sub As Integer)
        ' Flow: find who opened the service order, query the order with its unit and consumer,
        ' load the layout, bind the main data and subreports, then set parameters and show the
        ' viewer modally over frmOrigem.
        Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' Option Strict Off lets the Object result go into a String. With no padrao, a missing
        ' order leaves idUsuario as Nothing.
        Dim idUsuario As String = GetValorCampoTabela("id_usuario", "os", "id = @p0 AND id_sub = @p1",,,, {protocolo, id_sub})
        ' padraoNulo "" makes both a missing user and a NULL name come back as "", so Nome.ToUpper
        ' further down always has a string.
        Dim Nome As String = GetValorCampoTabela("nome", "nss.usuarios", "id = @p0",,, "", {idUsuario})
        Dim strSQL = ""
        Dim rst As New ADODB.Recordset

        ' id_sub is an Integer, so only digits are concatenated into the SQL. protocolo is bound
        ' as @p0 further down.
        strSQL = "SELECT CONVERT(CONCAT(os.id, ' - ', os.id_sub) USING utf8) AS id, " & id_sub & " AS id_sub, os.solicitante, uc.endereco, uc.bairro, uc.cidade, uc.zlc, " &
                 "uc.rota, c.nome, uc.numero, uc.complemento, uc.id AS id_uc, os.historico AS descricao_reclamacao "
        strSQL = strSQL & "FROM os INNER JOIN uc ON (os.id_uc = uc.id) "
        strSQL = strSQL & " INNER JOIN consumidor c ON (uc.id_consumidor = c.id)  "
        strSQL = strSQL & " WHERE os.id = @p0 "
        strSQL = strSQL & " AND os.id_sub = " & id_sub & " "

        ' There are three outcomes: the query fails, it returns no rows, or the report is built.
        If classMySQL.ConsultarParametros(strSQL, rst, protocolo) Then
            If rst.RecordCount > 0 Then
                Try
                    ' Layouts are read from the rel folder beside the executable. If loading
                    ' fails, a message is shown and nothing is displayed.
                    rpt.Load(My.Application.Info.DirectoryPath & "\rel\" & "RelEncaminhamentoEquipamento.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelEncaminhamentoEquipamento.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                rpt.SetDataSource(rst)

                ' Subreport names must match those stored inside the .rpt file. An unknown name
                ' makes the lookup throw.
                rpt.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Encaminhamento de Equipamento para Avaliação", "", ""))
                rpt.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))

                Dim rstEq As New ADODB.Recordset
                ' Starts at 2000-01-01 so that any real date replaces it. With no dated equipment,
                ' the deadline is counted from this start value.
                Dim UltDataEncaminhamento As Date = DateSerial(2000, 1, 1)
                strSQL = "SELECT id_fornecedor, descricao_fornecedor, id_equipamento, descricao_equipamento, marca, modelo, descricao, data_encaminhamento " &
                         "FROM reclamacao_equipamento " &
                         "WHERE protocolo = @p0 " &
                         "AND sub_protocolo = @p1 " &
                         "ORDER BY descricao_equipamento "
                If classMySQL.ConsultarParametros(strSQL, rstEq, protocolo, id_sub) Then
                    If rstEq.RecordCount > 0 Then
                        While Not rstEq.EOF
                            ' A NULL date gives "" from ToString and is skipped. Only the latest
                            ' forwarding date is kept.
                            If Not String.IsNullOrEmpty(rstEq.Fields("data_encaminhamento").Value.ToString) Then
                                If rstEq.Fields("data_encaminhamento").Value > UltDataEncaminhamento Then UltDataEncaminhamento = CDate(rstEq.Fields("data_encaminhamento").Value)
                            End If

                            rstEq.MoveNext()
                        End While
                        ' The scan leaves the recordset at EOF, so it is moved back to the first
                        ' row before being handed to the subreport.
                        rstEq.MoveFirst()

                        rpt.Subreports("subEquipamentos").SetDataSource(rstEq)
                    End If
                End If

                ' If there is no matching communication row, "0" is printed.
                rpt.SetParameterValue("pIdComunicacao", GetValorCampoTabela("id", "comunicacao", "protocolo = @p0 AND protocolo_sub = @p1", "0",,, {protocolo, id_sub}))
                rpt.SetParameterValue("pResponsavel", Nome.ToUpper)
                rpt.SetParameterValue("pDataHora", Now)
                ' DateSerial rolls an overflowing day into the next month. Example: a last
                ' forwarding date of 2024-03-28 with a term of 5 gives day 33, which becomes
                ' 2024-04-02. The time part is dropped.
                rpt.SetParameterValue("pDataLimite", DateSerial(UltDataEncaminhamento.Year, UltDataEncaminhamento.Month, UltDataEncaminhamento.Day + GetConfig("atendimento.20.08.Prazo.Laudo_da_Assistencia", 0)))
                ' With no condition, this takes the sigla from the first row the query returns
                ' from empresa, whatever intIdEmpresa is.
                rpt.SetParameterValue("pEmpresa", GetValorCampoTabela("sigla", "empresa",,,, ""))


                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.Text = "Encaminhamento de Equipamento para Avaliação - Protocolo " & protocolo
                frmRel.cryRpt = rpt
                ' ShowDialog returns only after the viewer is closed, so the code below it runs
                ' once the user has finished with the report.
                frmRel.ShowDialog(frmOrigem)
                frmRel.BringToFront()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    Public Sub ImprimeOficioAfericaoMedidor(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pTipoOrigem As String)
        Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim sql As String = ""
        Dim rst As New ADODB.Recordset

        sql = "SELECT CONCAT(co.protocolo, ' - ', co.protocolo_sub) as id, co.nome_solicitante as solicitante, uc.endereco, uc.bairro, uc.cidade, uc.zlc, uc.id as id_uc, uc.rota, c.nome, uc.numero, uc.complemento, af.motivo_procedencia, co.id as id_comunicacao, af.id_medidor_retirado"
        sql = sql & " FROM comunicacao co"
        sql = sql & " INNER JOIN uc ON (co.id_uc = uc.id) "
        sql = sql & " INNER JOIN consumidor c ON (uc.id_consumidor = c.id) "
        ' The origin type is matched inside the join, so its value is bound first as @p0, ahead of
        ' the protocol and sub-protocol.
        sql = sql & " INNER JOIN afericao_medidor_laudo af ON (co.protocolo = af.protocolo and co.protocolo_sub = af.sub_protocolo and co.id_origem = af.id and co.tipo_origem = @p0)"
        sql = sql & " WHERE co.protocolo = @p1"
        sql = sql & " AND co.protocolo_sub = @p2"

        If classMySQL.ConsultarParametros(sql, rst, pTipoOrigem, pProtocolo, pSubProtocolo) Then
            If rst.RecordCount > 0 Then
                Try
                    rpt.Load(My.Application.Info.DirectoryPath & "\rel\" & "RelOficioAfericaoMedidor.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelOficioAfericaoMedidor.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                rpt.SetDataSource(rst)

                ' Only the header subreport gets data here; this layout is given no footer source.
                rpt.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Ofício Aferição de Medidor", "", ""))

                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.Text = "Ofício Aferição de Medidor - Protocolo " & pProtocolo & " - " & pSubProtocolo
                frmRel.cryRpt = rpt
                frmRel.ShowDialog(pFormOrigem)
                frmRel.BringToFront()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    Public Sub HistoricoCompletoOS(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pTipoOrigem As String)
        Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim sql As String = ""
        Dim rst As New ADODB.Recordset

        ' The correlated subquery fetches the request description. The LEFT JOIN keeps orders that
        ' have no conclusion row, and their conclusion columns come back NULL.
        sql = "SELECT os.*,(select descricao from classificacao_comercial where id=os.id_class_comercial) as descricao_solicitacao, oc.justificativa, oc.historico as hist_conclusao "
        sql = sql & "FROM `os` LEFT OUTER JOIN `os_conclusao` oc ON (os.id = oc.id AND os.id_sub = oc.id_sub) "
        sql = sql & "WHERE os.id = @p0 AND `os`.`id_sub` = @p1 "

        If classMySQL.ConsultarParametros(sql, rst, pProtocolo, pSubProtocolo) Then
            If rst.RecordCount > 0 Then
                Try
                    rpt.Load(My.Application.Info.DirectoryPath & "\rel\" & "RelHistoricoOS.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelHistoricoOS.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                rpt.SetDataSource(rst)

                rpt.Subreports("repCabecPadrao.rpt").SetDataSource(GetCabecalhoRelatorio("Histórico de Ordem de Serviço", "", ""))

                ' monta subrelatorio de historico
                Dim rstHistorico As ADODB.Recordset = New ADODB.Recordset
                sql = "SELECT `data`, `historico`, `id_sub` "
                sql = sql & "FROM `os_historico` "
                sql = sql & "WHERE `id_atendimento` = @p0 "
                sql = sql & "ORDER BY `data` DESC "
                ' History is matched on the protocol alone, so entries from all sub-protocols
                ' appear, newest first.
                If classMySQL.ConsultarParametros(sql, rstHistorico, pProtocolo) Then
                    ' An empty history gets one placeholder row with blank text and id_sub 0, so
                    ' the subreport always has a row to show. Its data stays NULL.
                    If rstHistorico.RecordCount = 0 Then
                        rstHistorico.AddNew()
                        rstHistorico.Fields(1).Value = ""
                        rstHistorico.Fields(2).Value = 0
                        rstHistorico.Update()
                    End If
                    rpt.Subreports("repHistorico").SetDataSource(rstHistorico)
                End If

                ' Every parameter is first given a single space, so the report has a value for
                ' each one. The lookups that follow overwrite only those they find data for.
                rpt.SetParameterValue("pDanoEletrico", " ")
                rpt.SetParameterValue("pDataEntrega", " ")
                rpt.SetParameterValue("pDataEncaminhamento", " ")
                rpt.SetParameterValue("pDataPrazo", " ")
                rpt.SetParameterValue("pLaudo", " ")
                rpt.SetParameterValue("pLaudoComunica", " ")
                rpt.SetParameterValue("pLaudoConclusao", " ")
                rpt.SetParameterValue("pDataPerturbacao", " ")
                rpt.SetParameterValue("pStatusPerturbacao", " ")
                rpt.SetParameterValue("pDescricaoLaudo", " ")
                If pTipoOrigem = "DANO_ELETRICO" Then
                    rpt.SetParameterValue("pDanoEletrico", "DanoEletrico")
                End If

                '---Descricao do Laudo de Reclamação de Equipamento
                Dim rstReclamacao_Eqp As New ADODB.Recordset
                ' With no default, a missing key converts to 0 days.
                Dim PrazoLaudoRec_Eqp As Double = GetConfig("atendimento.20.08.Prazo.Laudo_da_Assistencia")
                ' Starts with a carriage return. Each equipment row appends a fragment ending in
                ' <br>, indented with &nbsp; entities.
                Dim DescricaoLaudo As String = vbCr
                sql = "select * from reclamacao_equipamento where protocolo=@p0"
                If classMySQL.ConsultarParametros(sql, rstReclamacao_Eqp, pProtocolo) Then
                    If rstReclamacao_Eqp.RecordCount > 0 Then
                        ' Each row overwrites the date parameters, so the values from the last row
                        ' that has a date are what gets printed.
                        While Not rstReclamacao_Eqp.EOF
                            If Not IsDBNull(rstReclamacao_Eqp.Fields("data_entrega").Value) Then
                                rpt.SetParameterValue("pDataEntrega", rstReclamacao_Eqp.Fields("data_entrega").Value.ToString)
                                Dim DataEntregaEqp As Date = CDate(rstReclamacao_Eqp.Fields("data_entrega").Value)
                                ' The delivery date plus the report term gives pDataPrazo. For
                                ' example, 10/03/2024 plus 30 days gives 09/04/2024.
                                DataEntregaEqp = DataEntregaEqp.AddDays(PrazoLaudoRec_Eqp)
                                rpt.SetParameterValue("pDataPrazo", Format(DataEntregaEqp, "dd/MM/yyyy"))
                            End If
                            If Not IsDBNull(rstReclamacao_Eqp.Fields("data_encaminhamento").Value) Then
                                rpt.SetParameterValue("pDataEncaminhamento", rstReclamacao_Eqp.Fields("data_encaminhamento").Value.ToString)
                            End If
                            ' A NULL repair value counts as 0 and is left out. Otherwise "0.00"
                            ' formats it with two decimals, using the current culture's decimal
                            ' separator.
                            DescricaoLaudo = DescricaoLaudo & "&nbsp;&nbsp;&nbsp;&nbsp; - Descrição Laudo: " & rstReclamacao_Eqp.Fields("descricao_equipamento").Value & " - " & rstReclamacao_Eqp.Fields("tipo_procedencia").Value & If(ValidarCampo(rstReclamacao_Eqp.Fields("valor_conserto"), 0) <> 0, " - Valor Conserto: R$" & Format(CDbl(rstReclamacao_Eqp.Fields("valor_conserto").Value), "0.00"), "") & "<br>"
                            rstReclamacao_Eqp.MoveNext()
                        End While
                    End If
                End If

                '--Datas do Laudo
                Dim rstLaudoDanoEletrico As New ADODB.Recordset
                Dim PrazoLaudoComunica As Double = GetConfig("atendimento.20.08.Prazo.Laudo_de_Comunicacao")
                Dim PrazoLaudoConclusao As Double = GetConfig("atendimento.20.08.Prazo.Laudo_ate_Conclusao")
                Dim DataLaudoComunica As Date
                Dim DataLaudoConclusao As Date
                ' Only the first row returned is used.
                sql = "select data_laudo_assistencia from laudo_dano_eletrico where protocolo=@p0"
                If classMySQL.ConsultarParametros(sql, rstLaudoDanoEletrico, pProtocolo) Then
                    If rstLaudoDanoEletrico.RecordCount > 0 Then
                        If Not IsDBNull(rstLaudoDanoEletrico.Fields("data_laudo_assistencia").Value) Then
                            rpt.SetParameterValue("pLaudo", rstLaudoDanoEletrico.Fields("data_laudo_assistencia").Value.ToString)
                            ' The accumulated equipment description is printed only when the
                            ' assessment date exists; otherwise it stays a blank space.
                            rpt.SetParameterValue("pDescricaoLaudo", DescricaoLaudo)
                            'Calcula a data limite para comunicação do Laudo
                            DataLaudoComunica = CDate(rstLaudoDanoEletrico.Fields("data_laudo_assistencia").Value)
                            ' Two deadlines come from the same assessment date, each with its own
                            ' configured number of days.
                            DataLaudoComunica = DataLaudoComunica.AddDays(PrazoLaudoComunica)
                            rpt.SetParameterValue("pLaudoComunica", Format(DataLaudoComunica, "dd/MM/yyyy"))
                            'Calcula o prazo limite para conclusão do laudo ate a comunicação
                            DataLaudoConclusao = CDate(rstLaudoDanoEletrico.Fields("data_laudo_assistencia").Value)
                            DataLaudoConclusao = DataLaudoConclusao.AddDays(PrazoLaudoConclusao)
                            rpt.SetParameterValue("pLaudoConclusao", Format(DataLaudoConclusao, "dd/MM/yyyy"))
                        End If
                    End If
                End If

                '---Data da Analise da Perturbacao
                Dim rstAnalisePerturb As New ADODB.Recordset
                ' A procedente that is NULL or anything other than 1 yields IMPROCEDENTE.
                sql = "select id,data,if(procedente=1,'PROCEDENTE','IMPROCEDENTE') as status from analise_perturbacao where protocolo=@p0"
                If classMySQL.ConsultarParametros(sql, rstAnalisePerturb, pProtocolo) Then
                    If rstAnalisePerturb.RecordCount > 0 Then
                        If Not IsDBNull(rstAnalisePerturb.Fields("data").Value) Then
                            rpt.SetParameterValue("pDataPerturbacao", rstAnalisePerturb.Fields("data").Value.ToString)
                            rpt.SetParameterValue("pStatusPerturbacao", rstAnalisePerturb.Fields("status").Value.ToString)
                        End If
                    End If
                End If

                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.Text = "Histórico de Ordem de Serviço"
                frmRel.cryRpt = rpt
                frmRel.ShowDialog(pFormOrigem)
                frmRel.BringToFront()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    Public Sub ImprimirContratoParcelamento(id_parcela As Double, formOrigem As Form, pFecharTelaOrigem As Boolean)
        Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim strSQL As String = ""
        Dim rstParc As New ADODB.Recordset
        Dim rstParcDet As New ADODB.Recordset
        Dim Extenso As String = ""
        ' The layout name comes from the config table, with the default used when the key is
        ' absent.
        Dim RptContratoParcelamento As String = GetConfig("sistema.rpt.contratoParcelamento", "RelContratoParcelamentoSelritra.rpt")


        strSQL = "SELECT " &
" matricula as matricula, " &
" `os_parcela`.`zlc`, " &
" `os_parcela`.`nome`, " &
" `uc`.`cpf_cnpj` AS cpf, " &
" `uc`.`rg`, " &
" `uc`.`ie`, " &
" `valor_total_divida` AS `valor_total`, " &
" `valor_parcelado`, " &
" `valor_entrada`, " &
" `quantidade_parcelas`, " &
" CONCAT(`uc`.`endereco`, IF(`uc`.`numero` <> '', CONCAT(', ', `uc`.`numero`), ''), IF(`uc`.`complemento` <> '', CONCAT(', ', `uc`.`complemento`), ''), IF(`uc`.`bairro` <> '', CONCAT(', ', `uc`.`bairro`), '')) AS `endereco`, " &
" `os_parcela`.`titular_cartao`, " &
" `os_parcela`.`tipo_parcela` "
        strSQL = strSQL & "FROM `uc`, `os_parcela`,`consumidor` "
        strSQL = strSQL & "WHERE `os_parcela`.`id` = " & id_parcela & " "
        strSQL = strSQL & "AND `os_parcela`.`id_uc` = `uc`.`id` "
        strSQL = strSQL & "and uc.id_consumidor=consumidor.id"

        ' And evaluates both sides, so both queries always run, and both must succeed before the
        ' report is built.
        If classMySQL.Consultar(strSQL, rstParc) And classMySQL.Consultar("select valor, numero_parcela as parcela from os_parcela_det where id_parcela=" & id_parcela, rstParcDet) Then

            If rstParc.RecordCount > 0 Then

                Try
                    rpt.Load(My.Application.Info.DirectoryPath & "\rel\" & RptContratoParcelamento)
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `" & RptContratoParcelamento & "`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                ' The total debt in words, for example 1234.5 as "mil duzentos e trinta e quatro
                ' reais e cinquenta centavos".
                Extenso = Modulos.classPrincipal.Extenso(CDbl(rstParc.Fields("valor_total").Value))

                ' Subreports are addressed by position, so this relies on the .rpt holding the
                ' header at index 1 and the installments at index 0.
                rpt.Subreports(1).SetDataSource(GetCabecalhoRelatorio("Confissão e Parcelamento de Dívidas"))
                rpt.Subreports(0).SetDataSource(rstParcDet)
                rpt.SetDataSource(rstParc)

                rpt.SetParameterValue("pValorExtenso", Extenso)
                rpt.SetParameterValue("pQuantidadeExtenso", "")
                rpt.SetParameterValue("pUsuario", usuario.nome)


                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.Text = "Contrato de Parcelamento de Dívidas"
                frmRel.cryRpt = rpt
                ' The viewer is modeless here. When pFecharTelaOrigem is True, frmRelatorio closes
                ' formOrigem once the viewer appears.
                frmRel.fecharTelaOrigem = pFecharTelaOrigem
                frmRel.Show(formOrigem)
                frmRel.BringToFront()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    Public Sub ImprimeCroquiOSSelritra(protocolo As Double, sub_protocolo As Double, FormOrigem As Form, pFechaTela As Boolean)
        Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument

        ' padraoNulo "" makes both a missing order and a NULL column give "". The two lookups run
        ' as separate queries.
        Dim idClassComercial As String = GetValorCampoTabela("id_class_comercial", "os", "id=" & protocolo & " and id_sub=" & sub_protocolo,,, "")
        Dim descrClassCom As String = GetValorCampoTabela("descr_class_comercial", "os", "id=" & protocolo & " and id_sub=" & sub_protocolo,,, "")

        Dim nomeRel As String = ""

        ' Company id 201 selects the croquiOS_norsavel layout; any other id uses
        ' croquiOS_selritra.
        Select Case intIdEmpresa
            Case 201
                nomeRel = "croquiOS_norsavel.rpt"
            Case Else
                nomeRel = "croquiOS_selritra.rpt"
        End Select

        Try
            rpt.Load(My.Application.Info.DirectoryPath & "\rel\" & nomeRel)
        Catch ex As Exception
            MsgBox("Não foi possível localizar o arquivo `" & nomeRel & "`!", MsgBoxStyle.Critical)
            Exit Sub
        End Try

        ' Only the header subreport is fed. Its title carries the class code and description, and
        ' its subtitle the protocol pair.
        rpt.Subreports(0).SetDataSource(GetCabecalhoRelatorio("Croqui - Ordem de Serviço: " & idClassComercial & " - " & descrClassCom, "Protocolo: " & protocolo & " - " & sub_protocolo, ""))

        Dim frmRel As New Apoio.UI.frmRelatorio
        frmRel.Text = "Croqui"
        frmRel.cryRpt = rpt
        frmRel.fecharTelaOrigem = pFechaTela
        frmRel.Show(FormOrigem)
        frmRel.BringToFront()

    End Sub

    Public Sub AtendimentoProtocolo(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pCodigoClassComercial As String, pDescricaoClassComercial As String, pFecharFormOrigem As Boolean, pNome As String, Optional pCPF As String = "", Optional pObs As String = "", Optional id_usuario As String = "")
        Dim rpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument

        Try
            rpt.Load(My.Application.Info.DirectoryPath & "\rel\" & "ProtocoloAtendimento.rpt")
        Catch ex As Exception
            MsgBox("Não foi possível localizar o arquivo 'ProtocoloAtendimento.rpt'!", MsgBoxStyle.Critical)
            Exit Sub
        End Try

        ' The one-row header recordset also serves as the main data source; everything else
        ' arrives through parameters.
        rpt.SetDataSource(GetCabecalhoRelatorio("Atendimento Protocolo"))

        rpt.SetParameterValue("pProtocolo", pProtocolo)
        rpt.SetParameterValue("pSubProtocolo", pSubProtocolo)
        rpt.SetParameterValue("pCodigoClassComercial", pCodigoClassComercial)
        rpt.SetParameterValue("pDescricaoClassComercial", pDescricaoClassComercial)
        ' With no id_usuario, the logged-in user's name is printed. Otherwise id 1 is compared as
        ' 999: passing "999" finds user 1, while passing "1" finds no row and prints "".
        rpt.SetParameterValue("pUsuario", If(id_usuario = "", usuario.nome, GetValorCampoTabela("nome", "nss.`usuarios`", "IF(`id` = 1, 999, `id`) = @p0", , , "", {id_usuario})))
        rpt.SetParameterValue("pNome", pNome)
        rpt.SetParameterValue("pCPF", pCPF)
        rpt.SetParameterValue("pObs", pObs)

        Dim frmRel As New Apoio.UI.frmRelatorio
        frmRel.Text = "Protocolo Atendimento"
        frmRel.cryRpt = rpt
        ' Same modeless pattern as the contract report: pFecharFormOrigem decides whether
        ' pFormOrigem closes once the viewer shows.
        frmRel.fecharTelaOrigem = pFecharFormOrigem
        frmRel.Show(pFormOrigem)
        frmRel.BringToFront()
    End Sub

End Module
