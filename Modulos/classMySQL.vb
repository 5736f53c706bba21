Imports MySqlConnector

''' <summary>
''' One shared connection for the whole program, so that a temporary table created with Executar
''' is read back by Consultar. The session runs without strict sql_mode.
''' </summary>
Public Class classMySQL
    Private Shared conexao As ADODB.Connection

    Private Shared Function Conectar() As ADODB.Connection
        If conexao Is Nothing OrElse conexao.State <> ADODB.ObjectStateEnum.adStateOpen Then
            conexao = New ADODB.Connection
            conexao.Open(New MySqlConnectionStringBuilder With {
                .Server = classPrincipal.strServidor, .Port = classPrincipal.intPorta,
                .UserID = classPrincipal.strUsuarioBD, .Password = classPrincipal.strSenhaBD,
                .Database = classPrincipal.strBD, .CharacterSet = "utf8mb4",
                .ConvertZeroDateTime = True, .TreatTinyAsBoolean = False}.ConnectionString)
            conexao.Execute("SET SESSION sql_mode = ''")
        End If
        Return conexao
    End Function

    ''' <summary>Fills rst with the rows of sql; False when the query fails.</summary>
    Public Shared Function Consultar(ByVal sql As String, ByVal rst As ADODB.Recordset, Optional ByVal exibirErro As Boolean = False, Optional ByVal registrarErro As Boolean = False) As Boolean
        Return Abrir(sql, rst, exibirErro Or registrarErro)
    End Function

    ''' <summary>Like Consultar, with the values bound as @p0, @p1, ...</summary>
    Public Shared Function ConsultarParametros(ByVal sql As String, ByVal rst As ADODB.Recordset, ByVal ParamArray valores() As Object) As Boolean
        Dim cmd As New MySqlCommand(sql)
        For i = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, valores(i))
        Next
        Return Abrir(cmd, rst, True)
    End Function

    Private Shared Function Abrir(ByVal source As Object, ByVal rst As ADODB.Recordset, ByVal registrarErro As Boolean) As Boolean
        Try
            rst.Open(source, Conectar(), ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockOptimistic)
            Return True
        Catch ex As Exception
            If registrarErro Then Console.Error.WriteLine(ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>Runs a statement that returns no rows; False when it fails.</summary>
    Public Shared Function Executar(ByVal sql As String, Optional ByVal exibirErro As Boolean = False, Optional ByVal registrarErro As Boolean = False, Optional ByVal tempoLimite As Integer = 0) As Boolean
        Try
            Conectar().Execute(sql)
            Return True
        Catch ex As Exception
            If exibirErro Or registrarErro Then Console.Error.WriteLine(ex.Message)
            Return False
        End Try
    End Function
End Class
