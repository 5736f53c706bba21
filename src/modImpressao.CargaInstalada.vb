Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports ADODB
Imports System
Imports Modulos.classPrincipal
Imports Modulos.classMySQL
Imports System.Drawing

Partial Public Module modImpressao

#Region "Carga Instalada"
    ''' <summary>
    ''' Prints a service-order sheet for one consumer unit, with its installed load in a subreport.
    ''' It first looks up the protocol's attendant and linked ids, then rebuilds the `temp_os`
    ''' temporary table and inserts a single row from the unit and meter data. It then loads the
    ''' load rows and reads that row back as the report's data source. The report opens modeless
    ''' over pFormOrigem, and pFechaTela is passed on as fecharTelaOrigem.
    ''' </summary>
    Public Sub ImprimeCargaInstalada(pProtocolo As String, pIdUc As Integer, pDescricao As String, pServSolicitado As String, pFormOrigem As Form, pFechaTela As Boolean, pIdSubProtocolo As String, Optional pTabelaConsumidor As String = "", Optional pTabelaUc As String = "uc")

        Dim strSQL As String
        Dim rs As ADODB.Recordset
        Dim rsCarga As ADODB.Recordset

        Dim id_usuario As String = ""
        Dim nome_atendente As String = ""

        ' A protocol of "0" means the sheet has no service order, so the attendant name stays
        ' empty and the header later reads "Sem Protocolo".
        If pProtocolo <> "0" Then
            id_usuario = GetValorCampoTabela("id_usuario", "os", "id = " & pProtocolo & " AND id_sub = " & pIdSubProtocolo, "")
            ' The user id from the service order is bound to @p0 instead of being concatenated
            ' into the condition.
            nome_atendente = GetValorCampoTabela("nome", "nss.usuarios", "id = @p0", "",,, {id_usuario})
        End If

        ' The layout name is fixed here, so the empty-name check below never triggers with this
        ' value.
        Dim strRPT As String = "MovCadCarga_PRITAVEX.rpt"

        If strRPT = "" Then
            MsgBox("O nome do RPT de listagem de carga instalada não está configurado!", vbCritical)
            Exit Sub
        End If

        ' All three ids come from the same `os` row, and 0 is the fallback when nothing is found.
        ' Only one of them is used later, picked by pTabelaUc and pTabelaConsumidor to filter the
        ' load rows.
        Dim CodUc As Integer = CInt(GetValorCampoTabela("id_uc", "os", "id = " & pProtocolo & " AND id_sub = " & pIdSubProtocolo, 0))
        Dim CodConsumidor As Integer = CInt(GetValorCampoTabela("id_consumidor", "os", "id = " & pProtocolo & " AND id_sub = " & pIdSubProtocolo, 0))
        Dim CodReclamante As Integer = CInt(GetValorCampoTabela("id_reclamante", "os", "id = " & pProtocolo & " AND id_sub = " & pIdSubProtocolo, 0))

        Dim rel As CrystalDecisions.CrystalReports.Engine.ReportDocument
        rel = New CrystalDecisions.CrystalReports.Engine.ReportDocument

        Dim tabelaTemp As String = ""

        rs = New Recordset
        rsCarga = New Recordset

        ' Dropping the table first makes every call start with an empty `temp_os`. The later
        ' `SELECT * FROM temp_os` then returns only the row inserted by this call. A MySQL
        ' temporary table is visible only to the session that created it, so the create, insert
        ' and select must share one connection.
        Executar("DROP TEMPORARY TABLE IF EXISTS `temp_os` ")

        ' The column names here are the ones the report and the `SELECT *` below read back.
        ' Renaming one means changing the INSERT and the report field that uses it.
        tabelaTemp = "CREATE TEMPORARY TABLE IF NOT EXISTS `temp_os` ( "

        tabelaTemp = tabelaTemp & "`protocolo` varchar(20) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`sub_protocolo` varchar(20) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`zona` varchar(10) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`livro` varchar(10) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`conta` varchar(10) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`zlc` varchar(50) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`rota` varchar(50) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`id_consumidor` int(11) NOT NULL DEFAULT '0',"
        tabelaTemp = tabelaTemp & "`nome` varchar(100) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`endereco` varchar(255) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`numero` varchar(255) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`complem` varchar(255) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`bairro` varchar(60) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`cidade` varchar(60) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`telefone` varchar(30) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`cpf_cnpj` varchar(18) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`ie` varchar(40) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`ponto_refer` varchar(100) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`medidor` varchar(100) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`classe` varchar(255) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`ta` varchar(60) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`fase` char(60) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`faselig` varchar(60) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`atividade` varchar(100) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`servsolv` varchar(255) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`descr_serv` text,"
        tabelaTemp = tabelaTemp & "`prioridade` varchar(30) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`zona_serv` varchar(30) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`atendente` varchar(50) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`data_soli` date DEFAULT '0000-00-00',"
        tabelaTemp = tabelaTemp & "`hor_soli` time DEFAULT '00:00:00',"
        tabelaTemp = tabelaTemp & "`nome_soli` varchar(100) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`rg_soli` varchar(25) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`situacao` char(60) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`padrao` varchar(30) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`tp_ligacao` varchar(50) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`celular` varchar(40) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`seq` int(11) DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`tipo_medidor` varchar(100) NOT NULL DEFAULT '',"
        tabelaTemp = tabelaTemp & "`instal` varchar(50) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`descricao_fabricante` varchar(200) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`modelo` varchar(200) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`ultima_leitura_kwh` double DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`numero_digitos` varchar(200) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`const_kwh` double DEFAULT NULL,"
        tabelaTemp = tabelaTemp & "`descricao_tensao` varchar(200) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`descricao_corrente` varchar(200) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`descricao_tipo_medidor` varchar(200) DEFAULT '',"
        tabelaTemp = tabelaTemp & "`idmedidor` int(11) DEFAULT '0');"

        Executar(tabelaTemp)

        ' pTabelaUc is the unit table, "uc" by default. The meter comes from the measurement
        ' database through a LEFT JOIN, so a unit with no meter still returns a row, with NULL
        ' meter columns.
        strSQL = "SELECT u.id_consumidor, u.grupo, u.situacao, u.nome, u.cpf_cnpj, u.endereco, u.cep, u.bairro, u.cidade, us.nome as usuario,"
        strSQL = strSQL + " u.uf, u.tipo_fase, u.zlc, u.complemento, u.rg, u.numero, u.id_classe as classe, u.id, u.rota, u.telefone, u.celular, u.ie, "
        strSQL = strSQL + " m.numero AS numero_medidor, u.descricao_classe as classe, LEFT(u.descricao_classe_tar, 3) as subClasse, u.fase_ligacao, u.tipo_fase, u.regiao, u.tipo_ligacao, u.id_medidor,"
        strSQL = strSQL + " m.descricao_fabricante, m.modelo, m.ultima_leitura_kwh, m.numero_digitos, m.const_kwh, m.descricao_tensao, m.descricao_corrente, m.descricao_tipo_medidor"
        strSQL = strSQL + " FROM " & pTabelaUc & " u LEFT JOIN " & Modulos.classPrincipal.strBD_Medicao & ".medidor m ON (u.id_medidor = m.id)"
        strSQL = strSQL + " LEFT OUTER JOIN `nss`.`usuarios` AS us ON (us.id = u.id_usuario) "
        strSQL = strSQL + " WHERE u.id = " & pIdUc & " "

        If Consultar(strSQL, rs) Then
            If rs.RecordCount > 0 Then
                strSQL = "INSERT INTO temp_os SET "
                strSQL = strSQL + "protocolo              = '" & pProtocolo & "', "
                strSQL = strSQL + "sub_protocolo          = '" & pIdSubProtocolo & "', "
                ' zlc is split by position. For example, "00101000123" gives zona "001" from the
                ' first three characters, livro "01" from characters 4 and 5, and conta "000123"
                ' from the last six.
                strSQL = strSQL + "zona                   = '" & EscaparTextoSQL(Strings.Left(rs.Fields("zlc").Value.ToString, 3)) & "', "
                ' Mid returns an empty string when zlc is shorter than four characters. Left and
                ' Right return the whole text when it is shorter than the length asked for.
                strSQL = strSQL + "livro                  = '" & EscaparTextoSQL(Mid(rs.Fields("zlc").Value.ToString, 4, 2)) & "', "
                strSQL = strSQL + "conta                  = '" & EscaparTextoSQL(Strings.Right(rs.Fields("zlc").Value.ToString, 6)) & "', "
                strSQL = strSQL + "zlc                    = '" & classPrincipal.ValidarCampo(rs.Fields("zlc"), "") & "', "
                strSQL = strSQL + "rota                   = '" & classPrincipal.ValidarCampo(rs.Fields("rota"), "") & "', "
                strSQL = strSQL + "id_consumidor          = '" & classPrincipal.ValidarCampo(rs.Fields("id_consumidor"), "") & "', "
                strSQL = strSQL + "nome                   = '" & classPrincipal.ValidarCampo(rs.Fields("nome"), "") & "', "
                strSQL = strSQL + "endereco               = '" & classPrincipal.ValidarCampo(rs.Fields("endereco"), "") & "', "
                strSQL = strSQL + "numero                 = '" & classPrincipal.ValidarCampo(rs.Fields("numero"), "") & "', "
                strSQL = strSQL + "complem                = '" & classPrincipal.ValidarCampo(rs.Fields("complemento"), "") & "', "
                strSQL = strSQL + "bairro                 = '" & classPrincipal.ValidarCampo(rs.Fields("bairro"), "") & "', "
                strSQL = strSQL + "cidade                 = '" & classPrincipal.ValidarCampo(rs.Fields("cidade"), "") & "', "
                strSQL = strSQL + "telefone               = '" & classPrincipal.ValidarCampo(rs.Fields("telefone"), "") & "', "
                strSQL = strSQL + "celular                = '" & classPrincipal.ValidarCampo(rs.Fields("celular"), "") & "', "
                strSQL = strSQL + "cpf_cnpj               = '" & classPrincipal.ValidarCampo(rs.Fields("cpf_cnpj"), "") & "',"
                strSQL = strSQL + "ie                     = '" & classPrincipal.ValidarCampo(rs.Fields("ie"), "") & "', "
                strSQL = strSQL + "medidor                = '" & classPrincipal.ValidarCampo(rs.Fields("numero_medidor"), "") & "', "
                strSQL = strSQL + "classe                 = '" & classPrincipal.ValidarCampo(rs.Fields("classe"), "") & "', "
                strSQL = strSQL + "ta                     = '" & classPrincipal.ValidarCampo(rs.Fields("subClasse"), "") & "', "
                strSQL = strSQL + "fase                   = '" & classPrincipal.ValidarCampo(rs.Fields("tipo_fase"), "") & "', "
                strSQL = strSQL + "faselig                = '" & classPrincipal.ValidarCampo(rs.Fields("fase_ligacao"), "") & "', "
                strSQL = strSQL + "atividade              = '" & classPrincipal.ValidarCampo(rs.Fields("classe"), "") & "', "
                ' Caller-supplied texts for the requested service and its description are escaped
                ' before being placed inside the quoted literals.
                strSQL = strSQL + "servsolv               = '" & EscaparTextoSQL(pServSolicitado) & "', "
                strSQL = strSQL + "descr_serv             = '" & EscaparTextoSQL(pDescricao) & "', "
                ' Priority is always printed as NORMAL, and the padrao column is left empty.
                strSQL = strSQL + "prioridade             = 'NORMAL', "
                strSQL = strSQL + "zona_serv              = '" & classPrincipal.ValidarCampo(rs.Fields("regiao"), "") & "', "
                strSQL = strSQL + "atendente              = '" & EscaparTextoSQL(nome_atendente) & "', "
                ' The request date and time are taken at print time, not from the service order.
                strSQL = strSQL + "data_soli              = '" & classPrincipal.BuscarDataAtual(2) & "', "
                strSQL = strSQL + "hor_soli               = '" & classPrincipal.BuscarHoraAtual() & "', "
                strSQL = strSQL + "nome_soli              = '" & classPrincipal.ValidarCampo(rs.Fields("nome"), "") & "', "
                strSQL = strSQL + "rg_soli                = '" & classPrincipal.ValidarCampo(rs.Fields("rg"), "") & "', "
                strSQL = strSQL + "situacao               = '" & classPrincipal.ValidarCampo(rs.Fields("situacao"), "") & "', "
                strSQL = strSQL + "padrao                 = '', "

                strSQL = strSQL + "descricao_fabricante   = '" & classPrincipal.ValidarCampo(rs.Fields("descricao_fabricante"), "") & "', "
                strSQL = strSQL + "modelo                 = '" & classPrincipal.ValidarCampo(rs.Fields("modelo"), "") & "', "
                strSQL = strSQL + "ultima_leitura_kwh     = '" & classPrincipal.SetDoubleMySql(classPrincipal.ValidarCampo(rs.Fields("ultima_leitura_kwh"), "")) & "', "
                strSQL = strSQL + "numero_digitos         = '" & classPrincipal.ValidarCampo(rs.Fields("numero_digitos"), "") & "', "
                strSQL = strSQL + "const_kwh              = '" & classPrincipal.SetDoubleMySql(classPrincipal.ValidarCampo(rs.Fields("const_kwh"), "")) & "', "
                strSQL = strSQL + "descricao_tensao       = '" & classPrincipal.ValidarCampo(rs.Fields("descricao_tensao"), "") & "', "
                strSQL = strSQL + "descricao_corrente     = '" & classPrincipal.ValidarCampo(rs.Fields("descricao_corrente"), "") & "', "
                strSQL = strSQL + "descricao_tipo_medidor = '" & classPrincipal.ValidarCampo(rs.Fields("descricao_tipo_medidor"), "") & "', "

                ' This is the last assignment, so it has no trailing comma. A new column must go
                ' before it, or a comma must be added here.
                strSQL = strSQL + "tp_ligacao             = '" & classPrincipal.ValidarCampo(rs.Fields("tipo_ligacao"), "") & "' "

                ' The result of the insert is not checked. If no row is added, the read-back below
                ' finds no rows and nothing is shown, with no message.
                Executar(strSQL)
                ' The unit recordset is closed so the same object can be reused to read `temp_os`.
                rs.Close()

                ' `cpf` and `servsol` are extra copies of `cpf_cnpj` and `servsolv` under other
                ' names, added on top of all the columns.
                strSQL = "SELECT *, cpf_cnpj AS cpf, servsolv AS servsol "
                strSQL = strSQL & "FROM temp_os "

                ' With the default "uc" table, load rows are matched by the unit id from the
                ' service order. Otherwise they are matched by consumer when pTabelaConsumidor is
                ' "consumidor" in any letter case. Any other value, including the empty default,
                ' matches by claimant.
                If pTabelaUc = "uc" Then
                    classMySQL.Consultar("SELECT `carga_det`.* FROM `carga`, `carga_det` WHERE `carga`.`id` = `carga_det`.`id` AND `carga`.`id_uc` = " & CodUc, rsCarga)
                Else

                    If UCase(pTabelaConsumidor) = "CONSUMIDOR" Then
                        classMySQL.Consultar("SELECT `carga_det`.* FROM `carga`, `carga_det` WHERE `carga`.`id` = `carga_det`.`id` AND `carga`.`id_consumidor` = " & CodConsumidor, rsCarga)
                    Else
                        classMySQL.Consultar("SELECT `carga_det`.* FROM `carga`, `carga_det` WHERE `carga`.`id` = `carga_det`.`id` AND `carga`.`id_reclamante` = " & CodReclamante, rsCarga)
                    End If

                End If

                If Consultar(strSQL, rs) Then
                    If rs.RecordCount > 0 Then
                        Try

                            rel.Load(My.Application.Info.DirectoryPath & "\rel\" & strRPT)

                        Catch eX As Exception
                            MsgBox("Não foi possível localizar o arquivo `" & strRPT & "`!", vbCritical)
                            Exit Sub
                        End Try

                        ' The header title falls back to "Ordem de Serviço" when no service text
                        ' is given. Protocol 123, sub 1 gives "Protocolo - 123 - 1", and protocol
                        ' "0" gives "Sem Protocolo".
                        rel.Subreports("cab_retrato.rpt").SetDataSource(classPrincipal.GetCabecalhoRelatorio(
                                                                        IIf(pServSolicitado = "", "Ordem de Serviço", pServSolicitado), If(pProtocolo <> "0",
                                                                        "Protocolo - " & pProtocolo & " - " & pIdSubProtocolo, "Sem Protocolo"), ""))

                        rel.SetDataSource(rs)

                        ' When there are no load rows, one row of zeros is added so the subreport
                        ' still has a data row. The fields are set by position, so `carga_det`
                        ' must have at least six columns, with the third one holding text.
                        If rsCarga.RecordCount = 0 Then
                            rsCarga.AddNew()
                            rsCarga.Fields(0).Value = 0
                            rsCarga.Fields(1).Value = 0
                            rsCarga.Fields(2).Value = ""
                            rsCarga.Fields(3).Value = 0
                            rsCarga.Fields(4).Value = 0
                            rsCarga.Fields(5).Value = 0
                            rsCarga.Update()

                        End If

                        ' The subreport is found by its name in the layout, so renaming it in the
                        ' .rpt breaks this call.
                        rel.Subreports("Carga Instalada").SetDataSource(rsCarga)

                        Dim rst2 As Recordset = New Recordset

                        ' The company sigla, city and state are read from the first row of
                        ' `empresa`. If the query fails, all three parameters are set to empty
                        ' text, so the report still receives every parameter it declares.
                        If classMySQL.Consultar("SELECT sigla, cidade, uf FROM empresa ", rst2) Then
                            rel.SetParameterValue("pSiglaEmpresa", rst2.Fields("sigla").Value.ToString)
                            rel.SetParameterValue("pMunicipio", rst2.Fields("cidade").Value.ToString)
                            rel.SetParameterValue("pUf", rst2.Fields("uf").Value.ToString)

                        Else
                            rel.SetParameterValue("pSiglaEmpresa", "")
                            rel.SetParameterValue("pMunicipio", "")
                            rel.SetParameterValue("pUf", "")

                        End If
                        ' The company recordset is closed on both branches, because its values
                        ' have already been copied into the parameters.
                        rst2.Close()

                        ' A new viewer is created for each call and shown without blocking, owned
                        ' by pFormOrigem.
                        Dim frm As Apoio.UI.frmRelatorio = New Apoio.UI.frmRelatorio

                        frm.Text = "Ordem de Serviço Protocolo - " & pProtocolo & " - " & pIdSubProtocolo
                        frm.cryRpt = rel
                        frm.fecharTelaOrigem = pFechaTela
                        frm.Show(pFormOrigem)
                    End If
                End If

            End If
        End If
    End Sub

#End Region


End Module
