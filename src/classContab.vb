' Reads and writes accounting tables in the database schema named by the "integracao.bd.contab"
' setting, building each SQL statement by concatenation and running it through
' classMySQL.Consultar or classMySQL.Executar. grava_saldos_temp_novo records, per month and mode,
' when a posting last happened. gravaSaldosTemp adds one debit or credit to an account's monthly
' balance rows and rolls the change forward into later months. The remaining methods return the
' next diary header number, check that the main lots of the target periods are still open (warning
' the user otherwise), and look up an account's description.
Imports System.Windows.Forms.MessageBoxButtons
Imports System.Windows.Forms.MessageBoxIcon
Imports System.Windows.Forms.DialogResult
Imports System.Windows.Forms

Public Class classContab

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Doubles backslashes first and then single quotes. This lets the value sit inside a
    ''' single-quoted SQL literal without ending it early.
    ''' </summary>
    Private Shared Function EscaparTexto(ByVal valor As String) As String
        EscaparTexto = Replace(Replace(valor, "\", "\\"), "'", "''")
    End Function

    ''' <summary>
    ''' Keeps one log row per month and mode. An existing row gets its timestamp refreshed, and a
    ''' missing one is created.
    ''' </summary>
    Public Shared Sub grava_saldos_temp_novo(ByVal data1 As Date, Optional modo As String = "")
        Dim SQL As String = ""
        Dim ctbLogLcto As New ADODB.Recordset

        ' Any mode other than "BALANCETE", including the empty default, is stored as "LCTO".
        If modo <> "BALANCETE" Then modo = "LCTO"

        ' The period key is the "yyyy-MM" prefix of the date plus "-01". Any day of a month
        ' therefore maps to the same row.
        SQL = "SELECT * FROM `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.CTB_LOG_LCTO_BALANCETE WHERE PERIODO = '" & Mid(Strings.Format(data1, "yyyy-MM-dd"), 1, 7) & "-01' and tipo = '" & modo & "'"
        If classMySQL.Consultar(SQL, ctbLogLcto, True, True) Then
            If ctbLogLcto.EOF Then
                SQL = "INSERT INTO `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.CTB_LOG_LCTO_BALANCETE SET "
                SQL &= "DATA_ULTIMO_LCTO = NOW(), PERIODO = '" & Mid(Strings.Format(data1, "yyyy-MM-dd"), 1, 7) & "-01', tipo = '" & modo & "'"
                classMySQL.Executar(SQL, True, True, 0)
            Else
                SQL = "UPDATE `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.CTB_LOG_LCTO_BALANCETE SET "
                ' Only the first matching row is updated. If duplicates exist, the others keep
                ' their old timestamp.
                SQL &= "DATA_ULTIMO_LCTO = NOW(), PERIODO = '" & Mid(Strings.Format(data1, "yyyy-MM-dd"), 1, 7) & "-01' WHERE ID = " & ctbLogLcto.Fields("ID").Value
                classMySQL.Executar(SQL, True, True, 0)
            End If
            ' The recordset is closed only when the query succeeded. On failure, nothing is
            ' written.
            ctbLogLcto.Close()
        End If

    End Sub

    ''' <summary>
    ''' Balances live one row per account and month: saldoatual = saldoanterior + debito - credito.
    ''' A posting updates or inserts the target month's row, then recomputes every later month from
    ''' it.
    ''' </summary>
    Public Sub gravaSaldosTemp(ByVal Conta As String, ByVal Data As Date, ByVal valor As Double, ByVal DBCR As String, Optional ByVal Modo As String = "")
        Dim SQL As String = ""
        Dim Consulta As New ADODB.Recordset
        Dim Consulta2 As New ADODB.Recordset
        Dim SaldoFinal As Double
        Dim mySaldoAnterior As Double
        Dim SaldoDebito As Double
        Dim SaldoCredito As Double
        Dim myPeriodoBanco As Date
        Dim saldoMes As Double
        Dim Data_aux As Date
        Dim Refazer As Boolean
        Dim mesAtualBanco As Date

        Conta = EscaparTexto(Conta)
        ' All postings in a month accumulate on the row dated the first of that month.
        Data_aux = DateSerial(Data.Year, Data.Month, 1)
        mesAtualBanco = Data_aux
        Refazer = False
        ' Modes "E" and "A" negate the amount before it is applied. A debit of 200 then lowers the
        ' debit total by 200.
        If Modo = "E" Or Modo = "A" Then valor = valor * -1
        SQL = "SELECT * "
        SQL &= "FROM `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_saldos_temp` "
        SQL &= "WHERE `conta` = '" & Conta & "' "
        ' Newest period first, so the first row read is the account's latest balance.
        SQL &= "ORDER BY `periodo` DESC "

Refa:
        Consulta = New ADODB.Recordset
        classMySQL.Consultar(SQL, Consulta, True, True)
        If Not Consulta.EOF Then
            mySaldoAnterior = Consulta.Fields("saldoatual").Value
            myPeriodoBanco = Consulta.Fields("periodo").Value
            ' The latest row is the target month: add the amount to that month's debit or credit
            ' total. Execution then falls through to Refa2, which finds no later rows on the first
            ' pass.
            If DateDiff("d", Data_aux, CDate(myPeriodoBanco)) = 0 Then
                SaldoDebito = Consulta.Fields("debito").Value
                SaldoCredito = Consulta.Fields("credito").Value

InsertResumo:
                SQL = "UPDATE `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_saldos_temp` SET "
                SQL &= "`periodo` = '" & Strings.Format(Data_aux, "yyyy-MM-dd") & "', "
                ' Only "D" counts as a debit; any other DBCR value is treated as a credit.
                If DBCR = "D" Then
                    SaldoDebito = SaldoDebito + valor
                    SaldoFinal = CDbl(Consulta.Fields("saldoanterior").Value + (SaldoDebito - SaldoCredito))
                    SQL &= "`debito` = " & Replace(SaldoDebito, ",", ".") & ", "
                    SQL &= "`saldoatual` = " & Replace(SaldoFinal, ",", ".") & " "
                Else
                    SaldoCredito = SaldoCredito + valor
                    SaldoFinal = CDbl(Consulta.Fields("saldoanterior").Value + (SaldoDebito - SaldoCredito))
                    SQL &= "`credito` = " & Replace(SaldoCredito, ",", ".") & ", "
                    SQL &= "`saldoatual` = " & Replace(SaldoFinal, ",", ".") & " "
                End If
                SQL &= "WHERE `conta` = '" & Conta & "' "
                SQL &= "AND `periodo` = '" & Strings.Format(Data_aux, "yyyy-MM-dd") & "' "
                classMySQL.Executar(SQL, True, True, 0)
            ElseIf DateDiff("d", Data_aux, CDate(myPeriodoBanco)) > 0 Then
                SQL = "SELECT * "
                SQL &= "FROM `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_saldos_temp` "
                SQL &= "WHERE `conta` = '" & Conta & "' "
                SQL &= "AND `periodo` <= '" & Strings.Format(Data_aux, "yyyy-MM-dd") & "' "
                SQL &= "ORDER BY `periodo` DESC "
                Consulta.Close()
                Refazer = True
                GoTo Refa
            Else
                ' The latest row is before the target month. A new row is inserted whose opening
                ' balance is that row's saldoatual.
                GoTo InsertPrimeira
            End If
        Else
            ' The account has no rows at all, or none up to the target month on the second pass.
            ' The new row then opens from zero.
            GoTo ZerandoSaldoRes
        End If

        '======================================================================================
        'REFAZ OS SALDOS DOS OUTROS MESES
Refa2:
        ' Starts from the month after the one just written.
        mesAtualBanco = DateSerial(mesAtualBanco.Year, mesAtualBanco.Month + 1, 1)
        SQL = "SELECT * "
        SQL &= "FROM `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_saldos_temp` "
        SQL &= "WHERE `conta` = '" & Conta & "' "
        SQL &= "AND `periodo` >= '" & Strings.Format(mesAtualBanco, "yyyy-MM-dd") & "' "
        SQL &= "ORDER BY `periodo` "
        Consulta2 = New ADODB.Recordset
        classMySQL.Consultar(SQL, Consulta2, True, True)
        ' Carries the running balance forward month by month. With SaldoFinal 100 and a month of
        ' debit 30 and credit 10, that month gets saldoanterior 100 and saldoatual 120, and the
        ' next month opens at 120.
        Do While Not Consulta2.EOF
            saldoMes = Consulta2.Fields("DEBITO").Value - Consulta2.Fields("CREDITO").Value
            SQL = "UPDATE `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_saldos_temp` SET "
            SQL &= "`saldoanterior` = " & Replace(SaldoFinal, ",", ".") & ", "
            SQL &= "`saldoatual` = " & Replace(SaldoFinal + saldoMes, ",", ".") & " "
            SQL &= "WHERE `conta` = '" & Conta & "' "
            SQL &= "AND `periodo` = '" & Strings.Format(Consulta2.Fields("PERIODO").Value, "yyyy-MM-dd") & "' "
            classMySQL.Executar(SQL, True, True, 0)
            SaldoFinal += saldoMes
            Consulta2.MoveNext()
        Loop
        Consulta2.Close()
        GoTo FimTudo

ZerandoSaldoRes:
        mySaldoAnterior = 0
        '======================================================================================
InsertPrimeira:
        SQL = "INSERT INTO `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_saldos_temp` SET "
        SQL &= "`conta` = '" & Conta & "', "
        SQL &= "`periodo` = '" & Strings.Format(Data_aux, "yyyy-MM-dd") & "', "
        ' Converting the number to text follows the current culture. Replacing a decimal comma
        ' with a dot keeps the SQL numeric literal valid.
        SQL &= "`saldoanterior` = " & Replace(mySaldoAnterior, ",", ".") & ", "
        If DBCR = "D" Then
            SaldoFinal = mySaldoAnterior + valor
            SQL &= "`debito` = " & Replace(valor, ",", ".") & ", "
            SQL &= "`credito` = 0, "
        Else
            ' A credit lowers the balance: opening 500 with a credit of 200 gives saldoatual 300.
            SaldoFinal = mySaldoAnterior - valor
            SQL &= "`debito` = 0, "
            SQL &= "`credito` = " & Replace(valor, ",", ".") & ", "
        End If
        SQL &= "`saldoatual` = " & Replace(SaldoFinal, ",", ".") & " "

        classMySQL.Executar(SQL, True, True, 0)
        ' Only the second pass needs later months recalculated. On the first pass the inserted row
        ' is already the latest.
        If Refazer = True Then GoTo Refa2
FimTudo:


    End Sub

    ''' <summary>
    ''' MAX on an empty table yields NULL, which gives 1. If no row comes back at all, the function
    ''' returns the Double default of 0.
    ''' </summary>
    Public Shared Function Carrega_Ultimo_CodLcto() As Double
        Dim SQL As String
        Dim Consulta As New ADODB.Recordset

        SQL = "SELECT MAX(id_header) "
        SQL &= "FROM `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_diario_header` "
        classMySQL.Consultar(SQL, Consulta, True, True)
        If Not Consulta.EOF Then
            If Not IsDBNull(Consulta.Fields(0).Value) Then
                Carrega_Ultimo_CodLcto = CDbl(Consulta.Fields(0).Value) + 1
            Else
                Carrega_Ultimo_CodLcto = 1
            End If
        End If
        Consulta.Close()
        Consulta = Nothing
    End Function

    ''' <summary>
    ''' Returns True only when at least one PRINCIPAL lot exists for the requested periods and none
    ''' is marked "F". In every other case it shows a message box and returns False.
    ''' </summary>
    Public Function verificaLote(periodoFat As Date, periodoArrecInicial As DateTime, periodoArrecFinal As DateTime, faturamento As Boolean, lancto As Boolean) As Boolean
        Dim SQL As String = ""
        Dim Consulta As New ADODB.Recordset
        Dim periodosFechados As String = ""

        SQL = "SELECT * "
        SQL &= "FROM `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_lote` "
        If faturamento Then
            ' The stored period has its month in the first two characters and its year in the last
            ' four. Reordering them to yyyyMM allows comparison with the formatted date; both are
            ' fixed width, so BETWEEN works on the strings.
            SQL &= "WHERE CONCAT(RIGHT(`periodo`, 4), LEFT(`periodo`, 2)) = '" & Strings.Format(periodoFat, "yyyyMM") & "' "
        Else
            SQL &= "WHERE CONCAT(RIGHT(`periodo`, 4), LEFT(`periodo`, 2)) BETWEEN '" & Strings.Format(periodoArrecInicial, "yyyyMM") & "' AND '" & Strings.Format(periodoArrecFinal, "yyyyMM") & "' "
        End If
        SQL &= "AND `tipo` = 'PRINCIPAL' "

        classMySQL.Consultar(SQL, Consulta, True, True)
        If Consulta.RecordCount > 0 Then
            Do While Not Consulta.EOF
                If Consulta.Fields("aberto_fechado").Value = "F" Then
                    periodosFechados &= " - " & Consulta.Fields("periodo").Value & vbCrLf
                End If
                Consulta.MoveNext()
            Loop
        Else
            ' No main lot means the check fails before any closed-period message is built.
            MsgBox("O lote principal do período selecionado não foi encontrado!" & vbCrLf & vbCrLf & "Verifique se o lote foi criado no sistema de contabilidade e tente novamente.", MsgBoxStyle.Exclamation)
            verificaLote = False
            Exit Function
        End If
        Consulta.Close()

        If periodosFechados <> "" Then
            If faturamento Then
                ' The lancto flag picks the verb in the message, "exportar" when true and
                ' "estornar" when false. The same flag has no effect on the result.
                MsgBox("O período que você está tentando " & IIf(lancto, "exportar", "estornar") & " já foi finalizado!" & vbCrLf & vbCrLf & "Período finalizado:" & vbCrLf & periodosFechados, MsgBoxStyle.Critical)
            Else
                MsgBox("Um ou mais períodos que você está tentando " & IIf(lancto, "exportar", "estornar") & " já foram finalizados!" & vbCrLf & vbCrLf & "Períodos finalizados:" & vbCrLf & periodosFechados, MsgBoxStyle.Critical)
            End If
            verificaLote = False
        Else
            verificaLote = True
        End If

    End Function

    ''' <summary>
    ''' Always returns text, so callers cannot tell a real description from the two fixed Portuguese
    ''' messages except by comparing the text.
    ''' </summary>
    Public Function GetNomeContaContabil(pConta As String) As String
        Dim SQL As String = ""
        Dim tbConta As New ADODB.Recordset

        SQL = "SELECT TRIM(`DESCRIÇÃO`) AS `descricao` "
        SQL &= "FROM `" & classPrincipal.GetConfig("integracao.bd.contab", Nothing, "", "") & "`.`ctb_plano_contas` "
        SQL &= "WHERE `CONTA` = '" & EscaparTexto(pConta) & "' "

        If classMySQL.Consultar(SQL, tbConta, False, True) Then
            If tbConta.RecordCount > 0 Then
                GetNomeContaContabil = tbConta.Fields("descricao").Value.ToString
            Else
                GetNomeContaContabil = "Conta não cadastrada!"
            End If
        Else
            GetNomeContaContabil = "Erro ao consultar o nome da conta!"
        End If

    End Function

End Class
