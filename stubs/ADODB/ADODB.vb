' Replacement for Microsoft ActiveX Data Objects (a COM library with no package): only the members
' that the library calls, handing on to MySqlConnector. A Recordset is a static client cursor: Open
' reads every row into memory; AddNew and Update change those rows only.
Imports MySqlConnector

''' <summary>
''' Each member of this file is also reached through this stub's own enums and classes, not through
''' the ADODB COM library.
''' </summary>
Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Enum CursorTypeEnum
    adOpenStatic = 3
End Enum

Public Enum LockTypeEnum
    adLockOptimistic = 3
End Enum

Public Class Connection
    Public ConnectionString As String = ""
    Friend Conexao As MySqlConnection

    Public ReadOnly Property State As ObjectStateEnum
        Get
            If Conexao IsNot Nothing AndAlso Conexao.State = ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
            Return ObjectStateEnum.adStateClosed
        End Get
    End Property

    Public Sub Open(Optional ByVal connectionString As String = "")
        If connectionString <> "" Then Me.ConnectionString = connectionString
        Conexao = New MySqlConnection(Me.ConnectionString)
        Conexao.Open()
    End Sub

    ''' <summary>
    ''' Execute returns the count of affected rows, where ADO's Connection.Execute returns a
    ''' Recordset.
    ''' </summary>
    Public Function Execute(ByVal commandText As String) As Integer
        Using cmd As New MySqlCommand(commandText, Conexao)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Sub Close()
        If Conexao IsNot Nothing Then Conexao.Close()
        Conexao = Nothing
    End Sub
End Class

Public Class Field
    Public Property Name As String
    Private ReadOnly rst As Recordset
    Private ReadOnly indice As Integer

    Friend Sub New(ByVal rst As Recordset, ByVal name As String, ByVal indice As Integer)
        Me.rst = rst
        Me.Name = name
        Me.indice = indice
    End Sub

    Public Property Value As Object
        Get
            Return rst.LinhaAtual()(indice)
        End Get
        Set(ByVal valor As Object)
            rst.LinhaAtual()(indice) = If(valor, DBNull.Value)
        End Set
    End Property
End Class

Public Class Fields
    Private ReadOnly lista As New List(Of Field)

    Friend Sub Add(ByVal campo As Field)
        lista.Add(campo)
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return lista.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Object) As Field
        Get
            If TypeOf index Is String Then
                Dim campo = lista.Find(Function(f) String.Equals(f.Name, CStr(index), StringComparison.OrdinalIgnoreCase))
                If campo Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection: " & CStr(index))
                Return campo
            End If
            Return lista(CInt(index))
        End Get
    End Property
End Class

Public Class Recordset
    Private ReadOnly linhas As New List(Of Object())
    Private posicao As Integer
    Private _fields As New Fields
    Private _state As ObjectStateEnum = ObjectStateEnum.adStateClosed

    Public ReadOnly Property Fields As Fields
        Get
            Return _fields
        End Get
    End Property

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return _state
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            Return linhas.Count
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return posicao >= linhas.Count
        End Get
    End Property

    ' source is the SQL text, or a command whose values are bound as parameters.
    Public Sub Open(ByVal source As Object, ByVal activeConnection As Connection, Optional ByVal cursorType As CursorTypeEnum = CursorTypeEnum.adOpenStatic, Optional ByVal lockType As LockTypeEnum = LockTypeEnum.adLockOptimistic)
        ' cursorType and lockType are ignored here, and every source gives the same in-memory
        ' copy, whereas ADO opens the cursor and lock that are asked for.
        Using cmd As MySqlCommand = If(TryCast(source, MySqlCommand), New MySqlCommand(CStr(source)))
            cmd.Connection = activeConnection.Conexao
            Using leitor = cmd.ExecuteReader()
                Dim novos As New Fields
                For i = 0 To leitor.FieldCount - 1
                    novos.Add(New Field(Me, leitor.GetName(i), i))
                Next
                linhas.Clear()
                While leitor.Read()
                    Dim valores(leitor.FieldCount - 1) As Object
                    leitor.GetValues(valores)
                    linhas.Add(valores)
                End While
                _fields = novos
            End Using
        End Using
        posicao = 0
        _state = ObjectStateEnum.adStateOpen
    End Sub

    Friend Function LinhaAtual() As Object()
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Return linhas(posicao)
    End Function

    Public Sub MoveFirst()
        posicao = 0
    End Sub

    Public Sub MoveNext()
        ' At EOF this call is silently ignored, unlike ADO, which raises an error when MoveNext is
        ' called with EOF already true.
        If Not EOF Then posicao += 1
    End Sub

    Public Sub AddNew()
        Dim valores(_fields.Count - 1) As Object
        For i = 0 To valores.Length - 1
            valores(i) = DBNull.Value
        Next
        linhas.Add(valores)
        posicao = linhas.Count - 1
    End Sub

    ''' <summary>
    ''' This is an empty body: edits already sit in the row through Field.Value, and nothing is ever
    ''' written to MySQL, unlike ADO's Update.
    ''' </summary>
    Public Sub Update()
    End Sub

    Public Sub Close()
        linhas.Clear()
        _fields = New Fields
        posicao = 0
        _state = ObjectStateEnum.adStateClosed
    End Sub
End Class
