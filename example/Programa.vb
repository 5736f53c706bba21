''' <summary>
''' Does the host's part: sets the user, shows a main window, and opens the dialog or calls the
''' modImpressao routine named on the command line with the arguments that follow. A Form parameter
''' gets the main window; a Recordset parameter gets the rows of the SQL given for it.
''' </summary>
Module Programa
    Sub Main(ByVal args() As String)
        Modulos.classPrincipal.usuario.login = Environment.UserName
        Modulos.classPrincipal.usuario.nome = "Usuário do exemplo"
        Dim principal As New Form With {.Text = "Relatorio.UI - exemplo", .Size = New Drawing.Size(400, 200)}
        AddHandler principal.Shown, Sub() Abrir(principal, args)
        ' Runs until the last window closes: a routine may close the main window (its pFormOrigem) once its viewer opens.
        AddHandler Application.Idle, Sub() If Application.OpenForms.Count = 0 Then Application.ExitThread()
        principal.Show()
        Application.Run()
    End Sub

    Private Sub Abrir(ByVal principal As Form, ByVal args() As String)
        If args.Length = 0 Then Exit Sub
        Dim biblioteca = GetType(Relatorio.UI.frmRelLivros).Assembly
        Dim dialogo = biblioteca.GetType("Relatorio.UI." & args(0))
        If dialogo IsNot Nothing AndAlso GetType(Form).IsAssignableFrom(dialogo) Then
            CType(Activator.CreateInstance(dialogo), Form).Show(principal)
            Exit Sub
        End If
        Dim rotina = biblioteca.GetType("Relatorio.UI.modImpressao").GetMethod(args(0))
        Dim valores As New List(Of Object)
        Dim proximo = 1
        For Each parametro In rotina.GetParameters()
            If parametro.ParameterType Is GetType(Form) Then
                valores.Add(principal)
            ElseIf proximo >= args.Length Then
                valores.Add(Type.Missing)
            ElseIf parametro.ParameterType Is GetType(ADODB.Recordset) Then
                Dim rst As New ADODB.Recordset
                Modulos.classMySQL.Consultar(args(proximo), rst)
                valores.Add(rst)
                proximo += 1
            Else
                valores.Add(Convert.ChangeType(args(proximo), parametro.ParameterType, Globalization.CultureInfo.InvariantCulture))
                proximo += 1
            End If
        Next
        rotina.Invoke(Nothing, valores.ToArray())
    End Sub
End Module
