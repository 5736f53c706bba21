' Plain stand-in for the Crystal Reports runtime. A layout (.rpt) is a text file with one
' declaration a line: "subreport NAME", "parameter NAME", "formula NAME" or "section NAME".
' Rendering is plain text: the layout's name, its parameters, formulas and rows, then each
' subreport the same way.
Imports System.ComponentModel
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class Section
        Public Property Name As String
    End Class

    Public Class ParameterFieldDefinition
        Implements IParameterField
        Public Property Name As String Implements IParameterField.Name
        Public Property Value As Object
    End Class

    Public Class FormulaFieldDefinition
        Public Property Name As String
        Public Property Text As String = ""
    End Class

    Public Class FormulaFieldDefinitions
        Inherits List(Of FormulaFieldDefinition)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As FormulaFieldDefinition
            Get
                Dim formula = Find(Function(f) f.Name = name)
                If formula Is Nothing Then Throw New ArgumentException("Fórmula não encontrada: " & name)
                Return formula
            End Get
        End Property
    End Class

    Public Class DataDefinition
        Public ReadOnly Property ParameterFields As New List(Of ParameterFieldDefinition)
        Public ReadOnly Property FormulaFields As New FormulaFieldDefinitions
    End Class

    Public Class ReportDefinition
        Public ReadOnly Property Sections As New List(Of Section)
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String = ""
    End Class

    Public Class Subreports
        Inherits List(Of ReportDocument)

        ''' <summary>By index, or by name; an unknown name gives Nothing.</summary>
        Default Public Overloads ReadOnly Property Item(ByVal index As Object) As ReportDocument
            Get
                If TypeOf index Is String Then Return Find(Function(r) r.Name = CStr(index))
                Return MyBase.Item(CInt(index))
            End Get
        End Property
    End Class

    Public Class ReportDocument
        Inherits Component

        Public Property Name As String = ""
        Public ReadOnly Property Subreports As New Subreports
        Public ReadOnly Property DataDefinition As New DataDefinition
        Public ReadOnly Property ReportDefinition As New ReportDefinition
        Public ReadOnly Property PrintOptions As New PrintOptions
        Private dados As DataTable

        Public Sub Load(ByVal filename As String)
            Name = Path.GetFileName(filename.Replace("\"c, "/"c))
            Ler(File.ReadAllLines(filename))
        End Sub

        Protected Sub Ler(ByVal linhas As IEnumerable(Of String))
            For Each linha In linhas
                Dim partes = linha.Trim().Split(New Char() {" "c}, 2)
                If partes.Length < 2 Then Continue For
                Select Case partes(0)
                    Case "subreport" : Subreports.Add(New ReportDocument With {.Name = partes(1)})
                    Case "parameter" : DataDefinition.ParameterFields.Add(New ParameterFieldDefinition With {.Name = partes(1)})
                    Case "formula" : DataDefinition.FormulaFields.Add(New FormulaFieldDefinition With {.Name = partes(1)})
                    Case "section" : ReportDefinition.Sections.Add(New Section With {.Name = partes(1)})
                End Select
            Next
        End Sub

        Public Sub SetParameterValue(ByVal name As String, ByVal val As Object)
            Dim parametro = DataDefinition.ParameterFields.Find(Function(p) p.Name = name)
            If parametro Is Nothing Then Throw New ArgumentException("Parâmetro não encontrado: " & name)
            parametro.Value = val
        End Sub

        ''' <summary>Takes an ADODB Recordset, a DataTable or a DataSet; the rows are read now.</summary>
        Public Sub SetDataSource(ByVal dataSet As Object)
            If TypeOf dataSet Is DataSet Then
                dados = CType(dataSet, DataSet).Tables(0)
            ElseIf TypeOf dataSet Is DataTable Then
                dados = CType(dataSet, DataTable)
            Else
                Dim rst = CType(dataSet, ADODB.Recordset)
                dados = New DataTable
                For i = 0 To rst.Fields.Count - 1
                    ' A repeated name gets the suffix 1, as a data adapter names it.
                    dados.Columns.Add(If(dados.Columns.Contains(rst.Fields(i).Name), rst.Fields(i).Name & "1", rst.Fields(i).Name), GetType(Object))
                Next
                rst.MoveFirst()
                While Not rst.EOF
                    dados.Rows.Add(Enumerable.Range(0, rst.Fields.Count).Select(Function(i) rst.Fields(i).Value).ToArray())
                    rst.MoveNext()
                End While
                rst.MoveFirst()
            End If
        End Sub

        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPageN As Integer, ByVal endPageN As Integer)
            Dim arquivo = String.Join("_", PrintOptions.PrinterName.Split(Path.GetInvalidFileNameChars())) & ".txt"
            File.WriteAllText(Path.Combine(Path.GetTempPath(), arquivo), Renderizar())
        End Sub

        Friend Function Renderizar() As String
            Dim texto As New Text.StringBuilder
            texto.AppendLine("Relatório " & Name)
            For Each parametro In DataDefinition.ParameterFields
                texto.AppendLine(parametro.Name & " = " & Convert.ToString(parametro.Value))
            Next
            For Each formula In DataDefinition.FormulaFields
                texto.AppendLine(formula.Name & " = " & formula.Text)
            Next
            If dados IsNot Nothing Then
                For Each linha As DataRow In dados.Rows
                    texto.AppendLine(String.Join(" | ", dados.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName & " = " & If(TypeOf linha(c) Is Byte(), "[imagem]", Convert.ToString(linha(c))))))
                Next
            End If
            For Each subrelatorio In Subreports
                texto.AppendLine().Append("[Sub-relatório] ").Append(subrelatorio.Renderizar())
            Next
            Return texto.ToString()
        End Function
    End Class

    ''' <summary>A typed report: its layout is the embedded resource FullResourceName of its own assembly.</summary>
    Public MustInherit Class ReportClass
        Inherits ReportDocument

        Public Sub New()
            Name = ResourceName
            Using leitor As New StreamReader(Me.GetType().Assembly.GetManifestResourceStream(FullResourceName))
                Ler(leitor.ReadToEnd().Split(New String() {vbLf}, StringSplitOptions.None))
            End Using
        End Sub

        Public MustOverride Property ResourceName As String
        Public MustOverride Property NewGenerator As Boolean
        Public MustOverride Property FullResourceName As String
    End Class
End Namespace
