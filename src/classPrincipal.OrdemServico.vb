Partial Public Class classPrincipal

    ''' <summary>
    ''' Abre uma nova Ordem de Serviço
    ''' </summary>
    ''' <param name="protocolo">Protocolo da OS</param>
    ''' <param name="id_consumidor">ID do Consumidor</param>
    ''' <param name="codigo_class_comercial">ID da Classificação Comercial</param>
    ''' <param name="solicitante">Nome do solicitante da OS</param>
    ''' <param name="historico">Histórico inicial da OS</param>
    ''' <param name="id_uc">Id da Unidade Consumidora</param>
    ''' <param name="ti">Local da unidade (Rural/Urbana)</param>
    ''' <param name="kw">Carga Instalada</param>
    ''' <param name="tipo_fase">MONOFÁSICO, BIFÁSICO OU TRIFÁSICO</param>
    ''' <param name="id_motivo">Id do Motivo</param>
    ''' <param name="descricao_motivo">Descrição do Motivo</param>
    ''' <param name="pIdSubParent">Id do Sub-Protocolo pai (default 0)</param>
    ''' <param name="pPrazo">Caso seja uma OS "GERAL" abre-se com todos os prazos rurais, urbanos ou grupo A dependendo da classificação selecionada
    ''' linha a linha. Caso seja uma OS de religação seleciona-se manualmente</param>
    ''' <param name="pIdPostoAtendimento">Id do Posto de Atendimento (default 1)</param>
    ''' <param name="pDsPostoAtendimento">Descrição do Posto de Atendiemnto (default Padrão)</param>
    ''' <param name="pObservacao">Observação da OS (default "")</param>
    ''' <returns>Número do Sub-Protocolo</returns>
    ''' <remarks></remarks>
    Public Shared Function AbrirOS(ByVal protocolo As String, ByVal id_consumidor As Integer, ByVal codigo_class_comercial As String,
                                   ByVal solicitante As String, ByVal historico As String, Optional ByVal id_uc As Integer = 0,
                                   Optional ByVal ti As String = "", Optional ByVal kw As Double = 0.0, Optional ByVal tipo_fase As String = "",
                                   Optional ByVal id_motivo As Integer = 0, Optional ByVal descricao_motivo As String = "",
                                   Optional ByVal pIdSubParent As Integer = 0,
                                   Optional ByVal pPrazo As Double = 0.0, Optional ByVal pIdPostoAtendimento As Integer = 1,
                                   Optional ByVal pDsPostoAtendimento As String = "Padrão", Optional ByVal pObservacao As String = "") As Integer

        Dim strSql As String
        Dim rst As New ADODB.Recordset
        Dim rstMedidor As New ADODB.Recordset
        Dim sub_protocolo As Integer
        Dim Id_medidor As Double = 0
        Dim grupo As String = "B"
        ' The class code is escaped once here and reused in every lookup below and in the code
        ' column of the order.
        Dim codClassSql As String = SetStringMySql(codigo_class_comercial, False)

        If id_uc > 0 Then
            Id_medidor = GetValorCampoTabela("`id_medidor`", "`uc`", "`id` = " & id_uc, 0, True, "")
        End If

        'Buscar o maior sub-protocolo dessa OS
        strSql = "SELECT MAX(`id_sub`) + 1 AS `sub` "
        strSql += "FROM `os` "
        strSql += "WHERE `id` = '" & SetStringMySql(protocolo, False) & "' "

        If classMySQL.Consultar(strSql, rst, True, True) Then
            If rst.RecordCount > 0 Then
                If Not IsDBNull(rst.Fields("sub").Value) Then
                    sub_protocolo = rst.Fields("sub").Value
                Else
                    sub_protocolo = 1
                End If
            End If
        End If

        strSql = "INSERT INTO `os` SET "
        strSql += "`id` = '" & SetStringMySql(protocolo, False) & "', "
        strSql += "`id_sub` = " & sub_protocolo & ", "
        If pIdSubParent <> 0 Then
            strSql += "`id_sub_parent` = " & pIdSubParent & ", "
        End If
        strSql += "`data` = CURRENT_TIMESTAMP(), "
        ' With a consumer unit only the consumer is stored. Without one, the same id is also
        ' written as the complainant.
        If id_uc > 0 Then
            strSql += "`id_consumidor` = " & id_consumidor & ", "
        Else
            strSql += "`id_consumidor` = " & id_consumidor & ", "
            strSql += "`id_reclamante` = " & id_consumidor & ", "
        End If
        If id_uc = 0 Then
            strSql += "`id_uc` = NULL, "
        Else
            strSql += "`id_uc` = " & id_uc & ", "
        End If

        ' The class description is copied into the order, so later edits to
        ' classificacao_comercial do not change this order.
        strSql += "`id_class_comercial` = '" & codClassSql & "', "
        strSql += "`descr_class_comercial` = (SELECT `descricao` FROM `classificacao_comercial` WHERE `id` = '" & codClassSql & "'), "
        'U/R
        If ti = "" Then
            strSql += "`ti` = 'U', "
            ' The deadline may come back with a comma decimal separator. The comma is swapped for
            ' a dot so MySQL reads it as a number, for example 2,5 becomes 2.5.
            strSql += "`prazo` = " & Replace(GetValorCampoTabela("`prazo_urbano`", "`classificacao_comercial`", "`id` = '" & codClassSql & "'", "0", True, ""), ",", ".") & ", "
        Else
            strSql += "`ti` = '" & SetStringMySql(ti, False) & "', "

            'VAMOS BUSCAR O PRAZO NA CLASSIFICAÇÃO COMERCIAL
            'SE BUSCAR-MOS DA UNIDADE CONSUMIDORA ELA NÃO MANTERÁ O HISTÓRICO DO PRAZO
            If id_uc > 0 Then
                ' The group is read from the unit. Only "B" chooses between the urban and rural
                ' deadlines; any other value takes the group A deadline.
                grupo = GetValorCampoTabela("`grupo`", "`uc`", "`id` = " & id_uc, 0, True, "")
            End If
            'se é OS que pede prazo (OS de religação e geral)
            If pPrazo = 0.0 Then
                If grupo = "B" Then
                    strSql += "`prazo` = " & Replace(GetValorCampoTabela(IIf(ti = "U", "`prazo_urbano`", "`prazo_rural`"), "`classificacao_comercial`", "`id` = '" & codClassSql & "'", "0", True, ""), ",", ".") & ", "
                Else
                    strSql += "`prazo` = " & Replace(GetValorCampoTabela("`prazo_grupo_a`", "`classificacao_comercial`", "`id` = '" & codClassSql & "'", "0", True, ""), ",", ".") & ", "
                End If
            Else
                strSql += "`prazo` = " & SetDoubleMySql(pPrazo) & ", "
            End If
        End If
        ' Like the description, the unit and the customer name are copied into the order when it
        ' is opened.
        strSql += "`unidade` = '" & SetStringMySql(GetValorCampoTabela("`unidade`", "`classificacao_comercial`", "`id` = '" & codClassSql & "'", "", True, "").ToString, False) & "', "
        'PROCURANDO O NOME DO CONSUMIDOR PELA UC - POR ALGUM PROBLEMA OCORRIA ERRO CASO COLOCASSE ALGUMA OCORRENCIA COM CONSUMIDORES NÃO CADASTRADOS
        If id_uc > 0 Then
            strSql += "`nome` = (SELECT `nome` FROM `uc` WHERE `id` = " & id_uc & "), "
        Else
            strSql += "`nome` = (SELECT `nome` FROM `consumidor` WHERE `id` = " & id_consumidor & "), "
        End If
        'MEDIDOR
        If Id_medidor > 0 Then
            If classMySQL.Consultar("SELECT * FROM `" & strBD_Medicao & "`.`medidor` WHERE `id` = " & Id_medidor & " ", rstMedidor, True, True) Then
                If rstMedidor.RecordCount > 0 Then
                    strSql += "`id_medidor` = " & Id_medidor & ","
                    strSql += "`medidor_marca` = '" & SetStringMySql(rstMedidor.Fields("descricao_fabricante").Value.ToString, False) & "', "
                    strSql += "`medidor_modelo` = '" & SetStringMySql(rstMedidor.Fields("modelo").Value.ToString, False) & "', "
                    strSql += "`medidor_numero` = '" & SetStringMySql(rstMedidor.Fields("numero").Value.ToString, False) & "', "
                    ' A missing digit count is stored as 0 and a missing constant as 1.
                    strSql += "`medidor_num_digitos` = " & IIf(Not IsDBNull(rstMedidor.Fields("numero_digitos").Value), rstMedidor.Fields("numero_digitos").Value, 0) & ", "
                    strSql += "`medidor_tensao` = '" & SetStringMySql(rstMedidor.Fields("descricao_tensao").Value.ToString, False) & "', "
                    strSql += "`medidor_corrente` = '" & SetStringMySql(rstMedidor.Fields("descricao_corrente").Value.ToString, False) & "', "
                    strSql += "`medidor_constante` = " & SetDoubleMySql(IIf(Not IsDBNull(rstMedidor.Fields("const_kwh").Value), rstMedidor.Fields("const_kwh").Value, 1)) & ", "
                    ' For class 30.12.01 the last kWh reading is not copied into the order.
                    If Not codigo_class_comercial = "30.12.01" Then
                        strSql += "`medidor_leitura_kwh` = " & SetDoubleMySql(IIf(Not IsDBNull(rstMedidor.Fields("ultima_leitura_kwh").Value), rstMedidor.Fields("ultima_leitura_kwh").Value, 0)) & ", "
                    End If
                    strSql += "`medidor_lacre` = '" & SetStringMySql(rstMedidor.Fields("lacre_medidor").Value.ToString, False) & "', "
                    strSql += "`medidor_lacre_caixa` = '" & SetStringMySql(rstMedidor.Fields("lacre_caixa").Value.ToString, False) & "', "
                    strSql += "`medidor_outros_lacres` = '" & SetStringMySql(rstMedidor.Fields("outros_lacres").Value.ToString, False) & "', "
                End If
            End If
        End If

        If Not pObservacao = "" Then
            strSql += "`observacao` = '" & SetStringMySql(pObservacao, False) & "', "
        End If

        strSql += "`solicitante` = '" & SetStringMySql(solicitante, False) & "', "
        strSql += "`historico` = '" & SetStringMySql(historico, False) & "', "
        strSql += "`tipo_fase` = '" & SetStringMySql(tipo_fase, False) & "', "
        strSql += "`kw` = " & SetDoubleMySql(kw) & ", "
        strSql += "`id_motivo` = " & id_motivo & ", "
        strSql += "`descricao_motivo` = '" & SetStringMySql(descricao_motivo, False) & "', "
        strSql += "`status` = 'Incluída', "
        strSql += "`id_usuario` = " & usuario.id & ", "
        strSql += "`data_hora_usuario` = CURRENT_TIMESTAMP(), "
        strSql += "`id_posto_atendimento` = " & pIdPostoAtendimento & ", "
        ' Every fragment before this one ends with a comma. This one must stay last and keep no
        ' comma, or the statement breaks.
        strSql += "`ds_posto_atendimento` = '" & SetStringMySql(pDsPostoAtendimento, False) & "' "

        Call classMySQL.Executar(strSql, True, True, 0)

        Return sub_protocolo

    End Function

    ''' <summary>
    ''' With subProtocolo 0 the update closes every sub-order of the protocol, not just one.
    ''' </summary>
    Public Shared Sub ConcluirOS(ByVal protocolo As String, Optional ByVal Status As String = "Concluída",
                                 Optional ByVal SubStatus As String = "Aprovada", Optional ByVal subProtocolo As Integer = 0)
        Dim strSql As String = ""

        strSql = "UPDATE `os` SET "
        strSql += "`data_conclusao` = CURRENT_TIMESTAMP(), "
        strSql += "`status` = '" & SetStringMySql(Status, False) & "', "
        strSql += "`status_sub` = '" & SetStringMySql(SubStatus, False) & "' "
        strSql += "WHERE `id` = '" & SetStringMySql(protocolo, False) & "' "
        If subProtocolo <> 0 Then
            strSql += "AND `id_sub` = " & subProtocolo & " "
        End If

        If Not classMySQL.Executar(strSql, True, True, 0) Then
            If subProtocolo = 0 Then
                MessageBox.Show("Ocorreu um erro ao concluir a OS de protocolo " & protocolo & "!", "LinkCenter", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                MessageBox.Show("Ocorreu um erro ao concluir a OS de protocolo " & protocolo & "-" & subProtocolo & "!", "LinkCenter", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

    End Sub

    Public Shared Sub GravarHistoricoOs(ByVal pHistorico As String, ByVal pIdUc As Integer, ByVal pIdConsumidor As Integer,
                                 ByVal pIdReclamante As Integer, ByVal pProtocolo As String, ByVal pSubProtocolo As Integer,
                                 Optional ByVal pUcNovaLigacao As String = "0")

        Dim strSql As String = ""

        'Para evitar erro de inserção no MySQL
        pHistorico = SetStringMySql(pHistorico, True)

        strSql = "INSERT INTO `os_historico` SET "
        strSql += "`historico` = '" & SetStringMySql(pHistorico, False) & "', "
        strSql += "`data` = CURRENT_TIMESTAMP(), "
        strSql += "`id_uc` = " & pIdUc & ", "
        strSql += "`id_consumidor` = " & pIdConsumidor & ", "
        strSql += "`id_reclamante` = " & pIdReclamante & ", "
        strSql += "`id_atendimento` = '" & SetStringMySql(pProtocolo, False) & "', "
        strSql += "`id_sub` = " & pSubProtocolo & ", "
        strSql += "`id_usuario` = " & usuario.id & ", "
        strSql += "`data_hora_usuario` = CURRENT_TIMESTAMP() "

        Call classMySQL.Executar(strSql, True, True, 0)

        'SE É UM ATENDIMENTO REFERENTE A NOVA LIGAÇÃO NÃO É PRECISO ATUALIZAR O HISTÓRICO NO NMUFAT
        If pIdUc > 0 And pUcNovaLigacao = "0" Then
            classFatWin.FW_AtualizaHistoricoUnidade(pIdUc, pHistorico)
        End If
    End Sub

    ''' <summary>
    ''' The date comes from the database server clock, not from the client. CURRENT_DATE reads as
    ''' yyyy-mm-dd, so type 1 turns it into dd/mm/yyyy and type 2 returns it unchanged.
    ''' </summary>
    Public Shared Function BuscarDataAtual(ByVal aintTipo As Integer) As String
        Dim rstDados As New ADODB.Recordset

        Dim strSql As String = "SELECT CONVERT(CURRENT_DATE USING latin1) AS data_atual;"
        classMySQL.Consultar(strSql, rstDados, True, True)

        Dim str_data As String = rstDados.Fields("data_atual").Value.ToString()

        If aintTipo = 1 Then
            BuscarDataAtual = Right(str_data, 2) & "/" & Mid(str_data, 6, 2) & "/" & Left(str_data, 4)
        ElseIf aintTipo = 2 Then
            BuscarDataAtual = str_data
        Else
            ' Any other type shows a message and returns an empty string.
            MsgBox("Parâmetro de data inválido ", MsgBoxStyle.Critical, pstrSistema)
            Return ""
        End If

        If rstDados.State = ADODB.ObjectStateEnum.adStateOpen Then rstDados.Close()

    End Function

    ''' <summary>
    ''' Busca a hora atual do MySQL
    ''' </summary>
    ''' <returns>Retorna a hora atual formatada "HH:mm:ss"</returns>
    ''' <remarks></remarks>
    Public Shared Function BuscarHoraAtual() As String
        Dim rst As New ADODB.Recordset

        classMySQL.Consultar("SELECT CONVERT(CURRENT_TIME USING latin1) AS hora_atual;", rst, True, True)
        Return Format(CDate(rst.Fields("hora_atual").Value.ToString), "HH:mm:ss")
    End Function

    Public Shared Function BuscaDataHoraAtual() As DateTime
        ' The local clock is the fallback when the query fails, returns no row or returns NULL.
        Dim dataHoraAtual As DateTime = Now()
        Dim rst As New ADODB.Recordset

        classMySQL.Consultar("SELECT CONVERT(CURRENT_TIMESTAMP USING latin1) AS data_hora_atual;", rst, True, True)

        With rst
            If .State = ADODB.ObjectStateEnum.adStateOpen Then
                If .RecordCount > 0 Then
                    dataHoraAtual = IIf(IsDBNull(.Fields("data_hora_atual").Value), Now(), .Fields("data_hora_atual").Value)
                End If
                .Close()
            End If
        End With

        rst = Nothing
        Return dataHoraAtual
    End Function

    ''' <summary>
    ''' Grava o histórico e a foto do ramal
    ''' </summary>
    ''' <param name="id_documento"></param>
    ''' <param name="id_documento_sub"></param>
    ''' <param name="tipo_documento"></param>
    ''' <param name="id_ramal"></param>
    ''' <param name="historico"></param>
    ''' <param name="id_uc"></param>
    ''' <remarks></remarks>
    Public Shared Sub GravarHistoricoRamal(ByVal id_documento As Double, ByVal id_documento_sub As Integer, ByVal tipo_documento As String, ByVal id_ramal As Double, ByVal historico As String, ByVal id_uc As Double)
        Dim strSql As String

        ' The ramal history is stored in the metering schema named by strBD_Medicao.
        strSql = "insert into `" & strBD_Medicao & "`.`ramal_historico` set "
        strSql += "id_ramal=" & id_ramal & ","
        strSql += "id_uc=" & id_uc & ","
        strSql += "data=CURRENT_TIMESTAMP(),"
        strSql += "id_docto=" & id_documento & ","
        strSql += "id_docto_sub=" & id_documento_sub & ","
        strSql += "tipo_docto='" & SetStringMySql(tipo_documento, False) & "',"
        strSql += "historico='" & SetStringMySql(historico, False) & "',"
        strSql += "id_usuario=" & usuario.id & ","
        ' In MySQL, INSERT ... SET can refer to a column assigned earlier in the same list. This
        ' copies the timestamp from data, so both columns hold the same instant. data must stay
        ' before this line.
        strSql += "data_hora_usuario=data"

        classMySQL.Executar(strSql, True, True, 0)

    End Sub

    ''' <summary>
    ''' Verifica a existência de um consumidor pelo CpfCnpj
    ''' </summary>
    ''' <param name="pCpfCnpj"></param>
    ''' <param name="astrTipo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsConsumidorCadastrado(ByVal pCpfCnpj As String, Optional ByVal astrTipo As String = "") As Boolean
        Dim strSQL As String = ""
        Dim rst As New ADODB.Recordset

        strSQL = "SELECT `cpf_cnpj` "
        strSQL += "FROM `consumidor` "
        strSQL += "WHERE `cpf_cnpj` = '" & SetStringMySql(pCpfCnpj, False) & "' "

        If astrTipo.Trim = "" Then
            strSQL += "UNION "
            strSQL += "SELECT `cpf_cnpj` "
            strSQL += "FROM `reclamante` "
            strSQL += "WHERE `cpf_cnpj` = '" & SetStringMySql(pCpfCnpj, False) & "' "
        End If

        If classMySQL.Consultar(strSQL, rst, True, True) Then
            If rst.RecordCount > 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Retorna os contatos do consumidor ou do reclamante
    ''' </summary>
    ''' <param name="pIdConsumidor"></param>
    ''' <param name="pIdReclamante"></param>
    ''' <param name="pIdUnidadeConsumidora"></param>
    ''' <param name="pEmail"></param>
    ''' <param name="pFone"></param>
    ''' <param name="pCelular"></param>
    ''' <param name="pFax">Caso o contato seja do consumidor não é preciso preencher o parâmetro referente ao reclamante.</param>
    ''' <remarks></remarks>
    Public Shared Sub GetContatosConsumidorReclamante(ByVal pIdConsumidor As Integer, ByVal pIdReclamante As Integer, ByVal pIdUnidadeConsumidora As Integer,
                                               ByRef pEmail As String, ByRef pFone As String, ByRef pCelular As String, ByRef pFax As String)
        Dim sql As String = ""
        Dim rst As New ADODB.Recordset

        'LIMPANDO OS TELEFONES 
        pEmail = "" : pFone = "" : pCelular = "" : pFax = ""

        sql = "SELECT `email`, `telefone`, `celular`, `fax` "

        ' A complainant id above zero takes precedence, and the consumer id is then ignored.
        sql += "  FROM " & IIf(pIdReclamante > 0, "`reclamante`", "`consumidor`")

        sql += " WHERE `id` = " & IIf(pIdReclamante > 0, pIdReclamante, pIdConsumidor) & " "

        'PARA UNIFICAR O PROCESSO DA FÓRMULA SAIU A PARTE REFERENTE AO CONSUMIDOR 
        'NESSE CASO SE FOR RECLAMANTE FORMAMOS A PARTE DA SELEÇÃO COM ELE
        If classMySQL.Consultar(sql, rst, True, True) Then
            With rst
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    If .RecordCount > 0 Then
                        pEmail = IIf(IsDBNull(.Fields("email").Value), "", .Fields("email").Value).ToString.Trim
                        pFone = IIf(IsDBNull(.Fields("telefone").Value), "", .Fields("telefone").Value).ToString.Trim
                        pCelular = IIf(IsDBNull(.Fields("celular").Value), "", .Fields("celular").Value).ToString.Trim
                        pFax = IIf(IsDBNull(.Fields("fax").Value), "", .Fields("fax").Value).ToString.Trim
                    End If
                    .Close()
                End If
            End With
        End If

        rst = Nothing

    End Sub

    ''' <summary>
    ''' Salva as mudanças realizadas no protocolo na tabela de auditoria.
    ''' </summary>
    ''' <param name="pTabela">Tabela auditada</param>
    ''' <param name="pIdRegistro">Id que vincule a tabela com o método de chamada.</param>
    ''' <param name="pEvento">Tipo de processo realizado. Ex: atualização, mudança de status, inserção.</param>
    ''' <param name="pProtocolo"></param>
    ''' <param name="pSubProtocolo"></param>
    ''' <param name="pCodClassComercial"></param>
    ''' <param name="Schema_Name">Parâmetro que poderá ser modificado em caso do método de chamada ser executado de uma classe distinta.</param>
    ''' <returns></returns>
    ''' <remarks>Tabela de auditoria deve conter estrutura "idêntica" à base de produção.</remarks>
    Public Shared Function SalvarAuditoria(ByVal pTabela As String, ByVal pIdRegistro As Integer, ByVal pEvento As String,
                                    ByVal pProtocolo As String, ByVal pSubProtocolo As String, ByVal pCodClassComercial As String,
                                    Optional Schema_Name As String = "") As Boolean

        Dim strSQL As String = ""
        ' An explicit schema overrides mySqlDataBase. When both are blank, the table names go
        ' unqualified.
        Dim strBanco As String = IIf(Schema_Name.Trim.Length > 0, Schema_Name, mySqlDataBase)

        ' SELECT * plus eight extra values means the audit table needs the same columns as the
        ' source, in the same order, followed by eight more columns. These are protocol,
        ' sub-protocol, class code, 0, timestamp, event, user id and user name.
        strSQL = "INSERT INTO " & IIf(strBanco.Trim.Length > 0, strBanco & ".", "") & "`" & pTabela.Replace("`", "") & "_auditoria` "  'os_auditoria
        'Campos adicionais.
        strSQL += "(SELECT *, "
        strSQL += "'" & SetStringMySql(pProtocolo, False) & "', "
        strSQL += "'" & SetStringMySql(pSubProtocolo, False) & "',"
        strSQL += "'" & SetStringMySql(pCodClassComercial, False) & "',"
        strSQL += "0, " 'id_fat_empresa
        strSQL += "CURRENT_TIMESTAMP(), "
        strSQL += "'" & SetStringMySql(pEvento, False) & "', "
        strSQL += usuario.id & ", "
        strSQL += "'" & SetStringMySql(usuario.nome, False) & "' "
        ' Backticks are stripped from the table name so it stays inside its quoting.
        strSQL += "FROM " & IIf(strBanco.Trim.Length > 0, strBanco & ".", "") & "`" & pTabela.Replace("`", "") & "` "  'OS
        ' When no row has this id, nothing is inserted.
        strSQL += "WHERE `id` = " & pIdRegistro & ") "

        Return classMySQL.Executar(strSQL, False, False, 0)

    End Function

    Public Shared Sub AtualizaMedidor(ByVal idMedidor As Integer, ByVal pCampo As String, ByVal pValor As String)
        Dim strsql = ""

        strsql = "UPDATE `" & strBD_Medicao & "`.`medidor` SET "
        ' pCampo goes into the statement as given, so it must be a literal column name of the
        ' meter table.
        strsql += pCampo & " = '" & SetStringMySql(pValor, False) & "'"
        strsql += "WHERE id = '" & idMedidor & "' "
        classMySQL.Executar(strsql, True, True, 0)

    End Sub

    ''' <summary>
    ''' The outputs are left unchanged when no default account exists for the group. When several
    ''' match, the first row returned is used.
    ''' </summary>
    Public Shared Sub GetInfoBancoPadrao(ByRef pIdBanco As Integer, ByRef pDescricaoBanco As String, ByVal pGrupo As String)
        Dim strSql As String = ""
        Dim rst As New ADODB.Recordset

        strSql = "SELECT `id`, `descricao` "
        strSql += "FROM `banco` "
        ' conta_padrao is used as a truth value: any nonzero, non-NULL value matches.
        strSql += "WHERE `conta_padrao` "
        strSql += "AND `grupo` = '" & SetStringMySql(pGrupo, False) & "' "

        If classMySQL.Consultar(strSql, rst, True, True) Then
            If rst.RecordCount > 0 Then
                pIdBanco = rst.Fields("id").Value
                pDescricaoBanco = rst.Fields("descricao").Value.ToString
            End If
        End If

    End Sub

    ''' <summary>
    ''' Retorna o tempo de atendimento da OS selecionada
    ''' </summary>
    ''' <param name="pProtocolo"></param>
    ''' <param name="pSubProtocolo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTempoAtendimento(ByVal pProtocolo As Long, ByVal pSubProtocolo As Integer,
                                               ByVal pIntervalo As DateInterval) As Double
        Dim strSQL As String = ""
        Dim rst As New ADODB.Recordset

        strSQL = "SELECT * "
        strSQL += "FROM `os` "
        ' The protocol is numeric here, so it is compared without quotes.
        strSQL += "WHERE `id` = " & pProtocolo & " "
        strSQL += "AND `id_sub` = " & pSubProtocolo & " "

        If classMySQL.Consultar(strSQL, rst, True, True) Then
            If rst.RecordCount > 0 Then
                ' Only class 30.01 produces a time. Every other class, a missing order and a
                ' failed query all give 0.
                Select Case rst.Fields("id_class_comercial").Value.ToString
                    Case "20.08"
                        Return 0
                    Case "30.01"
                        ' The time is measured from the completion of a child sub-order to this
                        ' order's completion. The child must have this order as its parent, be
                        ' concluded, have no rejection and belong to the same unit. When several
                        ' match, the first row returned is used.
                        Dim rstAuxiliar As New ADODB.Recordset
                        strSQL = "SELECT `data_conclusao` "
                        strSQL += "FROM `os` "
                        strSQL += "WHERE `id` = " & pProtocolo & " "
                        strSQL += "AND `id_sub_parent` = " & pSubProtocolo & " "
                        strSQL += "AND `data_conclusao` IS NOT NULL "
                        strSQL += "AND `data_reprovacao` IS NULL "
                        strSQL += "AND `id_uc` = " & rst.Fields("id_uc").Value & " "
                        If classMySQL.Consultar(strSQL, rstAuxiliar, True, True) Then
                            If rstAuxiliar.RecordCount > 0 Then
                                ' Only Day and Hour are handled. Any other interval falls through
                                ' and returns 0.
                                Select Case pIntervalo
                                    Case DateInterval.Day
                                        ' For Day, an order with no completion date returns 0. For
                                        ' example, 2160 minutes gives 2160 / 60 / 24 = 1.5 days.
                                        If Not rst.Fields("data_conclusao").Value.ToString = "" Then
                                            Return DateDiff(DateInterval.Minute, CDate(rstAuxiliar.Fields("data_conclusao").Value),
                                                            CDate(rst.Fields("data_conclusao").Value)) / 60 / 24
                                        End If
                                    Case DateInterval.Hour
                                        ' For Hour, 2160 minutes gives 36 hours. As for Day, an order
                                        ' with no completion date returns 0.
                                        If Not rst.Fields("data_conclusao").Value.ToString = "" Then
                                            Return DateDiff(DateInterval.Minute, CDate(rstAuxiliar.Fields("data_conclusao").Value),
                                                            CDate(rst.Fields("data_conclusao").Value)) / 60
                                        End If
                                End Select
                            Else ' SE NAO TEVE REPROVNCAO E NAO TEM DATA DE CONCLUSAO
                                Return 0
                            End If
                        Else ' SE NAO TEVE REPROVNCAO E NAO TEM DATA DE CONCLUSAO
                            Return 0
                        End If
                    Case Else
                        Return 0
                End Select
            Else
                Return 0
            End If
        Else
            Return 0
        End If

    End Function
End Class
