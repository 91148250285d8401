Imports System.Reflection

''' <summary>
''' What the tests share: the stand-in databases (stubs/sqlserver, started by tests/run), a watcher
''' that answers the program's message boxes and records their texts, and reflection on frmSAFT's
''' private members, which the tests reach as the program's own buttons and timers do.
''' </summary>
<Apartment(System.Threading.ApartmentState.STA)>
Public MustInherit Class Base
    Protected Shared ReadOnly Porta As String = If(Environment.GetEnvironmentVariable("SQLSTUB_PORT"), "14330")
    Protected Shared ReadOnly Pasta As String = Path.GetDirectoryName(GetType(frmSAFT).Assembly.Location)
    Protected Mensagens As New List(Of String)
    ''' <summary>The answer given to a Yes/No message box.</summary>
    Protected Resposta As DialogResult = DialogResult.Yes
    Private WithEvents Vigia As Timer
    Private Formularios As New List(Of Form)

    Protected Shared Function Ligacao(ByVal Bd As String) As String
        Return "Data Source=127.0.0.1," & Porta & ";Initial Catalog=" & Bd & ";User ID=sa;Password=x;Connect Timeout=30"
    End Function

    ''' <summary>Runs statements (separated by ";") on a database and returns the last count.</summary>
    Protected Shared Function Sql(ByVal Bd As String, ByVal Texto As String) As Integer
        Using Cn As New SqlConnection(Ligacao(Bd))
            Cn.Open()
            For Each S As String In Texto.Split(";"c).Where(Function(x) x.Trim.Length > 0)
                Sql = New SqlCommand(S, Cn).ExecuteNonQuery()
            Next
        End Using
    End Function

    Protected Shared Function Valor(ByVal Bd As String, ByVal Texto As String) As Object
        Using Cn As New SqlConnection(Ligacao(Bd))
            Cn.Open()
            Return New SqlCommand(Texto, Cn).ExecuteScalar()
        End Using
    End Function

    ''' <summary>Creates the tables of db/NAME.sql anew, empty.</summary>
    Protected Shared Sub Esquema(ByVal Bd As String)
        Dim Ficheiro As String = Path.Combine(Pasta, "..", "..", "..", "..", "db", Bd & ".sql")
        Dim Texto As String = File.ReadAllText(Ficheiro)
        For Each M As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(Texto, "CREATE TABLE\s+(\w+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Try
                Sql(Bd, "DROP TABLE " & M.Groups(1).Value)
            Catch ex As SqlException
            End Try
        Next
        Sql(Bd, String.Join(vbLf, Texto.Split({vbLf}, StringSplitOptions.None).Where(Function(l) Not l.TrimStart.StartsWith("--"))))
    End Sub

    <SetUp> Public Sub IniciarVigia()
        Mensagens.Clear()
        Resposta = DialogResult.Yes
        Vigia = New Timer With {.Interval = 50}
        Vigia.Start()
    End Sub

    <TearDown> Public Sub PararVigia()
        Vigia.Stop()
        For Each F As Form In Formularios
            Definir(F, "bWorkNow", False)
            F.Dispose()
        Next
        Formularios.Clear()
    End Sub

    Private Sub Vigia_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Vigia.Tick
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If F.GetType().Name = "MessageBoxForm" Then
                Mensagens.Add(CStr(F.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(F)))
                F.DialogResult = Resposta
            End If
        Next
    End Sub

    ''' <summary>Runs the message loop until the condition holds, for at most the given seconds.</summary>
    Protected Shared Function Esperar(ByVal Condicao As Func(Of Boolean), Optional ByVal Segundos As Integer = 30) As Boolean
        Dim Fim As Date = Now.AddSeconds(Segundos)
        While Not Condicao() And Now < Fim
            Application.DoEvents()
            System.Threading.Thread.Sleep(20)
        End While
        Return Condicao()
    End Function

    ''' <summary>Builds the window as the caller program does and runs its start (Iniciar).</summary>
    Protected Function Abrir(ByVal Cod As String, ByVal Tipo As String, ByVal Ano As Integer, ByVal Mes As Integer, Optional ByVal Tax As String = "") As frmSAFT
        Dim F As New frmSAFT(Ligacao(If(Cod = "CTB", "contabilidade", "gestao")), Cod, Tipo, Ano, Mes, Tax, 0, 0, 0, 0)
        Formularios.Add(F)
        Chamar(F, "Iniciar")
        Return F
    End Function

    Protected Shared Function Membro(ByVal Nome As String) As MemberInfo
        Return GetType(frmSAFT).GetMember(Nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)(0)
    End Function

    Protected Shared Function Campo(ByVal F As Object, ByVal Nome As String) As Object
        Dim M As MemberInfo = F.GetType().GetMember(Nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)(0)
        If TypeOf M Is PropertyInfo Then Return CType(M, PropertyInfo).GetValue(F)
        Return CType(M, FieldInfo).GetValue(F)
    End Function

    Protected Shared Sub Definir(ByVal F As Object, ByVal Nome As String, ByVal V As Object)
        Dim M As MemberInfo = F.GetType().GetMember(Nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance)(0)
        If TypeOf M Is PropertyInfo Then CType(M, PropertyInfo).SetValue(F, V) Else CType(M, FieldInfo).SetValue(F, V)
    End Sub

    ''' <summary>Calls a member of frmSAFT; ByRef arguments come back in Args.</summary>
    Protected Shared Function Chamar(ByVal F As Object, ByVal Nome As String, ByVal ParamArray Args() As Object) As Object
        Try
            Return GetType(frmSAFT).GetMethod(Nome, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(F, Args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Clicks a control as its Handles clause receives it.</summary>
    Protected Shared Sub Clicar(ByVal F As frmSAFT, ByVal Controlo As String)
        Dim C As Control = Campo(F, Controlo)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(C, {EventArgs.Empty})
    End Sub
End Class
