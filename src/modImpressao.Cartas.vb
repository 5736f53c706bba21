' Builds and shows the letters and the technical report printed for one protocol and sub-protocol
' pair. Each public Sub follows the same path: it assembles one MySQL SELECT with its values
' quoted by LiteralSql and runs it through classMySQL.Consultar. It stops with a message box when
' the query fails or returns no rows. Otherwise it loads a Crystal Reports .rpt from the rel
' folder under the application directory, binds the recordset and subreports, and shows it modally
' in frmRelatorio over the calling form. Company and configuration values go into the SELECT as
' constant columns, so the report reads them like table fields.
Imports Modulos
Imports Modulos.classPrincipal

Partial Public Module modImpressao
    ''' <summary>
    ''' Prints the postponement letter for one equipment. The joins are INNER, so the letter gets no
    ''' rows if the protocol has no matching uc row or no vistoria_unidade_consumidora row for the
    ''' given id_equipamento. In that case the user sees the no-records message.
    ''' </summary>
    Public Sub ImprimeVistoriaCartaProtocoloSuspensao(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pTipoOrigem As String, id_equipamento As String)
        Dim oRptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        Dim strSelect As String = ""

        Dim rstConsulta As New ADODB.Recordset

        strSelect = " Select"
        ' Protocol and sub-protocol are joined into one text field, e.g. id 1500 and sub 2 become
        ' "1500 - 2".
        strSelect += " CONVERT(CONCAT(os.id, ' - ', os.id_sub) USING utf8) as os_protocolo, "
        strSelect += " `uc`.`nome` AS uc_nome,"
        ' Only an empty or NULL complemento drops the " - " part.
        strSelect += " If (COALESCE(`uc`.`complemento`, '') = '', CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`) USING UTF8), CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`, ' - ', `uc`.`complemento`) USING UTF8)) AS uc_logradouro,"
        strSelect += " `uc`.`bairro` AS uc_bairro, "
        strSelect += " Convert(CONCAT(`uc`.`cidade`, ' - ', `uc`.`uf`) USING utf8) AS uc_cidade_uf,"
        ' The inner INSERT runs first and puts a dot before character 6, and the outer one then
        ' puts a dot before character 4. Doing it in this order keeps the first insertion from
        ' shifting the second: "12345678" becomes "12345.678" and then "123.45.678".
        strSelect += " INSERT(INSERT(`uc`.`zlc`, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc,"

        ' Both dates come out as dd/mm/yyyy text. A NULL date stays NULL rather than failing the
        ' query.
        strSelect += " DATE_FORMAT(`os`.`data`, '%d/%m/%Y') AS dt_atend_solicitado,"
        strSelect += " DATE_FORMAT(`vuc`.`data_hora_ultima_atualizacao`, '%d/%m/%Y') AS dt_atend_suspenso,"

        ' ProperCase capitalises every word and lowercases the rest, which turns any "de" into
        ' "De", so the Replace drops it. For example, "EMPRESA DE ENERGIA" becomes "Empresa
        ' Energia". A "De" at the very start or end has no space on both sides and is kept.
        strSelect += " " & LiteralSql(StrConv(strRazaoSocial, VbStrConv.ProperCase).Replace(" De ", " ")) & " AS rel_responsavel"

        ' vistoria_unidade_consumidora is matched on both protocol and sub_protocol. Matching only
        ' one of them would mix in rows from other sub-protocols.
        strSelect += " FROM os INNER Join uc ON os.id_uc = uc.id INNER Join vistoria_unidade_consumidora AS vuc ON (os.id = vuc.protocolo) And (os.id_sub = vuc.sub_protocolo)"
        strSelect += " WHERE os.id = " & LiteralSql(pProtocolo) & " And os.id_sub = " & LiteralSql(pSubProtocolo) & " And vuc.id_equipamento = " & LiteralSql(id_equipamento)

        ' Both the failure branch and the empty-result branch end with a message and print
        ' nothing.
        If classMySQL.Consultar(strSelect, rstConsulta, True, True) Then
            If rstConsulta.RecordCount > 0 Then
                Try
                    ' Load has to come before any Subreports or SetDataSource call, because those
                    ' act on the loaded document.
                    oRptDocument.Load(My.Application.Info.DirectoryPath & "\rel\RelVistoriaCartaProtocoloSuspensao.rpt")
                    ' In this method the subreport binding sits inside the Try. A missing
                    ' subreport name therefore also ends in the file-not-found message and an
                    ' early exit, whereas in the other methods that exception escapes the Sub.
                    oRptDocument.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Carta de Adiamento", "", ""))
                    oRptDocument.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelVistoriaCartaProtocoloSuspensao.rpt`!", vbCritical)
                    Exit Sub
                End Try
                oRptDocument.SetDataSource(rstConsulta)

                Dim oFormRelatorio As New Apoio.UI.frmRelatorio
                oFormRelatorio.Text = "Carta de Adiamento"
                oFormRelatorio.cryRpt = oRptDocument
                ' ShowDialog returns only when the user closes the viewer, so everything after it
                ' runs after the report has been dismissed.
                oFormRelatorio.ShowDialog(pFormOrigem)
                oFormRelatorio.BringToFront()
            Else
                'se não retornou dados
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            'erro na consulta
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub
    ''' <summary>
    ''' Prints the inspection-notice letter. Its query adds the scheduled date, the company short
    ''' name and the configured SAC e-mail and toll-free number to the order and address fields.
    ''' </summary>
    Public Sub ImprimeCartaInformacaoClienteAnalisePerturbacao(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pTipoOrigem As String)
        Dim oRptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        Dim strSelect As String = ""

        Dim rstConsulta As New ADODB.Recordset

        ' Both configuration values are read on each call and placed in the SELECT as literal
        ' columns param_sac and param_0800.
        Dim strEmailSac As String = GetConfig("email.sac", "", "", "")
        Dim strTel0800 As String = GetConfig("empresa.0800", "", "", "")

        strSelect = "SELECT "
        strSelect += "CONVERT(CONCAT(`os`.`id`, ' - ', `os`.`id_sub`) USING UTF8) AS os_protocolo, "
        strSelect += "`os`.`nome` AS os_nome, "
        strSelect += "`os`.`id_uc` AS os_id_uc, "
        strSelect += " DATE_FORMAT(`os`.`data_agendamento`, '%d/%m/%Y') AS os_data_agendamento,"
        strSelect += "`uc`.`id` As uc_id, "
        strSelect += "INSERT(INSERT(`uc`.`zlc`, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc, "
        strSelect += "`uc`.`nome` AS uc_nome, "
        strSelect += "IF(COALESCE(`uc`.`complemento`, '') = '', CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`) USING UTF8), CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`, ' - ', `uc`.`complemento`) USING UTF8)) AS uc_logradouro, "
        strSelect += "`uc`.`bairro` AS uc_bairro, "
        strSelect += "CONVERT(CONCAT(`uc`.`cidade`, ' - ', `uc`.`uf`) USING utf8) AS uc_cidade_uf, "
        strSelect += "`uc`.`bairro` AS uc_bairro, "
        strSelect += "`os`.`id_consumidor` AS os_id_consumidor, "
        ' em_sigla here is strNomeEmpresa in upper case. The improcedence letter instead builds it
        ' from strSiglaEmpresa.
        strSelect += LiteralSql(strNomeEmpresa.ToUpper) & " AS em_sigla, "
        strSelect += LiteralSql(StrConv(strRazaoSocial, VbStrConv.ProperCase).Replace(" De ", " ")) & " AS em_nome, "
        strSelect += "'" & StrConv(strTelefoneEmpresa, VbStrConv.ProperCase) & "' AS em_telefone, "
        strSelect += "'" & strEmailSac & "' as param_sac, "
        strSelect += "'" & strTel0800 & "' as param_0800 "
        strSelect += "FROM `os` INNER JOIN `uc` ON `os`.`id_uc` = `uc`.`id` "
        ' The row is selected only by the protocol and sub-protocol pair. The INNER JOIN drops the
        ' order when its id_uc has no uc row.
        strSelect += "WHERE `os`.`id` = " & LiteralSql(pProtocolo) & " AND `os`.`id_sub` = " & LiteralSql(pSubProtocolo)

        If classMySQL.Consultar(strSelect, rstConsulta, True, True) Then
            If rstConsulta.RecordCount > 0 Then
                Try
                    oRptDocument.Load(My.Application.Info.DirectoryPath & "\rel\RelAnalisePertubacaoCartaAvisodeInspecao.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelAnalisePertubacaoCartaAvisodeInspecao.rpt`!", vbCritical)
                    Exit Sub
                End Try
                oRptDocument.SetDataSource(rstConsulta)
                ' The subreports are bound after the main data source and outside the Try. An
                ' exception here is not turned into the file-not-found message.
                oRptDocument.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Carta de Aviso de Inspeção", "", ""))
                oRptDocument.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))

                Dim oFormRelatorio As New Apoio.UI.frmRelatorio
                oFormRelatorio.Text = "Carta de Aviso de Inspeção"
                oFormRelatorio.cryRpt = oRptDocument
                oFormRelatorio.ShowDialog(pFormOrigem)
                oFormRelatorio.BringToFront()

            Else
                'se não retornou dados
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            'erro na consulta
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub
    ''' <summary>
    ''' Prints the letter of instructions for claiming compensation for electrical damage. Its query
    ''' is the inspection-notice query without os_data_agendamento and em_sigla.
    ''' </summary>
    Public Sub ImprimeCartaInstrucoesConsumidorAnalisePerturbacao(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pTipoOrigem As String)
        Dim oRptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        Dim strSelect As String = ""

        Dim rstConsulta As New ADODB.Recordset

        Dim strEmailSac As String = GetConfig("email.sac", "", "", "")
        Dim strTel0800 As String = GetConfig("empresa.0800", "", "", "")

        ' The whole SELECT is one string. Columns the report expects are matched by alias, so
        ' renaming an alias here means changing the .rpt too.
        strSelect = "SELECT CONVERT(CONCAT(`os`.`id`, ' - ', `os`.`id_sub`) USING UTF8) AS os_protocolo, `os`.`nome` AS os_nome, `os`.`id_uc` AS os_id_uc, `uc`.`id` As uc_id, INSERT(INSERT(`uc`.`zlc`, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc, `uc`.`nome` AS uc_nome, IF(COALESCE(`uc`.`complemento`, '') = '', CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`) USING UTF8), CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`, ' - ', `uc`.`complemento`) USING UTF8)) AS uc_logradouro, `uc`.`bairro` AS uc_bairro, CONVERT(CONCAT(`uc`.`cidade`, ' - ', `uc`.`uf`) USING utf8) AS uc_cidade_uf, `uc`.`bairro` AS uc_bairro, `os`.`id_consumidor` AS os_id_consumidor, " & LiteralSql(StrConv(strRazaoSocial, VbStrConv.ProperCase).Replace(" De ", " ")) & " AS em_nome, '" & StrConv(strTelefoneEmpresa, VbStrConv.ProperCase) & "' AS em_telefone, '" & strEmailSac & "' as param_sac, '" & strTel0800 & "' as param_0800 FROM `os` INNER JOIN `uc` ON `os`.`id_uc` = `uc`.`id` WHERE `os`.`id` = " & LiteralSql(pProtocolo) & " AND `os`.`id_sub` = " & LiteralSql(pSubProtocolo)

        If classMySQL.Consultar(strSelect, rstConsulta, True, True) Then
            If rstConsulta.RecordCount > 0 Then
                Try
                    oRptDocument.Load(My.Application.Info.DirectoryPath & "\rel\RelAnalisePertubacaoCartaInstrucoesConsumidor.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelAnalisePertubacaoCartaInstrucoesConsumidor.rpt`!", vbCritical)
                    Exit Sub
                End Try
                oRptDocument.SetDataSource(rstConsulta)
                oRptDocument.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Carta de Instruções ao Requerente para Ressarcimento de Danos Elétricos", "", ""))
                oRptDocument.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))

                Dim oFormRelatorio As New Apoio.UI.frmRelatorio
                oFormRelatorio.Text = "Carta de Instruções ao Requerente para Ressarcimento de Danos Elétricos"
                oFormRelatorio.cryRpt = oRptDocument
                oFormRelatorio.ShowDialog(pFormOrigem)
                oFormRelatorio.BringToFront()
            Else
                'se não retornou dados
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            'erro na consulta
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub
    ''' <summary>
    ''' Prints the letter stating that the claim was found unfounded because no causal link was
    ''' shown.
    ''' </summary>
    Public Sub ImprimeCartaImprocedenciaAnalisePerturbacao(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pTipoOrigem As String)
        Dim oRptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        Dim strSelect As String = ""

        Dim rstConsulta As New ADODB.Recordset

        Dim strEmailSac As String = GetConfig("email.sac", "", "", "")
        Dim strTel0800 As String = GetConfig("empresa.0800", "", "", "")

        ' em_sigla is built from strSiglaEmpresa with the same ProperCase and " De " removal as
        ' the company name. For example, "CIA DE LUZ" would become "Cia Luz".
        strSelect = "SELECT CONVERT(CONCAT(`os`.`id`, ' - ', `os`.`id_sub`) USING UTF8) AS os_protocolo, `os`.`nome` AS os_nome, `os`.`id_uc` AS os_id_uc, `uc`.`id` As uc_id, INSERT(INSERT(`uc`.`zlc`, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc, `uc`.`nome` AS uc_nome, IF(COALESCE(`uc`.`complemento`, '') = '', CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`) USING UTF8), CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`, ' - ', `uc`.`complemento`) USING UTF8)) AS uc_logradouro, `uc`.`bairro` AS uc_bairro, CONVERT(CONCAT(`uc`.`cidade`, ' - ', `uc`.`uf`) USING utf8) AS uc_cidade_uf, `uc`.`bairro` AS uc_bairro, `os`.`id_consumidor` AS os_id_consumidor, " & LiteralSql(StrConv(strSiglaEmpresa, VbStrConv.ProperCase).Replace(" De ", " ")) & " AS em_sigla, " & LiteralSql(StrConv(strRazaoSocial, VbStrConv.ProperCase).Replace(" De ", " ")) & " AS em_nome, '" & StrConv(strTelefoneEmpresa, VbStrConv.ProperCase) & "' AS em_telefone, '" & strEmailSac & "' as param_sac, '" & strTel0800 & "' as param_0800 FROM `os` INNER JOIN `uc` ON `os`.`id_uc` = `uc`.`id` WHERE `os`.`id` = " & LiteralSql(pProtocolo) & " AND `os`.`id_sub` = " & LiteralSql(pSubProtocolo)

        If classMySQL.Consultar(strSelect, rstConsulta, True, True) Then
            If rstConsulta.RecordCount > 0 Then
                Try
                    oRptDocument.Load(My.Application.Info.DirectoryPath & "\rel\RelAnalisePertubacaoCartaImprocedencia.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelAnalisePertubacaoCartaImprocedencia.rpt`!", vbCritical)
                    Exit Sub
                End Try
                oRptDocument.SetDataSource(rstConsulta)
                oRptDocument.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Carta de Improcedente – Não Houve Nexo de Causalidade", "", ""))
                oRptDocument.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))

                Dim oFormRelatorio As New Apoio.UI.frmRelatorio
                oFormRelatorio.Text = "Carta de Improcedente – Não Houve Nexo de Causalidade"
                oFormRelatorio.cryRpt = oRptDocument
                oFormRelatorio.ShowDialog(pFormOrigem)
                oFormRelatorio.BringToFront()
            Else
                'se não retornou dados
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            'erro na consulta
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub
    ''' <summary>
    ''' Prints the technical report for the same order. Its query matches the inspection-notice
    ''' query except that os_data_agendamento is left out.
    ''' </summary>
    Public Sub ImprimeLaudoTecnicoAnalisePerturbacao(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pTipoOrigem As String)
        Dim oRptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        Dim strSelect As String = ""

        Dim rstConsulta As New ADODB.Recordset

        Dim strEmailSac As String = GetConfig("email.sac", "", "", "")
        Dim strTel0800 As String = GetConfig("empresa.0800", "", "", "")

        ' Same columns as the improcedence query, except that em_sigla comes from strNomeEmpresa
        ' in upper case.
        strSelect = "SELECT CONVERT(CONCAT(`os`.`id`, ' - ', `os`.`id_sub`) USING UTF8) AS os_protocolo, `os`.`nome` AS os_nome, `os`.`id_uc` AS os_id_uc, `uc`.`id` As uc_id, INSERT(INSERT(`uc`.`zlc`, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc, `uc`.`nome` AS uc_nome, IF(COALESCE(`uc`.`complemento`, '') = '', CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`) USING UTF8), CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`, ' - ', `uc`.`complemento`) USING UTF8)) AS uc_logradouro, `uc`.`bairro` AS uc_bairro, CONVERT(CONCAT(`uc`.`cidade`, ' - ', `uc`.`uf`) USING utf8) AS uc_cidade_uf, `uc`.`bairro` AS uc_bairro, `os`.`id_consumidor` AS os_id_consumidor, " & LiteralSql(strNomeEmpresa.ToUpper) & " AS em_sigla, " & LiteralSql(StrConv(strRazaoSocial, VbStrConv.ProperCase).Replace(" De ", " ")) & " AS em_nome, '" & StrConv(strTelefoneEmpresa, VbStrConv.ProperCase) & "' AS em_telefone, '" & strEmailSac & "' as param_sac, '" & strTel0800 & "' as param_0800 FROM `os` INNER JOIN `uc` ON `os`.`id_uc` = `uc`.`id` WHERE `os`.`id` = " & LiteralSql(pProtocolo) & " AND `os`.`id_sub` = " & LiteralSql(pSubProtocolo)

        If classMySQL.Consultar(strSelect, rstConsulta, True, True) Then
            If rstConsulta.RecordCount > 0 Then
                Try
                    oRptDocument.Load(My.Application.Info.DirectoryPath & "\rel\RelAnalisePertubacaoCartaLaudoTecnico.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelAnalisePertubacaoCartaLaudoTecnico.rpt`!", vbCritical)
                    Exit Sub
                End Try
                oRptDocument.SetDataSource(rstConsulta)
                oRptDocument.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Analise Perturbação - Laudo Técnico", "", ""))
                oRptDocument.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))

                Dim oFormRelatorio As New Apoio.UI.frmRelatorio
                oFormRelatorio.Text = "Analise Perturbação - Laudo Técnico"
                oFormRelatorio.cryRpt = oRptDocument
                oFormRelatorio.ShowDialog(pFormOrigem)
                oFormRelatorio.BringToFront()
            Else
                'se não retornou dados
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            'erro na consulta
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub
    ''' <summary>
    ''' Prints the supply-voltage communication and then records the fee on the order.
    ''' pNumerComunicacao only appears in the header title.
    ''' </summary>
    Public Sub ImprimeComunicacaoTensaoFornecimento(pFormOrigem As Form, pProtocolo As String, pSubProtocolo As String, pNumerComunicacao As String, id_uc As Double)
        Dim oRptDocument As New CrystalDecisions.CrystalReports.Engine.ReportDocument()
        Dim strSelect As String = ""

        Dim rstConsulta As New ADODB.Recordset

        Dim strTipoComunicacao As String = GetValorCampoTabela("id_class_comercial", "os", "id = " & LiteralSql(pProtocolo) & " AND id_sub = " & LiteralSql(pSubProtocolo), "", True, "")
        ' The fee is looked up for the given id_uc with the same "20.06" literal. It is computed
        ' before the query, so it is available both as a report parameter and for the update after
        ' viewing.
        Dim valor_taxa As Double = getValorTaxaPorFase(id_uc, "20.06")

        strSelect = "SELECT "
        strSelect += " id,"
        strSelect += " protocolo,"
        strSelect += " protocolo_sub    AS subprotocolo,"
        strSelect += " data,"
        strSelect += " nome_uc          AS nome,"
        ' Each uc column comes from its own subquery instead of a join. A communication whose
        ' id_uc has no uc row is still returned, with NULL address, district, city and zlc.
        strSelect += " (SELECT endereco FROM uc WHERE uc.id=comunicacao.id_uc) AS endereco,"
        strSelect += " (SELECT bairro FROM uc WHERE uc.id=comunicacao.id_uc)   AS bairro,"
        strSelect += " (SELECT cidade FROM uc WHERE uc.id=comunicacao.id_uc)   AS municipio,"
        strSelect += " id_uc,"
        strSelect += " (SELECT zlc FROM uc WHERE uc.id=comunicacao.id_uc)      AS zlc,"
        strSelect += " data_variavel as data_medicao,"
        strSelect += " nome_colaborador,"
        strSelect += " observacao as obs"
        strSelect += " FROM comunicacao"
        ' Every comunicacao row with this protocol and sub-protocol goes to the report, not only
        ' the one numbered pNumerComunicacao.
        strSelect += " WHERE protocolo = " & LiteralSql(pProtocolo) & " "
        strSelect += " AND protocolo_sub = " & LiteralSql(pSubProtocolo) & " "

        If classMySQL.Consultar(strSelect, rstConsulta, True, True) Then
            If rstConsulta.RecordCount > 0 Then
                Try
                    oRptDocument.Load(My.Application.Info.DirectoryPath & "\rel\RelComunicacaoNivelTensao.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelComunicacaoNivelTensao.rpt`!", vbCritical)
                    Exit Sub
                End Try
                oRptDocument.SetDataSource(rstConsulta)
                ' Only the header subreport is bound here, unlike the letters above, which also
                ' bind the footer.
                oRptDocument.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Comunicação N.º " & pNumerComunicacao & " - Tensão de Fornecimento", "", ""))
                ' SetParameterValue needs the loaded document, so both parameters are set after
                ' Load.
                oRptDocument.SetParameterValue("pValorTaxa", valor_taxa)
                ' IIf returns an Object. Any class other than "20.06", including an empty lookup
                ' result, sends an empty string.
                oRptDocument.SetParameterValue("pTipoComunicacao", IIf(strTipoComunicacao = "20.06", "TENSAO_FORNECIMENTO", ""))

                Dim oFormRelatorio As New Apoio.UI.frmRelatorio
                oFormRelatorio.Text = "Comunicação de Medição de Tensão de Fornecimento - Protocolo " & pProtocolo
                oFormRelatorio.cryRpt = oRptDocument
                oFormRelatorio.ShowDialog(pFormOrigem)
                oFormRelatorio.BringToFront()

                ' This runs only on the path where rows were found, and only after the viewer is
                ' closed. os.valor is set to the fee for the same protocol and sub-protocol,
                ' whether or not the user printed.
                classMySQL.Executar("update os set valor=" & SetDoubleMySql(valor_taxa) & " where id=" & LiteralSql(pProtocolo) & " and id_sub=" & LiteralSql(pSubProtocolo), True, True, 0)
            Else
                'se não retornou dados
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            'erro na consulta
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Turns a value into a quoted MySQL string literal. It is used for every value placed in a
    ''' WHERE clause and for the company name columns.
    ''' </summary>
    Private Function LiteralSql(pValor As String) As String
        ' A Nothing value becomes an empty string, so the result is '' rather than an exception.
        Dim strValor As String = If(pValor, "")
        ' Backslashes are doubled because MySQL treats them as escapes inside quotes, and single
        ' quotes are doubled so they stay inside the literal. For example, O'Brien\A becomes
        ' 'O''Brien\\A'.
        Return "'" & strValor.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

End Module
