Imports Microsoft.Win32

''' <summary>Connections, queries, statements, transactions.</summary>
Public Class ConexaoTests

    ''' <summary>
    ''' Checks the connect and disconnect cycle on the library's one shared connection. A second
    ''' Desconectar on a closed connection is expected to return False. The test ends connected
    ''' again, so the tests after it still find the connection open; the tests run one at a time.
    ''' </summary>
    <Fact>
    Public Sub Conectar_usa_o_driver_instalado()
        Conecta()
        ' The driver part of the connection string is expected to name the same driver that
        ' Banco.Driver gives the tests' own ODBC session.
        Assert.Equal("Driver={MySQL ODBC 5.3 Unicode Driver}", classMySQL.connectionStringDriver)
        Assert.Equal(1, classMySQL.GetEstadoConexao())
        Assert.True(classMySQL.Desconectar())
        Assert.Equal(0, classMySQL.GetEstadoConexao())
        Assert.False(classMySQL.Desconectar())
        ' Conecta returns at once only while GetEstadoConexao is 1, so after the disconnect it
        ' fills the settings and connects again.
        Conecta()
        Assert.Equal(1, classMySQL.GetEstadoConexao())
    End Sub

    ''' <summary>
    ''' Deletes both MySQL driver values from the registry that RegKeyExists reads through
    ''' WshShell.RegRead. The test expects the driver lookup to find nothing and Conectar to fail.
    ''' The Finally writes the values back, because every later test needs the driver.
    ''' </summary>
    <Fact>
    Public Sub Sem_driver_registrado_nao_conecta()
        ' The key is opened writable (second argument True), because DeleteValue and SetValue
        ' below change its values.
        Dim chave As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers", True)
        Dim nomes As String() = {"MySQL ODBC 5.3 Unicode Driver", "MySQL ODBC 3.51 Driver"}
        ' Saved so that the Finally can restore the driver string, which is blanked below.
        Dim driver As String = classMySQL.connectionStringDriver
        Try
            For Each n In nomes
                chave.DeleteValue(n)
            Next
            ' With the value gone, RegRead throws a COMException; RegKeyExists is expected to
            ' report False rather than let that error escape.
            Assert.False(classPrincipal.RegKeyExists("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers\MySQL ODBC 5.3 Unicode Driver"))
            Assert.Equal("", classPrincipal.GetMySqlDriver())
            ' The driver string is blanked and the session closed, so Conectar has no driver
            ' string left over from the earlier connection.
            classMySQL.connectionStringDriver = ""
            classMySQL.Desconectar()
            Assert.False(classMySQL.Conectar(Host, 3306, Base, Usuario, Senha))
        Finally
            For Each n In nomes
                ' Each driver name is written back with the value "Installed", the form that
                ' entries under ODBC Drivers take.
                chave.SetValue(n, "Installed")
            Next
            classMySQL.connectionStringDriver = driver
        End Try
        ' After the restore, the lookup is expected to find the 5.3 Unicode driver again, and
        ' Conecta reopens the shared connection.
        Assert.Equal("Driver={MySQL ODBC 5.3 Unicode Driver}", classPrincipal.GetMySqlDriver())
        Conecta()
    End Sub

    ''' <summary>
    ''' Sends one column of each kind through an ADODB recordset: NULL, accented text, DECIMAL, DATE
    ''' and binary. It then reads back a row that Executar wrote.
    ''' </summary>
    <Fact>
    Public Sub Consultar_devolve_os_tipos_das_colunas()
        Conecta()
        Dim rs As New ADODB.Recordset
        Assert.True(classMySQL.Consultar("SELECT NULL AS nulo, 'Ação é útil' AS texto, CAST(1234.5 AS DECIMAL(10,2)) AS valor, DATE '2024-01-05' AS dia, X'0102FF' AS dados", rs))
        Assert.Equal(1, rs.RecordCount)
        ' The alias is nulo, but the lookup uses NULO, so field names are expected to match
        ' regardless of case.
        Assert.IsType(Of DBNull)(rs.Fields("NULO").Value)
        Assert.Equal("Ação é útil", rs.Fields(1).Value)
        Assert.IsType(Of Decimal)(rs.Fields("valor").Value)
        Assert.Equal(1234.5D, CDec(rs.Fields("valor").Value))
        Assert.Equal(New Date(2024, 1, 5), CDate(rs.Fields("dia").Value))
        Assert.Equal(New Byte() {1, 2, 255}, DirectCast(rs.Fields("dados").Value, Byte()))
        ' What Executar writes comes back the same.
        Assert.True(classMySQL.Executar("INSERT INTO rastreamento SET data = '2024-01-05 10:30:00', descricao = X'0102FF', login_usuario = 'João Ação', cod_usuario = NULL, versao = 'teste-ida-volta'"))
        rs = New ADODB.Recordset
        ' Nothing deletes the inserted row, so earlier runs leave rows with the same versao; ORDER
        ' BY id DESC LIMIT 1 reads the newest of them.
        Assert.True(classMySQL.Consultar("SELECT data, descricao, login_usuario, cod_usuario FROM rastreamento WHERE versao = 'teste-ida-volta' ORDER BY id DESC LIMIT 1", rs))
        Assert.Equal(New Date(2024, 1, 5, 10, 30, 0), CDate(rs.Fields("data").Value))
        Assert.Equal(New Byte() {1, 2, 255}, DirectCast(rs.Fields("descricao").Value, Byte()))
        Assert.Equal("João Ação", rs.Fields("login_usuario").Value)
        Assert.IsType(Of DBNull)(rs.Fields("cod_usuario").Value)
        ' Both bracketed prefixes are expected to be dropped, leaving only the server's own text.
        Assert.Equal("Table 'x' doesn't exist", classMySQL.FormatErrorMessage("[ma-3.1.15][10.11]Table 'x' doesn't exist"))
        ' A bracket that is never closed ends the message.
        Dim semFim = Threading.Tasks.Task.Run(Function() classMySQL.FormatErrorMessage("Erro [sem fim"))
        ' The call runs on a task with a five-second limit. If the unclosed bracket kept the
        ' method looping, the test would fail instead of hanging.
        Assert.True(semFim.Wait(5000))
        Assert.Equal("Erro ", semFim.Result)
        ' An error that is not ADO's (here no recordset) leaves Errors empty: False, not an exception.
        Assert.False(classMySQL.Consultar("SELECT 1", Nothing, False, False))
    End Sub

    ''' <summary>
    ''' With the message flag on, exactly one box carries the server's text, and Errors(0) holds
    ''' MySQL's native code 1146 for an unknown table. With the flag off, no box opens.
    ''' </summary>
    <Fact>
    Public Sub Consultar_mostra_o_erro_do_banco()
        Conecta()
        Dim rs As New ADODB.Recordset
        Dim ok As Boolean = True
        ' Mensagens closes the modal box from its watcher thread; otherwise the box would block
        ' this call.
        Dim textos = Mensagens(Sub() ok = classMySQL.Consultar("SELECT * FROM `nao_existe`", rs, True, False))
        Assert.False(ok)
        Assert.Equal(1146, classMySQL.dbConnection.Errors(0).NativeError)
        Assert.Contains("nao_existe' doesn't exist", Assert.Single(textos))
        ' Without the message nothing is shown.
        Assert.Empty(Mensagens(Sub() ok = classMySQL.Consultar("SELECT * FROM `nao_existe`", rs, False, False)))
    End Sub

    ''' <summary>
    ''' First case: the session is killed between two queries. The next Consultar is expected to run
    ''' on a new connection id and leave the retry counter at 0.
    ''' </summary>
    <Fact>
    Public Sub Consultar_reconecta_depois_de_perder_a_conexao()
        Conecta()
        Dim rs As New ADODB.Recordset
        Assert.True(classMySQL.Consultar("SELECT CONNECTION_ID() AS id", rs))
        Dim sessao = rs.Fields("id").Value
        ' Sql runs on Banco's separate ODBC session, so this kill ends the library's connection
        ' from outside it.
        Sql("KILL CONNECTION " & sessao)
        rs = New ADODB.Recordset
        Assert.True(classMySQL.Consultar("SELECT CONNECTION_ID() AS id", rs))
        Assert.NotEqual(sessao, rs.Fields("id").Value)
        Assert.Equal(0, classMySQL.pint_Contador_Tentativa_Conexao)
        ' A statement whose session is killed from the tests' own session while it runs comes back
        ' as a lost connection (2013) on every try, each resend included: it is resent three
        ' times, then the loss is reported.
        Const lento As String = "SELECT SLEEP(10) AS perde_a_conexao"
        ' Assigned inside the lambda, so it is declared out here to be read after Mensagens
        ' returns.
        Dim consulta As Threading.Tasks.Task(Of Boolean) = Nothing
        Dim textos = Mensagens(Sub()
                                   ' Runs on a pool thread, so this thread stays free to find and
                                   ' kill each session running the slow statement.
                                   consulta = Threading.Tasks.Task.Run(Function() classMySQL.Consultar(lento, New ADODB.Recordset, False, False))
                                   Dim relogio = Stopwatch.StartNew()
                                   ' Polls every 50 ms for at most 60 seconds. Each resend shows
                                   ' up in PROCESSLIST under a new id and is killed in turn. Rows
                                   ' already marked Killed are skipped.
                                   While Not consulta.Wait(50) AndAlso relogio.ElapsedMilliseconds < 60000
                                       ' The statement text goes in as a parameter, so its quotes
                                       ' need no escaping. ExecuteScalar gives Nothing while no
                                       ' session is running the statement.
                                       Dim id = Valor("SELECT ID FROM information_schema.PROCESSLIST WHERE INFO = ? AND COMMAND <> 'Killed'", lento)
                                       If id IsNot Nothing Then Sql("KILL CONNECTION " & id)
                                   End While
                               End Sub)
        ' If the 60-second limit ran out first, the task is still running and this assertion
        ' fails.
        Assert.True(consulta.IsCompleted)
        ' That path's Application.Exit leaves a quit message, which would close the next message box at once.
        Application.DoEvents()
        Assert.False(consulta.Result)
        ' After three resends that all failed, the counter is expected to stay at 3, unlike the 0
        ' left by the quiet reconnect above.
        Assert.Equal(3, classMySQL.pint_Contador_Tentativa_Conexao)
        Assert.StartsWith("A conexão com o banco de dados MySQL foi perdida!", Assert.Single(textos))
        ' Closed and reopened, so the tests that follow start from a fresh session.
        classMySQL.Desconectar()
        Conecta()
    End Sub

    ''' <summary>
    ''' Rows 9901 to 9903 are cleared first, so a rerun starts from the same state. The DELETE
    ''' through Executar must report exactly the two rows inserted.
    ''' </summary>
    <Fact>
    Public Sub Executar_conta_os_registros_e_registra_o_erro()
        Conecta()
        Sql("DELETE FROM regional WHERE id BETWEEN 9901 AND 9903")
        Sql("INSERT INTO regional (id, descricao) VALUES (9901, ?), (9902, ?)", "A", "B")
        Dim afetados As Integer
        Assert.True(classMySQL.Executar("DELETE FROM regional WHERE id BETWEEN 9901 AND 9903", False, False, afetados))
        Assert.Equal(2, afetados)

        Dim ok As Boolean = True
        Dim textos = Mensagens(Sub() ok = classMySQL.Executar("INSERT INTO nao_existe SET x = 1"))
        Assert.False(ok)
        Assert.Contains("doesn't exist", Assert.Single(textos))
        ' The failed statement is expected to be logged in the erro table; the newest row is read
        ' on the tests' own session.
        Assert.Equal("INSERT INTO nao_existe SET x = 1", Valor("SELECT `sql` FROM erro ORDER BY id DESC LIMIT 1"))
    End Sub

    <Fact>
    Public Sub Transacao_confirma_e_desfaz()
        Conecta()
        Sql("DELETE FROM regional WHERE id IN (9904, 9905)")
        Assert.True(classMySQL.StartTransaction())
        classMySQL.Executar("INSERT INTO regional SET id = 9904, descricao = 'desfeita'")
        Assert.True(classMySQL.Rollback())
        Assert.True(classMySQL.StartTransaction())
        classMySQL.Executar("INSERT INTO regional SET id = 9905, descricao = 'confirmada'")
        ' The tests' session is separate, so it cannot see the uncommitted row; 0 shows that the
        ' insert is still inside the transaction.
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM regional WHERE id = 9905")))
        Assert.True(classMySQL.Commit())
        ' 9904 was inserted in the rolled-back transaction, so it must stay absent after the
        ' commit.
        Assert.Equal(0, CInt(Valor("SELECT COUNT(*) FROM regional WHERE id = 9904")))
        Assert.Equal(1, CInt(Valor("SELECT COUNT(*) FROM regional WHERE id = 9905")))
        ' With the connection closed each statement fails: False, after its message (and the
        ' message of the error log's own insert, which is not logged again).
        classMySQL.Desconectar()
        Dim resultados As Boolean() = Nothing
        ' The three calls run on a task with a 30-second limit, so a call that hangs fails the
        ' test instead of blocking it.
        Dim textos = Mensagens(Sub() Assert.True(Threading.Tasks.Task.Run(Sub() resultados = {classMySQL.StartTransaction(), classMySQL.Commit(), classMySQL.Rollback()}).Wait(30000)))
        ' Reconnects before the assertions, so a failure here still leaves an open connection for
        ' later tests.
        Conecta()
        Assert.Equal({False, False, False}, resultados)
        ' 6 is two boxes for each of the three calls.
        Assert.Equal(6, textos.Count)
    End Sub

    <Fact>
    Public Sub Event_scheduler_liga_e_desliga()
        Conecta()
        ' Set ON, then OFF, with a read after each setting; the scheduler is left OFF.
        classMySQL.Set_Status_Event_Scheduler("ON")
        Assert.True(classMySQL.Get_Status_Event_Scheduler())
        classMySQL.Set_Status_Event_Scheduler("OFF")
        Assert.False(classMySQL.Get_Status_Event_Scheduler())
    End Sub

    <Fact>
    Public Sub Conexoes_de_atualizacao_e_do_faturamento()
        Conecta()
        Assert.True(classMySQL.ConectarBancoUpdate(Host, 3306, Base, Usuario, Senha))
        ' 1 is ADO's open state; the update connection is closed again right after the check.
        Assert.Equal(1, classMySQL.dbConnectionUpdate.State)
        classMySQL.dbConnectionUpdate.Close()

        Assert.True(classMySQL.ConectarFatwin(Host, 3306, "fatwin", Usuario, Senha))
        ' REPLACE INTO lets reruns write the same setting again. The accented value checks that
        ' text survives the round trip through the fatwin connection.
        Assert.True(classMySQL.ExecutarFatwin("REPLACE INTO configuracoes SET nome = 'teste.fatwin', valor = 'Ação'"))
        Dim rs As New ADODB.Recordset
        Assert.True(classMySQL.ConsultarFatwin("SELECT valor FROM configuracoes WHERE nome = 'teste.fatwin'", rs))
        Assert.Equal("Ação", rs.Fields("valor").Value)
        Assert.True(classMySQL.DesconectarFatwin())
        ' As with Desconectar, a second disconnect of an already closed connection is expected to
        ' return False.
        Assert.False(classMySQL.DesconectarFatwin())
    End Sub

    <Fact>
    Public Sub ConectarDbf_chega_ao_OleDb_que_o_Mono_nao_tem()
        ' The finalizer of an OleDb object ends a Mono process, so the call runs in a process of its own.
        Dim pasta As String = AppDomain.CurrentDomain.BaseDirectory
        ' Mono's csharp shell runs the call with both assemblies referenced. The test then
        ' searches the combined output for the exception text and the stack frames.
        Dim info As New ProcessStartInfo("csharp", "-r:""" & Path.Combine(pasta, "ADODB.dll") & """ -r:""" & Path.Combine(pasta, "Modulos.dll") & """ -e ""Modulos.classMySQL.ConectarDbf();""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p As Process = Process.Start(info)
            ' Both streams are read to their end before WaitForExit, so all of the output is
            ' captured.
            Dim saida As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
            p.WaitForExit()
            Assert.Contains("OleDb is not implemented", saida)
            Assert.Contains("System.Data.OleDb.OleDbConnection..ctor", saida)
            Assert.Contains("Modulos.classMySQL.ConectarDbf", saida)
        End Using
    End Sub
End Class
