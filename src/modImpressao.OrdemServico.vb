Imports Modulos

Partial Public Module modImpressao

    ''' <summary>
    ''' Builds a one-row temporary table for an order and its sub-protocol. It then picks a layout
    ''' from the commercial class and either prints it or opens it in the viewer.
    ''' </summary>
    Public Sub ImprimeOS(ByVal pProtocolo As String, _
                         ByVal pIdUc As Integer, _
                         ByVal pDescricao As String, _
                         ByVal pServSolicitado As String, _
                         ByVal pFormOrigem As Form, _
                         ByVal pFechaTela As Boolean, _
                         ByVal pIdSubProtocolo As String, _
                         Optional ByVal pTabelaUc As String = "uc", _
                         Optional ByVal bImpressora As Boolean = False, _
                         Optional ByVal NomedaImpressoara As String = "")
        ' strSQL is rebuilt for every statement in this method: the order query, the temp_os
        ' table, the data query, the neighbour lookups, the INSERT, the final read and the
        ' installed-load query.
        Dim strSQL As String = ""
        ' rst holds only the order row with its commercial class. It is closed inside the found
        ' branch, after every field the method needs has been copied into local variables.
        Dim rst As New ADODB.Recordset
        ' Set after the order query to either consumidor or reclamante. It becomes the table
        ' aliased c in the data query, so both tables must expose the same column names.
        Dim pTabConsumidor As String = ""
        ' The commercial class code steers most later choices: the layout file, the description
        ' rewrite, the disconnection date lookup and which header subreport is used. It stays ""
        ' when the order is not found.
        Dim pClassComercial As String = ""
        Dim pUsuario As String = ""
        ' The order's sequence number as text. It appears in the header subtitle and in the
        ' viewer's window title, and it prints as an empty string when the order row is missing.
        Dim pSeqOs As String = ""
        ' A value above zero means the order has a consumer, which picks the consumidor table.
        ' Zero falls back to the reclamante table.
        Dim pCodConsumidor As Integer = 0
        Dim pCodUc As Integer = 0
        ' A value above zero switches the installed-load query to filter by complaint author
        ' instead of by pIdUc.
        Dim pCodReclamante As Integer = 0
        Dim pSolicitante As String = ""
        ' Passed to the report as pTipoFase on non-30.01 layouts, where an empty value prints as
        ' "-".
        Dim pTipoFase As String = ""
        ' Default used when the order row is not found.
        Dim pDtSolicitacao As Date = classPrincipal.GetDataHoraMySQL()
        ' Filled from nss.usuarios by the order's user id, and looked up a second time through
        ' pUsuario for class 30.01.
        Dim pNomeUsuario As String = ""

        ' The term, its unit, the working-days flag and the due date are assigned only when the
        ' order row is found. If it is not found, pDataLimite keeps the default Date value.
        Dim pPrazo As Integer
        Dim pUnidade As String
        Dim pUteis As Boolean
        Dim pDataLimite As Date

        ' Ends up as the text of formula field f_visualizar_apr, either "1" or "0", taken from
        ' imprime_apr of the order's commercial class.
        Dim pAprovacao As String = 0
        ' Written into temp_os.historico, the last column of the INSERT.
        Dim pObservacao As String = ""
        ' A layout file name relative to the rel folder under the application directory. It stays
        ' empty only when the configuration keys it is read from are empty.
        Dim pRelatorio As String = ""
        ' Remains "" except for classes 30.12.06 and 30.12.08. It is passed to the report only on
        ' the non-30.01 path.
        Dim pDataDesligamento As String = ""
        ' Mother and father names joined. The 30.01 layout receives this value as pFiliacao.
        Dim pFiliacao As String = ""

        ' Read once at the start, with False as the default. It is checked before the
        ' installed-load subreport is bound.
        Dim pImprimeCargaInstalada As Boolean = classPrincipal.GetConfig("sistema.rpt.os.imprimirCargaInstalada", False)

        ' Reset before the order query is built.
        strSQL = ""
        ' The order query reads the order's own columns together with the term settings of its
        ' commercial class, all in one row.
        strSQL += " SELECT `id_class_comercial`, `id_usuario`, `sequencia_os`, `id_consumidor`, `id_uc`, " & vbCrLf
        strSQL += " `id_reclamante`, `solicitante`, `tipo_fase`, `data`, `descricao_motivo`, " & vbCrLf
        ' The urban term applies only when ti is 'U'; every other value uses the rural term.
        strSQL += " IF(`os`.`ti` = 'U', `cc`.`prazo_urbano`, `prazo_rural`) AS `prazo`, `cc`.`unidade`, " & vbCrLf
        ' prazo_uteis is compared with 1 further down to decide between working days and calendar
        ' days.
        strSQL += " `cc`.`prazo_uteis` AS `uteis`, " & vbCrLf
        ' The order's observation is used when present, otherwise its history. The result is
        ' printed as historico.
        strSQL += " IFNULL(`os`.`observacao`, `os`.`historico`) AS `obs`, " & vbCrLf
        ' imprime_apr becomes the "1" or "0" text that is written into the approval formula field.
        strSQL += " `cc`.`imprime_apr` AS `imprime_apr`" & vbCrLf
        ' The os table is named without an alias, so the ti and observacao columns are qualified
        ' with `os`.
        strSQL += " FROM `os` " & vbCrLf
        ' LEFT JOIN keeps the order row even when its class has no classificacao_comercial row. In
        ' that case every cc column comes back NULL.
        strSQL += " LEFT JOIN `classificacao_comercial` `cc` ON `os`.`id_class_comercial` = `cc`.`id`" & vbCrLf
        ' Both keys are compared as quoted strings after being passed through SetStringMySql, so
        ' the caller may pass them as text.
        strSQL += " WHERE `os`.`id` = '" & classPrincipal.SetStringMySql(pProtocolo) & "' AND `id_sub` = '" & classPrincipal.SetStringMySql(pIdSubProtocolo) & "' "

        ' Only the RecordCount below decides whether the order was found.
        classMySQL.Consultar(strSQL, rst)

        ' With no order row, every variable keeps its default. pClassComercial is then empty, so
        ' the method goes on with the configured default layout and a blank description override.
        If rst.RecordCount > 0 Then
            ' Each field is read through ValidarCampo with a fallback that matches the target
            ' variable: "" for text and 0 for ids.
            pClassComercial = classPrincipal.ValidarCampo(rst.Fields("id_class_comercial"), "")
            pUsuario = classPrincipal.ValidarCampo(rst.Fields("id_usuario"), "")
            pSeqOs = classPrincipal.ValidarCampo(rst.Fields("sequencia_os"), "")
            pCodConsumidor = classPrincipal.ValidarCampo(rst.Fields("id_consumidor"), 0)
            pCodUc = classPrincipal.ValidarCampo(rst.Fields("id_uc"), 0)
            pCodReclamante = classPrincipal.ValidarCampo(rst.Fields("id_reclamante"), 0)
            pSolicitante = classPrincipal.ValidarCampo(rst.Fields("solicitante"), "")
            pTipoFase = classPrincipal.ValidarCampo(rst.Fields("tipo_fase"), "")
            ' The order date is read without a fallback, and it replaces the GetDataHoraMySQL
            ' default. It is the start point for the due date and the value written to data_soli
            ' and hor_soli.
            pDtSolicitacao = rst.Fields("data").Value
            pObservacao = classPrincipal.ValidarCampo(rst.Fields("obs"), "")

            ' Unit and term are read with no null fallback, so the order needs a matching
            ' classificacao_comercial row for these two reads.
            pUnidade = rst.Fields("unidade").Value
            ' The term count goes to GetDataLimite along with the term code chosen below.
            pPrazo = rst.Fields("prazo").Value

            ' Only a stored value equal to 1 counts as working days. Any other value selects
            ' calendar days when the unit is not "horas".
            pUteis = (rst.Fields("uteis").Value = 1)

            ' The term code is "HS" when the unit is "horas". Otherwise it is "DU" for working
            ' days or "DC" for calendar days. For example, unidade "dias" with uteis 1 gives "DU".
            pDataLimite = classPrincipal.GetDataLimite(pDtSolicitacao, If(pUnidade = "horas", "HS", If(pUteis, "DU", "DC")), pPrazo)

            ' The user id is concatenated unquoted into the filter of this lookup on the
            ' nss.usuarios table.
            pNomeUsuario = classPrincipal.GetValorCampoTabela("nome", _
                                                              "nss.usuarios", _
                                                              "id = " & rst.Fields("id_usuario").Value)

            ' A true or nonzero imprime_apr gives "1", and anything else gives "0".
            pAprovacao = If(rst.Fields("imprime_apr").Value, "1", "0")

            ' For class 30.08 the caller's description is replaced by the stored reason. For 30.10
            ' the reason is appended instead, so "X" becomes "X - reason".
            If pClassComercial = "30.08" Then
                ' ToString turns the stored reason into text, so a NULL reason yields an empty
                ' description for class 30.08.
                pDescricao = rst.Fields("descricao_motivo").Value.ToString
            End If

            If pClassComercial = "30.10" Then
                ' For class 30.10, a description "Troca" with reason "Defeito" becomes "Troca -
                ' Defeito".
                pDescricao &= " - " & rst.Fields("descricao_motivo").Value.ToString
            End If

            ' Closed here only. In the not-found path the recordset is left as Consultar returned
            ' it.
            rst.Close()
        End If

        ' The consumer table is chosen by the order's consumer id, not by any argument. For
        ' example, id_consumidor 0 joins reclamante under alias c.
        If pCodConsumidor > 0 Then
            pTabConsumidor = "consumidor"
        Else
            pTabConsumidor = "reclamante"
        End If

        ' Class 30.01 always uses its own fixed layout and reloads the attendant name from
        ' pUsuario. Every other class takes the configured default layout.
        If pClassComercial = "30.01" Then
            ' A fixed file name for class 30.01, loaded from the same rel folder as every other
            ' layout.
            pRelatorio = "MovCad_PRITAVEX.rpt"
            ' Uses pUsuario as text, so an order without a user gives the filter "id = " with
            ' nothing after it.
            pNomeUsuario = classPrincipal.GetValorCampoTabela("nome", "nss.usuarios", "id = " & pUsuario)
        Else
            ' The default layout comes from key sistema.rpt.os, with "" as the fallback, which
            ' triggers the message below when the key is unset.
            pRelatorio = classPrincipal.GetConfig("sistema.rpt.os", "")
        End If

        ' Classes 30.13.xx whose last two digits are 23 to 28 switch to the works layout. For
        ' example, "30.13.25" ends in 25 and is in range, while "30.13.29" is not.
        If Left(pClassComercial, 5) = "30.13" Then
            ' Right takes the last two characters and Convert.ToSingle parses them. A non-numeric
            ' suffix throws, and nothing in this method catches it. A bare "30.13" yields "13",
            ' which is outside the range.
            If Convert.ToSingle(Microsoft.VisualBasic.Right(pClassComercial, 2)) >= 23 And Convert.ToSingle(Microsoft.VisualBasic.Right(pClassComercial, 2)) <= 28 Then
                ' If sistema.rpt.os_obras is unset, pRelatorio becomes "" and the check below
                ' stops before anything is built.
                pRelatorio = classPrincipal.GetConfig("sistema.rpt.os_obras", "")
            End If
        End If

        ' An empty layout name stops here. No temporary table is built and nothing is printed.
        If pRelatorio = "" Then
            ' Only a message is shown. No report is built and the method ends after this branch.
            MsgBox("O nome do RPT da Ordem de Serviço não está configurado!", MsgBoxStyle.Critical)
        Else
            ' For 30.12.06 the disconnection date is read from this sub-order itself. For 30.12.08
            ' it is read from the order whose id_sub_parent equals this sub-protocol.
            If pClassComercial = "30.12.06" Then
                ' Filters on this order's own id and id_sub, both quoted and escaped.
                pDataDesligamento = classPrincipal.GetValorCampoTabela("data_desligamento", _
                                               "os", _
                                               "id = '" & classPrincipal.SetStringMySql(pProtocolo) & "' AND id_sub = '" & classPrincipal.SetStringMySql(pIdSubProtocolo) & "'")
            ElseIf pClassComercial = "30.12.08" Then
                ' Here id_sub_parent is matched against the caller's sub-protocol, which finds the
                ' child order of this sub-protocol.
                pDataDesligamento = classPrincipal.GetValorCampoTabela("data_desligamento", _
                                               "os", _
                                               "id = '" & classPrincipal.SetStringMySql(pProtocolo) & "' AND id_sub_parent = '" & classPrincipal.SetStringMySql(pIdSubProtocolo) & "'")
            End If

            ' In view mode the report document is handed to the viewer form. In print mode it is
            ' disposed right after printing.
            Dim rptOs As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            ' rstOs first carries the data query and is then reused for the SELECT from temp_os.
            Dim rstOs As New ADODB.Recordset
            ' Filled only on the uc branch. It supplies the *_proximo columns when it holds
            ' exactly one row.
            Dim rstUcProximo As New ADODB.Recordset
            ' On the uc branch it holds the previous unit on the route. On other unit tables it
            ' holds the reference unit.
            Dim rstUcAnterior As New ADODB.Recordset

            ' Temporary tables in MySQL belong to the connection. Dropping first means a temp_os
            ' left by an earlier call on the same connection cannot add a second row to the SELECT
            ' below.
            classMySQL.Executar("DROP TEMPORARY TABLE IF EXISTS `temp_os` ")

            ' The layouts bind to these column names, so renaming a column here requires the same
            ' change in every .rpt that reads temp_os.
            strSQL = "CREATE TEMPORARY TABLE IF NOT EXISTS `temp_os` ( "
            strSQL &= "`protocolo` varchar(20) DEFAULT NULL,"
            strSQL &= "`sub_protocolo` varchar(20) DEFAULT NULL,"
            strSQL &= "`zona` varchar(10) NOT NULL DEFAULT '',"
            strSQL &= "`livro` varchar(10) NOT NULL DEFAULT '',"
            strSQL &= "`conta` varchar(10) NOT NULL DEFAULT '',"
            strSQL &= "`iduc_proximo` varchar(10) NOT NULL DEFAULT '',"
            strSQL &= "`iduc_anterior` varchar(10) NOT NULL DEFAULT '',"
            strSQL &= "`zlc` varchar(50) NOT NULL DEFAULT '',"
            strSQL &= "`zlc_proximo` varchar(50) NOT NULL DEFAULT '',"
            strSQL &= "`zlc_anterior` varchar(50) NOT NULL DEFAULT '',"
            strSQL &= "`medidor_proximo` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`medidor_anterior` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`rota` varchar(50) NOT NULL DEFAULT '',"
            strSQL &= "`sequencia` varchar(50) NOT NULL DEFAULT '',"
            strSQL &= "`id_consumidor` int(11) NOT NULL DEFAULT '0',"
            strSQL &= "`nome` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`nome_proximo` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`nome_anterior` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`endereco` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`numero` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`complem` varchar(255) NOT NULL DEFAULT '',"
            strSQL &= "`bairro` varchar(60) DEFAULT NULL,"
            strSQL &= "`cidade` varchar(60) DEFAULT NULL,"
            strSQL &= "`telefone` varchar(30) NOT NULL DEFAULT '',"
            strSQL &= "`telefone_consumidor` varchar(100) NOT NULL DEFAULT '',"
            strSQL &= "`cpf_cnpj` varchar(18) NOT NULL DEFAULT '',"
            strSQL &= "`ie` varchar(40) NOT NULL DEFAULT '',"
            strSQL &= "`ponto_refer` varchar(100) NOT NULL DEFAULT '',"
            strSQL &= "`medidor` varchar(100) DEFAULT '',"
            strSQL &= "`classe` varchar(255) DEFAULT NULL,"
            strSQL &= "`ta` varchar(60) DEFAULT NULL,"
            strSQL &= "`fase` char(60) DEFAULT NULL,"
            strSQL &= "`faselig` varchar(60) DEFAULT NULL,"
            strSQL &= "`atividade` varchar(100) DEFAULT NULL,"
            strSQL &= "`servsolv` varchar(255) DEFAULT NULL,"
            strSQL &= "`descr_serv` text,"
            strSQL &= "`prioridade` varchar(30) DEFAULT NULL,"
            strSQL &= "`zona_serv` varchar(30) DEFAULT NULL,"
            strSQL &= "`area` varchar(30) DEFAULT NULL,"
            strSQL &= "`atendente` varchar(50) DEFAULT NULL,"
            ' Zero-date defaults apply only when the INSERT leaves a column out. data_nascto is
            ' always set, either to NULL or to a formatted date.
            strSQL &= "`data_nascto` date DEFAULT '0000-00-00',"
            strSQL &= "`data_soli` datetime DEFAULT '0000-00-00 00:00:00',"
            strSQL &= "`hor_soli` time DEFAULT '00:00:00',"
            strSQL &= "`nome_soli` varchar(255) DEFAULT NULL,"
            strSQL &= "`rg_soli` varchar(25) DEFAULT NULL,"
            strSQL &= "`situacao` char(60) DEFAULT NULL,"
            strSQL &= "`padrao` varchar(30) DEFAULT NULL,"
            strSQL &= "`tp_ligacao` varchar(50) DEFAULT NULL,"
            strSQL &= "`celular` varchar(40) DEFAULT NULL,"
            strSQL &= "`seq` int(11) DEFAULT NULL,"
            strSQL &= "`tipo_medidor` varchar(100) NOT NULL DEFAULT '',"
            strSQL &= "`instal` varchar(50) DEFAULT '',"
            strSQL &= "`dia_vencimento` char(2) DEFAULT '',"
            strSQL &= "`descricao_fabricante` varchar(200) DEFAULT '',"
            strSQL &= "`modelo` varchar(200) DEFAULT '',"
            strSQL &= "`ultima_leitura_kwh` double DEFAULT NULL,"
            strSQL &= "`numero_digitos` varchar(200) DEFAULT '',"
            strSQL &= "`const_kwh` double DEFAULT NULL,"
            strSQL &= "`descricao_tensao` varchar(200) DEFAULT '',"
            strSQL &= "`descricao_corrente` varchar(200) DEFAULT '',"
            strSQL &= "`descricao_tipo_medidor` varchar(200) DEFAULT '',"
            strSQL &= "`cep` varchar(20) DEFAULT '',"
            strSQL &= "`tensao` varchar(50) DEFAULT '',"
            strSQL &= "`endereco_entrega` varchar(255) DEFAULT '',"
            strSQL &= "`cidade_entrega` varchar(255) DEFAULT '',"
            strSQL &= "`cep_entrega` varchar(255) DEFAULT '',"
            strSQL &= "`numero_entrega` varchar(255) DEFAULT '',"
            strSQL &= "`bairro_entrega` varchar(255) DEFAULT '',"
            strSQL &= "`uf_entrega` varchar(255) DEFAULT '',"
            strSQL &= "`complemento_entrega` varchar(255) DEFAULT '',"
            strSQL &= "`id_medidor` int(11) DEFAULT '0',"
            strSQL &= "`descricao_transformador` varchar(255) DEFAULT '0',"
            ' historico is the last column, and it matches the last assignment of the INSERT,
            ' which has no trailing comma.
            strSQL &= "`historico` TEXT);"

            ' The result of the CREATE is not used. The data query runs next either way.
            classMySQL.Executar(strSQL)

            ' The data query joins the order to its unit, meter and consumer. It returns one row
            ' per order and sub-protocol, which becomes the single temp_os row.
            strSQL = ""
            strSQL &= " SELECT `o`.`id_consumidor`, " & vbCrLf
            strSQL &= "        `c`.`nome`, " & vbCrLf
            strSQL &= "        `c`.`cpf_cnpj`, " & vbCrLf
            strSQL &= "        `c`.`rg`, " & vbCrLf
            strSQL &= "        `c`.`ie`, " & vbCrLf
            strSQL &= "        `c`.`data_nascimento`, " & vbCrLf
            strSQL &= "        `c`.`nome_pai`, " & vbCrLf
            strSQL &= "        `c`.`nome_mae`, " & vbCrLf
            ' A NULL registration becomes 0, and 0 leaves the "Matrícula" part out of the header
            ' subtitle.
            strSQL &= "        COALESCE(`c`.`matricula`, 0) AS `matricula`, " & vbCrLf
            ' Consumer phones get their own aliases so they do not collide with the unit's
            ' telefone and celular columns.
            strSQL &= "        `c`.`telefone` AS `telefone_consumidor`, " & vbCrLf
            strSQL &= "        `c`.`celular` AS `celular_consumidor`, " & vbCrLf
            strSQL &= "        `o`.`id_uc`, " & vbCrLf
            strSQL &= "        `u`.`zlc`, " & vbCrLf
            strSQL &= "        `u`.`grupo`, " & vbCrLf
            strSQL &= "        `u`.`rota`, " & vbCrLf
            strSQL &= "        `u`.`sequencia`, " & vbCrLf
            strSQL &= "        `u`.`situacao`, " & vbCrLf
            strSQL &= "        `u`.`id_classe`, " & vbCrLf
            ' classe is written to both the classe and atividade columns of temp_os.
            strSQL &= "        `u`.`descricao_classe` AS `classe`, " & vbCrLf
            ' Only the first 3 characters of the tariff class description are kept; they are
            ' stored in the ta column.
            strSQL &= "        LEFT(`u`.`descricao_classe_tar`, 3) AS `subClasse`, " & vbCrLf
            ' Address fields take the unit's value first and fall back to the consumer's value
            ' when the unit's is NULL.
            strSQL &= "        COALESCE(`u`.`endereco`, `c`.`endereco`) AS `endereco`, " & vbCrLf
            strSQL &= "        COALESCE(`u`.`numero`, `c`.`numero`) AS `numero`, " & vbCrLf
            strSQL &= "        COALESCE(`u`.`complemento`, `c`.`complemento`) AS `complemento`, " & vbCrLf
            strSQL &= "        COALESCE(`u`.`cep`, `c`.`cep`) AS `cep`, " & vbCrLf
            strSQL &= "        COALESCE(`u`.`bairro`, `c`.`bairro`) AS `bairro`, " & vbCrLf
            strSQL &= "        COALESCE(`u`.`cidade`, `c`.`municipio`) AS `cidade`, " & vbCrLf
            strSQL &= "        COALESCE(`u`.`uf`, `c`.`uf`) AS `uf`, " & vbCrLf
            strSQL &= "        `u`.`endereco_entrega`, " & vbCrLf
            strSQL &= "        `u`.`cidade_entrega`, " & vbCrLf
            strSQL &= "        `u`.`cep_entrega`, " & vbCrLf
            strSQL &= "        `u`.`numero_entrega`, " & vbCrLf
            strSQL &= "        `u`.`bairro_entrega`, " & vbCrLf
            strSQL &= "        `u`.`uf_entrega`, " & vbCrLf
            strSQL &= "        `u`.`complemento_entrega`, " & vbCrLf
            strSQL &= "        `u`.`dia_vencimento`, " & vbCrLf
            strSQL &= "        `u`.`telefone`, " & vbCrLf
            strSQL &= "        `u`.`celular`, " & vbCrLf
            ' On a non-uc unit table this id chooses the reference unit, which is read from uc.
            strSQL &= "        `u`.`id_uc_referencia`, " & vbCrLf
            strSQL &= "        `u`.`descricao_local_referencia`, " & vbCrLf
            strSQL &= "        `u`.`historico`, " & vbCrLf
            strSQL &= "        `m`.`numero` AS `numero_medidor`, " & vbCrLf
            strSQL &= "        `u`.`tensao`, " & vbCrLf
            strSQL &= "        `u`.`fase_ligacao`, " & vbCrLf
            strSQL &= "        `u`.`tipo_fase`, " & vbCrLf
            strSQL &= "        `u`.`regiao`, " & vbCrLf
            strSQL &= "        `u`.`tipo_ligacao`, " & vbCrLf
            strSQL &= "        `u`.`id_medidor`, " & vbCrLf
            strSQL &= "        `m`.`descricao_fabricante`, " & vbCrLf
            strSQL &= "        `m`.`modelo`, " & vbCrLf
            strSQL &= "        `m`.`ultima_leitura_kwh`, " & vbCrLf
            strSQL &= "        `m`.`numero_digitos`, " & vbCrLf
            strSQL &= "        `m`.`const_kwh`, " & vbCrLf
            strSQL &= "        `m`.`descricao_tensao`, " & vbCrLf
            strSQL &= "        `m`.`descricao_corrente`, " & vbCrLf
            strSQL &= "        `m`.`descricao_tipo_medidor`, " & vbCrLf
            ' Meter columns are NULL when the unit has no meter or the meter is not found, because
            ' of the LEFT JOINs.
            strSQL &= "        `m`.`descricao_transformador` " & vbCrLf
            strSQL &= " FROM `os` `o` " & vbCrLf
            ' The unit table name is placed directly into the query as an identifier. Meter data
            ' comes from the measurement database named in strBD_Medicao.
            strSQL &= " LEFT JOIN `" & pTabelaUc & "` `u` ON (`o`.`id_uc` = `u`.`id`) " & vbCrLf
            strSQL &= " LEFT JOIN `" & classPrincipal.strBD_Medicao & "`.`medidor` `m` ON (`u`.`id_medidor` = `m`.`id`) " & vbCrLf
            strSQL &= " LEFT JOIN `" & pTabConsumidor & "` `c` ON (`o`.`id_consumidor` = `c`.`id`) " & vbCrLf
            ' The same quoted and escaped keys as the order query, so this returns the same order
            ' row.
            strSQL &= " WHERE `o`.`id` = '" & classPrincipal.SetStringMySql(pProtocolo) & "' AND `o`.`id_sub` = '" & classPrincipal.SetStringMySql(pIdSubProtocolo) & "' "

            ' If this query fails or returns no row, the method ends without a message and the
            ' temporary table stays empty.
            If classMySQL.Consultar(strSQL, rstOs) Then
                If rstOs.RecordCount > 0 Then

                    ' Neighbour lookups by route and sequence run only for the main uc table. Any
                    ' other unit table gets just its reference unit, which is always read from uc.
                    If pTabelaUc = "uc" Then

                        ' The unit with the next higher sequence on the same route fills the
                        ' *_proximo columns.
                        strSQL = "SELECT u.sequencia, u.rota, u.nome, u.id, u.zlc, m.numero "
                        ' Uses pTabelaUc, which on this branch is always "uc".
                        strSQL &= "FROM " & pTabelaUc & " u "
                        strSQL &= "LEFT JOIN " & classPrincipal.strBD_Medicao & ".medidor m ON (u.id_medidor = m.id) "
                        ' Sequence and route are concatenated unquoted, so both must hold numeric
                        ' text for this query to be valid.
                        strSQL &= "WHERE u.sequencia > " & classPrincipal.ValidarCampo(rstOs.Fields("sequencia"), "") & " And u.rota = " & classPrincipal.ValidarCampo(rstOs.Fields("rota"), "") & " "
                        ' Ascending order with LIMIT 1 gives the closest higher sequence. For
                        ' example, sequences 10, 12 and 15 on route 3 with the current unit at 12
                        ' give 15.
                        strSQL &= "ORDER BY u.sequencia ASC LIMIT 1 "

                        ' A failed lookup shows a message but continues, and the neighbour columns
                        ' then keep their defaults.
                        If Not classMySQL.Consultar(strSQL, rstUcProximo) Then
                            MsgBox("Erro ao consultar a Unidade Consumidora anterior!", MsgBoxStyle.Exclamation)
                        End If

                        ' The unit with the next lower sequence on the same route fills the
                        ' *_anterior columns.
                        strSQL = "SELECT u.sequencia, u.rota, u.nome, u.id, u.zlc, m.numero "
                        ' The same table and meter join as the next-unit lookup.
                        strSQL &= "FROM " & pTabelaUc & " u "
                        strSQL &= "LEFT JOIN " & classPrincipal.strBD_Medicao & ".medidor m ON (u.id_medidor = m.id) "
                        strSQL &= "WHERE u.sequencia < " & classPrincipal.ValidarCampo(rstOs.Fields("sequencia"), "") & " And u.rota = " & classPrincipal.ValidarCampo(rstOs.Fields("rota"), "") & " "
                        ' Descending order with LIMIT 1 gives the closest lower sequence. From 12
                        ' among 10, 12 and 15, the result is 10.
                        strSQL &= "ORDER BY u.sequencia DESC LIMIT 1 "

                        ' A failure here is also reported and not fatal. The *_anterior columns
                        ' then stay ''.
                        If Not classMySQL.Consultar(strSQL, rstUcAnterior) Then
                            MsgBox("Erro ao consultar a Unidade Consumidora posterior!", MsgBoxStyle.Exclamation)
                        End If

                    Else
                        ' The reference unit is stored in the *_anterior columns, and the
                        ' *_proximo columns stay at their '' defaults.
                        strSQL = "SELECT u.sequencia, u.rota, u.nome, u.id, u.zlc, m.numero "
                        ' The reference unit is always read from uc, whatever table the order's
                        ' unit came from.
                        strSQL &= "FROM `uc` u "
                        strSQL &= "LEFT JOIN " & classPrincipal.strBD_Medicao & ".medidor m ON (u.id_medidor = m.id) "
                        ' Concatenated unquoted. An empty id_uc_referencia leaves "u.id = " with
                        ' nothing after it.
                        strSQL &= "WHERE u.id = " & classPrincipal.ValidarCampo(rstOs.Fields("id_uc_referencia"), "")

                        ' A failed lookup shows a message, and rstUcAnterior then decides through
                        ' its RecordCount whether the *_anterior columns are filled.
                        If Not classMySQL.Consultar(strSQL, rstUcAnterior) Then
                            MsgBox("Erro ao consultar a Unidade Consumidora de Referencia!", MsgBoxStyle.Exclamation)
                        End If
                    End If

                    ' Filiation is formatted as mother, then "  |  ", then father, with a trailing
                    ' space, even when both names are empty.
                    pFiliacao = classPrincipal.ValidarCampo(rstOs.Fields("nome_mae"), "") & "  |  " & classPrincipal.ValidarCampo(rstOs.Fields("nome_pai"), "") & " "

                    ' The INSERT uses the SET form, so each column is named next to its value and
                    ' the order of assignments does not matter.
                    strSQL = "INSERT INTO temp_os SET "
                    ' Text values are wrapped in single quotes after SetStringMySql.
                    strSQL += " protocolo      = '" & classPrincipal.SetStringMySql(pProtocolo) & "', "
                    strSQL += " sub_protocolo  = '" & classPrincipal.SetStringMySql(pIdSubProtocolo) & "', "
                    ' The zlc code is split by position: the first 3 characters are zona,
                    ' characters 4 and 5 are livro, and the last 6 are conta. For example,
                    ' "00102000345" gives zona "001", livro "02" and conta "000345".
                    strSQL += " zona           = '" & classPrincipal.SetStringMySql(Microsoft.VisualBasic.Left(rstOs.Fields("zlc").Value.ToString, 3)) & "', "
                    strSQL += " livro          = '" & classPrincipal.SetStringMySql(Microsoft.VisualBasic.Mid(rstOs.Fields("zlc").Value.ToString, 4, 2)) & "', "
                    strSQL += " conta          = '" & classPrincipal.SetStringMySql(Microsoft.VisualBasic.Right(rstOs.Fields("zlc").Value.ToString, 6)) & "', "
                    ' The full zlc is stored as well, next to the three parts cut from it.
                    strSQL += " zlc            = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("zlc"), "")) & "', "
                    strSQL += " rota           = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("rota"), "")) & "', "
                    strSQL += " sequencia           = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("sequencia"), "")) & "', "

                    ' Next-unit columns exist only for the main uc table, because only that branch
                    ' queries rstUcProximo.
                    If pTabelaUc = "uc" Then
                        ' Neighbour columns are filled only when exactly one row came back;
                        ' otherwise they keep the table's '' defaults.
                        If rstUcProximo.RecordCount = 1 Then
                            strSQL += " zlc_proximo     = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcProximo.Fields("zlc"), "")) & "', "
                            strSQL += " iduc_proximo    = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcProximo.Fields("id"), "")) & "', "
                            strSQL += " nome_proximo    = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcProximo.Fields("nome"), "")) & "', "
                            strSQL += " medidor_proximo = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcProximo.Fields("numero"), "")) & "', "
                        End If
                    End If

                    ' Applies to both branches: the previous unit for uc, or the reference unit
                    ' for other tables.
                    If rstUcAnterior.RecordCount = 1 Then
                        strSQL += " zlc_anterior     = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcAnterior.Fields("zlc"), "")) & "', "
                        strSQL += " iduc_anterior    = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcAnterior.Fields("id"), "")) & "', "
                        strSQL += " nome_anterior    = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcAnterior.Fields("nome"), "")) & "', "
                        strSQL += " medidor_anterior = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstUcAnterior.Fields("numero"), "")) & "', "
                    End If
                    ' Every SET assignment ends with a comma except the last one (historico). Any
                    ' column added in between must keep that pattern or the INSERT will not parse.
                    strSQL += " id_consumidor  = '" & classPrincipal.ValidarCampo(rstOs.Fields("id_consumidor"), "") & "', "
                    ' Name, address and phones come from the joined consumer or complainant row,
                    ' with address parts falling back from unit to consumer.
                    strSQL += " nome           = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("nome"), "")) & "', "
                    strSQL += " endereco       = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("endereco"), "")) & "', "
                    strSQL += " numero         = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("numero"), "")) & "', "
                    strSQL += " complem        = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("complemento"), "")) & "', "
                    strSQL += " bairro         = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("bairro"), "")) & "', "
                    strSQL += " cep            = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("cep"), "")) & "', "
                    strSQL += " cidade         = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("cidade"), "")) & "', "
                    strSQL += " telefone       = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("telefone"), "")) & "', "
                    strSQL += " celular        = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("celular"), "")) & "', "
                    ' The separator is always added, so a consumer with no phones prints " / ".
                    strSQL += " telefone_consumidor = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("telefone_consumidor"), "") & " / " & classPrincipal.ValidarCampo(rstOs.Fields("celular_consumidor"), "")) & "', "
                    ' This assignment ends in a comma with no space, which still parses as a
                    ' separator.
                    strSQL += " cpf_cnpj       = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("cpf_cnpj"), "")) & "',"
                    strSQL += " ie             = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("ie"), "")) & "', "
                    strSQL += " medidor        = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("numero_medidor"), "")) & "', "
                    strSQL += " classe         = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("classe"), "")) & "', "
                    ' Receives the three-character subClasse value.
                    strSQL += " ta             = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("subClasse"), "")) & "', "
                    strSQL += " fase           = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("tipo_fase"), "")) & "', "
                    strSQL += " faselig        = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("fase_ligacao"), "")) & "', "
                    ' atividade repeats the unit's class description that is also stored in
                    ' classe.
                    strSQL += " atividade      = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("classe"), "")) & "', "
                    strSQL += " servsolv       = '" & classPrincipal.SetStringMySql(pServSolicitado) & "', "
                    strSQL += " descr_serv     = '" & classPrincipal.SetStringMySql(pDescricao) & "', "
                    ' Priority is always the fixed text NORMAL.
                    strSQL += " prioridade     = 'NORMAL', "
                    strSQL += " zona_serv      = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("regiao"), "")) & "', "
                    ' The attendant name from the order's user lookup, or from pUsuario for class
                    ' 30.01.
                    strSQL += " atendente      = '" & classPrincipal.SetStringMySql(pNomeUsuario) & "', "
                    ' The same moment is written twice: the full date-time in data_soli and the
                    ' time alone in hor_soli.
                    strSQL += " data_soli      = '" & Format(pDtSolicitacao, "yyyy-MM-dd HH:mm:ss") & "', "
                    ' Time alone from the same date. For example, 2014-03-05 14:07:09 gives
                    ' 14:07:09.
                    strSQL += " hor_soli       = '" & Format(pDtSolicitacao, "HH:mm:ss") & "', "
                    strSQL += " nome_soli      = '" & classPrincipal.SetStringMySql(pSolicitante) & "', "
                    ' rg_soli holds the consumer's rg, even though nome_soli holds the order's
                    ' solicitante.
                    strSQL += " rg_soli        = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("rg"), "")) & "', "
                    strSQL += " situacao       = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("situacao"), "")) & "', "
                    strSQL += " dia_vencimento = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("dia_vencimento"), "")) & "', "

                    ' A missing birth date is written as NULL explicitly instead of falling back
                    ' to the column's zero-date default.
                    If IsDBNull(rstOs.Fields("data_nascimento").Value) Then
                        ' Writing NULL keeps the layout from printing the zero-date default.
                        strSQL &= " data_nascto = NULL, "
                    Else
                        ' Only the date part is kept, in MySQL format. For example, 1980-07-21.
                        strSQL &= " data_nascto = '" & Format(rstOs.Fields("data_nascimento").Value, "yyyy-MM-dd") & "', "
                    End If

                    ' padrao is always written empty.
                    strSQL += " padrao         = '', "
                    strSQL += " tensao   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("tensao"), "")) & "', "
                    strSQL += " endereco_entrega   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("endereco_entrega"), "")) & "', "
                    strSQL += " cidade_entrega   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("cidade_entrega"), "")) & "', "
                    strSQL += " cep_entrega   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("cep_entrega"), "")) & "', "
                    strSQL += " numero_entrega   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("numero_entrega"), "")) & "', "
                    strSQL += " bairro_entrega   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("bairro_entrega"), "")) & "', "
                    strSQL += " uf_entrega   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("uf_entrega"), "")) & "', "
                    strSQL += " complemento_entrega   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("complemento_entrega"), "")) & "', "
                    strSQL += " descricao_fabricante   = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("descricao_fabricante"), "")) & "', "
                    strSQL += " modelo                 = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("modelo"), "")) & "', "
                    ' Numeric meter values go through SetDoubleMySql instead of SetStringMySql,
                    ' but they are still quoted.
                    strSQL += " ultima_leitura_kwh     = '" & classPrincipal.SetDoubleMySql(classPrincipal.ValidarCampo(rstOs.Fields("ultima_leitura_kwh"), "")) & "', "
                    strSQL += " numero_digitos         = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("numero_digitos"), "")) & "', "
                    strSQL += " const_kwh              = '" & classPrincipal.SetDoubleMySql(classPrincipal.ValidarCampo(rstOs.Fields("const_kwh"), "")) & "', "
                    strSQL += " descricao_tensao       = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("descricao_tensao"), "")) & "', "
                    strSQL += " descricao_corrente     = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("descricao_corrente"), "")) & "', "
                    strSQL += " descricao_tipo_medidor = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("descricao_tipo_medidor"), "")) & "', "
                    ' id_medidor is quoted without escaping. An empty value goes into the int
                    ' column as ''.
                    strSQL += " id_medidor = '" & classPrincipal.ValidarCampo(rstOs.Fields("id_medidor"), "") & "', "
                    strSQL += " tp_ligacao             = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("tipo_ligacao"), "")) & "', "
                    strSQL += " descricao_transformador = '" & classPrincipal.SetStringMySql(classPrincipal.ValidarCampo(rstOs.Fields("descricao_transformador"), "")) & "', "
                    ' The final assignment has no trailing comma, so the statement ends here.
                    strSQL += " historico = '" & classPrincipal.SetStringMySql(pObservacao) & "' "

                    ' The registration number feeds only the header subtitle.
                    Dim pMatricula As Integer

                    Try
                        ' Any failure to read or convert the value falls back to 0, and 0 hides
                        ' the registration in the subtitle.
                        pMatricula = rstOs.Fields("matricula").Value
                    Catch
                        pMatricula = 0
                    End Try

                    ' Whether printing goes ahead is decided by the RecordCount of the SELECT that
                    ' follows.
                    classMySQL.Executar(strSQL)

                    ' Closed so that the same recordset object can be reopened on temp_os.
                    rstOs.Close()

                    ' The aliases cpf and servsol repeat existing columns under names some layouts
                    ' expect. The logo comes from the first empresa row.
                    strSQL = "SELECT *, cpf_cnpj AS cpf, servsolv AS servsol, (SELECT logotipo_vertical FROM empresa LIMIT 1) AS logo_empresa "
                    ' temp_os holds exactly the one row inserted above, because the table was
                    ' dropped and recreated at the start.
                    strSQL += "FROM temp_os "

                    ' If this read fails or finds no row, nothing is printed or shown and no
                    ' message appears.
                    If classMySQL.Consultar(strSQL, rstOs) Then
                        If rstOs.RecordCount > 0 Then
                            Try
                                ' Layouts are loaded from the rel folder under the application
                                ' directory. A missing file shows a message and ends the method.
                                rptOs.Load(My.Application.Info.DirectoryPath & "\rel\" & pRelatorio)
                            Catch ex As Exception
                                ' The message names the configured file, so a wrong config value
                                ' is visible to the user.
                                MsgBox("Não foi possível localizar o arquivo `" & pRelatorio & "`!", MsgBoxStyle.Critical)
                                ' The recordset and the report document are released before
                                ' leaving, since no viewer will take ownership of them.
                                rstOs.Close()
                                rptOs.Dispose()
                                Exit Sub
                            End Try

                            ' The main report is bound to the temp_os row, including the cpf,
                            ' servsol and logo_empresa aliases.
                            rptOs.SetDataSource(rstOs)

                            ' Installed load is printed only when the config flag is on, the class
                            ' is not 30.01, and the layout has a subreport with this exact name.
                            If pImprimeCargaInstalada And pClassComercial <> "30.01" Then
                                ' The subreport is looked up by its exact name inside the loaded
                                ' layout.
                                If Not rptOs.Subreports.Item("Carga Instalada") Is Nothing Then
                                    Dim rstCarga As New ADODB.Recordset

                                    ' Lists the description, quantity and total power of each
                                    ' installed-load item.
                                    strSQL = "SELECT `carga_det`.`descricao`, `carga_det`.`quantidade`, `carga_det`.`potencia_total` "
                                    ' LEFT JOIN keeps a carga header even when it has no detail
                                    ' rows, and those rows come back with NULL columns.
                                    strSQL &= "FROM `carga` LEFT JOIN `carga_det` ON (`carga`.`id` = `carga_det`.`id`) "

                                    ' A complaint author id takes precedence over the order's
                                    ' unit. Without one, the filter uses the pIdUc argument, not
                                    ' the order's own id_uc.
                                    If pCodReclamante > 0 Then
                                        strSQL &= "WHERE `carga`.`id_reclamante` = " & pCodReclamante & " "
                                    Else
                                        strSQL &= "WHERE `carga`.`id_uc` = " & pIdUc & " "
                                    End If

                                    ' Items print in alphabetical order of description.
                                    strSQL &= "ORDER BY `carga_det`.`descricao` "

                                    ' A failed query leaves the subreport unbound.
                                    If classMySQL.Consultar(strSQL, rstCarga) Then
                                        ' An empty result gets one blank row with zero quantity
                                        ' and power, so the subreport still has a row to bind.
                                        If rstCarga.RecordCount = 0 Then
                                            ' For example, a unit with no load gets one row with
                                            ' descricao "", quantidade 0 and potencia_total 0.
                                            rstCarga.AddNew()
                                            rstCarga.Fields("descricao").Value = ""
                                            rstCarga.Fields("quantidade").Value = 0
                                            rstCarga.Fields("potencia_total").Value = 0
                                        End If

                                        If Not IsDBNull(rstCarga) Then
                                            ' Binds the load rows, or the single blank row, to the
                                            ' named subreport.
                                            rptOs.Subreports.Item("Carga Instalada").SetDataSource(rstCarga)
                                        End If
                                    End If
                                End If
                            End If

                            ' Class 30.01 uses the portrait header and company parameters; every
                            ' other class uses the landscape header and order parameters.
                            If pClassComercial = "30.01" Then
                                ' The title falls back to "Ordem de Serviço" when no service was
                                ' given. The subtitle looks like "Protocolo: 123-1 / Sequencial
                                ' OS: 45 / Matrícula: 9".
                                rptOs.Subreports.Item("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio(IIf(pServSolicitado = "", "Ordem de Serviço", pServSolicitado), _
                                             "Protocolo: " & pProtocolo & "-" & pIdSubProtocolo & " / Sequencial OS: " & pSeqOs & IIf(pMatricula > 0, " / Matrícula: " & pMatricula, ""), _
                                             ""))

                                ' Company data for the 30.01 parameters comes from empresa, which
                                ' has no filter, so the values are read from the row the recordset
                                ' is positioned on.
                                Dim rstCabecalho As New ADODB.Recordset

                                If classMySQL.Consultar("SELECT sigla, cidade, uf FROM empresa ", rstCabecalho) Then
                                    ' ToString turns NULL company fields into empty text.
                                    rptOs.SetParameterValue("pSiglaEmpresa", rstCabecalho.Fields("sigla").Value.ToString)
                                    rptOs.SetParameterValue("pMunicipio", rstCabecalho.Fields("cidade").Value.ToString)
                                    rptOs.SetParameterValue("pUf", rstCabecalho.Fields("uf").Value.ToString)
                                    ' Filiation is set only when the company query succeeds.
                                    rptOs.SetParameterValue("pFiliacao", pFiliacao)

                                    ' Closed only on success. The else branch below never opened
                                    ' it.
                                    rstCabecalho.Close()
                                Else
                                    ' Blank values keep the three parameters set when the company
                                    ' query fails. pFiliacao is not set on this path.
                                    rptOs.SetParameterValue("pSiglaEmpresa", "")
                                    rptOs.SetParameterValue("pMunicipio", "")
                                    rptOs.SetParameterValue("pUf", "")
                                End If
                            Else

                                ' The landscape header gets the same title and subtitle text as
                                ' the 30.01 portrait header.
                                rptOs.Subreports.Item("cab_paisagem.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio(IIf(pServSolicitado = "", "Ordem de Serviço", pServSolicitado), _
                                                                                     "Protocolo: " & pProtocolo & "-" & pIdSubProtocolo & " / Sequencial OS: " & pSeqOs & IIf(pMatricula > 0, " / Matrícula: " & pMatricula, ""), _
                                                                                     ""))
                                ' pIdUc is the caller's argument, not the id_uc read from the
                                ' order.
                                rptOs.SetParameterValue("pIdUc", pIdUc)
                                ' Empty unless the class is 30.12.06 or 30.12.08.
                                rptOs.SetParameterValue("pDataDesligamento", pDataDesligamento)
                                rptOs.SetParameterValue("pTipoFase", IIf(pTipoFase = "", "-", pTipoFase))
                                ' The layout receives the class code so it can vary its own
                                ' content.
                                rptOs.SetParameterValue("pClassComercial", pClassComercial)

                                ' The due date is passed only when the chosen layout is the
                                ' configured default one.
                                If classPrincipal.GetConfig("sistema.rpt.os", "") = pRelatorio Then
                                    ' For example, an order dated 05/03/2014 with a 2-day calendar
                                    ' term gets whatever date GetDataLimite returns for "DC" and
                                    ' 2.
                                    rptOs.SetParameterValue("pDataLimite", pDataLimite)
                                End If

                                ' The same 23 to 28 suffix check that picked the works layout.
                                ' Here it decides whether the company name is passed.
                                If Left(pClassComercial, 5) = "30.13" Then
                                    If Convert.ToSingle(Microsoft.VisualBasic.Right(pClassComercial, 2)) >= 23 And Convert.ToSingle(Microsoft.VisualBasic.Right(pClassComercial, 2)) <= 28 Then
                                        ' The company name comes from
                                        ' classPrincipal.strNomeEmpresa, not from the empresa
                                        ' query.
                                        rptOs.SetParameterValue("pNomeEmpresa", classPrincipal.strNomeEmpresa)
                                    End If
                                End If
                            End If

                            ' This formula field is set on every layout, so each layout used here
                            ' needs a field named f_visualizar_apr.
                            rptOs.DataDefinition.FormulaFields.Item("f_visualizar_apr").Text = pAprovacao

                            ' bImpressora chooses between sending the report straight to a printer
                            ' and opening the viewer.
                            If bImpressora = True Then

                                ' The printer is chosen by the name the caller passed in
                                ' NomedaImpressoara.
                                rptOs.PrintOptions.PrinterName = NomedaImpressoara
                                ' This prints one uncollated copy; a page range of 0 to 0 prints
                                ' every page.
                                rptOs.PrintToPrinter(1, False, 0, 0)
                                ' After printing, the method disposes the report itself, because
                                ' no viewer takes ownership of it.
                                rptOs.Dispose()
                                rstOs.Close()

                            Else
                                ' The viewer is shown modeless, owned by pFormOrigem. It receives
                                ' the flag that tells it whether to close the origin form.
                                Dim frm As New Apoio.UI.frmRelatorio

                                ' For example, protocol 123, sub-protocol 1 and sequence 45 give
                                ' "Ordem de Serviço Protocolo - 123 - 1 - Sequêncial OS - 45".
                                frm.Text = "Ordem de Serviço Protocolo - " & pProtocolo & " - " & pIdSubProtocolo & " - Sequêncial OS - " & pSeqOs
                                ' The viewer takes the report document, and rstOs stays open while
                                ' the report is shown.
                                frm.cryRpt = rptOs
                                frm.fecharTelaOrigem = pFechaTela
                                ' Show returns at once, so the method ends while the viewer stays
                                ' open.
                                frm.Show(pFormOrigem)
                            End If

                        End If
                    End If
                End If
            End If
        End If
    End Sub

End Module
