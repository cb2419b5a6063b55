' Two shared routines work against the billing database named by strBD_FatWin: one appends a
' message to a unit's history and one reads a configuration value. Each first asks
' VerificaSeExisteTabela which table layout exists and builds SQL for the older or the newer
' layout. Text values placed into SQL have backslashes doubled and quotes escaped. Queries run
' through Consultar and updates through Executar.
Imports Modulos.classPrincipal
Imports ADODB

Public Class classFatWin

    ''' <summary>
    ''' Atualiza o campo de historico da UC no bd do FatWin.
    ''' </summary>
    ''' <param name="id_uc">int com id_uc</param>
    ''' <remarks></remarks>
    Public Shared Sub FW_AtualizaHistoricoUnidade(ByVal id_uc As Long, ByVal astrMensagem As String)
        Dim strSQL As String = ""
        Dim MysqlRS_FW As New Recordset
        Dim strGrupo As String = ""        'Grupo a que pertence a unidade
        Dim strZona As String = ""
        Dim strLivro As String = ""
        Dim strConta As String = ""

        ' id_uc is a Long, so it is concatenated without quoting.
        If Consultar("SELECT `zlc`, `grupo` FROM `uc` WHERE `id` = " & id_uc & " ", MysqlRS_FW, True, True) Then
            If MysqlRS_FW.RecordCount > 0 Then
                strGrupo = MysqlRS_FW.Fields("grupo").Value.ToString
                ' zlc is split by position: the first 3 characters are the zone, characters 4–5
                ' the book and the last 6 the account. For example, "ABCDEFGHIJK" gives "ABC",
                ' "DE" and "FGHIJK".
                strZona = Left(MysqlRS_FW.Fields("zlc").Value, 3)
                strLivro = Mid(MysqlRS_FW.Fields("zlc").Value, 4, 2)
                strConta = Right(MysqlRS_FW.Fields("zlc").Value, 6)
            Else
                ' strSQL is still empty at this point, so the log carries no query text.
                GravaErro("[FW_ATUALIZARHISTORICOUNIDADE] Não encontrado dados para atualização do Fatwin. ID UC: " & id_uc, strSQL)
                MysqlRS_FW.Close()
                Exit Sub
            End If
            MysqlRS_FW.Close()
        Else
            ' A failed lookup (already shown and logged by Consultar) updates nothing.
            Exit Sub
        End If

        ' A message that already starts with "[" is kept as is. Any other message gets a
        ' "[dd/MM/yyyy HH:mm]: " prefix built from BuscaDataHoraAtual.
        If Left(astrMensagem, 1) <> "[" Then
            astrMensagem = "[" & Format(BuscaDataHoraAtual, "dd/MM/yyyy HH:mm") & "]: " & astrMensagem
        End If

        ' Without uc_faturamento, the per-group table named "unid" plus the lowercased group is
        ' updated, so group "A1" targets unida1.
        If Not (VerificaSeExisteTabela("uc_faturamento", strBD_FatWin)) Then
            strSQL = "UPDATE `" & strBD_FatWin & "`.`unid" & LCase(strGrupo).Replace("`", "") & "` "
            ' Existing history is kept, with null treated as empty. A CR LF separator is added
            ' only when that history has non-blank text. The message is then appended, with both
            ' parts converted to latin1.
            strSQL = strSQL & "SET `historico` = CONCAT(IFNULL(`historico`, ''), IF(`historico` IS NULL OR LENGTH(TRIM(`historico`)) = 0, '', CONVERT(""\r\n"" USING latin1)), CONVERT('" & SetStringMySql(astrMensagem, False) & "' USING latin1)) "
        Else
            strSQL = "UPDATE `" & strBD_FatWin & "`.`uc_faturamento` "
            strSQL = strSQL & "SET `historico` = CONCAT(IFNULL(`historico`, ''), IF(`historico` IS NULL OR LENGTH(TRIM(IFNULL(`historico`,''))) = 0, '', CONVERT(""\r\n"" USING latin1)), CONVERT('" & SetStringMySql(astrMensagem, False) & "' USING latin1)) "
        End If

        ' The target row is chosen by the zone, book and account taken from zlc.
        strSQL = strSQL & " WHERE `zona`= '" & Replace(Replace(strZona, "\", "\\"), "'", "\'") & "' AND `livro` = '" & Replace(Replace(strLivro, "\", "\\"), "'", "\'") & "' AND `conta` = '" & Replace(Replace(strConta, "\", "\\"), "'", "\'") & "'"

        Executar(strSQL, True, True, 0)
    End Sub

    ''' <summary>
    ''' Consulta um valor de configuração na config do FatWin.
    ''' </summary>
    ''' <param name="astrParametro">string com o nome (nomepar) do parâmetro</param>
    ''' <returns>string com o valor do parâmetro ou -1 se parâmetro não existir</returns>
    ''' <remarks></remarks>
    Public Shared Function FW_GetConfig(ByVal astrParametro As String) As String

        Dim strRetorno As String = ""
        Dim bolTabelaConfigNova As Boolean = False

        Try


            Dim strConsultaFW As String
            Dim MysqlRS_FW As New Recordset

            ' The presence of configuracoes selects the newer columns nome/valor. Its absence
            ' selects the older config table with nomepar/valorPar.
            bolTabelaConfigNova = VerificaSeExisteTabela("configuracoes", strBD_FatWin)

            If Not bolTabelaConfigNova Then
                strConsultaFW = "SELECT * "
                strConsultaFW = strConsultaFW + "  FROM " & strBD_FatWin & ".`config` "
                strConsultaFW = strConsultaFW + " WHERE `nomepar` = '" & Replace(Replace(astrParametro, "\", "\\"), "'", "\'") & "';"
            Else
                strConsultaFW = "SELECT * "
                strConsultaFW = strConsultaFW + "  FROM " & strBD_FatWin & ".`configuracoes` "
                strConsultaFW = strConsultaFW + " WHERE `nome` = '" & Replace(Replace(astrParametro, "\", "\\"), "'", "\'") & "';"
            End If

            If Consultar(strConsultaFW, MysqlRS_FW, True, True) Then
                With MysqlRS_FW
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        ' Exactly one row returns the trimmed value, with null giving "". Zero or
                        ' several rows give "-1". A failed query, a closed recordset or an
                        ' exception returns "".
                        If .RecordCount = 1 Then
                            If Not bolTabelaConfigNova Then
                                strRetorno = Trim(IIf(IsDBNull(MysqlRS_FW.Fields("valorPar").Value), "", MysqlRS_FW.Fields("valorPar").Value))
                            Else
                                strRetorno = Trim(IIf(IsDBNull(MysqlRS_FW.Fields("valor").Value), "", MysqlRS_FW.Fields("valor").Value))
                            End If
                        Else
                            strRetorno = "-1" 'parametro inexiste
                        End If
                        .Close()
                    End If
                End With
            End If
            Return strRetorno
        Catch ex As Exception
            Return strRetorno
        End Try
    End Function

End Class
