' Builds and shows two Crystal Reports documents: a voltage-supply report selected by protocol,
' sub-protocol and report number, and a complaint printout selected by protocol and sub-protocol.
' Both routines pass their text keys through ValidaNumero before concatenating them into SQL, fill
' ADODB recordsets through classMySQL.Consultar, and load an .rpt file from the application's rel
' folder. Each then binds the main recordset, the shared cab_retrato header subreport and a detail
' subreport, sets parameters, and hands the document to frmRelatorio. The first routine shows the
' viewer modally and lets a validation error propagate to its caller, while the second shows it
' modelessly and turns every exception into one message box.
Imports System.Windows.Forms
Imports CrystalDecisions.CrystalReports.Engine
Imports Apoio.UI
Imports Modulos
Imports ADODB

Partial Public Module modImpressao

#Region " Relatórios "

   ''' <summary>
   ''' Reads the classification and consumer unit from the os row, then the header from laudo_tensao
   ''' and the detail lines from laudo_tensao_det. The header is filtered by protocol and
   ''' sub-protocol, but the detail lines are filtered by pNumeroLaudo.
   ''' </summary>
   Public Sub ImprimeLaudoTensaoFornecimento(ByVal pFormOrigem As Form, ByVal pProtocolo As String, ByVal pSubProtocolo As String, ByVal pNumeroLaudo As String)

      ' Ownership passes to the viewer form once the report is shown; nothing here closes or
      ' disposes it.
      Dim cryRpt As New ReportDocument

      ' No Try encloses these calls, so an ArgumentException from ValidaNumero leaves this Sub
      ' before any query runs. For example, " 123 " becomes "123", while "12a" or "" throws.
      pProtocolo = ValidaNumero(pProtocolo, "pProtocolo")
      pSubProtocolo = ValidaNumero(pSubProtocolo, "pSubProtocolo")
      pNumeroLaudo = ValidaNumero(pNumeroLaudo, "pNumeroLaudo")

      ' Classificação comercial/unidade de consumidora
      Dim lstrClassificacao As String = CStr(Modulos.classPrincipal.GetValorCampoTabela("id_class_comercial", "os", "id = " & pProtocolo & " AND id_sub = " & pSubProtocolo))
      ' Both reads use the same os filter, so the classification and the unit come from the same
      ' service-order row.
      Dim lintUnidadeConsumidora As Integer = CInt(Modulos.classPrincipal.GetValorCampoTabela("id_uc", "os", "id = " & pProtocolo & " AND id_sub = " & pSubProtocolo))

      ' The fee is looked up for this unit with the code "20.06" and reaches the report as
      ' pValorTaxa.
      Dim dblValorTaxa As Double = Modulos.classPrincipal.getValorTaxaPorFase(lintUnidadeConsumidora, "20.06")


      'Consulta tipo de fornecimento e tipo de conexao
      '========================================================================================
      Dim rs As New ADODB.Recordset
      ' rs_item is queried only when a header row exists. It is closed on the load-failure path
      ' and after the dialog closes.
      Dim rs_item As New ADODB.Recordset
      Dim lstrSqlCabecalho As String = ""

      ' The detail lines depend only on the report number, not on the protocol.
      Dim lstrSql As String = "select * from laudo_tensao_det " &
                              "where id_laudo=" & pNumeroLaudo

      'Cabeçalho relatório
      lstrSqlCabecalho = "SELECT "
      lstrSqlCabecalho &= " id,"
      lstrSqlCabecalho &= " protocolo,"
      lstrSqlCabecalho &= " protocolo_sub,"
      lstrSqlCabecalho &= " nome_uc,"
      ' Each address column is a separate correlated subquery on uc, so a missing uc row yields
      ' NULL columns instead of dropping the header row.
      lstrSqlCabecalho &= " (SELECT endereco FROM uc WHERE uc.id=laudo_tensao.id_uc) AS endereco,"
      lstrSqlCabecalho &= " (SELECT bairro FROM uc WHERE uc.id=laudo_tensao.id_uc)   AS bairro,"
      lstrSqlCabecalho &= " (SELECT cidade FROM uc WHERE uc.id=laudo_tensao.id_uc)   AS municipio,"
      lstrSqlCabecalho &= " id_uc,"
      lstrSqlCabecalho &= " (SELECT zlc FROM uc WHERE uc.id=laudo_tensao.id_uc)      AS zlc,"
      lstrSqlCabecalho &= " data_inicial,"
      lstrSqlCabecalho &= " data_final,"
      lstrSqlCabecalho &= " leitura,"
      lstrSqlCabecalho &= " intervalo,"
      lstrSqlCabecalho &= " procedente,"
      lstrSqlCabecalho &= " tipo,"
      lstrSqlCabecalho &= " nome_colaborador,"
      lstrSqlCabecalho &= " observacao as obs"
      lstrSqlCabecalho &= " FROM laudo_tensao"

      ' The keys were reduced to digits above, so each appears here as a bare numeric literal.
      lstrSqlCabecalho &= " WHERE protocolo = " & pProtocolo & " "
      lstrSqlCabecalho &= " AND protocolo_sub = " & pSubProtocolo & " "

      ' Executo os comandos
      If Modulos.classMySQL.Consultar(lstrSqlCabecalho, rs) Then

         With rs

            ' The detail query and the report are reached only when the header query returned
            ' rows.
            If .RecordCount > 0 Then

               'Consulta o Item
               classMySQL.Consultar(lstrSql, rs_item)

               ' Carrego o relatório
               Try
                  ' A failed load closes both recordsets and returns, so no viewer opens for a
                  ' missing .rpt file.
                  cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\RelLaudoNivelTensao.rpt")
               Catch ex As Exception
                  MsgBox("Não foi possível localizar o arquivo `RelLaudoNivelTensao.rpt`!", MsgBoxStyle.Critical)
                  rs.Close()
                  rs_item.Close()
                  Exit Sub
               End Try

               ' The header rows drive the main report, while the header band and the detail lines
               ' come from subreports.
               cryRpt.SetDataSource(rs)

               'cabeçalho do relatório
               cryRpt.Subreports.Item("cab_retrato.rpt").SetDataSource(Modulos.classPrincipal.GetCabecalhoRelatorio("Laudo N.º " & pNumeroLaudo & " - Tensão de Fornecimento", "", ""))

               ' The detail subreport is chosen by position 0, while the header subreport above is
               ' chosen by name.
               cryRpt.Subreports.Item(0).SetDataSource(rs_item)


               ' Defino os parâmetros
               cryRpt.SetParameterValue("pValorTaxa", dblValorTaxa)
               ' The parameter names must match those defined in RelLaudoNivelTensao.rpt.
               cryRpt.SetParameterValue("pCodClassificacao", lstrClassificacao)

               'Monta o formulário
               Dim frm As New frmRelatorio

               frm.Text = "Laudo de Medição de Tensão de Fornecimento - Protocolo " & pProtocolo
               frm.cryRpt = cryRpt

               ' ShowDialog blocks until the viewer closes, so the lines after it run only after
               ' the user has left the report.
               frm.ShowDialog(pFormOrigem)
               frm.BringToFront()
               ' rs_item is closed only on this path. When no header rows exist, it is never
               ' opened.
               rs_item.Close()
            Else
               ' Empty header result: the user is told and no report is built.
               MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If

         End With

         ' Reached whether or not rows were found, so the header recordset is closed on both
         ' branches.
         rs.Close()
      Else
         ' Consultar returned False, so neither recordset was filled.
         MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
      End If

   End Sub

   ''' <summary>
   ''' Tipo: Sub
   ''' Descrição: Imprimir reclamação recebida.
   ''' Data Alteração: 24/06/2014
   ''' Descrição:
   ''' 24/06/2014 - Alterado conforme solicitação:
   '''  - Envio de parâmetros adicionais:
   '''     pStatus
   '''     pStatusSub
   '''     pDescrClassificacaoComercial
   ''' </summary>
   Public Sub ImprimirReclamacao(ByVal frmOrigem As Form, ByVal protocolo As String, ByVal id_sub As Integer, Optional ByVal pFechaTela As Boolean = False)

      ' ID da classificação comercial
      Dim strClassificacao As String = ""

      ' Descrição da classificação comercial
      Dim strDescrClassificacaoComercial As String = ""

      ' Sequência
      Dim dblSequencia As Double = 0

      ' Forma de contato
      Dim strFormaContato As String = ""

      ' E-mail
      Dim strEmail As String = "'"

      ' Telefone
      Dim strTelefone As String = ""

      ' Celular
      Dim strCelular As String = ""

      ' Fax
      Dim strFax As String = ""

      ' Valor do conserto
      Dim dblValorConserto As Double = 0

      ' Consulta SQL
      Dim strSQL As String = ""

      ' Both recordsets are released in Finally. rs_item is filled only for classification
      ' "20.08".
      Dim rs As New ADODB.Recordset
      Dim rs_item As New ADODB.Recordset
      Dim cryRpt As New CrystalDecisions.CrystalReports.Engine.ReportDocument

      ' Any exception from here on, including an invalid protocolo, ends in the Catch below, which
      ' shows its message.
      Try
         ' Only protocolo is text. id_sub is an Integer, so its concatenated form is always a
         ' number.
         protocolo = ValidaNumero(protocolo, "protocolo")

         ' Emissão de relatório
         ' =============================='
         strSQL = "SELECT "
         ' The attendant name comes from the nss database's usuarios table and is NULL when
         ' id_usuario matches no user.
         strSQL &= "      (SELECT u.nome FROM nss.`usuarios` u WHERE u.id=`o`.id_usuario) AS `nome_atendende`,"
         strSQL &= "      `o`.`forma_abertura`, "
         strSQL &= "      `o`.`sequencia_os`, "            ' Adicionado em 03/01/2013
         strSQL &= "      `o`.`nome`, "
         strSQL &= "      `u`.`cpf_cnpj`, "
         ' COALESCE keeps one missing document from nulling the whole value. For example, ie NULL
         ' and rg '123' give '123'.
         strSQL &= "      CONVERT(CONCAT(COALESCE(`u`.`ie`, ''), COALESCE(`u`.`rg`, '')) USING latin1) `rg_ie`, "
         strSQL &= "      `u`.`zlc` `identificacao`, "
         ' Each address field prefers the unit, then the consumer, then the claimant. For example,
         ' with no uc row and a consumidor row, the consumer's address is used.
         strSQL &= "      IFNULL(IFNULL(`u`.`endereco`, `c`.`endereco`), `r`.`endereco`) `endereco`, "
         strSQL &= "      IFNULL(IFNULL(`u`.`numero`, `c`.`numero`), `r`.`numero`) `numero`, "
         strSQL &= "      IFNULL(IFNULL(`u`.`complemento`, `c`.`complemento`), `r`.`complemento`) `complemento`, "
         strSQL &= "      IFNULL(IFNULL(`u`.`bairro`, `c`.`bairro`), `r`.`bairro`) `bairro`, "
         strSQL &= "      IFNULL(IFNULL(`u`.`telefone`, `c`.`telefone`), `r`.`telefone`) `telefone`, "
         strSQL &= "      IFNULL(IFNULL(`u`.`cidade`, `c`.`municipio`), `r`.`municipio`) `cidade`, "
         strSQL &= "      IFNULL(IFNULL(`u`.`cep`, `c`.`cep`), `r`.`cep`) `cep`, "
         strSQL &= "      IFNULL(IFNULL(`u`.`uf`, `c`.`uf`), `r`.`uf`) `uf`, "
         strSQL &= "      `o`.`id`, "
         strSQL &= "      `o`.`id_consumidor`, "
         strSQL &= "      `o`.`id_uc` `id_unidade_consumidora`, "
         strSQL &= "      `o`.`id_reclamante`, "
         ' Builds the printed protocol as id-sub, so id 150 with id_sub 2 gives '150-2'.
         strSQL &= "      CONVERT(CONCAT(`o`.`id`, '-', `o`.`id_sub`) USING latin1) `protocolo`, "
         strSQL &= "      `o`.`id_class_comercial`, "
         strSQL &= "      CONVERT(CONCAT(`o`.`id_class_comercial`, ' - ', `o`.`descr_class_comercial`) USING latin1) `codigo_classificacao_comercial`, "
         strSQL &= "      `o`.`historico` `reclamacao`, "
         strSQL &= "      `o`.`solicitante`, "
         strSQL &= "      CONVERT(DATE_FORMAT(`o`.`data`, '%d/%m/%Y %H:%i:%s') USING latin1) `data_inclusao`, "
         ' A cancelled order with no conclusion date shows its cancellation date here. When both
         ' dates are NULL, the result is NULL.
         strSQL &= "      CONVERT(DATE_FORMAT(IF(`o`.`data_conclusao` IS NULL, `o`.`data_cancelamento`, `o`.`data_conclusao`), '%d/%m/%Y %H:%i:%s') USING latin1) `data_conclusao`, "
         strSQL &= "      CONVERT(DATE_FORMAT(`o`.`data_agendamento`, '%d/%m/%Y %H:%i:%s') USING latin1) `data_agendamento`, "
         strSQL &= "      `o`.`status`, "
         strSQL &= "      COALESCE(`o`.`status_sub`, '') `status_sub`, "
         strSQL &= "      `o`.`mediacao`, "
         strSQL &= "      `o`.`acao` `comunicacao_acao`, "
         ' Cancelled orders show the cancellation reason, others show the conclusion history. Each
         ' subquery must return at most one row, or MySQL raises an error that ends in the Catch.
         strSQL &= "      IF(`o`.`data_cancelamento` IS NOT NULL, "
         strSQL &= "                                        (SELECT `os_cancelamento`.`motivo` FROM `os_cancelamento` WHERE `os_cancelamento`.`protocolo` = `o`.`id` AND `os_cancelamento`.`sub_protocolo` = `o`.`id_sub`), "
         strSQL &= "                                        (SELECT `os_conclusao`.`historico` FROM `os_conclusao` WHERE `os_conclusao`.`id` = `o`.`id` AND `os_conclusao`.`id_sub` = `o`.`id_sub`)) `observacao` , "
         strSQL &= "      `o`.`forma_contato`, "
         ' SUM returns NULL when the sub-protocol has no equipment rows. That NULL becomes 0 when
         ' read below.
         strSQL &= "      (SELECT SUM(`valor_conserto`) FROM `reclamacao_equipamento` WHERE `reclamacao_equipamento`.`protocolo` = " & protocolo & " AND `reclamacao_equipamento`.`sub_protocolo` = " & id_sub & ") `valor_conserto`, "
         ' LIMIT 1 with no ORDER BY takes whichever empresa row MySQL returns first.
         strSQL &= "      (SELECT `logotipo` FROM `empresa` LIMIT 1) `logo_empresa`, "
         strSQL &= "      `m`.`numero` `numero_medidor`, "
         strSQL &= "      `u`.`rota`, "
         strSQL &= "      `u`.`sequencia`, "
         ' Contact fields prefer the consumer over the claimant and, unlike the address fields,
         ' never look at uc.
         strSQL &= "      IFNULL(`c`.`email`, `r`.`email`) `email`, "
         strSQL &= "      IFNULL(`c`.`telefone`, `r`.`telefone`) `telefone_contato`, "
         strSQL &= "      IFNULL(`c`.`celular`, `r`.`celular`) `celular`, "
         strSQL &= "      IFNULL(`c`.`fax`, `r`.`fax`) `fax` "
         strSQL &= " FROM `os` AS `o` "
         strSQL &= " LEFT OUTER JOIN `consumidor` `c` ON (`c`.`id` = `o`.`id_consumidor`) "
         strSQL &= " LEFT OUTER JOIN `reclamante` `r` ON (`r`.`id` = `o`.`id_reclamante`) "
         strSQL &= " LEFT OUTER JOIN `uc` `u` ON (`u`.`id` = `o`.`id_uc`) "
         ' The meter table lives in the database named by strBD_Medicao. It is reached through uc,
         ' so an order with no unit has no meter number.
         strSQL &= " LEFT OUTER JOIN " & Modulos.classPrincipal.strBD_Medicao & ".`medidor` `m` ON (`u`.`id_medidor` = `m`.`id`) "
         strSQL &= "WHERE `o`.`id` = " & protocolo & " "
         strSQL &= "  AND `o`.`id_sub` = " & id_sub & " "

         ' A False result shows the error message below. A True result with a closed recordset
         ' shows nothing.
         If Modulos.classMySQL.Consultar(strSQL, rs) Then

            With rs

               ' A closed recordset skips the report and shows no message.
               If .State = ADODB.ObjectStateEnum.adStateOpen Then

                  ' With no matching order, the routine shows neither a report nor a message, and
                  ' rs is still closed below.
                  If .RecordCount > 0 Then

                     ' --- Dados da reclamação
                     ' --------------------------
                     strClassificacao = IIf(IsDBNull(rs.Fields("id_class_comercial").Value), "", rs.Fields("id_class_comercial").Value)
                     strDescrClassificacaoComercial = IIf(IsDBNull(rs.Fields("codigo_classificacao_comercial").Value), "", rs.Fields("codigo_classificacao_comercial").Value)
                     dblSequencia = IIf(IsDBNull(rs.Fields("sequencia_os").Value), 0, rs.Fields("sequencia_os").Value)
                     strFormaContato = IIf(IsDBNull(rs.Fields("forma_contato").Value), "", rs.Fields("forma_contato").Value)
                     strEmail = IIf(IsDBNull(rs.Fields("email").Value), "", rs.Fields("email").Value)
                     strTelefone = IIf(IsDBNull(rs.Fields("telefone_contato").Value), "", rs.Fields("telefone_contato").Value)
                     strCelular = IIf(IsDBNull(rs.Fields("celular").Value), "", rs.Fields("celular").Value)
                     strFax = IIf(IsDBNull(rs.Fields("fax").Value), "", rs.Fields("fax").Value)
                     dblValorConserto = IIf(IsDBNull(rs.Fields("valor_conserto").Value), 0, rs.Fields("valor_conserto").Value)

                     ' Upper-cased before it becomes pNomeAtendente.
                     Dim strNomeAtendente As String = IIf(IsDBNull(rs.Fields("nome_atendende").Value), "", rs.Fields("nome_atendende").Value)

                     ' --- Carrego o relatório
                     ' --------------------------
                     With cryRpt

                        ' The file name comes from the sistema.rpt.reclamacao setting and defaults
                        ' to reclamacao.rpt. A missing file throws into the Catch.
                        .Load(My.Application.Info.DirectoryPath & "\rel\" & Modulos.classPrincipal.GetConfig("sistema.rpt.reclamacao", "reclamacao.rpt"))

                        ' The header title uses the classification text, and its subtitle joins
                        ' protocol, sub and sequence. For example, 150, 2 and 7 give "Protocolo:
                        ' 150-2 - Sequência: 7".
                        .SetDataSource(rs)

                        'cabeçalho do relatório
                        .Subreports.Item("cab_retrato.rpt").SetDataSource(Modulos.classPrincipal.GetCabecalhoRelatorio("Reclamação :: " & strDescrClassificacaoComercial, "Protocolo: " & protocolo & "-" & id_sub & " - Sequência: " & dblSequencia, ""))

                        ' --- Equipamentos
                        ' --------------------------
                        If strClassificacao = "20.08" Then

                           ' Consulta SQL
                           ' -------------------------------'
                           strSQL = "SELECT `id_equipamento`, `descricao_equipamento`, `descricao` `defeito_informado`, `marca`, `modelo`, `tipo_procedencia`, `valor_conserto` "
                           ' The equipment list is built only for classification "20.08". Other
                           ' classifications leave repEquipamentos unbound.
                           strSQL &= "  FROM `reclamacao_equipamento` "
                           ' Only this sub-protocol's items are listed, the ones that pValorConserto
                           ' sums.
                           strSQL &= " WHERE `protocolo` = " & protocolo & " "
                           strSQL &= "   AND `sub_protocolo` = " & id_sub & " "

                           ' Executo o comando
                           ' -------------------------------
                           If Modulos.classMySQL.Consultar(strSQL, rs_item) Then

                              With rs_item

                                 If .RecordCount > 0 Then
                                    ' With no equipment rows, the subreport is left without a data
                                    ' source.
                                    cryRpt.Subreports.Item("repEquipamentos").SetDataSource(rs_item)
                                 End If

                                 ' Closed right after binding, whether or not rows were found.
                                 .Close()

                              End With

                           End If

                        End If

                        ' --- Defino os parâmetros
                        ' --------------------------
                        .SetParameterValue("pFormaContato", strFormaContato)
                        ' These names must exist in the loaded .rpt. An error from
                        ' SetParameterValue ends in the Catch, so no viewer is shown.
                        .SetParameterValue("pEmail", strEmail)
                        .SetParameterValue("pTelefone", strTelefone)
                        .SetParameterValue("pCelular", strCelular)
                        .SetParameterValue("pFax", strFax)
                        .SetParameterValue("pValorConserto", dblValorConserto)
                        .SetParameterValue("pNomeAtendente", UCase(strNomeAtendente))

                     End With

                     ' --- Formulário de exibição
                     ' ---------------------------
                     With New Apoio.UI.frmRelatorio

                        .cryRpt = cryRpt
                        ' Passes the caller's flag unchanged to the viewer form.
                        .fecharTelaOrigem = pFechaTela
                        .Text = "Reclamação"
                        ' Show is modeless and returns at once, so rs is closed below while the
                        ' viewer is still open.
                        .Show(frmOrigem)

                     End With

                  End If

                  ' Runs whether or not rows were found, and only while the recordset is open.
                  .Close()

               End If

            End With

         Else

            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical, Modulos.classPrincipal.strTituloMensagem)

         End If

      Catch ex As Exception

         ' Catches validation, query, report-load, subreport and parameter errors alike, showing
         ' the exception text under the system's message title.
         MsgBox("Não foi possível imprimir a reclamação: " & ex.Message, MsgBoxStyle.Critical, Modulos.classPrincipal.strTituloMensagem)

      Finally

         ' Finalizo os objetos
         rs = Nothing
         ' Only the references are dropped here. Closing happened earlier, and only on the paths
         ' that opened each recordset.
         rs_item = Nothing

      End Try

   End Sub

   ''' <summary>
   ''' Treats Nothing as "" and trims, then throws ArgumentException named after pNome when the
   ''' value is empty or holds any character outside '0' to '9'. Signs, decimal points and inner
   ''' spaces are rejected, so "-1", "1.5" and "1 2" throw, while "  42 " returns "42".
   ''' </summary>
   Private Function ValidaNumero(ByVal pValor As String, ByVal pNome As String) As String
      Dim lstrValor As String = If(pValor, "").Trim()
      If lstrValor.Length = 0 Then Throw New ArgumentException("Valor numérico inválido.", pNome)
      For Each c As Char In lstrValor
         If c < "0"c OrElse c > "9"c Then Throw New ArgumentException("Valor numérico inválido.", pNome)
      Next
      Return lstrValor
   End Function


#End Region

End Module
