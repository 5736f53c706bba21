' Builds Crystal Reports documents from MySQL data and opens them in a report viewer form: vehicle
' movement records, new connection contracts and meter replacement follow-up records. Each public
' routine assembles SQL text, fills an ADODB recordset through Consultar, loads a .rpt file from
' the rel folder under the application directory, binds the recordset plus header subreports or
' parameters, and hands the ReportDocument to frmRelatorio. The vehicle routine runs three queries
' with the same filter and feeds two subreports from them. Within this module, EscaparTextoSQL is
' called only by the vehicle routine.
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports Modulos.classPrincipal
Imports Modulos.classMySQL

Partial Public Module modImpressao

    ''' <summary>
    ''' Possibilita imprimir ou visualizar relatório de movimento de entrada/saída do veículo.
    ''' </summary>
    ''' <param name="pModo">Parâmetro que define se será impressão ou visualização.</param>
    Public Sub ImprimirMovimentoVeiculos(ByVal frmOrigem As Form, ByVal pModo As Integer, Optional ByVal pIdMovto As Integer = 0, Optional ByVal pDataInicio As Date = Nothing, Optional ByVal pDataFim As Date = Nothing, Optional ByVal pOrdem As String = "", Optional ByVal pSubOrdem As String = "")
        ' Define variáveis.
        Dim report As New ReportDocument
        ' pModo picks the filter shared by all three queries: 0 selects one movement by pIdMovto,
        ' and 1 selects a date range with optional ordem and subordem filters.
        Dim sSQL As String = ""
        Dim sSQL_Colaborador As String = ""
        Dim sSQL_OS As String = ""
        Dim rst As New ADODB.Recordset
        Dim rst_OS As New ADODB.Recordset
        Dim rst_Colaborador As New ADODB.Recordset
        Dim frmAgr As New Apoio.UI.frmAguarde

        ' Monta SQL.
        '........................................................
        sSQL = "SELECT `id` AS `id_movto`, IF(`odd`=1,'ODI/ODD',`tipo`) AS `tipo_ordem`, `id_veiculo`, CONCAT(UCASE(`indicativo`),' - ',`descricao_veiculo`, ' (', `placa`, ')') AS `descricao_veiculo`, `descricao_motivo_saida` AS `motivo_saida`, `data`, `descricao`, `id_ordem`, `ordem`, `subordem`, `descricao_ordem`, `hora_saida`, `km_saida`, `hora_chegada`, `km_chegada` "
        sSQL &= "FROM " & strBD_Veiculos & ".`movto_veiculo` "
        Select Case pModo
            Case 0
                sSQL &= "WHERE `id` = " & pIdMovto & " "
            Case 1
                ' Dates are written as yyyy-MM-dd text so MySQL reads them as DATE literals.
                ' BETWEEN includes both ends, so movements on pDataFim are included.
                sSQL &= "WHERE `data` BETWEEN '" & Format(pDataInicio, "yyyy-MM-dd") & "' AND '" & Format(pDataFim, "yyyy-MM-dd") & "' "
        End Select

        ' Monta SQL de execuçâo de Serviços de Ponta
        '...................................................................
        sSQL_OS = "SELECT `movto_veiculo`.`id` AS `id_movto`, `movto_veiculo_os`.`protocolo`, `movto_veiculo_os`.`descricao` "
        ' The comma join with the WHERE condition below keeps only service rows linked to the
        ' selected movements, each tagged with its movement id as id_movto.
        sSQL_OS &= "FROM " & strBD_Veiculos & ".`movto_veiculo`, " & strBD_Veiculos & ".`movto_veiculo_os` "
        sSQL_OS &= "WHERE `movto_veiculo`.`id` = `movto_veiculo_os`.`id_movto_veiculo` "
        Select Case pModo
            Case 0
                sSQL_OS &= "AND `movto_veiculo`.`id` = " & pIdMovto & " "
            Case 1
                sSQL_OS &= "AND `data` BETWEEN '" & Format(pDataInicio, "yyyy-MM-dd") & "' AND '" & Format(pDataFim, "yyyy-MM-dd") & "' "
        End Select

        ' Monta SQL de Colaboradores
        '...................................................................
        sSQL_Colaborador = "SELECT `movto_veiculo`.`id` AS `id_movto`, `movto_veiculo_det`.`id_colaborador`, `movto_veiculo_det`.`nome_colaborador` "
        ' This join works the same way for the collaborator detail rows, so both subreports can
        ' link their rows to the main report by id_movto.
        sSQL_Colaborador &= "FROM " & strBD_Veiculos & ".`movto_veiculo`, " & strBD_Veiculos & ".`movto_veiculo_det` "
        sSQL_Colaborador &= "WHERE `movto_veiculo`.`id` = `movto_veiculo_det`.`id_movto_veiculo` "
        Select Case pModo
            Case 0
                sSQL_Colaborador &= "AND `movto_veiculo`.`id` = " & pIdMovto & " "
            Case 1
                sSQL_Colaborador &= "AND `data` BETWEEN '" & Format(pDataInicio, "yyyy-MM-dd") & "' AND '" & Format(pDataFim, "yyyy-MM-dd") & "' "
        End Select

        ' define por ordem e sub-ordem
        If pModo = 1 And pOrdem.Length > 0 Then
            sSQL &= "AND `ordem` = '" & EscaparTextoSQL(pOrdem) & "' "
            sSQL_OS &= "AND `ordem` = '" & EscaparTextoSQL(pOrdem) & "' "
            sSQL_Colaborador &= "AND `ordem` = '" & EscaparTextoSQL(pOrdem) & "' "
        End If
        If pModo = 1 And pSubOrdem.Length > 0 Then
            sSQL &= "AND `subordem` = '" & EscaparTextoSQL(pSubOrdem) & "' "
            sSQL_OS &= "AND `subordem` = '" & EscaparTextoSQL(pSubOrdem) & "' "
            sSQL_Colaborador &= "AND `subordem` = '" & EscaparTextoSQL(pSubOrdem) & "' "
        End If

        ' Executa SQL.
        '-----------------------------------------------------------------
        frmOrigem.Enabled = False
        frmAgr.Show(frmOrigem)
        ' Because this uses And, all three queries run even if an earlier one fails. The report is
        ' built only when all three succeed.
        If Consultar(sSQL, rst, True, True) And Consultar(sSQL_OS, rst_OS, True, True) And Consultar(sSQL_Colaborador, rst_Colaborador, True, True) Then
            If rst.RecordCount > 0 Then
                ' Carrega relatório.
                '.................................................
                Try
                    ' The report file path depends on the install folder. If loading fails, the
                    ' recordsets are closed and the UI is restored before the early return.
                    report.Load(My.Application.Info.DirectoryPath & "\rel\repEspelhoMovto.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `repEspelhoMovto.rpt`!", MsgBoxStyle.Critical)
                    rst.Close()
                    rst_OS.Close()
                    rst_Colaborador.Close()
                    frmOrigem.Enabled = True
                    frmAgr.Close()
                    Return
                End Try

                ' Atribui fonte de dados.
                report.SetDataSource(rst)

                ' Sub-relatório de Cabeçalho
                Select Case pModo
                    Case 0
                        report.Subreports("repCabecPadrao.rpt").SetDataSource(GetCabecalhoRelatorio("Espelho de Movimentação de Veículos", "", ""))
                    Case 1
                        ' In range mode the subtitle shows the period using the default Date to
                        ' String conversion, not the SQL format. The ordem and sub-ordem parts are
                        ' added only when they were given.
                        report.Subreports("repCabecPadrao.rpt").SetDataSource(GetCabecalhoRelatorio("Espelho de Movimentação de Veículos", "Período de " & pDataInicio & " a " & pDataFim & IIf(pOrdem <> "", " :: Ordem: " & pOrdem, "") & IIf(pSubOrdem <> "", " :: Sub-Ordem: " & pSubOrdem, ""), ""))
                End Select

                ' Sub-relatorio de Serviços de Ponta
                ' Caso não hajam Serviços de Pontas registrados, cria um registro vazio
                If (rst_OS.RecordCount = 0) Then
                    ' The placeholder row sets protocolo to 0 and descricao to empty, so the
                    ' subreport still receives one row instead of an empty source. The id_movto
                    ' field is left unset.
                    rst_OS.AddNew()
                    rst_OS.Fields(1).Value = 0
                    rst_OS.Fields(2).Value = ""
                    rst_OS.Update()
                End If
                report.Subreports("repOrdemServico").SetDataSource(rst_OS)

                ' Sub-relatorio de Colaboradores
                ' Caso não hajam Colaboradores registrados, cria um registro vazio
                If (rst_Colaborador.RecordCount = 0) Then
                    ' This uses the same placeholder approach for collaborators, setting
                    ' id_colaborador to 0 and nome_colaborador to empty.
                    rst_Colaborador.AddNew()
                    rst_Colaborador.Fields(1).Value = 0
                    rst_Colaborador.Fields(2).Value = ""
                    rst_Colaborador.Update()
                End If
                If (rst_Colaborador.RecordCount > 0) Then
                    report.Subreports("repColaborador").SetDataSource(rst_Colaborador)
                End If

                ' Exibe relatório em tela.
                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.Text = "Relatório Espelho de Movto de Veículos"
                frmRel.cryRpt = report
                ' The viewer form is shown with the calling form as its owner, and it keeps the
                ' ReportDocument after this routine returns.
                frmRel.Show(frmOrigem)
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If

            ' The recordsets are closed after binding, whether or not any movement rows were
            ' found.
            rst.Close()
            rst_OS.Close()
            rst_Colaborador.Close()
        End If

        frmOrigem.Enabled = True
        frmAgr.Close()

    End Sub

    ''' <summary>
    ''' Escapa um texto para ser usado entre aspas simples em uma instrução SQL.
    ''' </summary>
    Private Function EscaparTextoSQL(ByVal pTexto As String) As String
        ' Backslashes are doubled because MySQL treats a backslash as an escape character inside
        ' string literals. Single quotes are doubled so they stay inside the quoted value. For
        ' example, a\b'c becomes a\\b''c.
        Return Replace(Replace(pTexto, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Possibilita imprimir contrato de nova ligação.
    ''' </summary>
    Public Sub ImprimirContratoNovaLigacao(ByVal pFormOrigem As Form, ByVal pFecharFormOrigem As Boolean, ByVal pIdUcNovaLigacao As Integer, Optional ByVal pTabelaUc As String = "uc", Optional ByVal pTabelaConsumidor As String = "consumidor")
        ' Define variáveis.
        Dim report As New ReportDocument
        Dim sSQL As String = ""
        Dim rst As New ADODB.Recordset
        Dim iIdConsumidor As Double = 0
        Dim sZLC As String = ""

        ' Monta SQL.
        '........................................................
        sSQL = "SELECT `u`.`nome`, `u`.`cpf_cnpj`, `u`.`rg`, `u`.`ie`, `u`.`endereco`, `u`.`numero`, `u`.`complemento`, `u`.`bairro`, "
        sSQL &= "`e`.`bairro` as `bairro_empresa`,"
        sSQL &= "`e`.`logotipo`, "
        sSQL &= "`e`.`razao_social` AS `nome_empresa`, "
        sSQL &= "`e`.`cidade` AS `cidade_empresa`, "
        sSQL &= "`e`.`uf` AS `uf_empresa`, "
        sSQL &= "`e`.`cnpj` AS `cnpj_empresa`, "
        sSQL &= "`e`.`endereco` AS `endereco_empresa`, "
        sSQL &= "`e`.`numero` AS `numero_empresa`, "
        sSQL &= "`e`.`fone` AS `fone_empresa`, "
        sSQL &= "`e`.`fone2`, `e`.`endereco_web`, "
        sSQL &= "`e`.`fax` AS `fax_empresa` "
        ' The table names for the UC and the consumer come from the parameters. The empresa table
        ' has no join condition, so each empresa row is paired with the chosen UC row.
        sSQL &= "FROM " & strBD_MelreLia & ".`" & pTabelaUc & "` `u`, " & strBD_MelreLia & ".`empresa` `e` "
        sSQL &= "WHERE `u`.`id` = " & pIdUcNovaLigacao & " "

        ' Executa SQL.
        '-----------------------------------------------------------------
        If Consultar(sSQL, rst, True, True) Then
            If rst.RecordCount > 0 Then
                ' Carrega relatório.
                '.................................................
                Try
                    report.Load(My.Application.Info.DirectoryPath & "\rel\contratoLigacaoNova.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `contratoLigacaoNova.rpt`!", MsgBoxStyle.Critical)
                    rst.Close()
                    Return
                End Try

                ' Consulta ID do consumidor
                '........................................................
                iIdConsumidor = GetValorCampoTabela("id_consumidor", strBD_MelreLia & ".`" & pTabelaUc & "`", "id=" & pIdUcNovaLigacao, "", True, "")

                ' Consulta ZLC
                '........................................................
                sZLC = GetValorCampoTabela("zlc", strBD_MelreLia & ".`" & pTabelaUc & "`", "id=" & pIdUcNovaLigacao, "", True, "")

                ' Atribui fonte de dados.
                report.SetDataSource(rst)
                report.SetParameterValue("pBairroEmpresa", GetValorCampoTabela("`bairro`", strBD_MelreLia & ".`empresa`", "", "", True, ""))
                ' The ZLC value is shown as three groups split by dots: the first 3 characters,
                ' the next 2, and the last 6. For example, ABCDEFGHIJK becomes ABC.DE.FGHIJK.
                report.SetParameterValue("pZLC", Left(sZLC, 3) & "." & Mid(sZLC, 4, 2) & "." & Right(sZLC, 6))
                report.SetParameterValue("pMatricula", GetValorCampoTabela("`matricula`", strBD_MelreLia & ".`" & pTabelaConsumidor & "`", "id=" & iIdConsumidor, "", True, ""))

                ' Exibe relatório em tela.
                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.Text = "Contrato de Nova Ligação"
                frmRel.cryRpt = report
                ' This flag is passed to the viewer form through its fecharTelaOrigem property.
                frmRel.fecharTelaOrigem = pFecharFormOrigem
                frmRel.Show(pFormOrigem)
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
            rst.Close()
        Else
            ' This message appears only when the query itself fails. An empty result shows the no
            ' records message instead.
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If

    End Sub

    ''' <summary>
    ''' Gera um Registro de Acompanhamento contendo as informações do cliente e dados do medidor a ser substituido para o serviço utilizado em troca de medidor.
    ''' </summary>
    ''' <param name="pFormOrigem">Formulário onde será chamada a impressão do relatório.</param>
    ''' <param name="pIdUc">Identificador da UC.</param>
    ''' <param name="pProtocolo">Protocolo do protocolo novo.</param>
    ''' <param name="pProtocoloSub">Subprotocolo do protocolo novo.</param>
    Public Sub ImprimirRegistroDeAcompanhamentoDeServicoDeTrocaDeMedidor(ByVal pFormOrigem As Form, ByVal pIdUc As Integer, ByVal pProtocolo As String, ByVal pProtocoloSub As String)

        Dim strSql As String = ""
        Dim objRst As New ADODB.Recordset
        Dim objReport As New CrystalDecisions.CrystalReports.Engine.ReportDocument
        Dim relatorioPath As String = "AcompanhamentoTrocaMedidor.rpt"

        '....carrega SQL de abertura do relatório....
        strSql = "SELECT u.nome, u.endereco, u.complemento, CURRENT_DATE AS data, CURRENT_TIME AS hora, u.telefone, m.id AS id_medidor, descricao_fabricante AS marca_medidor, modelo AS modelo_medidor, m.numero AS numero_medidor, numero_digitos AS num_digitos_medidor, descricao_tensao AS tensao_medidor, descricao_corrente AS corrente_medidor, const_kwh AS constante_medidor, m.ultima_leitura_kwh AS ultima_leitura_medidor, lacre_medidor AS lacre_medidor, lacre_caixa AS lacre_caixa_medidor, outros_lacres AS outros_lacres_medidor "
        strSql &= "FROM uc u "
        strSql &= "  LEFT JOIN " & strBD_Medicao & ".medidor m "
        strSql &= "    ON (u.id_medidor = m.id) "
        strSql &= "WHERE u.id = " & pIdUc & " "

        '....executa SQL....
        If Consultar(strSql, objRst, True, True) Then
            ' When the UC is not found, this routine shows nothing and displays no message.
            If objRst.RecordCount > 0 Then
                '....carrega relatório....
                Try
                    objReport.Load(My.Application.Info.DirectoryPath & "\rel\" & relatorioPath)
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `" & relatorioPath & "`!", MsgBoxStyle.Critical)
                    Return
                End Try

                '....atribui fonte de dados e cabeçalho ao relatório....
                objReport.SetDataSource(objRst)
                '...cabecalho...
                objReport.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Registro de Acompanhamento de Troca de Medidor", "Protocolo - " & pProtocolo & " / " & pProtocoloSub, ""))

                ' The service description is a fixed text passed as a report parameter, not a
                ' value read from the database.
                objReport.SetParameterValue("pDescricaoServico", "30.10 - TROCA DE MEDIDOR")

                '....exibe o relatório preenchido (retrato)....
                Dim frmRel As New Apoio.UI.frmRelatorio
                frmRel.Text = "Registro de Acompanhamento de Troca de Medidor - " & pProtocolo & " - " & pProtocoloSub
                frmRel.cryRpt = objReport
                frmRel.Show(pFormOrigem)
            End If
        End If
    End Sub
End Module
