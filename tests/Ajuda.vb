Imports System.Reflection

''' <summary>What the tests share: rows in, reports and messages out.</summary>
Public Module Ajuda
    ''' <summary>Runs each statement on the library's connection.</summary>
    Public Sub Sql(ParamArray comandos() As String)
        For Each comando In comandos
            Assert.True(Modulos.classMySQL.Executar(comando), comando)
        Next
    End Sub

    ''' <summary>A shown parent form for the routines.</summary>
    Public Function Pai() As Form
        Dim f As New Form
        f.Show()
        Return f
    End Function

    ''' <summary>The text that a modal window or viewer shows.</summary>
    Public Function TextoDe(ByVal f As Form) As String
        Dim caixa = Controles(f).OfType(Of TextBox).FirstOrDefault()
        If caixa IsNot Nothing Then Return caixa.Text
        Dim campo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(campo Is Nothing, f.Text, CStr(campo.GetValue(f)))
    End Function

    Public Function Controles(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(f) {f}.Concat(Controles(f)))
    End Function

    ''' <summary>
    ''' Runs acao while a timer reads and closes each modal window it opens (message boxes, dialogs);
    ''' then reads and closes the viewers left open. Returns all those texts in order.
    ''' </summary>
    Public Function Executar(ByVal acao As Action) As List(Of String)
        Dim textos As New List(Of String)
        Dim relogio As New Timer With {.Interval = 200}
        AddHandler relogio.Tick, Sub()
                                     For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList()
                                         textos.Add(TextoDe(f))
                                         f.Close()
                                     Next
                                 End Sub
        relogio.Start()
        Try
            acao()
        Finally
            relogio.Stop()
        End Try
        For Each f In Application.OpenForms.OfType(Of Apoio.UI.frmRelatorio).ToList()
            textos.Add(TextoDe(f))
            f.Close()
        Next
        Return textos
    End Function

    ''' <summary>The one text that acao shows.</summary>
    Public Function Unico(ByVal acao As Action) As String
        Return Assert.Single(Executar(acao))
    End Function
End Module
