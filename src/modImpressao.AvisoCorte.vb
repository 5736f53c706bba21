' Builds and prints a disconnection-notice service order for one consumer unit. The procedure
' reads the order header from `os` by protocol and sub-protocol, then loads the unit with its
' meter and its consumer or claimant. It also finds the units just before and after it on the same
' route. All of this is flattened into one row of a session temporary table, which is read back as
' the main report's data source. Header and invoice subreports are bound separately, and the
' finished report goes either straight to a named printer or to a preview form. TextoSql escapes
' every text value placed in the hand-built SQL strings.
Imports ADODB
Imports Modulos
Imports Modulos.classPrincipal
Imports Apoio.UI


Partial Public Module modImpressao

    ''' <summary>
    ''' Prints the order identified by pProtocolo and pIdSubProtocolo, using the unit pIdUc read
    ''' from the table named by pTabelaUc. When bImpressora is True it prints to NomedaImpressoara;
    ''' otherwise it opens a preview owned by pFormOrigem, which receives pFechaTela. Nothing is
    ''' returned. Problems are reported through message boxes, or the procedure just ends when a
    ''' query yields no unit.
    ''' </summary>
    Public Sub ImprimeOS_Aviso_Corte(pProtocolo As String, _
                                    pIdUc As Integer, _
                                    pDescricao As String, _
                                    pServSolicitado As String, _
                                    pFormOrigem As Form, _
                                    pFechaTela As Boolean, _
                                    pIdSubProtocolo As String, _
                                    Optional pTabelaUc As String = "uc", _
                                    Optional bImpressora As Boolean = False, _
                                    Optional NomedaImpressoara As String = "")


        Dim sSql As String = ""
        Dim rst As New Recordset

        ' DADOS DA OS
        Dim strTipoCliente As String = ""
        Dim classCom As String = ""
        Dim usuario As String = ""
        Dim sequencia_os As String = ""
        Dim id_cliente As Integer = 0
        Dim id_uc As Integer = 0
        Dim id_reclamante As Integer = 0
        Dim solicitante As String = ""
        Dim tipo_fase As String = ""
        ' Starts at the server's current time, so a request date still exists when the order row
        ' is not found; it is overwritten by the order's own date below.
        Dim data_os As DateTime = GetDataHoraMySQL()
        Dim atendente As String = ""
        Dim nome_relatorio As String = ""
        Dim nomeMae_nomePai As String = ""

        ' Both keys are compared as quoted strings after escaping, so the protocol may hold any
        ' characters without breaking the statement.
        sSql = "SELECT id_class_comercial, id_usuario, sequencia_os, id_consumidor, id_uc, id_reclamante, solicitante, tipo_fase, data, descricao_motivo "
        sSql &= "FROM os "
        sSql &= "WHERE id = '" & TextoSql(pProtocolo) & "' "
        sSql &= "AND id_sub = '" & TextoSql(pIdSubProtocolo) & "' "

        ' BUSCANDO OS DADOS DA OS
        classMySQL.Consultar(sSql, rst, True, True)

        With rst
            ' With no matching order, every local keeps its initial value and printing still goes
            ' on. In that case id_cliente stays 0, so the person data is later read from the
            ' claimant table.
            If .RecordCount > 0 Then

                'DADOS DA OS
                classCom = ValidarCampo(.Fields("id_class_comercial"), "")
                usuario = ValidarCampo(.Fields("id_usuario"), "")
                sequencia_os = ValidarCampo(.Fields("sequencia_os"), "")
                ' ValidarCampo is given 0 as the fallback for numeric ids and an empty string for
                ' text fields.
                id_cliente = ValidarCampo(.Fields("id_consumidor"), 0)
                id_uc = ValidarCampo(.Fields("id_uc"), 0)
                id_reclamante = ValidarCampo(.Fields("id_reclamante"), 0)
                solicitante = ValidarCampo(.Fields("solicitante"), "")
                tipo_fase = ValidarCampo(.Fields("tipo_fase"), "")
                ' Unlike the fields around it, data has no fallback, and CDate needs a non-null
                ' value convertible to a date.
                data_os = CDate(.Fields("data").Value)
                ' The attendant's display name comes from nss.usuarios, matched on the raw
                ' id_usuario value, with an empty string as the fallback.
                atendente = GetValorCampoTabela("nome", _
                                            "nss.usuarios", _
                                            "id = " & .Fields("id_usuario").Value, _
                                            "", True, "")

            End If

            .Close()
        End With

        ' Chooses the table joined as the person. For example, an order with id_consumidor 57
        ' reads phones, birth date and matricula from consumidor, while id_consumidor 0 reads them
        ' from reclamante. The join still matches on the unit's id_consumidor column in both
        ' cases.
        If id_cliente > 0 Then
            strTipoCliente = "consumidor"
        Else
            strTipoCliente = "reclamante"
        End If

        ' The report file is looked up under the rel folder beside the executable when it is
        ' loaded further down.
        nome_relatorio = "os_aviso_corte.rpt"

        If nome_relatorio = "" Then
            MsgBox("O nome do RPT da Ordem de Serviço não está configurado!", vbOKOnly + vbCritical)
            Exit Sub
        End If

        ' The report document is created once here. It is disposed after a direct print, or handed
        ' over to frmRelatorio in the preview path.
        Dim cryRpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        ' DADOS DA UC
        Dim rstUC As New Recordset
        ' These two recordsets hold at most one row each: the next and the previous unit on the
        ' same route.
        Dim rstVizinhoProximo As New Recordset
        Dim rstVizinhoAnterior As New Recordset

        ' TABELA TEMPORÁRIA PARA ARMAZENAR DADOS A SEREM IMPRESSOS
        classMySQL.Executar("DROP TEMPORARY TABLE IF EXISTS `temp_os_av_corte` ", True, True, 0)

        ' The DROP just above removes any row left by an earlier call on the same connection. The
        ' final SELECT reads this table without a filter, so it must contain only the single row
        ' inserted below.
        sSql = "CREATE TEMPORARY TABLE IF NOT EXISTS `temp_os_av_corte` ( "
        sSql &= "`protocolo` varchar(20) DEFAULT NULL,"
        sSql &= "`sub_protocolo` varchar(20) DEFAULT NULL,"
        sSql &= "`zona` varchar(10) NOT NULL DEFAULT '',"
        sSql &= "`livro` varchar(10) NOT NULL DEFAULT '',"
        sSql &= "`conta` varchar(10) NOT NULL DEFAULT '',"
        sSql &= "`iduc_proximo` varchar(10) NOT NULL DEFAULT '',"
        sSql &= "`iduc_anterior` varchar(10) NOT NULL DEFAULT '',"
        sSql &= "`zlc` varchar(50) NOT NULL DEFAULT '',"
        sSql &= "`zlc_proximo` varchar(50) NOT NULL DEFAULT '',"
        sSql &= "`zlc_anterior` varchar(50) NOT NULL DEFAULT '',"
        sSql &= "`medidor_proximo` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`medidor_anterior` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`rota` varchar(50) NOT NULL DEFAULT '',"
        sSql &= "`sequencia` varchar(50) NOT NULL DEFAULT '',"
        sSql &= "`id_consumidor` int(11) NOT NULL DEFAULT '0',"
        sSql &= "`nome` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`nome_proximo` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`nome_anterior` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`endereco` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`numero` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`complem` varchar(255) NOT NULL DEFAULT '',"
        sSql &= "`bairro` varchar(60) DEFAULT NULL,"
        sSql &= "`cidade` varchar(60) DEFAULT NULL,"
        sSql &= "`telefone` varchar(30) NOT NULL DEFAULT '',"
        sSql &= "`telefone_consumidor` varchar(100) NOT NULL DEFAULT '',"
        sSql &= "`cpf_cnpj` varchar(18) NOT NULL DEFAULT '',"
        sSql &= "`ie` varchar(40) NOT NULL DEFAULT '',"
        sSql &= "`ponto_refer` varchar(100) NOT NULL DEFAULT '',"
        sSql &= "`medidor` varchar(100) DEFAULT '',"
        sSql &= "`classe` varchar(255) DEFAULT NULL,"
        sSql &= "`ta` varchar(60) DEFAULT NULL,"
        sSql &= "`fase` char(60) DEFAULT NULL,"
        sSql &= "`faselig` varchar(60) DEFAULT NULL,"
        sSql &= "`atividade` varchar(100) DEFAULT NULL,"
        sSql &= "`servsolv` varchar(255) DEFAULT NULL,"
        sSql &= "`descr_serv` text,"
        sSql &= "`prioridade` varchar(30) DEFAULT NULL,"
        sSql &= "`zona_serv` varchar(30) DEFAULT NULL,"
        sSql &= "`area` varchar(30) DEFAULT NULL,"
        sSql &= "`atendente` varchar(50) DEFAULT NULL,"
        sSql &= "`data_nascto` date DEFAULT '0000-00-00',"
        sSql &= "`data_soli` datetime DEFAULT '0000-00-00 00:00:00',"
        sSql &= "`hor_soli` time DEFAULT '00:00:00',"
        sSql &= "`nome_soli` varchar(255) DEFAULT NULL,"
        sSql &= "`rg_soli` varchar(25) DEFAULT NULL,"
        sSql &= "`situacao` char(60) DEFAULT NULL,"
        sSql &= "`padrao` varchar(30) DEFAULT NULL,"
        sSql &= "`tp_ligacao` varchar(50) DEFAULT NULL,"
        sSql &= "`celular` varchar(40) DEFAULT NULL,"
        sSql &= "`seq` int(11) DEFAULT NULL,"
        sSql &= "`tipo_medidor` varchar(100) NOT NULL DEFAULT '',"
        sSql &= "`instal` varchar(50) DEFAULT '',"
        sSql &= "`dia_vencimento` char(2) DEFAULT '',"
        sSql &= "`descricao_fabricante` varchar(200) DEFAULT '',"
        sSql &= "`modelo` varchar(200) DEFAULT '',"
        sSql &= "`ultima_leitura_kwh` double DEFAULT NULL,"
        sSql &= "`numero_digitos` varchar(200) DEFAULT '',"
        sSql &= "`const_kwh` double DEFAULT NULL,"
        sSql &= "`descricao_tensao` varchar(200) DEFAULT '',"
        sSql &= "`descricao_corrente` varchar(200) DEFAULT '',"
        sSql &= "`descricao_tipo_medidor` varchar(200) DEFAULT '',"
        sSql &= "`cep` varchar(20) DEFAULT '',"
        sSql &= "`tensao` varchar(50) DEFAULT '',"
        sSql &= "`endereco_entrega` varchar(255) DEFAULT '',"
        sSql &= "`cidade_entrega` varchar(255) DEFAULT '',"
        sSql &= "`cep_entrega` varchar(255) DEFAULT '',"
        sSql &= "`numero_entrega` varchar(255) DEFAULT '',"
        sSql &= "`bairro_entrega` varchar(255) DEFAULT '',"
        sSql &= "`uf_entrega` varchar(255) DEFAULT '',"
        sSql &= "`complemento_entrega` varchar(255) DEFAULT '',"
        sSql &= "`id_medidor` int(11) DEFAULT '0',"
        sSql &= "`descricao_transformador` varchar(255) DEFAULT '0');"

        classMySQL.Executar(sSql, True, True, 0)

        ' The LEFT JOINs keep the unit even when it has no meter or no matching person; those
        ' columns then come back null and fall back to empty values on insert.
        ' LEFT(descricao_classe_tar, 3) keeps only the first three characters, so "B1 residencial"
        ' becomes "B1 ".
        sSql = "SELECT u.sequencia, u.rota, u.id_consumidor, u.grupo, u.situacao, u.nome, u.cpf_cnpj, u.endereco, u.cep, u.bairro, u.cidade, u.tensao, "
        sSql &= "u.uf, u.tipo_fase, u.zlc, u.complemento, u.rg, u.numero, u.descricao_classe AS classe, u.id, u.rota, u.telefone, u.celular, c.telefone as telefone_consumidor, c.celular as celular_consumidor, u.ie, c.data_nascimento, "
        sSql &= "m.numero AS numero_medidor, u.id_classe, LEFT(u.descricao_classe_tar, 3) as subClasse, u.fase_ligacao, u.tipo_fase, u.regiao, u.tipo_ligacao, u.id_medidor, "
        sSql &= "m.descricao_fabricante, m.modelo, m.ultima_leitura_kwh, m.numero_digitos, m.const_kwh, m.descricao_tensao, m.descricao_corrente, m.descricao_tipo_medidor, m.descricao_transformador,"
        sSql &= "u.dia_vencimento, u.endereco_entrega, u.cidade_entrega, u.cep_entrega, u.numero_entrega, u.bairro_entrega, u.uf_entrega, u.complemento_entrega, c.nome_pai, c.nome_mae, COALESCE(c.matricula, 0) AS matricula "
        ' The unit table is chosen by the caller through pTabelaUc, and the meter table lives in
        ' the database named by strBD_Medicao.
        sSql &= "FROM " & pTabelaUc & " u "
        sSql &= "LEFT JOIN " & classPrincipal.strBD_Medicao & ".medidor m ON (u.id_medidor = m.id) "
        sSql &= "LEFT JOIN " & strTipoCliente & " c ON (u.id_consumidor = c.id) "
        ' pIdUc is an Integer, so it is concatenated without quotes.
        sSql &= "WHERE u.id = " & pIdUc & " "

        ' If the unit query does not succeed or finds no unit, nothing is printed and the
        ' procedure ends without further messages.
        If classMySQL.Consultar(sSql, rstUC, True, True) Then

            With rstUC

                If .RecordCount > 0 Then

                    ' BUSCANDO UC PRÓXIMA À ATUAL
                    sSql = "SELECT u.sequencia, u.rota, u.nome, u.id, u.zlc, m.numero "
                    sSql &= "FROM " & pTabelaUc & " u LEFT JOIN " & classPrincipal.strBD_Medicao & ".medidor m ON (u.id_medidor = m.id) "
                    ' The next neighbor is the unit with the smallest sequence above the current
                    ' one on the same route. With sequences 10, 20 and 30 on one route and the
                    ' current unit at 20, this picks 30, and the query below picks 10. Sequence
                    ' and route are inserted unquoted, so they are compared as numbers.
                    sSql &= "WHERE u.sequencia > " & ValidarCampo(.Fields("sequencia"), "") & " AND u.rota = " & ValidarCampo(.Fields("rota"), "")
                    sSql &= " ORDER BY u.sequencia ASC LIMIT 1 "

                    ' A failed neighbor lookup only warns; printing continues and the neighbor
                    ' columns keep their table defaults.
                    If Not classMySQL.Consultar(sSql, rstVizinhoProximo, True, True) Then MsgBox("Erro ao consultar a Unidade Consumidora anterior!", vbOKOnly + vbExclamation)

                    ' BUSCANDO UC ANTERIOR À ATUAL
                    sSql = "SELECT u.sequencia, u.rota, u.nome, u.id, u.zlc, m.numero "
                    sSql &= "FROM " & pTabelaUc & " u LEFT JOIN " & classPrincipal.strBD_Medicao & ".medidor m ON (u.id_medidor = m.id) "
                    sSql &= "WHERE u.sequencia < " & ValidarCampo(.Fields("sequencia"), "") & " AND u.rota = " & ValidarCampo(.Fields("rota"), "")
                    sSql &= " ORDER BY u.sequencia DESC LIMIT 1 "

                    If Not classMySQL.Consultar(sSql, rstVizinhoAnterior, True, True) Then MsgBox("Erro ao consultar a Unidade Consumidora posterior!", vbOKOnly + vbExclamation)

                    nomeMae_nomePai = ValidarCampo(.Fields("nome_mae"), "") & "  |  " & ValidarCampo(.Fields("nome_pai"), "") & " "

                    ' Uses MySQL's INSERT ... SET form, one column per line. Every value, numeric
                    ' columns included, is quoted and escaped, and MySQL converts the numeric
                    ' ones.
                    sSql = "INSERT INTO temp_os_av_corte SET "
                    sSql &= " protocolo      = '" & TextoSql(pProtocolo) & "', "
                    sSql &= " sub_protocolo  = '" & TextoSql(pIdSubProtocolo) & "', "
                    ' The unit code is split by position: for "00102000123", zona gets "001",
                    ' livro gets "02" (characters 4 and 5) and conta gets the last six, "000123".
                    ' A null code gives an empty string through DBNull's ToString, and shorter
                    ' codes just yield shorter parts.
                    sSql &= " zona           = '" & TextoSql(Left(.Fields("zlc").Value.ToString(), 3)) & "', "
                    sSql &= " livro          = '" & TextoSql(Mid(.Fields("zlc").Value.ToString(), 4, 2)) & "', "
                    sSql &= " conta          = '" & TextoSql(Right(.Fields("zlc").Value.ToString(), 6)) & "', "
                    sSql &= " zlc            = '" & TextoSql(ValidarCampo(.Fields("zlc"), "")) & "', "
                    sSql &= " rota           = '" & TextoSql(ValidarCampo(.Fields("rota"), "")) & "', "
                    sSql &= " sequencia           = '" & TextoSql(ValidarCampo(.Fields("sequencia"), "")) & "', "

                    ' The neighbor queries use LIMIT 1, so a count of 1 means a neighbor exists.
                    ' For the first or last unit on a route these columns are left out and default
                    ' to empty strings.
                    If rstVizinhoProximo.RecordCount = 1 Then
                        sSql &= " zlc_proximo     = '" & TextoSql(ValidarCampo(rstVizinhoProximo.Fields("zlc"), "")) & "', "
                        sSql &= " iduc_proximo    = '" & TextoSql(ValidarCampo(rstVizinhoProximo.Fields("id"), "")) & "', "
                        sSql &= " nome_proximo    = '" & TextoSql(ValidarCampo(rstVizinhoProximo.Fields("nome"), "")) & "', "
                        sSql &= " medidor_proximo = '" & TextoSql(ValidarCampo(rstVizinhoProximo.Fields("numero"), "")) & "', "
                    End If

                    If rstVizinhoAnterior.RecordCount = 1 Then
                        sSql &= " zlc_anterior     = '" & TextoSql(ValidarCampo(rstVizinhoAnterior.Fields("zlc"), "")) & "', "
                        sSql &= " iduc_anterior    = '" & TextoSql(ValidarCampo(rstVizinhoAnterior.Fields("id"), "")) & "', "
                        sSql &= " nome_anterior    = '" & TextoSql(ValidarCampo(rstVizinhoAnterior.Fields("nome"), "")) & "', "
                        sSql &= " medidor_anterior = '" & TextoSql(ValidarCampo(rstVizinhoAnterior.Fields("numero"), "")) & "', "
                    End If

                    sSql &= " id_consumidor  = '" & TextoSql(ValidarCampo(.Fields("id_consumidor"), "")) & "', "
                    sSql &= " nome           = '" & TextoSql(ValidarCampo(.Fields("nome"), "")) & "', "
                    sSql &= " endereco       = '" & TextoSql(ValidarCampo(.Fields("endereco"), "")) & "', "
                    sSql &= " numero         = '" & TextoSql(ValidarCampo(.Fields("numero"), "")) & "', "
                    sSql &= " complem        = '" & TextoSql(ValidarCampo(.Fields("complemento"), "")) & "', "
                    sSql &= " bairro         = '" & TextoSql(ValidarCampo(.Fields("bairro"), "")) & "', "
                    sSql &= " cep            = '" & TextoSql(ValidarCampo(.Fields("cep"), "")) & "', "
                    sSql &= " cidade         = '" & TextoSql(ValidarCampo(.Fields("cidade"), "")) & "', "
                    sSql &= " telefone       = '" & TextoSql(ValidarCampo(.Fields("telefone"), "")) & "', "
                    sSql &= " celular        = '" & TextoSql(ValidarCampo(.Fields("celular"), "")) & "', "
                    ' Joins the person's phone and mobile as "phone / mobile". When both are
                    ' missing, the stored value is just " / ".
                    sSql &= " telefone_consumidor = '" & TextoSql(ValidarCampo(.Fields("telefone_consumidor"), "")) & " / " & TextoSql(ValidarCampo(.Fields("celular_consumidor"), "")) & "', "

                    sSql &= " cpf_cnpj       = '" & TextoSql(ValidarCampo(.Fields("cpf_cnpj"), "")) & "',"
                    sSql &= " ie             = '" & TextoSql(ValidarCampo(.Fields("ie"), "")) & "', "
                    sSql &= " medidor        = '" & TextoSql(ValidarCampo(.Fields("numero_medidor"), "")) & "', "
                    sSql &= " classe         = '" & TextoSql(ValidarCampo(.Fields("classe"), "")) & "', "
                    ' ta receives the three-character prefix of the tariff class description
                    ' computed in the query.
                    sSql &= " ta             = '" & TextoSql(ValidarCampo(.Fields("subClasse"), "")) & "', "
                    sSql &= " fase           = '" & TextoSql(ValidarCampo(.Fields("tipo_fase"), "")) & "', "
                    sSql &= " faselig        = '" & TextoSql(ValidarCampo(.Fields("fase_ligacao"), "")) & "', "
                    ' atividade is filled with the same class description as classe.
                    sSql &= " atividade      = '" & TextoSql(ValidarCampo(.Fields("classe"), "")) & "', "
                    sSql &= " servsolv       = '" & TextoSql(pServSolicitado) & "', "
                    sSql &= " descr_serv     = '" & TextoSql(pDescricao) & "', "
                    ' Every order printed here gets NORMAL priority.
                    sSql &= " prioridade     = 'NORMAL', "
                    sSql &= " zona_serv      = '" & TextoSql(ValidarCampo(.Fields("regiao"), "")) & "', "
                    sSql &= " atendente      = '" & TextoSql(atendente) & "', "
                    ' The request date and its time part both come from the order's date, or from
                    ' the server time when no order row was found.
                    sSql &= " data_soli      = '" & Format(data_os, "yyyy-MM-dd HH:mm:ss") & "', "
                    sSql &= " hor_soli       = '" & Format(data_os, "HH:mm:ss") & "', "
                    sSql &= " nome_soli      = '" & TextoSql(solicitante) & "', "
                    sSql &= " rg_soli        = '" & TextoSql(ValidarCampo(.Fields("rg"), "")) & "', "
                    sSql &= " situacao       = '" & TextoSql(ValidarCampo(.Fields("situacao"), "")) & "', "
                    sSql &= " dia_vencimento = '" & TextoSql(ValidarCampo(.Fields("dia_vencimento"), "")) & "', "
                    ' A missing birth date is stored as SQL NULL rather than as an empty quoted
                    ' string.
                    If IsDBNull(.Fields("data_nascimento").Value) Then
                        sSql &= " data_nascto = NULL, "
                    Else
                        sSql &= " data_nascto = '" & Format(.Fields("data_nascimento").Value, "yyyy-MM-dd") & "', "
                    End If
                    sSql &= " padrao         = '', "
                    sSql &= " tensao   = '" & TextoSql(ValidarCampo(.Fields("tensao"), "")) & "', "
                    sSql &= " endereco_entrega   = '" & TextoSql(ValidarCampo(.Fields("endereco_entrega"), "")) & "', "
                    sSql &= " cidade_entrega   = '" & TextoSql(ValidarCampo(.Fields("cidade_entrega"), "")) & "', "
                    sSql &= " cep_entrega   = '" & TextoSql(ValidarCampo(.Fields("cep_entrega"), "")) & "', "
                    sSql &= " numero_entrega   = '" & TextoSql(ValidarCampo(.Fields("numero_entrega"), "")) & "', "
                    sSql &= " bairro_entrega   = '" & TextoSql(ValidarCampo(.Fields("bairro_entrega"), "")) & "', "
                    sSql &= " uf_entrega   = '" & TextoSql(ValidarCampo(.Fields("uf_entrega"), "")) & "', "
                    sSql &= " complemento_entrega   = '" & TextoSql(ValidarCampo(.Fields("complemento_entrega"), "")) & "', "

                    sSql &= " descricao_fabricante   = '" & TextoSql(ValidarCampo(.Fields("descricao_fabricante"), "")) & "', "
                    sSql &= " modelo                 = '" & TextoSql(ValidarCampo(.Fields("modelo"), "")) & "', "
                    sSql &= " ultima_leitura_kwh     = '" & TextoSql(SetDoubleMySql(ValidarCampo(.Fields("ultima_leitura_kwh"), ""))) & "', "
                    sSql &= " numero_digitos         = '" & TextoSql(ValidarCampo(.Fields("numero_digitos"), "")) & "', "
                    sSql &= " const_kwh              = '" & TextoSql(SetDoubleMySql(ValidarCampo(.Fields("const_kwh"), ""))) & "', "
                    sSql &= " descricao_tensao       = '" & TextoSql(ValidarCampo(.Fields("descricao_tensao"), "")) & "', "
                    sSql &= " descricao_corrente     = '" & TextoSql(ValidarCampo(.Fields("descricao_corrente"), "")) & "', "
                    sSql &= " descricao_tipo_medidor = '" & TextoSql(ValidarCampo(.Fields("descricao_tipo_medidor"), "")) & "', "
                    sSql &= " id_medidor = '" & TextoSql(ValidarCampo(.Fields("id_medidor"), "")) & "', "
                    sSql &= " tp_ligacao             = '" & TextoSql(ValidarCampo(.Fields("tipo_ligacao"), "")) & "', "
                    ' This is the last assignment, so it has no trailing comma. Any column added
                    ' must keep a comma after every assignment but the final one.
                    sSql &= " descricao_transformador = '" & TextoSql(ValidarCampo(.Fields("descricao_transformador"), "")) & "' "

                    ' The matricula is read before the unit recordset is closed and reused. It
                    ' only feeds the header text, where a value above 0 appends " / Matrícula: n".
                    Dim id_matricula As Integer

                    Try
                        ' The query already turns a missing matricula into 0 through COALESCE; the
                        ' Try also turns any value CInt cannot convert into 0.
                        id_matricula = CInt(.Fields("matricula").Value)
                    Catch ex As Exception
                        id_matricula = 0
                    End Try

                    classMySQL.Executar(sSql, True, True, 0)

                    ' The same recordset object is reused to read the temporary table back.
                    rstUC.Close()

                    ' The aliases cpf and servsol expose the same columns under the names the
                    ' report binds to. The logo is taken from the first row of empresa, and each
                    ' row of the temporary table carries it.
                    sSql = "SELECT *, cpf_cnpj AS cpf, servsolv AS servsol, (SELECT logotipo_vertical FROM empresa LIMIT 1) AS logo_empresa "
                    sSql &= "FROM temp_os_av_corte "

                    If classMySQL.Consultar(sSql, rstUC, True, True) Then

                        If rstUC.RecordCount > 0 Then

                            Try
                                ' The path is the application folder plus \rel\ plus the report
                                ' name. If the file cannot be loaded, the user is told and nothing
                                ' is printed.
                                cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\" & nome_relatorio)
                            Catch ex As Exception
                                MsgBox("Não foi possível localizar o arquivo `" & nome_relatorio & "`!", vbOKOnly + vbCritical)
                                Exit Sub
                            End Try

                            cryRpt.SetDataSource(rstUC)
                            ' Both header subreports receive identical data. The title is
                            ' pServSolicitado, or "Ordem de Serviço" when it is empty. The
                            ' subtitle looks like "Protocolo: 123-1 / Sequencial OS: 45 /
                            ' Matrícula: 678", and the matricula part is omitted when it is 0.
                            cryRpt.Subreports("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio(IIf(pServSolicitado = "", "Ordem de Serviço", pServSolicitado), _
                                                                                                                   "Protocolo: " & pProtocolo & "-" & pIdSubProtocolo & " / Sequencial OS: " & sequencia_os & _
                                                                                                                   IIf(id_matricula > 0, " / Matrícula: " & id_matricula, ""), ""))

                            cryRpt.Subreports("cab_retrato_01.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio(IIf(pServSolicitado = "", "Ordem de Serviço", pServSolicitado), _
                                                                                                                  "Protocolo: " & pProtocolo & "-" & pIdSubProtocolo & " / Sequencial OS: " & sequencia_os & _
                                                                                                                  IIf(id_matricula > 0, " / Matrícula: " & id_matricula, ""), ""))




                            Dim rstNf As New Recordset

                            ' Fetches the invoices tied to this order. The unit filter uses id_uc
                            ' from the order row, not pIdUc, and it is 0 when the order was not
                            ' found.
                            sSql = "SELECT `id`, `id_sub`, `id_uc`, `numero_nf`, `mesano`, `datavenc`, `valor` FROM `os_corte_nf` WHERE `id` = '" & TextoSql(pProtocolo) & "' AND `id_sub` = '" & TextoSql(pIdSubProtocolo) & "' AND `id_uc` = " & id_uc

                            ' The same invoice recordset is bound to both invoice subreports. When
                            ' there are no invoices, those subreports are left without a data
                            ' source.
                            If classMySQL.Consultar(sSql, rstNf, True, True) Then
                                If rstNf.RecordCount > 0 Then
                                    If Not IsDBNull(rstNf) Then

                                        cryRpt.Subreports("os_corte_nf").SetDataSource(rstNf)

                                    End If

                                    If Not IsDBNull(rstNf) Then

                                        cryRpt.Subreports("os_corte_nf1").SetDataSource(rstNf)

                                    End If
                                End If
                            End If

                            rstNf.Close()

                            ' Direct printing makes one uncollated copy; Crystal treats start and
                            ' end pages of 0 as all pages. The document is disposed right after it
                            ' is sent to the printer.
                            If bImpressora Then
                                cryRpt.PrintOptions.PrinterName = NomedaImpressoara
                                cryRpt.PrintToPrinter(1, False, 0, 0)
                                cryRpt.Dispose()
                            Else
                                ' In preview the form takes over the report document, so it is not
                                ' disposed here. The form is shown non-modally with pFormOrigem as
                                ' its owner.
                                Dim f As New frmRelatorio

                                f.Text = "Ordem de Serviço Protocolo - " & pProtocolo & " - " & pIdSubProtocolo & " - Sequêncial OS - " & sequencia_os
                                f.cryRpt = cryRpt
                                f.fecharTelaOrigem = pFechaTela
                                f.Show(pFormOrigem)
                            End If

                        End If

                    End If

                End If

            End With

        End If

    End Sub

    ''' <summary>
    ''' Escapes a value for a single-quoted MySQL string literal. Backslashes must be doubled before
    ''' quotes are escaped. In the opposite order, the backslash added before a quote would itself
    ''' be doubled, and "\\'" would end the literal early. For example, O'Brien becomes O\'Brien and
    ''' C:\x becomes C:\\x. Nothing and DBNull both convert to an empty string.
    ''' </summary>
    Private Function TextoSql(pValor As Object) As String
        Return Convert.ToString(pValor).Replace("\", "\\").Replace("'", "\'")
    End Function

End Module
