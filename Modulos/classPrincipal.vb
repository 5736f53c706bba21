''' <summary>The logged-in user, which the host sets.</summary>
Public Class classUsuario
    ''' <summary>
    ''' Both fields start empty, so a report that prints usuario.nome shows a blank rather than
    ''' failing when the host never sets it.
    ''' </summary>
    Public login As String = ""
    Public nome As String = ""
End Class

''' <summary>
''' Settings, the company's data and the helpers that the reports share. The settings come from the
''' host's .config appSettings and default to this machine.
''' </summary>
Public Class classPrincipal
    ''' <summary>
    ''' These are read once, the first time classPrincipal is used. AppSettings returns Nothing for
    ''' a missing key, and then the default applies. A Porta value that is not a number makes CInt
    ''' throw during that first use.
    ''' </summary>
    Public Shared ReadOnly strServidor As String = Configuracao("Servidor", "127.0.0.1")
    Public Shared ReadOnly intPorta As Integer = CInt(Configuracao("Porta", "3306"))
    Public Shared ReadOnly strUsuarioBD As String = Configuracao("Usuario", "relatorio")
    Public Shared ReadOnly strSenhaBD As String = Configuracao("Senha", "relatorio")
    Public Shared ReadOnly strBD As String = Configuracao("BancoDados", "coop")
    Public Shared ReadOnly strBD_Medicao As String = Configuracao("BD_Medicao", "medicao")
    Public Shared ReadOnly strBD_Almox As String = Configuracao("BD_Almox", "almox")
    Public Shared ReadOnly strBD_Veiculos As String = Configuracao("BD_Veiculos", "veiculos")
    Public Shared ReadOnly strBD_MelreLia As String = Configuracao("BD_MelreLia", "melrelia")
    ''' <summary>
    ''' Not ReadOnly, so the host can switch companies at run time. The header, footer and company
    ''' properties read it again on every call.
    ''' </summary>
    Public Shared intIdEmpresa As Integer = CInt(Configuracao("IdEmpresa", "1"))
    Public Shared strTituloMensagem As String = "Relatórios"
    Public Shared usuario As New classUsuario

    ''' <summary>
    ''' The default applies only when the key is absent. A key that is present but empty yields "".
    ''' </summary>
    Private Shared Function Configuracao(ByVal chave As String, ByVal padrao As String) As String
        Return If(ConfigurationManager.AppSettings(chave), padrao)
    End Function

    ''' <summary>
    ''' Each company property runs its own query through CampoEmpresa, so reading all four costs
    ''' four round trips to the database.
    ''' </summary>
    Public Shared ReadOnly Property strNomeEmpresa As String
        Get
            Return CampoEmpresa("nome")
        End Get
    End Property

    Public Shared ReadOnly Property strRazaoSocial As String
        Get
            Return CampoEmpresa("razao_social")
        End Get
    End Property

    Public Shared ReadOnly Property strSiglaEmpresa As String
        Get
            Return CampoEmpresa("sigla")
        End Get
    End Property

    Public Shared ReadOnly Property strTelefoneEmpresa As String
        Get
            Return CampoEmpresa("telefone")
        End Get
    End Property

    ''' <summary>
    ''' Reads the footer row for intIdEmpresa. A missing company row or a NULL column both give "".
    ''' </summary>
    Private Shared Function CampoEmpresa(ByVal campo As String) As String
        Dim rst = GetRodapeRelatorioRetrato(intIdEmpresa)
        Return If(rst.RecordCount > 0, CStr(ValidarCampo(rst.Fields(campo), "")), "")
    End Function

    ''' <summary>The field's value, or padrao when it is NULL.</summary>
    Public Shared Function ValidarCampo(ByVal campo As ADODB.Field, ByVal padrao As Object) As Object
        ' Treats Nothing the same as a database NULL, so callers get padrao in both cases.
        If campo.Value Is Nothing OrElse IsDBNull(campo.Value) Then Return padrao
        Return campo.Value
    End Function

    ''' <summary>Escapes a text for a quoted SQL literal.</summary>
    Public Shared Function SetStringMySql(ByVal valor As Object) As String
        ' Concatenating with "" turns Nothing into "". Example: O'Neil\A becomes O''Neil\\A, which
        ' can be placed between single quotes.
        Return CStr(valor & "").Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>A number with a decimal point whatever the culture; 0 when it isn't a number.</summary>
    Public Shared Function SetDoubleMySql(ByVal valor As Object) As String
        ' Under a culture that uses a decimal comma, "1,5" passes IsNumeric and converts to 1.5,
        ' which is written as "1.5". Text that is not a number gives "0".
        If Not IsNumeric(valor) Then Return "0"
        Return CDbl(valor).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The field of the first row of tabela that meets condicao; padrao (or, without it,
    ''' padraoNulo) when there is no row, padraoNulo (or, without it, padrao) when the field is NULL.
    ''' The values of parametros are bound to @p0, @p1, ... in condicao.
    ''' </summary>
    Public Shared Function GetValorCampoTabela(ByVal campo As String, ByVal tabela As String, Optional ByVal condicao As String = "", Optional ByVal padrao As Object = Nothing, Optional ByVal exibirErro As Boolean = False, Optional ByVal padraoNulo As Object = Nothing, Optional ByVal parametros() As Object = Nothing) As Object
        Dim rst As New ADODB.Recordset
        ' campo, tabela and condicao are placed into the SQL as written. Only @p placeholders
        ' inside condicao are bound. LIMIT 1 keeps only the first matching row.
        Dim sql = "SELECT " & campo & " FROM " & tabela & If(condicao = "", "", " WHERE " & condicao) & " LIMIT 1"
        ' Only the non-parameter path uses exibirErro; ConsultarParametros always logs. Example:
        ' with padrao Nothing and padraoNulo "", both a missing row and a NULL field return "".
        ' With only padrao "0", both cases return "0".
        If Not If(parametros Is Nothing, classMySQL.Consultar(sql, rst, exibirErro), classMySQL.ConsultarParametros(sql, rst, parametros)) OrElse rst.RecordCount = 0 Then Return If(padrao, padraoNulo)
        Return ValidarCampo(rst.Fields(0), If(padraoNulo, padrao))
    End Function

    ''' <summary>The value of chave in the config table, else padrao.</summary>
    Public Shared Function GetConfig(ByVal chave As String, Optional ByVal padrao As Object = Nothing, Optional ByVal descricao As String = "", Optional ByVal grupo As String = "") As Object
        Dim rst As New ADODB.Recordset
        ' The key is always bound as @p0. A failed query or an absent key both fall back to
        ' padrao.
        If Not classMySQL.ConsultarParametros("SELECT `valor` FROM `config` WHERE `chave` = @p0", rst, chave) OrElse rst.RecordCount = 0 Then Return padrao
        Return ValidarCampo(rst.Fields(0), padrao)
    End Function

    ''' <summary>The one-row header source: the company's data and the three texts.</summary>
    Public Shared Function GetCabecalhoRelatorio(ByVal titulo As String, Optional ByVal subtitulo As String = "", Optional ByVal referencia As String = "") As ADODB.Recordset
        Dim rst As New ADODB.Recordset
        ' The three texts are selected as extra columns, so the header subreport gets titles and
        ' company fields in the same row. If no empresa row matches intIdEmpresa, the recordset is
        ' empty.
        classMySQL.ConsultarParametros("SELECT `empresa`.*, @p0 AS `pTitulo`, @p1 AS `psubTitulo`, @p2 AS `pReferencia` FROM `empresa` WHERE `id` = @p3", rst, titulo, subtitulo, referencia, intIdEmpresa)
        Return rst
    End Function

    ''' <summary>The company's footer row.</summary>
    Public Shared Function GetRodapeRelatorioRetrato(ByVal idEmpresa As Integer) As ADODB.Recordset
        Dim rst As New ADODB.Recordset
        classMySQL.ConsultarParametros("SELECT * FROM `empresa` WHERE `id` = @p0", rst, idEmpresa)
        Return rst
    End Function

    Public Shared Function GetDataHoraMySQL() As Date
        Dim rst As New ADODB.Recordset
        ' Uses the database server's clock, not the local one, so dates agree with what the server
        ' stores.
        classMySQL.Consultar("SELECT NOW()", rst)
        Return CDate(rst.Fields(0).Value)
    End Function

    ''' <summary>The deadline: prazo hours ("HS"), working days ("DU") or calendar days ("DC").</summary>
    Public Shared Function GetDataLimite(ByVal data As Date, ByVal unidade As String, ByVal prazo As Integer) As Date
        ' Any unit other than "HS" or "DU", "DC" included, adds calendar days. The time of day is
        ' kept in every case.
        Select Case unidade
            Case "HS"
                Return data.AddHours(prazo)
            Case "DU"
                ' The start day is never counted, and Saturdays and Sundays do not use up the
                ' term. Example: Friday plus 1 working day gives Monday, and plus 2 gives Tuesday.
                ' A zero or negative prazo returns data unchanged.
                Do While prazo > 0
                    data = data.AddDays(1)
                    If data.DayOfWeek <> DayOfWeek.Saturday AndAlso data.DayOfWeek <> DayOfWeek.Sunday Then prazo -= 1
                Loop
                Return data
            Case Else
                Return data.AddDays(prazo)
        End Select
    End Function

    ''' <summary>The regional's description, in the database banco.</summary>
    Public Shared Function GetRegional(ByVal idRegional As Object, Optional ByVal comCodigo As Boolean = False, Optional ByVal banco As String = "") As String
        Dim rst As New ADODB.Recordset
        ' A non-empty banco qualifies the table with that database name; "" uses the connection's
        ' default database.
        classMySQL.ConsultarParametros("SELECT `descricao` FROM " & If(banco = "", "", banco & ".") & "`regional` WHERE `id` = @p0", rst, idRegional)
        Dim descricao = If(rst.RecordCount > 0, CStr(ValidarCampo(rst.Fields(0), "")), "")
        ' With comCodigo, 3 gives "3 - " followed by the description. The code part is still shown
        ' when no row matches.
        Return If(comCodigo, idRegional & " - " & descricao, descricao)
    End Function

    ''' <summary>The fee of a service class for the phase of the unit idUc.</summary>
    Public Shared Function getValorTaxaPorFase(ByVal idUc As Integer, ByVal classe As String) As Double
        Dim rst As New ADODB.Recordset
        ' The fee is found through the unit's tipo_fase. A missing unit or class, or a NULL value,
        ' gives 0.
        classMySQL.ConsultarParametros("SELECT `t`.`valor` FROM `taxa_fase` `t` INNER JOIN `uc` ON `uc`.`tipo_fase` = `t`.`tipo_fase` WHERE `uc`.`id` = @p0 AND `t`.`id_class_comercial` = @p1", rst, idUc, classe)
        Return If(rst.RecordCount > 0, CDbl(ValidarCampo(rst.Fields(0), 0)), 0)
    End Function

    ''' <summary>Clears the form's text boxes, lists and check boxes.</summary>
    Public Shared Sub LimparForm(ByVal controle As Control)
        ' Recurses into every child, so controls inside panels and group boxes are cleared too.
        ' Other control types are left as they are.
        For Each filho As Control In controle.Controls
            If TypeOf filho Is TextBox Then filho.Text = ""
            If TypeOf filho Is ComboBox Then CType(filho, ComboBox).SelectedIndex = -1
            If TypeOf filho Is CheckBox Then CType(filho, CheckBox).Checked = False
            LimparForm(filho)
        Next
    End Sub

    ''' <summary>Today: formato 2 is yyyy-MM-dd, otherwise dd/MM/yyyy.</summary>
    Public Shared Function BuscarDataAtual(Optional ByVal formato As Integer = 1) As String
        ' Uses the local clock, unlike GetDataHoraMySQL.
        Return Format(Now, If(formato = 2, "yyyy-MM-dd", "dd/MM/yyyy"))
    End Function

    Public Shared Function BuscarHoraAtual() As String
        Return Format(Now, "HH:mm:ss")
    End Function

    ''' <summary>The amount in Portuguese words, reais and centavos.</summary>
    Public Shared Function Extenso(ByVal valor As Double) As String
        ' Reais are taken with Floor and centavos are rounded from the remainder. Example: 1234.5
        ' gives reais 1234 and centavos 50, which yields "mil duzentos e trinta e quatro reais e
        ' cinquenta centavos".
        Dim reais = CLng(Math.Floor(valor))
        Dim centavos = CLng(Math.Round((valor - reais) * 100))
        Dim partes As New List(Of String)
        ' Exact millions take "de reais": 2000000 gives "dois milhões de reais". 1 gives "um
        ' real". When both parts are 0, the result is "zero reais".
        If reais > 0 Then partes.Add(Numero(reais) & If(reais >= 1000000 AndAlso reais Mod 1000000 = 0, " de reais", If(reais = 1, " real", " reais")))
        If centavos > 0 Then partes.Add(Numero(centavos) & If(centavos = 1, " centavo", " centavos"))
        Return If(partes.Count = 0, "zero reais", String.Join(" e ", partes))
    End Function

    Private Shared Function Numero(ByVal n As Long) As String
        ' Each tuple holds a scale with its singular and plural forms. A quotient of 1 at the
        ' thousands scale gives "mil" alone, never "um mil".
        Dim escalas = {Tuple.Create(1000000000L, "bilhão", "bilhões"), Tuple.Create(1000000L, "milhão", "milhões"), Tuple.Create(1000L, "mil", "mil")}
        Dim partes As New List(Of String)
        For Each escala In escalas
            Dim q = n \ escala.Item1
            If q > 0 Then partes.Add(If(q = 1 AndAlso escala.Item1 = 1000, "mil", Centena(CInt(q)) & " " & If(q = 1, escala.Item2, escala.Item3)))
            n = n Mod escala.Item1
        Next
        If n = 0 Then Return String.Join(" ", partes)
        ' " e " joins the remainder when it is under 100 or a round hundred: 1005 gives "mil e
        ' cinco" and 1200 gives "mil e duzentos". Otherwise a space is used: 1234 gives "mil
        ' duzentos e trinta e quatro".
        Return String.Join(" ", partes) & If(partes.Count = 0, "", If(n < 100 OrElse n Mod 100 = 0, " e ", " ")) & Centena(CInt(n))
    End Function

    ''' <summary>
    ''' Expects 0 to 999, and 0 gives "". Exactly 100 is "cem", while 150 goes through the tables to
    ''' become "cento e cinquenta". Parts are joined with " e ": 234 gives "duzentos e trinta e
    ''' quatro".
    ''' </summary>
    Private Shared Function Centena(ByVal n As Integer) As String
        Dim unidades = {"", "um", "dois", "três", "quatro", "cinco", "seis", "sete", "oito", "nove", "dez", "onze", "doze", "treze", "quatorze", "quinze", "dezesseis", "dezessete", "dezoito", "dezenove"}
        Dim dezenas = {"", "", "vinte", "trinta", "quarenta", "cinquenta", "sessenta", "setenta", "oitenta", "noventa"}
        Dim centenas = {"", "cento", "duzentos", "trezentos", "quatrocentos", "quinhentos", "seiscentos", "setecentos", "oitocentos", "novecentos"}
        If n = 100 Then Return "cem"
        Dim partes As New List(Of String)
        If n >= 100 Then partes.Add(centenas(n \ 100))
        n = n Mod 100
        If n >= 20 Then
            partes.Add(dezenas(n \ 10))
            If n Mod 10 > 0 Then partes.Add(unidades(n Mod 10))
        ElseIf n > 0 Then
            partes.Add(unidades(n))
        End If
        Return String.Join(" e ", partes)
    End Function
End Class
