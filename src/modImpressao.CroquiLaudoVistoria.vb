' Five printing routines, each of which runs a MySQL query through classMySQL.Consultar with its
' text parameters passed through EscaparTextoSQL. Each loads a Crystal Reports .rpt file from the
' "rel" folder next to the executable, binds the main ADODB recordset and the "cab_retrato.rpt"
' header subreport, and shows the result in an Apoio.UI.frmRelatorio window. ImprimeCroquiOS takes
' its report file name from configuration. It binds only the lookup subreports that the loaded
' file contains and opens the viewer without blocking. The other four use fixed file names, open
' the viewer modally, and dispose the form and the report once it closes. None returns a status:
' failures show a message box, or simply no window appears.
Imports Modulos
Imports Modulos.classPrincipal

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource


Partial Public Module modImpressao

    ''' <summary>
    ''' Prints the layout of an os row picked by protocol and sub-protocol. It reads the report name
    ''' from the "sistema.rpt.croqui" setting, loads that file, and binds the os row. It then checks
    ''' the file's subreports by name and runs one extra query for each subreport found. pIdUc
    ''' overrides the row's id_uc when positive. pTabelaUc chooses the table that the "unidb"
    ''' subreport reads from.
    ''' </summary>
    Public Sub ImprimeCroquiOS(ByVal pProtocolo As String, ByVal pIdSubProtocolo As Integer, ByVal pIdUc As Integer, ByVal pFormOrigem As System.Windows.Forms.Form, ByVal pFechaTela As Boolean, Optional ByVal pTabelaUc As String = "uc")
        Dim strRptAtual As String = ""
        Dim bolTemRPT As Boolean = False
        Dim strSql As String = ""
        Dim rs As New ADODB.Recordset
        Dim report As New ReportDocument
        Dim frmRel As New Apoio.UI.frmRelatorio
        ' The row used by the "unidb" subreport. It comes from os.id_uc, with 0 when that is null,
        ' and is replaced by pIdUc when pIdUc > 0. Example: id_uc 1234 and pIdUc 0 gives 1234;
        ' pIdUc 77 gives 77.
        Dim dbIdUC As Double = 0

        Dim tipo As String = ""

        ' Set by the subreport scan below. Each flag decides whether one lookup query runs, so a
        ' report file without a given subreport never triggers its query.
        Dim bolTemRptCabRetrato As Boolean = False
        Dim bolTemRptFases As Boolean = False
        Dim bolTemRptUnidB As Boolean = False
        Dim bolTemRptFab As Boolean = False
        Dim bolTemRptTipoMed As Boolean = False
        Dim bolTemRptGrandeza As Boolean = False
        Dim bolTemRptTipoPadrao As Boolean = False

        Try
            ' --------------- croqui A4
            strRptAtual = GetConfig("sistema.rpt.croqui", "", "", "")

            ' A blank or whitespace-only setting skips all database work and falls through to the
            ' "not configured" warning.
            If Not (strRptAtual.Trim = "") Then
                strSql = "SELECT `id`, `id_uc`, `id_consumidor`, `id_reclamante`, `id_sub`, " & _
                                "`id_class_comercial`, `descr_class_comercial`   " & _
                         "FROM `os`  " & _
                         "WHERE `id` = '" & EscaparTextoSQL(pProtocolo) & "'  " & _
                         "  AND `id_sub` = " & pIdSubProtocolo & " "

                ' The same rs object is reused by every later query in this method. Closing it
                ' after each use, while it is open, lets the next Consultar call refill it.
                If classMySQL.Consultar(strSql, rs, True, True) Then
                    With rs
                        If .State = ADODB.ObjectStateEnum.adStateOpen Then
                            If .RecordCount > 0 Then
                                Try
                                    ' Any exception in this block, including reading the fields
                                    ' below, lands in the catch. The catch shows the "file not
                                    ' found" warning and clears bolTemRPT, so no window opens.
                                    report.Load(My.Application.Info.DirectoryPath & "\rel\" & strRptAtual)

                                    report.SetDataSource(rs)

                                    .MoveFirst()

                                    ' Example: id_class_comercial 2 with description "Residencial"
                                    ' gives "2 - Residencial". When both are null the result is "
                                    ' - ". The text becomes part of the header title.
                                    tipo = IIf(IsDBNull(.Fields("id_class_comercial").Value), "", .Fields("id_class_comercial").Value) & " - " & IIf(IsDBNull(.Fields("descr_class_comercial").Value), "", .Fields("descr_class_comercial").Value)

                                    dbIdUC = IIf(IsDBNull(.Fields("id_uc").Value), 0, .Fields("id_uc").Value)
                                    If (pIdUc > 0) Then
                                        dbIdUC = pIdUc
                                    End If

                                    ' This is the only place bolTemRPT becomes True, so the
                                    ' subreport binding and the viewer run only when the os row
                                    ' exists and the report loaded.
                                    bolTemRPT = True
                                Catch ex As Exception
                                    MessageBox.Show("Não foi possível localizar o arquivo" & strRptAtual & "!" & _
                                                    "Entre em contato com a " & Application.CompanyName & ".", _
                                                    strTituloMensagem, _
                                                    MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                    bolTemRPT = False
                                End Try
                            Else
                                bolTemRPT = False
                            End If
                            .Close()
                        End If
                    End With
                End If

                ' Names are matched exactly. The header subreport is looked up with its ".rpt"
                ' suffix, while the others are looked up without a suffix, so renaming a subreport
                ' inside the file silently disables its query.
                For i As Integer = 0 To report.Subreports.Count - 1
                    If report.Subreports(i).Name = "cab_retrato.rpt" Then bolTemRptCabRetrato = True
                    If report.Subreports(i).Name = "unidb" Then bolTemRptUnidB = True
                    If report.Subreports(i).Name = "fabricantes" Then bolTemRptFab = True
                    If report.Subreports(i).Name = "tipofases" Then bolTemRptFases = True
                    If report.Subreports(i).Name = "tipomedidor" Then bolTemRptTipoMed = True
                    If report.Subreports(i).Name = "grandezamedida" Then bolTemRptGrandeza = True
                    If report.Subreports(i).Name = "tipopadraomedicao" Then bolTemRptTipoPadrao = True
                Next

                If (bolTemRPT) Then

                    ' Backticks inside pTabelaUc are doubled so the name stays one quoted
                    ' identifier. dbIdUC is inserted unquoted as a number.
                    If bolTemRptUnidB Then
                        strSql = "SELECT `zlc`, `rota`, `id`, `id_consumidor`, `nome`   " & _
                             "FROM `" & Replace(pTabelaUc, "`", "``") & "`  " & _
                             "WHERE `id` = " & dbIdUC & " "

                        If classMySQL.Consultar(strSql, rs, True, True) Then
                            With rs
                                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                                    ' An empty result leaves this subreport unbound instead of
                                    ' binding zero rows.
                                    If .RecordCount > 0 Then report.Subreports("unidb").SetDataSource(rs)
                                    .Close()
                                End If
                            End With
                        End If
                    End If

                    ' The lookup lists below read from the schema named by strBD_Medicao and keep
                    ' only rows with croqui = 1. "LIMIT 0, 4" means offset 0 and at most 4 rows.
                    ' Measure quantities, measurement standards and manufacturers allow up to 8
                    ' rows.
                    If bolTemRptFases Then
                        strSql = "SELECT * FROM " & strBD_Medicao & ".`tipo_fase` " & _
                                    "WHERE `croqui` = 1 LIMIT 0, 4"

                        If classMySQL.Consultar(strSql, rs, True, True) Then
                            With rs
                                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                                    If .RecordCount > 0 Then report.Subreports("tipofases").SetDataSource(rs)
                                    .Close()
                                End If
                            End With
                        End If
                    End If

                    If bolTemRptTipoMed Then
                        strSql = "SELECT * FROM " & strBD_Medicao & ".`tipo_medidor` " & _
                                    "WHERE `croqui` = 1 LIMIT 0, 4"

                        If classMySQL.Consultar(strSql, rs, True, True) Then
                            With rs
                                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                                    If .RecordCount > 0 Then report.Subreports("tipomedidor").SetDataSource(rs)
                                    .Close()
                                End If
                            End With
                        End If
                    End If

                    If bolTemRptGrandeza Then
                        strSql = "SELECT * FROM " & strBD_Medicao & ".`grandeza_medida` " & _
                                    "WHERE `croqui` = 1 LIMIT 0, 8"

                        If classMySQL.Consultar(strSql, rs, True, True) Then
                            With rs
                                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                                    If .RecordCount > 0 Then report.Subreports("grandezamedida").SetDataSource(rs)
                                    .Close()
                                End If
                            End With
                        End If
                    End If

                    If bolTemRptTipoPadrao Then
                        strSql = "SELECT `id`, `descricao` FROM " & strBD_Medicao & ".`tipo_padrao_medicao` " & _
                                    "WHERE `croqui` = 1 LIMIT 0, 8"

                        If classMySQL.Consultar(strSql, rs, True, True) Then
                            With rs
                                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                                    If .RecordCount > 0 Then report.Subreports("tipopadraomedicao").SetDataSource(rs)
                                    .Close()
                                End If
                            End With
                        End If
                    End If


                    If bolTemRptFab Then
                        strSql = "SELECT `id`, `descricao` FROM " & strBD_Medicao & ".`fabricante` " & _
                                    "WHERE `croqui` = 1 LIMIT 0, 8"

                        If classMySQL.Consultar(strSql, rs, True, True) Then
                            With rs
                                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                                    If .RecordCount > 0 Then report.Subreports("fabricantes").SetDataSource(rs)
                                    .Close()
                                End If
                            End With
                        End If
                    End If

                    ' Example: protocol "ABC" with sub 3 gives the subtitle "Protocolo - ABC - 3".
                    ' The title is "Ordem de Serviço - " followed by the class text built above.
                    If bolTemRptCabRetrato Then report.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Ordem de Serviço - " & tipo, "Protocolo - " & pProtocolo & " - " & pIdSubProtocolo, ""))

                    ' Show is non-modal with pFormOrigem as owner, so this method returns while
                    ' the report stays open. The report object is handed over through cryRpt and
                    ' is not disposed here. pFechaTela is passed on to the viewer.
                    With frmRel
                        .Text = "Ordem de Serviço Protocolo - " & pProtocolo & " - " & pIdSubProtocolo
                        .cryRpt = report
                        .fecharTelaOrigem = pFechaTela
                        .Show(pFormOrigem)
                    End With
                End If
            Else
                MessageBox.Show("O nome do RPT da Ordem de Serviço não está configurado!" & _
                                "Entre em contato com a " & Application.CompanyName & ".", _
                                strTituloMensagem, _
                                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ' Catches anything not handled inside, such as a failing subreport binding, and shows
            ' the exception text as an error.
            MessageBox.Show("Erro: " & ex.Message, _
                            strTituloMensagem, _
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Only the local reference is dropped. The recordset was already closed on each
            ' successful path.
            rs = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Prints the electrical-damage report for one protocol and sub-protocol. Because the join to
    ''' comunicacao is an inner join, a report row with no comunicacao entry matching pTipoOrigem
    ''' yields nothing and ends in "Sem registros". The left join to os_conclusao keeps the row when
    ''' no conclusion exists, with historico_conclusao then null. LIMIT 1 keeps a single record.
    ''' </summary>
    Public Sub ImprimeConclusaoEncaminhamento(ByVal pFormOrigem As System.Windows.Forms.Form, ByVal pProtocolo As String, ByVal pSubProtocolo As String, ByVal pTipoOrigem As String)
        Dim report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset
        ' A second recordset, so the equipment query does not replace the main one that is still
        ' bound to the report.
        Dim rs_ As New ADODB.Recordset

        ' id is built as "protocolo - sub_protocolo" and converted to utf8, for example "ABC - 2".
        ' The aliases such as solicitante and data_solicitacao are the field names the report file
        ' binds to.
        strSQL = "SELECT convert(CONCAT(ld.protocolo, ' - ', ld.sub_protocolo) using utf8) as id, ld.nome_uc as solicitante, uc.endereco, uc.bairro, uc.cidade, uc.zlc, uc.id as id_uc, uc.rota, c.nome, uc.numero, uc.complemento,"
        strSQL &= " ld.procedente as procedente, os.historico as historico_conclusao, ld.data as data_encaminhamento, ld.nome_colaborador, co.id as id_comunicacao, ld.data_limite_retirada_equipamento as data_solicitacao"
        strSQL &= " FROM laudo_dano_eletrico ld"
        strSQL &= " INNER JOIN uc ON (ld.id_uc = uc.id) "
        strSQL &= " INNER JOIN consumidor c ON (uc.id_consumidor = c.id) "
        strSQL &= " INNER JOIN comunicacao co ON (co.protocolo = ld.protocolo and co.protocolo_sub = ld.sub_protocolo and co.id_origem = ld.id and co.tipo_origem = '" & EscaparTextoSQL(pTipoOrigem) & "')"
        strSQL &= " LEFT JOIN os_conclusao os ON (ld.protocolo = os.id AND ld.sub_protocolo = os.id_sub)"
        strSQL &= " WHERE ld.protocolo = '" & EscaparTextoSQL(pProtocolo) & "'"
        strSQL &= " AND ld.sub_protocolo = '" & EscaparTextoSQL(pSubProtocolo) & "'"
        strSQL &= " LIMIT 1"

        If classMySQL.Consultar(strSQL, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    report.Load(My.Application.Info.DirectoryPath & "\rel\RelConclusaoEquipamento.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelConclusaoEquipamento.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                report.SetDataSource(rs)
                ' Header and footer subreports are bound without checking that they exist, so a
                ' report file lacking either raises an exception that this method does not catch.
                report.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Laudo de Danos Elétricos", "", ""))
                ' The footer data is chosen by classPrincipal.intIdEmpresa, the company currently
                ' held by the program.
                report.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(classPrincipal.intIdEmpresa))

                rs_ = New ADODB.Recordset

                ' Only this sub-protocol's equipment is listed. When the query fails, the
                ' equipment subreport is left without data and the report is still shown.
                strSQL = "SELECT id_equipamento, descricao_equipamento, descricao AS defeito_informado, marca, modelo, tipo_procedencia, valor_conserto, id_fornecedor, descricao_fornecedor "
                strSQL &= "FROM reclamacao_equipamento "
                strSQL &= "WHERE protocolo = '" & EscaparTextoSQL(pProtocolo) & "' "
                strSQL &= "AND sub_protocolo = '" & EscaparTextoSQL(pSubProtocolo) & "' "

                ' In a single-line If, every colon-separated statement belongs to the condition.
                ' Both the binding and rs_.Close() therefore run only when Consultar returns True.
                If classMySQL.Consultar(strSQL, rs_, True, True) Then report.Subreports("repEquipamentos").SetDataSource(rs_) : rs_.Close()

                Dim frmRel As New Apoio.UI.frmRelatorio
                With frmRel
                    .Text = "Laudo de Danos Elétricos - Protocolo " & pProtocolo & " - " & pSubProtocolo
                    .cryRpt = report
                    ' ShowDialog blocks until the viewer closes. BringToFront and Dispose run only
                    ' afterwards, and so does releasing the report and closing the main recordset.
                    .ShowDialog(pFormOrigem)
                    .BringToFront()
                    .Dispose()
                End With
                report.Dispose()
                rs.Close()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Prints the perturbation-analysis report. It uses the same protocol filter and inner join to
    ''' comunicacao as the damage report, but reads from analise_perturbacao and has no LIMIT, so
    ''' every matching row becomes one record. The left join to os supplies data_ocorrencia, which
    ''' is null when no os row shares the protocol and sub-protocol.
    ''' </summary>
    Public Sub ImprimeAnalisePerturbacao(ByVal pFormOrigem As System.Windows.Forms.Form, ByVal pProtocolo As String, ByVal pSubProtocolo As String, ByVal pTipoOrigem As String)
        Dim report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset

        strSQL = "SELECT CONVERT(CONCAT(ld.protocolo, ' - ', ld.sub_protocolo) USING utf8) as id, ld.nome_solicitante as solicitante, uc.endereco, uc.bairro, uc.cidade, uc.zlc, uc.id as id_uc, uc.rota, c.nome, uc.numero, uc.complemento,"
        ' A null procedente is reported as 0, so the report always receives a number for it.
        strSQL &= " coalesce(ld.procedente, 0) as procedente, ld.observacao_analise as historico_conclusao, ld.data as data_encaminhamento, ld.nome_colaborador, co.id as id_comunicacao, ld.numero_ocorrencia,"
        strSQL &= " ld.data_solicitacao, os.data_ocorrencia"
        strSQL &= " FROM analise_perturbacao ld"
        strSQL &= " INNER JOIN uc ON (ld.id_uc = uc.id) "
        strSQL &= " INNER JOIN consumidor c ON (uc.id_consumidor = c.id) "
        strSQL &= " INNER JOIN comunicacao co ON (co.protocolo = ld.protocolo and co.protocolo_sub = ld.sub_protocolo and co.id_origem = ld.id and co.tipo_origem = '" & EscaparTextoSQL(pTipoOrigem) & "')"
        strSQL &= " LEFT JOIN os ON (ld.protocolo = os.id AND ld.sub_protocolo = os.id_sub)"
        strSQL &= " WHERE ld.protocolo = '" & EscaparTextoSQL(pProtocolo) & "'"
        strSQL &= " AND ld.sub_protocolo = '" & EscaparTextoSQL(pSubProtocolo) & "'"

        If classMySQL.Consultar(strSQL, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    report.Load(My.Application.Info.DirectoryPath & "\rel\RelLaudoAnalisePerturbacao.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelLaudoAnalisePerturbacao.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                ' Only the header subreport is bound here; this report gets no footer or extra
                ' subreports.
                report.SetDataSource(rs)
                report.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Laudo de Análise de Perturbação", "", ""))

                Dim frmRel As New Apoio.UI.frmRelatorio
                With frmRel
                    .Text = "Laudo de Análise de Perturbação - Protocolo " & pProtocolo & " - " & pSubProtocolo
                    .cryRpt = report
                    .ShowDialog(pFormOrigem)
                    .BringToFront()
                    .Dispose()
                End With
                report.Dispose()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Prints an inspection form for one protocol and sub-protocol. The join to os matches on
    ''' protocol alone, so one record comes out for each os row sharing that protocol.
    ''' equipamento_vuc is not looked up: it is placed in the query as an escaped literal, so every
    ''' record carries the same id_nome_equipamento_vuc text.
    ''' </summary>
    Public Sub ImprimeVistoriaUnidadeConsumidoraFicha(ByVal pFormOrigem As System.Windows.Forms.Form, ByVal pProtocolo As String, ByVal pSubProtocolo As String, ByVal pTipoOrigem As String, ByVal equipamento_vuc As String)
        Dim report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset

        strSQL = "Select "
        strSQL += "CONVERT(CONCAT(os.id, ' - ', os.id_sub) USING utf8) as protocolo_os, "
        strSQL += "os.data as data_abertura_os, "
        strSQL += "CONVERT(CONCAT(os.id_class_comercial, ' - ', os.descr_class_comercial) USING utf8) as id_descr_class_comercial_os, "
        strSQL += "os.solicitante as solicitante_os, "
        strSQL += "os.descricao_motivo as motivo_os, "
        strSQL += "CONVERT(CONCAT(os.id_uc, ' - ', os.nome) USING utf8) as id_uc_nome_os, "
        strSQL += "os.ti as ti_os, "
        ' MySQL FORMAT with 0 decimals rounds and returns text with thousands separators. For
        ' example, prazo 30 gives "30" and 1234.6 gives "1,235".
        strSQL += "FORMAT(os.prazo,0) as prazo_os, "
        strSQL += "os.historico as historico_os, "
        ' The delivery date is the opening date moved forward by prazo days. For example, prazo 10
        ' gives ten days after os.data.
        strSQL += "DATE_ADD(os.data, INTERVAL os.prazo DAY) as entrega_os, "
        strSQL += "ap.numero_ocorrencia as num_ocorrencia_ap, "
        strSQL += "ap.data_inicio as data_inicio_ap, "
        strSQL += "ap.data_fim as data_fim_ap, "
        strSQL += "ap.nome_colaborador as colaborador_ap, "
        strSQL += "ap.descricao_causa as causa_ap, "
        strSQL += "ap.descricao_servico as servico_ap, "
        strSQL += "ap.observacao_analise as observacao_ap, '" & EscaparTextoSQL(equipamento_vuc) & "' as id_nome_equipamento_vuc "
        strSQL += "From analise_perturbacao As ap inner Join os On ap.protocolo = os.id "
        strSQL += "WHERE ap.protocolo = '" & EscaparTextoSQL(pProtocolo) & "' And ap.sub_protocolo = '" & EscaparTextoSQL(pSubProtocolo) & "'"

        If classMySQL.Consultar(strSQL, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    report.Load(My.Application.Info.DirectoryPath & "\rel\RelVistoriaUnidadeConsumidoraFicha.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelVistoriaUnidadeConsumidoraFicha.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                report.SetDataSource(rs)
                report.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Ficha Vistoria Unidade Consumidora", "", ""))

                Dim frmRel As New Apoio.UI.frmRelatorio
                With frmRel
                    .Text = "Ficha para Vistoria Unidade Consumidora"
                    .cryRpt = report
                    .ShowDialog(pFormOrigem)
                    .BringToFront()
                    .Dispose()
                End With
                report.Dispose()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Prints the inspection findings for one piece of equipment. Rows come from
    ''' vistoria_unidade_consumidora filtered by vuc.id_equipamento, joined to analise_perturbacao
    ''' and os on protocol alone. The sub-protocol filter therefore applies only to the analysis
    ''' table, and each joined combination becomes one record.
    ''' </summary>
    Public Sub ImprimeVistoriaUnidadeConsumidoraRelatorio(ByVal pFormOrigem As System.Windows.Forms.Form, ByVal pProtocolo As String, ByVal pSubProtocolo As String, ByVal pTipoOrigem As String, ByVal id_equipamento As String)
        Dim report As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset

        strSQL = "Select "
        strSQL += "Convert(CONCAT(os.id, ' - ', os.id_sub) USING utf8) as protocolo_os, "
        strSQL += "os.data as data_abertura_os, "
        strSQL += "CONVERT(CONCAT(os.id_class_comercial, ' - ', os.descr_class_comercial) USING utf8) as id_descr_class_comercial_os, "
        strSQL += "os.solicitante as solicitante_os, "
        strSQL += "os.descricao_motivo as motivo_os, "
        strSQL += "CONVERT(CONCAT(os.id_uc, ' - ', os.nome) USING utf8) as id_uc_nome_os, "
        strSQL += "os.ti as ti_os, "
        strSQL += "FORMAT(os.prazo,0) as prazo_os, "
        strSQL += "os.historico as historico_os, "
        strSQL += "DATE_ADD(os.data, INTERVAL os.prazo DAY) as entrega_os, "
        strSQL += "ap.numero_ocorrencia As num_ocorrencia_ap, "
        strSQL += "ap.data_inicio as data_inicio_ap, "
        strSQL += "ap.data_fim as data_fim_ap, "
        strSQL += "ap.nome_colaborador as colaborador_ap, "
        strSQL += "ap.descricao_causa as causa_ap, "
        strSQL += "ap.descricao_servico as servico_ap, "
        strSQL += "ap.observacao_analise as observacao_ap, "
        strSQL += "vuc.id As id_vuc, "
        strSQL += "Convert(CONCAT(vuc.id_equipamento, ' - ', vuc.nome_equipamento) USING utf8) as id_nome_equipamento_vuc, "
        ' The FORMAT(...,0) calls turn each stored flag into text without decimals. For example, a
        ' stored 1 reaches the report as "1" and 0 as "0".
        strSQL += "FORMAT(vuc.impedimento_acesso,0) as impedimento_acesso, "
        strSQL += "FORMAT(vuc.equipamento_encontrado,0) as equipamento_encontrado, "
        strSQL += "FORMAT(vuc.equipamento_funcionando,0) as equipamento_funcionando, "
        strSQL += "FORMAT(vuc.fonte_alimentacao_funcionando,0) as fonte_alimentacao_funcionando, "
        strSQL += "FORMAT(vuc.instalacoes_inadequadas,0) as instalacoes_inadequadas, "
        strSQL += "FORMAT(vuc.uso_incorreto,0) as uso_incorreto, "
        strSQL += "FORMAT(vuc.uso_carga_provoca_disturbios,0) as uso_carga_provoca_disturbios, "
        strSQL += "FORMAT(vuc.ligacao_clandestina,0) as ligacao_clandestina, "
        strSQL += "FORMAT(vuc.medidor_irregular,0) As medidor_irregular, "
        strSQL += "FORMAT(vuc.procedente,0) as procedente, "
        strSQL += "vuc.observacao_vistoria, "
        strSQL += "CONVERT(CONCAT(vuc.id_colaborador, ' - ', vuc.nome_colaborador) USING utf8) as id_nome_colaborador_vuc, "
        strSQL += "vuc.data_realizacao_laudo as datahora_laudo_vuc "
        strSQL += "FROM vistoria_unidade_consumidora As vuc "
        strSQL += "INNER JOIN analise_perturbacao AS ap ON vuc.protocolo = ap.protocolo "
        strSQL += "INNER JOIN os ON ap.protocolo = os.id "
        ' id_equipamento is compared as quoted text, so it must match the stored value exactly as
        ' the caller passes it.
        strSQL += "WHERE ap.protocolo = '" & EscaparTextoSQL(pProtocolo) & "' And ap.sub_protocolo = '" & EscaparTextoSQL(pSubProtocolo) & "' And vuc.id_equipamento = '" & EscaparTextoSQL(id_equipamento) & "'"


        If classMySQL.Consultar(strSQL, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    ' A load failure shows the message and leaves the method before any binding,
                    ' so no viewer opens.
                    report.Load(My.Application.Info.DirectoryPath & "\rel\RelVistoriaUnidadeConsumidora.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `RelVistoriaUnidadeConsumidora.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                report.SetDataSource(rs)
                report.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Relatório Vistoria Unidade Consumidora", "", ""))

                Dim frmRel As New Apoio.UI.frmRelatorio
                With frmRel
                    .Text = "Relatório Vistoria Unidade Consumidora"
                    .cryRpt = report
                    ' Modal like the other fixed-name reports. The form and then the report are
                    ' disposed only after the user closes the viewer.
                    .ShowDialog(pFormOrigem)
                    .BringToFront()
                    .Dispose()
                End With
                report.Dispose()
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub

End Module
