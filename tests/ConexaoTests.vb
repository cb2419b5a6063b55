Public Class ConexaoTests
    <Fact>
    Public Sub Conectar_usa_o_driver_instalado()
        Conecta()
        Assert.Equal("Driver={MySQL ODBC 5.3 Unicode Driver}", classMySQL.connectionStringDriver)
        Assert.Equal(1, classMySQL.GetEstadoConexao())
        Dim rs As New ADODB.Recordset
        Assert.True(classMySQL.Consultar("SELECT 'ção' AS texto, 1.5 AS valor", rs))
        Assert.Equal("ção", rs.Fields("TEXTO").Value)
        Assert.Equal(1.5D, rs.Fields("valor").Value)
    End Sub

    <Fact>
    Public Sub Consultar_mostra_o_erro_do_banco()
        Conecta()
        Dim rs As New ADODB.Recordset
        Dim ok As Boolean = True
        Dim textos = Mensagens(Sub() ok = classMySQL.Consultar("SELECT * FROM `nao_existe`", rs, True, False))
        Assert.False(ok)
        Assert.Equal(1146, classMySQL.dbConnection.Errors(0).NativeError)
        Assert.Contains("nao_existe' doesn't exist", Assert.Single(textos))
    End Sub
End Class
