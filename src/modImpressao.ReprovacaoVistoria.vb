' Prints a rejected-inspection notice for a new connection as a Crystal report shown in a report
' form. It rebuilds a temporary table `temp_os`, fills it with one row built from the consumer
' unit record joined to its meter, and reads that row back as the main report data. A subreport
' lists the rejection reasons, marking those recorded for this protocol and sub-protocol. A header
' subreport and company parameters complete the report. CampoSqlReprovacao turns each unit field
' into escaped text for the INSERT.
Imports Modulos.classPrincipal
Imports Modulos.classMySQL
Imports ADODB

Partial Public Module modImpressao
    ''' <summary>
    ''' Builds and shows the report, or shows nothing when the unit is not found or a query fails;
    ''' only a missing report file is reported to the user. pTabelaUc is concatenated into the FROM
    ''' clause as is, so it must be a bare table name; pFechaTela is passed to the report form.
    ''' </summary>
    Public Sub ImprimeReprovacaoVistoriaNovaLigacao(ByVal pProtocolo As String, ByVal pIdUc As Integer, _
                                                    ByVal pDescricao As String, ByVal pServSolicitado As String, ByVal pFormOrigem As Windows.Forms.Form, _
                                                    ByVal pFechaTela As Boolean, ByVal pIdSubProtocolo As String, _
                                                    Optional ByVal pTabelaUc As String = "uc")
        ' The file is looked up in the "rel" folder under the application directory when the
        ' report is loaded.
        Dim strNomeRPT As String = "RelReprVistoriaNL_PRITAVEX.rpt"
        If strNomeRPT = "" Then
            MsgBox("O nome do RPT de reprovação de vistoria para nova ligação não está configurado!", MsgBoxStyle.Critical)
        Else
            Dim reportDoc As New CrystalDecisions.CrystalReports.Engine.ReportDocument
            Dim SQL As String

            Dim rs As New Recordset

            ' Dropping first matters because the CREATE below uses IF NOT EXISTS: a `temp_os` left
            ' by an earlier call would be reused and the read-back query would return its old rows
            ' as well.
            SQL = "DROP TEMPORARY TABLE IF EXISTS `temp_os` "
            Executar(SQL, True, True, 0)

            ' Only twelve of these columns are read back for the report (see the SELECT from
            ' `temp_os`); the rest are filled but not passed to the main report.
            SQL = "CREATE TEMPORARY TABLE IF NOT EXISTS `temp_os` ( "
            SQL &= "`protocolo` varchar(20) DEFAULT NULL,"
            SQL &= "`sub_protocolo` varchar(20) DEFAULT NULL,"
            SQL &= "`zona` varchar(10) NOT NULL DEFAULT '',"
            SQL &= "`livro` varchar(10) NOT NULL DEFAULT '',"
            SQL &= "`conta` varchar(10) NOT NULL DEFAULT '',"
            SQL &= "`zlc` varchar(50) NOT NULL DEFAULT '',"
            SQL &= "`rota` varchar(50) NOT NULL DEFAULT '',"
            SQL &= "`id_consumidor` int(11) NOT NULL DEFAULT '0',"
            SQL &= "`nome` varchar(100) NOT NULL DEFAULT '',"
            SQL &= "`endereco` varchar(255) NOT NULL DEFAULT '',"
            SQL &= "`numero` varchar(255) NOT NULL DEFAULT '',"
            SQL &= "`complem` varchar(255) NOT NULL DEFAULT '',"
            SQL &= "`bairro` varchar(60) DEFAULT NULL,"
            SQL &= "`cidade` varchar(60) DEFAULT NULL,"
            SQL &= "`telefone` varchar(30) NOT NULL DEFAULT '',"
            SQL &= "`cpf_cnpj` varchar(18) NOT NULL DEFAULT '',"
            SQL &= "`ie` varchar(40) NOT NULL DEFAULT '',"
            SQL &= "`ponto_refer` varchar(100) NOT NULL DEFAULT '',"
            SQL &= "`medidor` varchar(100) DEFAULT '',"
            SQL &= "`classe` varchar(255) DEFAULT NULL,"
            SQL &= "`ta` varchar(60) DEFAULT NULL,"
            SQL &= "`fase` char(60) DEFAULT NULL,"
            SQL &= "`faselig` varchar(60) DEFAULT NULL,"
            SQL &= "`atividade` varchar(100) DEFAULT NULL,"
            SQL &= "`servsolv` varchar(255) DEFAULT NULL,"
            SQL &= "`descr_serv` text,"
            SQL &= "`prioridade` varchar(30) DEFAULT NULL,"
            SQL &= "`zona_serv` varchar(30) DEFAULT NULL,"
            SQL &= "`atendente` varchar(50) DEFAULT NULL,"
            SQL &= "`data_soli` date DEFAULT '0000-00-00',"
            SQL &= "`hor_soli` time DEFAULT '00:00:00',"
            SQL &= "`nome_soli` varchar(100) DEFAULT NULL,"
            SQL &= "`rg_soli` varchar(25) DEFAULT NULL,"
            SQL &= "`situacao` char(60) DEFAULT NULL,"
            SQL &= "`padrao` varchar(30) DEFAULT NULL,"
            SQL &= "`tp_ligacao` varchar(50) DEFAULT NULL,"
            SQL &= "`celular` varchar(40) DEFAULT NULL,"
            SQL &= "`seq` int(11) DEFAULT NULL,"
            SQL &= "`tipo_medidor` varchar(100) NOT NULL DEFAULT '',"
            SQL &= "`instal` varchar(50) DEFAULT '',"
            SQL &= "`descricao_fabricante` varchar(200) DEFAULT '',"
            SQL &= "`modelo` varchar(200) DEFAULT '',"
            SQL &= "`ultima_leitura_kwh` double DEFAULT NULL,"
            SQL &= "`numero_digitos` varchar(200) DEFAULT '',"
            SQL &= "`const_kwh` double DEFAULT NULL,"
            SQL &= "`descricao_tensao` varchar(200) DEFAULT '',"
            SQL &= "`descricao_corrente` varchar(200) DEFAULT '',"
            SQL &= "`descricao_tipo_medidor` varchar(200) DEFAULT '',"
            SQL &= "`idmedidor` int(11) DEFAULT '0');"
            Executar(SQL, True, True, 0)

            SQL = "SELECT u.id_consumidor, u.grupo, u.situacao, u.nome, u.cpf_cnpj, u.endereco, u.cep, u.bairro, u.cidade, "
            SQL &= " u.uf, u.tipo_fase, u.zlc, u.complemento, u.rg, u.numero, u.id_classe, u.id, u.rota, u.telefone, u.celular, u.ie, "
            SQL &= " m.numero AS numero_medidor, u.descricao_classe as classe, LEFT(u.descricao_classe_tar, 3) as subClasse, u.fase_ligacao, u.tipo_fase, u.regiao, u.tipo_ligacao, u.id_medidor,"
            SQL &= " m.descricao_fabricante, m.modelo, m.ultima_leitura_kwh, m.numero_digitos, m.const_kwh, m.descricao_tensao, m.descricao_corrente, m.descricao_tipo_medidor"
            ' The LEFT JOIN keeps units with no meter; their meter columns come back NULL and pass
            ' through ValidarCampo with an empty default.
            SQL &= " FROM " & pTabelaUc & " u LEFT JOIN " & strBD_Medicao & ".medidor m ON (u.id_medidor = m.id)"

            ' pIdUc is an Integer, so it lands in the SQL as a plain numeric literal.
            SQL &= " WHERE u.id = " & pIdUc & " "

            If Consultar(SQL, rs, True, True) Then
                ' A unit id that matches nothing skips everything else, including the report.
                If rs.RecordCount > 0 Then
                    SQL = "INSERT INTO temp_os SET "
                    SQL &= "protocolo              = '" & EscaparTextoSQL(pProtocolo) & "', "
                    SQL &= "sub_protocolo          = '" & EscaparTextoSQL(pIdSubProtocolo) & "', "
                    ' The zlc code is split by position: first 3 characters to zona, characters 4
                    ' and 5 to livro, last 6 to conta. For an 11-character code "ABCDEFGHIJK" this
                    ' gives "ABC", "DE", "FGHIJK". A shorter code makes the parts overlap; for
                    ' "12345678" conta becomes "345678".
                    SQL &= "zona                   = '" & EscaparTextoSQL(Left(rs.Fields("zlc").Value.ToString, 3)) & "', "
                    SQL &= "livro                  = '" & EscaparTextoSQL(Mid(rs.Fields("zlc").Value.ToString, 4, 2)) & "', "
                    SQL &= "conta                  = '" & EscaparTextoSQL(Right(rs.Fields("zlc").Value.ToString, 6)) & "', "
                    SQL &= "zlc                    = '" & CampoSqlReprovacao(rs.Fields("zlc")) & "', "
                    SQL &= "rota                   = '" & CampoSqlReprovacao(rs.Fields("rota")) & "', "
                    SQL &= "id_consumidor          = '" & CampoSqlReprovacao(rs.Fields("id_consumidor")) & "', "
                    SQL &= "nome                   = '" & CampoSqlReprovacao(rs.Fields("nome")) & "', "
                    SQL &= "endereco               = '" & CampoSqlReprovacao(rs.Fields("endereco")) & "', "
                    SQL &= "numero                 = '" & CampoSqlReprovacao(rs.Fields("numero")) & "', "
                    SQL &= "complem                = '" & CampoSqlReprovacao(rs.Fields("complemento")) & "', "
                    SQL &= "bairro                 = '" & CampoSqlReprovacao(rs.Fields("bairro")) & "', "
                    SQL &= "cidade                 = '" & CampoSqlReprovacao(rs.Fields("cidade")) & "', "
                    SQL &= "telefone               = '" & CampoSqlReprovacao(rs.Fields("telefone")) & "', "
                    SQL &= "celular                = '" & CampoSqlReprovacao(rs.Fields("celular")) & "', "
                    SQL &= "cpf_cnpj               = '" & CampoSqlReprovacao(rs.Fields("cpf_cnpj")) & "',"
                    SQL &= "ie                     = '" & CampoSqlReprovacao(rs.Fields("ie")) & "', "
                    SQL &= "medidor                = '" & CampoSqlReprovacao(rs.Fields("numero_medidor")) & "', "
                    SQL &= "classe                 = '" & CampoSqlReprovacao(rs.Fields("classe")) & "', "
                    SQL &= "ta                     = '" & CampoSqlReprovacao(rs.Fields("subClasse")) & "', "
                    SQL &= "fase                   = '" & CampoSqlReprovacao(rs.Fields("tipo_fase")) & "', "
                    SQL &= "faselig                = '" & CampoSqlReprovacao(rs.Fields("fase_ligacao")) & "', "
                    ' atividade receives the same class description as classe.
                    SQL &= "atividade              = '" & CampoSqlReprovacao(rs.Fields("classe")) & "', "
                    SQL &= "servsolv               = '" & EscaparTextoSQL(pServSolicitado) & "', "
                    SQL &= "descr_serv             = '" & EscaparTextoSQL(pDescricao) & "', "
                    ' Priority is always the literal NORMAL, and padrao is always written empty.
                    SQL &= "prioridade             = 'NORMAL', "
                    SQL &= "zona_serv              = '" & CampoSqlReprovacao(rs.Fields("regiao")) & "', "
                    ' The attendant is the current user's login in upper case; the request date
                    ' and time come from BuscarDataAtual and BuscarHoraAtual at print time.
                    SQL &= "atendente              = '" & EscaparTextoSQL(UCase(usuario.login)) & "', "
                    SQL &= "data_soli              = '" & BuscarDataAtual(2) & "', "
                    SQL &= "hor_soli               = '" & BuscarHoraAtual() & "', "
                    SQL &= "nome_soli              = '" & CampoSqlReprovacao(rs.Fields("nome")) & "', "
                    SQL &= "rg_soli                = '" & CampoSqlReprovacao(rs.Fields("rg")) & "', "
                    SQL &= "situacao               = '" & CampoSqlReprovacao(rs.Fields("situacao")) & "', "
                    SQL &= "padrao                 = '', "
                    SQL &= "descricao_fabricante   = '" & CampoSqlReprovacao(rs.Fields("descricao_fabricante")) & "', "
                    SQL &= "modelo                 = '" & CampoSqlReprovacao(rs.Fields("modelo")) & "', "
                    ' Numeric meter values go through SetDoubleMySql and are still written inside
                    ' quotes, like the text columns.
                    SQL &= "ultima_leitura_kwh     = '" & SetDoubleMySql(ValidarCampo(rs.Fields("ultima_leitura_kwh"), "")) & "', "
                    SQL &= "numero_digitos         = '" & CampoSqlReprovacao(rs.Fields("numero_digitos")) & "', "
                    SQL &= "const_kwh              = '" & SetDoubleMySql(ValidarCampo(rs.Fields("const_kwh"), "")) & "', "
                    SQL &= "descricao_tensao       = '" & CampoSqlReprovacao(rs.Fields("descricao_tensao")) & "', "
                    SQL &= "descricao_corrente     = '" & CampoSqlReprovacao(rs.Fields("descricao_corrente")) & "', "
                    SQL &= "descricao_tipo_medidor = '" & CampoSqlReprovacao(rs.Fields("descricao_tipo_medidor")) & "', "
                    SQL &= "tp_ligacao             = '" & CampoSqlReprovacao(rs.Fields("tipo_ligacao")) & "' "
                    Executar(SQL, True, True, 0)
                    ' The same recordset is closed here so it can be reused for the read-back
                    ' query.
                    rs.Close()

                    ' These columns are the only data bound to the main report.
                    SQL = "SELECT zona, livro, conta, nome, endereco, numero, bairro, cidade, complem, atendente, nome_soli, protocolo "
                    SQL &= "FROM temp_os "

                    If Consultar(SQL, rs, True, True) Then
                        If rs.RecordCount > 0 Then
                            Try
                                ' If loading fails, the open recordset and the report document are
                                ' released before the method exits.
                                reportDoc.Load(My.Application.Info.DirectoryPath & "\rel\" & strNomeRPT)
                            Catch ex As Exception
                                MsgBox("Não foi possível localizar o arquivo `" & strNomeRPT & "`!", MsgBoxStyle.Critical)
                                rs.Close()
                                reportDoc.Dispose()
                                Exit Sub
                            End Try

                            Dim rsMotivos As New Recordset

                            'MOTIVO
                            SQL = "SELECT CONVERT(CONCAT(IF(`os_reprovacao_motivo`.`id_motivo` IS NULL, '(       ) ', '(  X  ) '), `descricao`) USING utf8) AS `motivo` "
                            SQL &= "FROM `motivo_reprovacao` "
                            SQL &= "LEFT JOIN `os_reprovacao_motivo` ON `motivo_reprovacao`.`id` = `os_reprovacao_motivo`.`id_motivo` AND `os_reprovacao_motivo`.`protocolo` = '" & EscaparTextoSQL(pProtocolo) & "' AND `os_reprovacao_motivo`.`sub_protocolo` = '" & EscaparTextoSQL(pIdSubProtocolo) & "' "
                            ' `ativo` is tested on its own, so any nonzero value counts as active.
                            ' The reason named exactly 'Outros' is always left out of the list.
                            SQL &= "WHERE `ativo` "
                            SQL &= "AND `descricao` <> 'Outros' "

                            If Consultar(SQL, rsMotivos, True, True) Then
                                ' With no reasons the subreport gets no data source.
                                If rsMotivos.RecordCount > 0 Then
                                    reportDoc.Subreports.Item("repMotivos").SetDataSource(rsMotivos)
                                End If
                            End If

                            ' The header title is the requested service, or "Ordem de Serviço"
                            ' when that is empty. The subtitle joins protocol and sub-protocol, so
                            ' protocol "123" and sub-protocol "1" give "Protocolo - 123 - 1".
                            reportDoc.Subreports.Item("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio(IIf(pServSolicitado = "", "Ordem de Serviço", pServSolicitado), "Protocolo - " & pProtocolo & " - " & pIdSubProtocolo, ""))

                            ' The main report is bound to the recordset read back from `temp_os`.
                            reportDoc.SetDataSource(rs)

                            Dim rsEmpresa As New Recordset

                            ' Only the current row of `empresa` is used. When the query fails, the
                            ' three parameters are set to empty strings, so each of them still
                            ' receives a value.
                            If Consultar("SELECT sigla, cidade, uf FROM empresa ", rsEmpresa, True, True) Then
                                reportDoc.SetParameterValue("pSiglaEmpresa", rsEmpresa.Fields("sigla").Value.ToString)
                                reportDoc.SetParameterValue("pMunicipio", rsEmpresa.Fields("cidade").Value.ToString)
                                reportDoc.SetParameterValue("pUf", rsEmpresa.Fields("uf").Value.ToString)
                            Else
                                reportDoc.SetParameterValue("pSiglaEmpresa", "")
                                reportDoc.SetParameterValue("pMunicipio", "")
                                reportDoc.SetParameterValue("pUf", "")
                            End If

                            rsEmpresa.Close()

                            ' The form receives the report document and shows it non-modally,
                            ' owned by the calling form; the document is not disposed here.
                            Dim frm As New Apoio.UI.frmRelatorio
                            frm.Text = "Ordem de Serviço Protocolo - " & pProtocolo & " - " & pIdSubProtocolo
                            frm.cryRpt = reportDoc
                            frm.fecharTelaOrigem = pFechaTela
                            frm.Show(pFormOrigem)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts one field to text that is ready to go between single quotes. ValidarCampo is given
    ''' an empty default, Convert.ToString turns Nothing into an empty string, and EscaparTextoSQL
    ''' escapes the result before the caller concatenates it into the INSERT.
    ''' </summary>
    Private Function CampoSqlReprovacao(ByVal pCampo As Field) As String
        Return EscaparTextoSQL(Convert.ToString(ValidarCampo(pCampo, "")))
    End Function


End Module
