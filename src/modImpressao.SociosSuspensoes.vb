Imports Modulos
Imports Apoio.UI
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Partial Public Module modImpressao

    ''' <summary>
    ''' Builds the measurement-standardization report for one UC. It looks up the uc row, loads the
    ''' .rpt and fills the header subreport with the protocol pair, for example protocolo 123 and
    ''' sub_protocolo 4 giving "Protocolo: 123 - 4". It then passes pPrazo as a report parameter and
    ''' opens a non-modal preview owned by pFormOrigem.
    ''' </summary>
    Public Sub ImprimirPadronizacaoMedicao(ByVal id_uc As String, ByVal pFormOrigem As Form, ByVal pPrazo As Double, ByVal protocolo As Double, ByVal sub_protocolo As Double,
                                           Optional ByVal pFecharFormOrigem As Boolean = False)
        Dim cryRpt As New ReportDocument
        Dim sSQL As String = ""
        Dim rs As New ADODB.Recordset


        ' The aliases (id_uc, classe, telefone1 to telefone3) are the field names the report binds
        ' to. Phone, cellphone and fax come out as telefone1, telefone2 and telefone3 in that
        ' order.
        sSQL = "SELECT nome,id AS id_uc,zlc,endereco,bairro,cidade,id_classe AS classe,descricao_classe,rota,sequencia,telefone as telefone1, celular as telefone2, fax as telefone3,"
        sSQL += "`numero_medidor` FROM uc WHERE id=" & LiteralSql(id_uc)

        ' There are three outcomes: a failed query shows an error, zero rows shows an exclamation,
        ' and one or more rows open the preview.
        If classMySQL.Consultar(sSQL, rs, True, True) Then
            If rs.RecordCount > 0 Then
                Try
                    ' The report file path is relative to the executable's folder. A load failure
                    ' ends the method after the message.
                    cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\repPadronizacaoMedicao.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo `repPadronizacaoMedicao.rpt`!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                ' Index 0 is taken to be the header subreport in the report file.
                cryRpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("30.13.05 - Padronização em Medição", "Protocolo: " & protocolo & " - " & sub_protocolo, ""))
                ' The main section receives the uc Recordset directly. Only the header subreport
                ' gets the separate data built by GetCabecalhoRelatorio.
                cryRpt.SetDataSource(rs)
                ' The report must declare a parameter named pPrazo, or this call fails.
                cryRpt.SetParameterValue("pPrazo", pPrazo)
                ' The preview is opened with Show, so this method returns while the window is
                ' still open. The ReportDocument is handed to the form and is not disposed here.
                Dim frmRel As New frmRelatorio
                frmRel.fecharTelaOrigem = pFecharFormOrigem
                frmRel.Text = "Padronização em Medição"
                frmRel.cryRpt = cryRpt
                frmRel.Show(pFormOrigem)
            Else
                MsgBox("Sem registros para imprimir!", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub 'ImprimirPadronizacaoMedicao


    ''' <summary>
    ''' Prints the member address list from a query the caller supplies. There is no row-count
    ''' check, so an empty result still opens an empty preview.
    ''' </summary>
    Public Sub ImprimirSocioEndereco(ByVal frmOrigem As Form, ByVal sqlString As String, Optional ByVal pFecharFormOrigem As Boolean = False)
        Dim rs As New ADODB.Recordset
        Dim cryRpt As New ReportDocument

        ' The SQL is supplied by the caller and runs unchanged. Its column names must match the
        ' fields in RelSociosEndereco.rpt.
        If classMySQL.Consultar(sqlString, rs, True, True) Then

            ' Any exception thrown by Load gets the same not-found text, and the method ends
            ' without opening a window.
            Try
                cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\RelSociosEndereco.rpt")
            Catch ex As Exception
                MsgBox("Não foi possível localizar o arquivo .RPT!", MsgBoxStyle.Critical)
                Exit Sub
            End Try

            cryRpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("Sócios", "", ""))
            cryRpt.SetDataSource(rs)
            Dim frmRel As New frmRelatorio
            ' The source form's Icon is read here, so frmOrigem must not be Nothing.
            frmRel.Icon = frmOrigem.Icon
            frmRel.cryRpt = cryRpt
            frmRel.fecharTelaOrigem = pFecharFormOrigem
            frmRel.Show(frmOrigem)
            ' The title is set after Show, so it changes on a window that is already visible.
            frmRel.Text = "Relatório de Sócios"
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If
    End Sub


    ''' <summary>
    ''' Prints the attendance list of associated consumers (associado = 1). Each member is marked
    ''' with a restriction flag taken from invoices in the billing database named by configuration.
    ''' pListarDivida decides whether flagged members stay in the list, and pOrdem picks the sort.
    ''' </summary>
    Public Sub ImprimirSocioVotacao(ByVal frmOrigem As Form,
                                    ByVal pListarDivida As Boolean,
                                    ByVal pOrdem As Integer,
                                    ByVal pDtAnoMesLimiteVencto As Date,
                                    Optional ByVal pFecharFormOrigem As Boolean = False,
                                    Optional ByVal anomesfat As String = "")

        Dim sSQL As String = ""
        Dim database As String
        Dim rs As New ADODB.Recordset
        Dim cryRpt As New ReportDocument

        ' The configured value is the schema name of the billing database, and it is joined as a
        ' qualified table name below.
        database = CStr(classPrincipal.GetConfig("integracao.bd.fatwin", "", "", ""))
        ' An empty configuration would produce an invalid schema name in the join, so the report
        ' stops here.
        If database = "" Then
            ' The button result is not read. Either button ends the method.
            MsgBox("Configuração do Faturamento ausente!", MsgBoxStyle.OkCancel, "Erro!")
            Exit Sub
        End If


        ' For each invoice row, an unpaid status (anything but 'P') or a payment dated after the
        ' limit yields the restriction text, and any other row yields ''. MAX over the member's
        ' rows keeps the text if any single invoice is restricted, because the text sorts above
        ' ''. With no invoice at all, flgst is NULL, both IF conditions evaluate to NULL, and the
        ' result is ''. Invoices with status 'C' or with anomes_fat beyond anomesfat are kept out
        ' by the join condition.
        sSQL = " SELECT `consumidor`.`matricula`, " & vbNewLine &
                "        `consumidor`.`cpf_cnpj`," & vbNewLine &
                "        `consumidor`.`rg`, " & vbNewLine &
                "        `consumidor`.`nome`, " & vbNewLine &
                "        `consumidor`.`data_nascimento`, " & vbNewLine &
                "        MAX(IF(`nf`.`flgst` NOT IN ('P'), '** Associado com Restrições **', IF(`nf`.`flgst` IN ('P') AND `nf`.`datapag` > '" & Format(pDtAnoMesLimiteVencto, "yyyy-MM-dd") & "','** Associado com Restrições **', ''))) AS restricao" & vbNewLine &
                " FROM `consumidor` " & vbNewLine &
                " LEFT JOIN `" & database & "`.`nf` ON `consumidor`.`consreg_fatwin` = `nf`.`cons_id` AND `nf`.`anomes_fat` <= " & LiteralSql(anomesfat) & " AND `nf`.`flgst` <> 'C'" & vbNewLine &
                " WHERE `consumidor`.`associado` = 1" & vbNewLine &
                " GROUP BY `consumidor`.`matricula`" & vbNewLine
        ' HAVING runs after the aggregation, so this keeps only members whose combined restriction
        ' is empty.
        If Not pListarDivida Then
            sSQL &= " HAVING restricao = ''" & vbNewLine
        End If
        ' An order of 0 sorts by registration number. Any other value sorts by name.
        sSQL &= " ORDER BY " & If(pOrdem = 0, "`consumidor`.`matricula`", "`consumidor`.`nome`") & vbNewLine

        ' There is no empty check here, so a query with no members still opens the preview.
        If classMySQL.Consultar(sSQL, rs, True, True) Then

            Try
                cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\RelSocioVotacao.rpt")
            Catch ex As Exception
                MsgBox("Não foi possível localizar o arquivo .RPT!", MsgBoxStyle.Critical)
                Exit Sub
            End Try

            cryRpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("Lista de Presença", "", ""))
            cryRpt.SetDataSource(rs)
            Dim frmRel As New frmRelatorio
            frmRel.Icon = frmOrigem.Icon
            frmRel.cryRpt = cryRpt
            frmRel.fecharTelaOrigem = pFecharFormOrigem
            frmRel.Show(frmOrigem)
            frmRel.Text = "Lista de Presença"
        Else
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If

    End Sub


    ''' <summary>
    ''' Prints a Recordset the caller has already filled. The report file is loaded before the data
    ''' is attached, so a missing file ends the method before dt is touched.
    ''' </summary>
    Public Sub ImprimirSuspensoesAutomaticas(ByVal dt As ADODB.Recordset, ByVal frmOrigem As Form, Optional ByVal pFecharFormOrigem As Boolean = False)

        Dim cryRpt As New ReportDocument
        Try
            cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\RelSuspensaoAutomatica.rpt")
        Catch ex As Exception
            MsgBox("Não foi possível localizar o arquivo .RPT!", MsgBoxStyle.Critical)
            Exit Sub
        End Try


        ' The caller supplies the rows already fetched. No query is run and no empty check is
        ' made.
        cryRpt.SetDataSource(dt)
        cryRpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("Lista de Suspensão Automática", "", ""))

        Dim frmRel As New frmRelatorio
        ' frmOrigem must not be Nothing, because its Icon is read.
        frmRel.Icon = frmOrigem.Icon
        frmRel.cryRpt = cryRpt
        frmRel.fecharTelaOrigem = pFecharFormOrigem
        frmRel.Show(frmOrigem)
        frmRel.Text = "Lista de Suspensão Automática"

    End Sub

    ''' <summary>
    ''' Runs the caller's SQL for open suspensions and previews it. A successful query with zero
    ''' rows still opens the preview.
    ''' </summary>
    Public Sub ImprimirSuspensoesAbertas(ByVal sql As String, ByVal frmOrigem As Form, Optional ByVal pFecharFormOrigem As Boolean = False)
        Dim rs As New ADODB.Recordset
        Dim cryRpt As New ReportDocument

        ' A failed query is reported here as "no data found".
        If classMySQL.Consultar(sql, rs, True, True) Then
            Try
                cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\RelSuspensaoInadimplencia.rpt")
            Catch ex As Exception
                MsgBox("Não foi possível localizar o arquivo .RPT!", MsgBoxStyle.Critical)
                Exit Sub
            End Try
            cryRpt.SetDataSource(rs)
            cryRpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("Lista de Suspensões por Inadimplencia em Abertas", "", ""))
            Dim frmRel As New frmRelatorio
            frmRel.Icon = frmOrigem.Icon
            frmRel.cryRpt = cryRpt
            frmRel.fecharTelaOrigem = pFecharFormOrigem
            frmRel.Show(frmOrigem)
            frmRel.Text = "Lista de Suspensões por Inadimplencia em Abertas"
        Else
            MessageBox.Show("Nenhum dado encontrado", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

    End Sub
    ''' <summary>
    ''' Prints the member form. An empty matricula prints every consumer with associado = 1, and a
    ''' non-empty one adds a filter on that registration number. pFechaTela is passed to the preview
    ''' form as fecharTelaOrigem.
    ''' </summary>
    Public Sub ImprimirFichaSocio(ByVal frmOrigem As Form, Optional pFechaTela As Boolean = False, Optional matricula As String = "")
        Dim sSQL As String
        Dim rs As New ADODB.Recordset
        Dim cryRpt As New ReportDocument
        ' The aliases (cpf, cidade, estado, fone, nacionalidade, proposto_e_aceito) must stay
        ' identical to the column names of the empty DataTable below and to the report fields.
        sSQL = "Select matricula,nome,cpf_cnpj As cpf,rg,endereco,bairro,municipio As cidade,uf As estado,cep," _
            + "telefone As fone,data_nascimento,estado_civil,sexo,descricao_nacionalidade As nacionalidade,profissao," _
            + "nome_pai,nome_mae,data_associacao As proposto_e_aceito " _
            + "FROM consumidor WHERE associado = 1 " _
            + If(matricula = "", "", " and matricula = " & LiteralSql(matricula))

        If classMySQL.Consultar(sSQL, rs, True, True) Then
            Try
                cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\relFichaSocio.rpt")
            Catch ex As Exception
                MsgBox("Não foi possível localizar o arquivo .RPT!", MsgBoxStyle.Critical)
                Exit Sub
            End Try
            ' When no member matches, a blank form is still printed. An empty table is supplied
            ' whose column names and types mirror the query aliases, and it has to stay in step
            ' with the report fields.
            If rs.RecordCount > 0 Then
                cryRpt.SetDataSource(rs)
                ' The subtitle "Livro: " is passed with nothing after it, in both branches.
                cryRpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("Ficha de Associado", "Livro: ", ""))
            Else
                ' The table has columns but no rows. Only the two date columns are typed Date, and
                ' every other column is String.
                Dim dt As New System.Data.DataTable
                dt.Columns.Add("matricula", GetType(String))
                dt.Columns.Add("nome", GetType(String))
                dt.Columns.Add("cpf", GetType(String))
                dt.Columns.Add("rg", GetType(String))
                dt.Columns.Add("endereco", GetType(String))
                dt.Columns.Add("bairro", GetType(String))
                dt.Columns.Add("cidade", GetType(String))
                dt.Columns.Add("estado", GetType(String))
                dt.Columns.Add("cep", GetType(String))
                dt.Columns.Add("fone", GetType(String))
                dt.Columns.Add("data_nascimento", GetType(Date))
                dt.Columns.Add("estado_civil", GetType(String))
                dt.Columns.Add("sexo", GetType(String))
                dt.Columns.Add("nacionalidade", GetType(String))
                dt.Columns.Add("profissao", GetType(String))
                dt.Columns.Add("nome_pai", GetType(String))
                dt.Columns.Add("nome_mae", GetType(String))
                dt.Columns.Add("proposto_e_aceito", GetType(Date))
                cryRpt.SetDataSource(dt)
                cryRpt.Subreports(0).SetDataSource(classPrincipal.GetCabecalhoRelatorio("Ficha de Associado", "Livro: ", ""))

            End If
            ' Both branches reach this point with a data source set, so the preview opens whether
            ' the result was empty or not.
            Dim frmRel As New frmRelatorio
            frmRel.Icon = frmOrigem.Icon
            frmRel.cryRpt = cryRpt
            frmRel.fecharTelaOrigem = pFechaTela
            frmRel.Show(frmOrigem)
            frmRel.Text = "Ficha de Sócio"

        Else
            ' This message appears only when the query itself fails. An empty result takes the
            ' blank-form path above.
            MessageBox.Show("Matricula não encontrada ou desassociada!", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Prints the conclusion of one ombudsman complaint, identified by its numeric id sequencia.
    ''' The preview is non-modal and owned by frmOrigem.
    ''' </summary>
    Public Sub ImprimirReclamacaoOuvidoria(ByVal frmOrigem As Form, ByVal sequencia As Long, Optional pFechaTela As Boolean = False)
        Dim cryRpt As New ReportDocument
        Dim sSQL As String = ""
        Dim rs As New ADODB.Recordset


        ' sequencia is a Long and is appended as a plain number. IFNULL turns the service-order
        ' fields into 0 when no ouvidoria_os row exists, so a complaint without a service order
        ' still yields one row. A complaint linked to several service orders yields one row per
        ' order.
        sSQL = "SELECT `ouvidoria`.`id`, `ouvidoria`.`protocolo`, `ouvidoria`.`protocolo_sub`, `ouvidoria`.`conclusao`, `ouvidoria`.`descricao_ouvidoria_origem`,  " &
            "      `ouvidoria`.`id_classificacao_comercial`, `ouvidoria`.`descricao_classificacao_comercial`," &
            "`ouvidoria`. `nome_consumidor`, `ouvidoria`.`data_inclusao`, `ouvidoria`.`data_prazo`, " &
            "      `ouvidoria`.`procedente`, IFNULL(`ouvidoria_os`.`os_sequencia`,0) `os_sequencia`, IFNULL(`ouvidoria_os`.`os_protocolo`,0) `os_protocolo`, IFNULL(`ouvidoria_os`.`os_protocolo_sub`,0) `os_protocolo_sub`, `ouvidoria`.`data_conclusao` " &
            "FROM `ouvidoria` " &
            "LEFT OUTER JOIN `ouvidoria_os` ON (`ouvidoria_os`.`id_ouvidoria` = `ouvidoria`.`id`) " &
            "WHERE `ouvidoria`.`id` = " & sequencia & " "

        If classMySQL.Consultar(sSQL, rs, True, True) Then
            ' When no complaint matches the id, no window and no message are shown.
            If rs.RecordCount > 0 Then
                Try
                    cryRpt.Load(My.Application.Info.DirectoryPath & "\rel\RelOuvidoriaConclusao.rpt")
                Catch ex As Exception
                    MsgBox("Não foi possível localizar o arquivo .RPT!", MsgBoxStyle.Critical)
                    Exit Sub
                End Try

                ' The Recordset is bound first. The header fields are then read from its current
                ' row after MoveFirst.
                cryRpt.SetDataSource(rs)

                ' The cursor is returned to the first row before the header fields are read from
                ' it. The join with ouvidoria_os can return several rows, and the header uses only
                ' the first.
                rs.MoveFirst()

                ' This header subreport is looked up by its file name rather than by index.
                cryRpt.Subreports("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio("Atendimento Ouvidoria: " & rs.Fields("id_classificacao_comercial").Value.ToString(), "Protocolo: " & rs.Fields("protocolo").Value.ToString & "/" & rs.Fields("protocolo_sub").Value.ToString & " - Sequência: " & rs.Fields("id").Value.ToString, ""))

                Dim frmRel As New frmRelatorio
                ' frmOrigem must not be Nothing, because its Icon is read.
                frmRel.Icon = frmOrigem.Icon
                frmRel.cryRpt = cryRpt
                frmRel.fecharTelaOrigem = pFechaTela
                frmRel.Show(frmOrigem)
                frmRel.Text = "Atendimento de Reclamação da Ouvidoria"

            End If
        Else
            ' This message appears only when the query fails. An empty result ends silently, as
            ' the comment above the row check states.
            MsgBox("Erro ao consultar!", MsgBoxStyle.Critical)
        End If

    End Sub

End Module
