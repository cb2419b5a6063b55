''' <summary>
''' The library's start: connects as a caller does, then makes a few of the calls that the programs
''' of the suite make, and prints what they return.
''' Use: Exemplo.exe host port database user password
''' </summary>
Module Program
    Function Main(ByVal args() As String) As Integer
        If args.Length < 5 Then
            Console.WriteLine("Uso: Exemplo.exe <servidor> <porta> <banco> <usuario> <senha>")
            Return 2
        End If
        classPrincipal.mySqlHostName = args(0)
        classPrincipal.mySqlPort = args(1)
        classPrincipal.mySqlDataBase = args(2)
        classPrincipal.mySqlUserName = args(3)
        classPrincipal.mySqlPassWord = args(4)

        Console.WriteLine("Driver ODBC: " & classMySQL.connectionStringDriver)
        If Not classMySQL.Conectar(args(0), CInt(args(1)), args(2), args(3), args(4)) Then
            Console.WriteLine("Falha ao conectar ao banco de dados " & args(2) & " em " & args(0) & ":" & args(1) & ".")
            Return 1
        End If

        classPrincipal.SetConfig("exemplo.ultima_execucao", "String", Now.ToString("dd/MM/yyyy HH:mm:ss"), "", "Última execução do exemplo")
        Console.WriteLine("exemplo.ultima_execucao = " & classPrincipal.GetConfig("exemplo.ultima_execucao", ""))
        Console.WriteLine("Data do servidor: " & classPrincipal.BuscarDataAtual(1))
        Console.WriteLine("1234,56 por extenso: " & classPrincipal.Extenso(1234.56))
        Console.WriteLine("CNPJ 11.222.333/0001-81 válido: " & classPrincipal.validaCnpj("11.222.333/0001-81"))
        classMySQL.Desconectar()
        Return 0
    End Function
End Module
