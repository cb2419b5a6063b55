Imports System.Net.Sockets
Imports Microsoft.Win32

''' <summary>
''' Servers and an installed client that these machines don't have, reached
''' on this machine only (SMTP, HTTP and FTP servers from Debian's Python packages; the local MariaDB
''' through an ODBC driver named by the caller; keys written into Mono's registry).
''' </summary>
Public Class ServidoresTests

    ''' <summary>A server that a test starts, listening on 127.0.0.1.</summary>
    Private NotInheritable Class Servidor
        Implements IDisposable
        ''' <summary>
        ''' The process is kept so that Dispose can stop it.
        ''' </summary>
        Private ReadOnly processo As Process

        Public Sub New(ByVal porta As Integer, ByVal argumentos As String)
            ' python3 is started directly, without a shell, with the module and its options as
            ' arguments.
            processo = Process.Start(New ProcessStartInfo("/usr/bin/python3", argumentos) With {.UseShellExecute = False})
            ' The loop polls up to 100 times, 100 ms apart, so about 10 seconds in all. The first
            ' successful connection proves the port is listening and returns at once.
            For i As Integer = 1 To 100
                Try
                    Using c As New TcpClient("127.0.0.1", porta)
                        Return
                    End Using
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            ' The arguments name the server that never became reachable.
            Throw New TimeoutException(argumentos)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kill and then WaitForExit, so the port is free before the next server uses it.
            processo.Kill()
            processo.WaitForExit()
        End Sub
    End Class

    Private Shared Function Pasta() As String
        ' Each call makes a new, unique folder under the temp path; format "N" gives the GUID as
        ' 32 hex digits without hyphens.
        Dim p = Path.Combine(Path.GetTempPath(), "modulos-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(p)
        Return p
    End Function

    <Fact>
    Public Sub EnviarEmail_pelo_servidor_configurado()
        Conecta()
        ' Removing every email.* setting makes the first send fail before any connection is tried.
        Sql("DELETE FROM configuracoes WHERE nome LIKE 'email.%'")
        ' EnviarEmail returns an empty string on success, otherwise a message.
        Assert.StartsWith("Endereço SMTP não configurado", classPrincipal.EnviarEmail({"ana@cliente.example"}, "", "<p>oi</p>", "Fatura", {}))
        classPrincipal.SetConfig("email.ServidorSMTP", "String", "127.0.0.1")
        classPrincipal.SetConfig("email.Endereco", "String", "faturamento@empresa.example")
        ' The Mailbox handler stores each received message as a maildir file under this folder, in
        ' its new subfolder.
        Dim caixa = Path.Combine(Pasta(), "caixa")
        Dim anexo = Path.Combine(Pasta(), "fatura.txt")
        File.WriteAllText(anexo, "conteudo da fatura")
        Using servidor As New Servidor(587, "-m aiosmtpd -n -l 127.0.0.1:587 -c aiosmtpd.handlers.Mailbox " & caixa)
            ' The Nothing among the recipients must be skipped rather than make the send fail.
            Assert.Equal("", classPrincipal.EnviarEmail({"ana@cliente.example", Nothing}, anexo, "<p>Fatura de marco</p>", "Fatura 03/2031", {"rui@cliente.example"}))
            ' A malformed copy address sends nothing and says so.
            Assert.StartsWith("Problemas ao enviar email", classPrincipal.EnviarEmail({"ana@cliente.example"}, "", "<p>oi</p>", "Cópia", {"sem arroba", "rui@cliente.example"}))
            ' Credentials go only over SSL, which this server doesn't offer.
            classPrincipal.SetConfig("email.autenticacao", "String", "S")
            classPrincipal.SetConfig("email.Usuario", "String", "faturamento")
            classPrincipal.SetConfig("email.Senha", "String", "segredo")
            Assert.StartsWith("Problemas ao enviar email", classPrincipal.EnviarEmail({"ana@cliente.example"}, "", "<p>oi</p>", "Com senha", {}))
        End Using
        ' Single requires exactly one delivered message, so both failed sends must have delivered
        ' nothing.
        Dim mensagem = File.ReadAllText(Directory.GetFiles(Path.Combine(caixa, "new")).Single())
        Assert.Contains("To: ana@cliente.example", mensagem)
        Assert.Contains("Cc: rui@cliente.example", mensagem)
        Assert.Contains("From: faturamento@empresa.example", mensagem)
        Assert.Contains("Subject: Fatura 03/2031", mensagem)
        ' The envelope holds the To and Cc addresses plus a third one that the test never passes,
        ' so EnviarEmail adds it itself.
        Assert.Contains("X-RcptTo: ana@cliente.example, rui@cliente.example, helpdesk@drarorix.example", mensagem)
        Assert.Contains("text/html", mensagem)
        Assert.Contains("<p>Fatura de marco</p>", mensagem)
        Assert.Contains("fatura.txt", mensagem)
        ' The attachment travels base64-encoded, so its encoded bytes must appear in the raw
        ' message.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("conteudo da fatura")), mensagem)
    End Sub

    <Fact>
    Public Sub DownloadFile_copia_e_mostra_o_progresso()
        Dim origem = Pasta()
        ' The seeded Random fills 100000 bytes (indexes 0 to 99999) with the same content on every
        ' run.
        Dim bytes(99999) As Byte
        Call New Random(7).NextBytes(bytes)
        File.WriteAllBytes(Path.Combine(origem, "setup.bin"), bytes)
        Dim destino = Path.Combine(Pasta(), "setup.bin")
        ' Using disposes the server, the progress bar and both labels, even when an assertion
        ' fails.
        Using servidor As New Servidor(8731, "-m http.server 8731 --bind 127.0.0.1 --directory " & origem), barra As New ProgressBar, arquivo As New Label, progresso As New Label
            Assert.Equal("", classPrincipal.DownloadFile("http://127.0.0.1:8731/setup.bin", destino, barra, arquivo, progresso))
            Assert.Equal(bytes, File.ReadAllBytes(destino))
            ' The bar's value equals the bytes received.
            Assert.Equal(100000, barra.Value)
            Assert.Equal("Baixando arquivo 'http://127.0.0.1:8731/setup.bin'...", arquivo.Text)
            ' The counts use a dot as the thousands separator.
            Assert.Equal("Progresso: 100.000 de 100.000 bytes.", progresso.Text)
            ' Without controls, the call still returns an error text that contains the HTTP
            ' status.
            Assert.Contains("404", classPrincipal.DownloadFile("http://127.0.0.1:8731/nao_ha.bin", destino))
        End Using
        ' A response without Content-Length is read to its end.
        Dim script = Path.Combine(origem, "servidor.py")
        ' This handler sends status 200 and the body with no Content-Length header.
        ' BaseHTTPRequestHandler answers as HTTP/1.0 and closes the connection afterwards, so only
        ' the close marks the end of the body.
        File.WriteAllText(script, "import http.server as h" & vbLf & "class H(h.BaseHTTPRequestHandler):" & vbLf &
                          "    def do_GET(self):" & vbLf & "        self.send_response(200); self.end_headers(); self.wfile.write(open('" & Path.Combine(origem, "setup.bin") & "', 'rb').read())" & vbLf &
                          "h.HTTPServer(('127.0.0.1', 8732), H).serve_forever()" & vbLf)
        ' The script path is passed to python3 as its arguments.
        Using servidor As New Servidor(8732, script)
            Assert.Equal("", classPrincipal.DownloadFile("http://127.0.0.1:8732/setup.bin", destino))
            Assert.Equal(bytes, File.ReadAllBytes(destino))
        End Using
    End Sub

    <Fact>
    Public Sub Upload_por_FTP()
        Dim raiz = Pasta()
        Dim arquivo = Path.Combine(Pasta(), "remessa.txt")
        ' The CRLF line ending and the byte comparison below show that the file arrives
        ' unconverted.
        File.WriteAllText(arquivo, "remessa 001" & vbCrLf & "fim")
        Dim ftp As New classFTP
        ' The options give the user write permission (-w), its name and password, and the folder
        ' served as its root.
        Using servidor As New Servidor(2121, "-m pyftpdlib -i 127.0.0.1 -p 2121 -w -u envio -P segredo -d " & raiz)
            ' The host and port are passed as one "host:port" string.
            Assert.True(ftp.uploadArquivo("127.0.0.1:2121", "envio", "segredo", arquivo, "remessa.txt"))
            Assert.Equal(File.ReadAllBytes(arquivo), File.ReadAllBytes(Path.Combine(raiz, "remessa.txt")))
            Dim ok As Boolean = False
            ' A file that another handle holds open for reading is sent as well.
            Using aberto As New FileStream(arquivo, FileMode.Open, FileAccess.Read, FileShare.Read)
                Assert.Empty(Mensagens(Sub() ok = ftp.uploadArquivo("127.0.0.1:2121", "envio", "segredo", arquivo, "aberto.txt")))
            End Using
            Assert.True(ok)
            ' A wrong password returns False and produces exactly one message, naming the remote
            ' file.
            Dim textos = Mensagens(Sub() ok = ftp.uploadArquivo("127.0.0.1:2121", "envio", "errada", arquivo, "outra.txt"))
            Assert.False(ok)
            Assert.Equal("Arquivo outra.txt não enviado!", Assert.Single(textos))
        End Using
    End Sub

    <Fact>
    Public Sub Conexao_Oracle_por_um_driver_ODBC()
        Conecta()
        ' Driver, Host, Usuario and Senha are stored as the oracle.* settings.
        ' Inicializa_Dados_Conexao_Oracle then loads them into the classPrincipal fields checked
        ' below.
        classPrincipal.SetConfig("oracle.driver", "String", Driver)
        classPrincipal.SetConfig("oracle.tns", "String", Host)
        classPrincipal.SetConfig("oracle.user", "String", Usuario)
        classPrincipal.SetConfig("oracle.pass", "String", Senha)
        classMySQL.Inicializa_Dados_Conexao_Oracle()
        Assert.Equal(Driver, classPrincipal.gstrOracleDriver)
        Assert.Equal(Usuario, classPrincipal.gstrOracleUser)
        ' The row is inserted through the normal connection; the ODBC driver reaches that same
        ' local MariaDB, so the connection reads it from modulos.regional.
        Sql("REPLACE INTO regional (id, descricao) VALUES (9801, 'Oracle')")

        Assert.True(classMySQL.ConectarOracle(classPrincipal.gstrOracleDriver, classPrincipal.gstrOracleTns, classPrincipal.gstrOracleUser, classPrincipal.gstrOraclePass))
        Dim rs As New ADODB.Recordset
        Assert.True(classMySQL.ConsultarOracle("SELECT descricao FROM modulos.regional WHERE id = 9801", rs, True, True))
        Assert.Equal("Oracle", rs.Fields("descricao").Value)
        Assert.True(classMySQL.ExecutarOracle("UPDATE modulos.regional SET descricao = 'Alterada' WHERE id = 9801"))
        rs = New ADODB.Recordset
        Assert.True(classMySQL.ConsultarOracle("SELECT descricao FROM modulos.regional WHERE id = 9801", rs))
        Assert.Equal("Alterada", rs.Fields("descricao").Value)
        ' A blank query returns False.
        Assert.False(classMySQL.ConsultarOracle("  ", New ADODB.Recordset))
        Assert.True(classMySQL.DesconectarOracle())
        ' In ADO, state 0 means the connection is closed.
        Assert.Equal(0, classMySQL.dbConnectionOracle.State)

        Dim ok As Boolean = True
        ' An OLE DB provider that is not installed gives False and a single message carrying the
        ' provider error.
        Dim textos = Mensagens(Sub() ok = classMySQL.ConectarOracle("OraOLEDB.Oracle", "ORCL", "scott", "tiger"))
        Assert.False(ok)
        Assert.Contains("Provider cannot be found", Assert.Single(textos))
    End Sub

    <Fact>
    Public Sub Cliente_Oracle_pelo_registro()
        ' This folder acts as ORACLE_HOME, with TNSNAMES.ORA at its usual relative path.
        Dim casa = Pasta()
        Directory.CreateDirectory(Path.Combine(casa, "NETWORK", "ADMIN"))
        ' Three entries are written in different layouts: the name on its own line, a dotted name,
        ' and no spaces at all. The comment line must not count as a name.
        File.WriteAllText(Path.Combine(casa, "NETWORK", "ADMIN", "TNSNAMES.ORA"),
                          "# tnsnames.ora" & vbLf & "ORCL =" & vbLf & "  (DESCRIPTION = (ADDRESS = (HOST = 127.0.0.1)(PORT = 1521)))" & vbLf &
                          "PROD.EMPRESA = (DESCRIPTION = (ADDRESS = (HOST = 127.0.0.1)(PORT = 1522)))" & vbLf &
                          "TESTE=(DESCRIPTION=(ADDRESS=(HOST=127.0.0.1)(PORT=1523)))" & vbLf)
        ' The key is opened writable so the driver value can be added here and removed in Finally.
        Dim drivers As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers", True)
        Try
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ORACLE\KEY_OraClient11g_home1", "ORACLE_HOME", casa)
            Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Classes\OraOLEDB.Oracle\CLSID", "", "{3F63C36E-51A3-11D2-BB7D-00C04FA30080}")
            drivers.SetValue("Microsoft ODBC for Oracle", "Installed")
            ' With no argument, the ODBC driver name is returned. With True, the OLE DB provider
            ' whose CLSID key exists is returned.
            Assert.Equal("Microsoft ODBC for Oracle", classPrincipal.GetOracleDriver())
            Assert.Equal("OraOLEDB.Oracle", classPrincipal.GetOracleDriver(True))
            Assert.Equal(casa, classPrincipal.GetOracleHome())
            ' The path is built with backslashes, whatever the platform.
            Assert.Equal(casa & "\NETWORK\ADMIN\TNSNAMES.ORA", classPrincipal.GetTNSNAMESORACaminho())
            Dim nomes = New classPrincipal().LoadTNSNames()
            ' The list starts with an empty entry, followed by the names in file order.
            Assert.Equal({"", "ORCL", "PROD.EMPRESA", "TESTE"}, nomes.Cast(Of String)().ToArray())
        Finally
            ' Cleanup runs in Finally; with the False arguments, missing keys or values raise no
            ' error.
            drivers.DeleteValue("Microsoft ODBC for Oracle", False)
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\ORACLE", False)
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Classes\OraOLEDB.Oracle", False)
        End Try
    End Sub
End Class
