Imports System.Data.Odbc
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the library connected as a caller connects it (to the database that
''' stubs/setup made), a second ODBC session that inserts each test's data with parameters, and
''' the closing of the message boxes that a call opens.
''' </summary>
Public Module Banco
    Public ReadOnly Host As String = If(Environment.GetEnvironmentVariable("MODULOS_HOST"), "localhost")
    Public ReadOnly Base As String = "modulos"
    Public Const Usuario As String = "modulos"
    Public Const Senha As String = "modulos"
    Public Const Driver As String = "MySQL ODBC 5.3 Unicode Driver"
    Private odbc As OdbcConnection

    ''' <summary>Fills classPrincipal's connection settings and connects, once.</summary>
    Public Sub Conecta()
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
        If classMySQL.GetEstadoConexao() = 1 Then Return
        classPrincipal.mySqlHostName = Host
        classPrincipal.mySqlPort = "3306"
        classPrincipal.mySqlDataBase = Base
        classPrincipal.mySqlUserName = Usuario
        classPrincipal.mySqlPassWord = Senha
        Assert.True(classMySQL.Conectar(Host, 3306, Base, Usuario, Senha))
    End Sub

    ''' <summary>Runs a statement with parameters (?) on the tests' own session.</summary>
    Public Function Sql(ByVal comando As String, ParamArray valores() As Object) As Integer
        Using cmd = NovoComando(comando, valores)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The first column of the first row of a query on the tests' own session.</summary>
    Public Function Valor(ByVal comando As String, ParamArray valores() As Object) As Object
        Using cmd = NovoComando(comando, valores)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Function NovoComando(ByVal comando As String, ByVal valores() As Object) As OdbcCommand
        If odbc Is Nothing Then
            odbc = New OdbcConnection("Driver={" & Driver & "};Server=" & Host & ";Port=3306;Database=" & Base & ";User=" & Usuario & ";Password=" & Senha & ";")
            odbc.Open()
        End If
        Dim cmd As New OdbcCommand(comando, odbc)
        For Each v In valores
            cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count, If(v, DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>Runs the action, closing each message box that it opens; returns their texts.</summary>
    Public Function Mensagens(ByVal acao As Action) As List(Of String)
        Dim textos As New List(Of String)
        Dim campo As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim fim As Boolean = False
        Dim vigia As New Threading.Thread(Sub()
                                               While Not fim
                                                   Threading.Thread.Sleep(100)
                                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                                       If f.GetType() Is campo.DeclaringType AndAlso f.Visible Then
                                                           SyncLock textos
                                                               textos.Add(CStr(campo.GetValue(f)))
                                                           End SyncLock
                                                           f.BeginInvoke(New Action(Sub() f.DialogResult = DialogResult.OK))
                                                           Threading.Thread.Sleep(300)
                                                       End If
                                                   Next
                                               End While
                                           End Sub) With {.IsBackground = True}
        vigia.Start()
        Try
            acao()
        Finally
            fim = True
            vigia.Join()
        End Try
        Return textos
    End Function
End Module
