' Prints three reports for consumer units from a Windows Forms caller. Each sub builds a MySQL
' query by string concatenation, passing every caller or configuration value through
' EscaparTextoSQL, and fills an ADODB Recordset with Consultar. It then loads a .rpt from the rel
' folder beside the executable, binds the header and footer subreports plus the recordset, and
' shows the result in a modal frmRelatorio owned by pFormOrigem. A failed query or an empty result
' ends with a message box instead of a report, and any exception while loading or showing the
' report is caught and reported the same way.
Imports ADODB
Imports Apoio.UI
Imports CrystalDecisions.CrystalReports.Engine
Imports Modulos
Imports Modulos.classPrincipal
Imports Modulos.classMySQL
Imports System.Windows.Forms

Partial Public Module modImpressao

    ''' <summary>
    ''' Prints the electronic-delivery adhesion term for the unit that matches both the consumer
    ''' code and the unit id.
    ''' </summary>
    Public Sub ImprimirTermoAdesaoRecebimentoDocumentoMeioEletronico(ByVal pFormOrigem As Form, ByVal codigo As String, ByVal idUc As String)
        ' Variáveis do relatório
        Dim cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico As New ReportDocument
        ' Variáveis do filtro
        Dim strSQL As String = ""
        ' Recordset que receberá os dados do relatório
        Dim rst As New Recordset
        Dim dominio As String = (CStr(GetConfig("email.Endereco", "", "", "")) & "@").Split("@")(1)

        ' Informações da Mensagem
        Dim msg_Titulo As String = "Aviso!!!"
        Dim msg_Informacao As String = "Termo de adesão para recebimento da fatura ou nota fiscal de energia elétrica e demais documentos por meio eletrônico."
        ' VERIFICA SE EXISTE REGISTRO PARA IMPRIMIR
        strSQL = " Select"
        strSQL &= " `id` AS uc_id, "
        strSQL &= " `id_consumidor` AS uc_codigo,"
        ' MySQL INSERT with length 0 adds text without removing any. The inner call puts a dot
        ' before character 6 and the outer one before character 4, so "1234567" becomes "12345.67"
        ' and then "123.45.67". Inserting at the higher position first leaves position 4
        ' unaffected.
        strSQL &= " INSERT(INSERT(`uc`.`zlc`, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc,"
        strSQL &= " `nome` AS uc_nome,"
        ' The domain is injected as a constant column so the report reads it from each row like
        ' the table fields.
        strSQL &= " '" & EscaparTextoSQL(dominio) & "' AS config_dominio"
        strSQL &= " FROM uc"
        strSQL &= " WHERE `id_consumidor` = '" & EscaparTextoSQL(codigo) & "' And `id` = '" & EscaparTextoSQL(idUc) & "'"

        ' A False from Consultar shows the same text as an empty result, but with an error icon.
        If Consultar(strSQL, rst, True, True) Then
            If rst.RecordCount > 0 Then
                Try
                    ' Abre o relatório
                    cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico.Load(My.Application.Info.DirectoryPath & "\rel\RelTermoAdesaoRecebimentoDocumentoMeioEletronico.rpt")
                    ' Carrega as informações do cabeçalho e rodapé
                    cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio("Carta de Aviso de Inspeção", "", ""))
                    ' The footer is built for the company id held in intIdEmpresa.
                    cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))
                    ' Carrega as informações do Recordset para o relatório
                    cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico.SetDataSource(rst)
                    ' Binds the header subreport a second time, now titled with msg_Informacao;
                    ' this binding is the one the report carries when shown.
                    cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio(msg_Informacao, "", ""))

                    ' Mostra o relatório
                    Dim frmCon As New frmRelatorio
                    frmCon.Text = msg_Informacao
                    frmCon.cryRpt = cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico
                    ' ShowDialog blocks until the viewer is closed, so the disposals below run
                    ' only after the user is done with the report.
                    frmCon.ShowDialog(pFormOrigem)
                    frmCon.BringToFront()
                    frmCon.Dispose()
                    cryRelTermoAdesaoRecebimentoDocumentoMeioEletronico.Dispose()
                Catch ex As Exception
                    ' Any exception from loading, binding or showing lands here and shows this
                    ' file message; ex itself is not read.
                    Dim msg_Erro As String = "Não foi possível localizar o arquivo ""RelTermoAdesaoRecebimentoDocumentoMeioEletronico.rpt""!"
                    MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                Dim msg_Erro As String = "Sem registros para imprimir!"
                MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            ' The recordset is closed only on the path where Consultar succeeded.
            rst.Close()
        Else
            Dim msg_Erro As String = "Sem registros para imprimir!"
            MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Prints the LGPD consent term for every unit of one consumer. It uses one Recordset first for
    ''' the company data and then for the report rows.
    ''' </summary>
    Public Sub ImprimirLGPD(ByVal pFormOrigem As Form, ByVal codigo As String)
        ' Variáveis do relatório
        Dim cryRelTermoLGPD As New ReportDocument
        ' Variáveis do filtro
        Dim strSQL As String = ""
        ' Recordset que receberá os dados do relatório
        Dim rst As New Recordset
        Dim sac As String = CStr(GetConfig("email.sac", "", "", ""))
        Dim emp_razaosocial As String = ""
        Dim emp_sigla As String = ""
        Dim emp_cnpj As String = ""
        Dim emp_inscriestadual As String = ""
        ' Informações da Mensagem
        Dim msg_Titulo As String = "Aviso!!!"
        Dim msg_Informacao As String = "Termo de consentimento de uso de dados pessoais lei geral de proteção de dados - LGPD"

        ' Only the current row of empresa is read. If the query fails, the four company values
        ' stay empty strings and are still placed in the report.
        strSQL = "SELECT * FROM empresa"
        If Consultar(strSQL, rst, True, True) Then
            emp_razaosocial = Convert.ToString(rst.Fields("razao_social").Value)
            emp_sigla = Convert.ToString(rst.Fields("sigla").Value)
            emp_cnpj = Convert.ToString(rst.Fields("cnpj").Value)
            emp_inscriestadual = Convert.ToString(rst.Fields("inscricao_estadual").Value)
        End If
        ' Closing here frees rst for reuse by the second query.
        rst.Close()
        strSQL = " Select"
        strSQL &= " `uc`.`id` AS uc_id, "
        strSQL &= " `uc`.`id_consumidor` AS uc_codigo,"
        ' Same dotted zlc format as in the adhesion term.
        strSQL &= " INSERT(INSERT(`uc`.`zlc`, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc,"
        strSQL &= " `uc`.`nome` AS uc_nome,"
        strSQL &= " `con`.`id` AS con_id,"
        strSQL &= " `con`.`nome` AS con_nome,"
        strSQL &= " `con`.`cpf_cnpj` AS con_cpf,"
        strSQL &= " `con`.`rg` AS con_rg,"
        ' Gives "street, number" or "street, number - complement". A NULL complemento counts as
        ' empty.
        strSQL &= " If (COALESCE(`con`.`complemento`, '') = '', CONVERT( CONCAT(`con`.`endereco`, ', ', `con`.`numero`) USING UTF8), CONVERT( CONCAT(`con`.`endereco`, ', ', `con`.`numero`, ' - ', `con`.`complemento`) USING UTF8)) AS con_logradouro,"

        strSQL &= " `con`.`cep` AS con_cep,"
        ' Company data and the SAC address from configuration are added as constant columns, so
        ' each joined row carries them.
        strSQL &= " '" & EscaparTextoSQL(emp_razaosocial) & "' AS emp_razaosocial,"
        strSQL &= " '" & EscaparTextoSQL(emp_sigla) & "' AS emp_sigla,"
        strSQL &= " '" & EscaparTextoSQL(emp_cnpj) & "' AS emp_cnpj,"
        strSQL &= " '" & EscaparTextoSQL(emp_inscriestadual) & "' AS emp_inscriestadual,"
        strSQL &= " '" & EscaparTextoSQL(sac) & "' as config_sac"
        strSQL &= " FROM consumidor AS con"
        strSQL &= " INNER JOIN `uc` ON `con`.`id` = `uc`.`id_consumidor`"
        ' Only the consumer code is filtered, so a consumer with several units yields one row per
        ' unit through the inner join, and a consumer without units yields none.
        strSQL &= " WHERE `uc`.`id_consumidor` = '" & EscaparTextoSQL(codigo) & "'"

        If Consultar(strSQL, rst, True, True) Then
            If rst.RecordCount > 0 Then
                Try
                    ' Abre o relatório
                    cryRelTermoLGPD.Load(My.Application.Info.DirectoryPath & "\rel\RelTermoLGPD.rpt")
                    ' Carrega as informações do cabeçalho e rodapé
                    cryRelTermoLGPD.Subreports("cab_retrato.rpt").SetDataSource(GetCabecalhoRelatorio(msg_Informacao, "", ""))
                    cryRelTermoLGPD.Subreports("rodape_retrato.rpt").SetDataSource(GetRodapeRelatorioRetrato(intIdEmpresa))
                    ' Carrega as informações do Recordset para o relatório
                    cryRelTermoLGPD.SetDataSource(rst)
                    ' Mostra o relatório
                    Dim frmCon As New frmRelatorio
                    frmCon.Text = msg_Informacao
                    frmCon.cryRpt = cryRelTermoLGPD
                    frmCon.ShowDialog(pFormOrigem)
                    frmCon.BringToFront()
                Catch ex As Exception
                    Dim msg_Erro As String = "Não foi possível localizar o arquivo ""RelTermoLGPD.rpt""!"
                    MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                Dim msg_Erro As String = "Sem registros para imprimir!"
                MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Else
            Dim msg_Erro As String = "Sem registros para imprimir!"
            MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Lists cut-off units (situacao 'C'), narrowed by optional zlc, route and cut-date filters; an
    ''' empty or Nothing argument skips its filter.
    ''' </summary>
    Public Sub ImprimirRelatorioUCsCortadas(ByVal pFormOrigem As Form, ByVal dataInicial As String, ByVal dataFinal As String, ByVal zlc As String, ByVal rota As String)
        ' Variáveis do relatório
        Dim cryRel As New ReportDocument
        ' Variáveis do filtro
        Dim strSQL As String = ""
        ' Recordset que receberá os dados do relatório
        Dim rst As New Recordset
        ' Informações da Mensagem
        Dim msg_Titulo As String = "Aviso!!!"
        Dim msg_Informacao As String = "Relatório UCs Cortadas"
        Dim periodo As String = ""

        ' Inicia a montagem da instrução SQL
        strSQL = " SELECT"
        strSQL &= " id AS uc_id,"
        strSQL &= " INSERT(INSERT(zlc, 6, 0, '.' ), 4, 0, '.' ) AS uc_zlc,"
        strSQL &= " nome AS uc_nome,"
        strSQL &= " rota As uc_nota,"
        strSQL &= " grupo AS uc_grupo,"
        strSQL &= " descricao_classe AS uc_descrclasse,"
        strSQL &= " numero_medidor AS uc_medidor,"
        strSQL &= " numero_caixa AS uc_numcaixa,"
        strSQL &= " IF(COALESCE(`uc`.`complemento`, '') = '', CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`) USING UTF8), CONVERT(CONCAT(`uc`.`endereco`, ', ', `uc`.`numero`, ' - ', `uc`.`complemento`) USING UTF8)) AS uc_endereco, "
        strSQL &= " tipo_fase AS uc_tipofase,"
        strSQL &= " situacao AS uc_situaçao,"
        strSQL &= " data_corte AS uc_datacorte"
        strSQL &= " FROM uc"
        strSQL &= " WHERE situacao = 'C'"
        If Not String.IsNullOrEmpty(zlc) Then
            ' zlc matches anywhere in the stored code, so a partial code such as "45" finds every
            ' unit whose zlc contains it.
            strSQL &= " AND zlc LIKE ('%" & EscaparTextoSQL(zlc) & "%')"
        End If
        If Not String.IsNullOrEmpty(rota) Then
            strSQL &= " AND rota = '" & EscaparTextoSQL(rota) & "'"
        End If
        ' The date filter is added only when both dates are given, so a single date is ignored.
        ' BETWEEN includes both end dates.
        If (Not String.IsNullOrEmpty(dataInicial) And Not String.IsNullOrEmpty(dataFinal)) Then
            strSQL &= " AND data_corte BETWEEN '" & EscaparTextoSQL(dataInicial) & "' AND '" & EscaparTextoSQL(dataFinal) & "'"
        End If
        ' VERIFICA SE EXISTE REGISTRO PARA IMPRIMIR
        If Consultar(strSQL, rst, True, True) Then
            ' Zero rows gives a warning rather than an empty report.
            If rst.RecordCount > 0 Then
                Try
                    cryRel.Load(My.Application.Info.DirectoryPath & "\rel\RelUCsCortadas.rpt")

                    If (Not String.IsNullOrEmpty(dataInicial) And Not String.IsNullOrEmpty(dataFinal)) Then
                        ' yyyy-mm-dd becomes dd/mm/yyyy for the subtitle. A value with fewer than
                        ' two "-" throws here, and the Catch shows why.
                        Dim vetorData = dataInicial.Split("-")
                        dataInicial = vetorData(2) & "/" & vetorData(1) & "/" & vetorData(0)
                        vetorData = dataFinal.Split("-")
                        dataFinal = vetorData(2) & "/" & vetorData(1) & "/" & vetorData(0)
                        ' The reformatted range becomes the subtitle of the landscape header.
                        periodo = "Período de " & dataInicial & " até " & dataFinal
                    Else
                        ' Without a full date range periodo stays empty, so the header has no
                        ' subtitle.
                        periodo = periodo & ""
                    End If
                    ' Carrega informações no relatório
                    cryRel.Subreports("cab_paisagem.rpt").SetDataSource(GetCabecalhoRelatorio(msg_Informacao, periodo, ""))
                    cryRel.SetDataSource(rst)
                    ' Mostra o relatório
                    Dim frmCon As New frmRelatorio
                    frmCon.Text = msg_Informacao
                    frmCon.cryRpt = cryRel
                    frmCon.ShowDialog(pFormOrigem)
                    frmCon.BringToFront()
                Catch ex As Exception
                    ' Unlike the two term reports, this message appends ex.Message, so a date
                    ' without two "-" shows the indexing error's text.
                    Dim msg_Erro As String = "Não foi possível imprimir o relatório ""RelUCsCortadas.rpt"": " & ex.Message
                    MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                Dim msg_Erro As String = "Sem registros para imprimir!"
                MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Else
            Dim msg_Erro As String = "Sem registros para imprimir!"
            MessageBox.Show(pFormOrigem, msg_Erro, msg_Titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Module
