' Shared helpers of classPrincipal that build MySQL text and run it through classMySQL, format
' phone, account and CBO numbers, copy rows into audit tables, and compute deadlines between
' dates. The deadline code reads the feriados table in two ways. GetDataLimite loads the holidays
' from the start date onward once, through RetornaFeriadosApartirDaData. RetornaPrazoReal and
' GetQuantidadeHorasOuDias instead call VerificaFeriado for each day, one query per day. Free text
' placed in quoted literals goes through EscaparSQL, the audit functions read the current user
' from usuario, and EnviarEmail takes its server, sender and login from GetConfig settings.
Imports System.IO
Imports System.Collections.Generic
Imports System.Math
Imports System.Net.Mail
Imports System.Security.Cryptography

Partial Public Class classPrincipal

#Region "Public Properties"

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Gives the completion date of the newest sub-record (highest id_sub) in os for this protocol,
    ''' sub-protocol and unit that is completed and not rejected. On a failed query, no matching row
    ''' or a closed recordset, the result is the default Date value (Date.MinValue), since Nothing
    ''' in a Date function means that.
    ''' </summary>
    Public Shared Function GetDataConclusaoVistoria(ByVal pProtocolo As Long, ByVal pSubProtocolo As Integer, ByVal pIdUc As Integer) As Date
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset
        strSQL = "SELECT `data_conclusao` "
        strSQL &= "FROM `os` "
        strSQL &= "WHERE `id` = " & pProtocolo & " "
        strSQL &= "AND `id_sub_parent` = " & pSubProtocolo & " "
        strSQL &= "AND `data_conclusao` IS NOT NULL "
        strSQL &= "AND `data_reprovacao` IS NULL "
        strSQL &= "AND `id_uc` = " & pIdUc & " "
        ' LIMIT 1 leaves at most one row, so the RecordCount = 1 test below just means a match was
        ' found.
        strSQL &= "ORDER BY `id_sub` DESC LIMIT 1 "


        If Modulos.classMySQL.Consultar(strSQL, rs, True, True) Then
            With rs
                If .State = ADODB.ObjectStateEnum.adStateOpen Then
                    If .RecordCount = 1 Then
                        If IsDBNull(rs.Fields("data_conclusao").Value) Then
                            Return Nothing
                        Else
                            Return CDate(rs.Fields("data_conclusao").Value)
                        End If
                    Else
                        Return Nothing
                    End If
                End If
            End With
        Else
            Return Nothing
        End If

        rs = Nothing
    End Function

    ''' <summary>
    ''' Keeps only the digits, drops leading zeros, then formats by length. 8 digits get the default
    ''' area code: "32221234" gives "(48) 3222-1234". 10 digits give "(48) 3222-1234" from
    ''' "4832221234", and 11 give "(48) 98888-7777" from "48988887777". Any other length comes back
    ''' as bare digits. Convert.ToInt16 throws if pDddPadrao is not numeric, and the "00" format
    ''' pads a one-digit code.
    ''' </summary>
    Public Shared Function FormatTelefone(ByVal pTelefone As String, Optional ByVal pDddPadrao As String = "48") As String
        pTelefone = GetNumericFromString(pTelefone)

        If String.IsNullOrEmpty(pTelefone) Then
            Return ""
        End If

        ' Every leading zero is removed, so "048988887777" becomes 11 digits. All zeros end as "",
        ' which Left returns as "" to stop the loop, and Case Else then returns "".
        Do While Left(pTelefone, 1) = "0"
            pTelefone = Mid(pTelefone, 2)
        Loop

        Select Case pTelefone.Length
            Case 8 : Return "(" + Format(Convert.ToInt16(pDddPadrao), "00") + ") " + Left(pTelefone, 4) + "-" + Right(pTelefone, 4)
            Case 10 : Return "(" + Format(Convert.ToInt16(Left(pTelefone, 2)), "00") + ") " + Mid(pTelefone, 3, 4) + "-" + Right(pTelefone, 4)
            Case 11 : Return "(" + Format(Convert.ToInt16(Left(pTelefone, 2)), "00") + ") " + Mid(pTelefone, 3, 5) + "-" + Right(pTelefone, 4)
            Case Else : Return pTelefone
        End Select

    End Function

    ''' <summary>
    ''' Only an 11-character value is formatted: "12345678901" gives "123.45.678901". Any other
    ''' length, Nothing included since Len gives 0, returns "".
    ''' </summary>
    Public Shared Function FormatZonaLivroConta(ByVal pZonaLivroConta As String) As String
        Dim intTamanho As Integer

        intTamanho = Len(pZonaLivroConta)

        Select Case intTamanho
            Case 11
                '                   ###.##.######
                Return Left(pZonaLivroConta, 3) & "." & Mid(pZonaLivroConta, 4, 2) & "." & Right(pZonaLivroConta, 6)
            Case Else
                Return ""
        End Select

    End Function

    Public Shared Function FormatCBO(ByVal pCbo As String) As String
        pCbo = GetNumericFromString(pCbo)

        pCbo = Right("000000" + pCbo, 6)

        Return pCbo.Substring(0, 1) + "." + pCbo.Substring(1, 1) + "." + pCbo.Substring(2, 1) + "." + pCbo.Substring(3, 1) + "-" + pCbo.Substring(4, 2)
    End Function

    ''' <summary>
    ''' Copies every row of pTabela whose id, or the pCampoWhere column, equals pIdRegistro into
    ''' pTabela_auditoria. SELECT * is followed by 0, the server timestamp, the event text, the user
    ''' id and the user name. So the audit table must hold the source columns in the same order,
    ''' followed by those five. pCampoWhere must not be Nothing, since its Length is read. The
    ''' result is whatever classMySQL.Executar returns.
    ''' </summary>
    Public Shared Function SalvarAuditoriaSimples(ByVal pTabela As String, ByVal pIdRegistro As Integer, ByVal pEvento As String, Optional ByVal pCampoWhere As String = "") As Boolean
        Dim strSQL As String = ""
        Dim strTabelaAuditoria As String = ""
        strTabelaAuditoria = pTabela & "_auditoria"
        strSQL = "INSERT INTO " & strTabelaAuditoria & " "
        strSQL &= "(SELECT *, "
        strSQL &= "0, "
        strSQL &= "CURRENT_TIMESTAMP(), "
        strSQL &= "'" & EscaparSQL(pEvento) & "', "
        strSQL &= usuario.id & ", "
        strSQL &= "'" & EscaparSQL(usuario.nome) & "' "
        strSQL &= "FROM " & pTabela & " "
        If pCampoWhere.Length > 0 Then
            strSQL &= "WHERE " & pTabela & ".`" & pCampoWhere & "` = " & pIdRegistro & ") "
        Else
            strSQL &= "WHERE " & pTabela & ".`id` = " & pIdRegistro & ") "
        End If
        Return classMySQL.Executar(strSQL, False, False, 0)
    End Function

    ''' <summary>
    ''' Reads the unit's grupo and tipo_fase. Group "B" takes the monophase, biphase or triphase
    ''' value of the commercial class by phase letter M, B or T. Every other group takes
    ''' valor_grupo_a. The result stays 0 when the query fails or the phase letter is none of M, B
    ''' or T.
    ''' </summary>
    Public Shared Function getValorTaxaPorFase(ByVal id_uc As Double, ByVal id_class_comercial As String) As Double
        Dim strSQL As String = "select tipo_fase,grupo from uc where id=" & id_uc
        Dim rs As New ADODB.Recordset
        Dim valorTaxa As Double = 0

        If classMySQL.Consultar(strSQL, rs, True, True) Then
            If rs.Fields("grupo").Value = "B" Then
                Select Case rs.Fields("tipo_fase").Value
                    Case "M"
                        valorTaxa = GetValorCampoTabela("valor_monofasico", "classificacao_comercial", "id='" & EscaparSQL(id_class_comercial) & "'", 0, True, "")
                    Case "B"
                        valorTaxa = GetValorCampoTabela("valor_bifasico", "classificacao_comercial", "id='" & EscaparSQL(id_class_comercial) & "'", 0, True, "")
                    Case "T"
                        valorTaxa = GetValorCampoTabela("valor_trifasico", "classificacao_comercial", "id='" & EscaparSQL(id_class_comercial) & "'", 0, True, "")
                End Select

            Else
                valorTaxa = GetValorCampoTabela("valor_grupo_a", "classificacao_comercial", "id='" & EscaparSQL(id_class_comercial) & "'", 0, True, "")
            End If
        End If

        Return valorTaxa

    End Function

    ''' <summary>
    ''' The first day of the month given by BuscarDataAtual(2), returned as text by VB's implicit
    ''' Date-to-String conversion.
    ''' </summary>
    Public Shared Function PeriodoInicial() As String

        Dim strano As String = Year(BuscarDataAtual(2))
        Dim strMes As String = Month(BuscarDataAtual(2))

        Return DateSerial(strano, strMes, 1)

    End Function

    ''' <summary>
    ''' Finds the last day of the month from the first day of the next month. DateSerial rolls month
    ''' 13 into January of the next year, and day 0 back to the last day of the month before. For
    ''' February of a leap year, day 0 of March resolves to 29, so the result is February 29.
    ''' </summary>
    Public Shared Function PeriodoFinal() As String

        Dim strano As String = Year(BuscarDataAtual(2))
        Dim strMes As String = Month(BuscarDataAtual(2))
        Dim strDia As String = ""
        Dim dtePeriodo As Date

        dtePeriodo = DateSerial(strano, strMes + 1, 1)

        strDia = DateAndTime.Day(DateSerial(Year(dtePeriodo), Month(dtePeriodo), DateAndTime.Day(dtePeriodo) - 1))
        Return DateSerial(strano, strMes, strDia)

    End Function

    ''' <summary>
    ''' Same audit copy as SalvarAuditoriaSimples, but pWhere is an Integer and becomes the whole
    ''' WHERE clause. MySQL treats a bare nonzero number as true, so every row is copied; 0 copies
    ''' none. No return type is declared, so the Executar result comes back as Object.
    ''' </summary>
    Public Shared Function SalvarAuditoriaSimplesMultipla(ByVal pTabela As String, ByVal pWhere As Integer, ByVal pEvento As String)
        Dim strSQL As String = ""
        Dim strTabelaAuditoria As String = ""
        strTabelaAuditoria = pTabela & "_auditoria"
        strSQL = "INSERT INTO " & strTabelaAuditoria & " "
        strSQL &= "(SELECT *, "
        strSQL &= "0, "
        strSQL &= "CURRENT_TIMESTAMP(), "
        strSQL &= "'" & EscaparSQL(pEvento) & "', "
        strSQL &= usuario.id & ", "
        strSQL &= "'" & EscaparSQL(usuario.nome) & "' "
        strSQL &= "FROM " & pTabela & " "
        strSQL &= "WHERE " & pWhere & ") "

        Return classMySQL.Executar(strSQL, False, False, 0)
    End Function

    ''' <summary>
    ''' Drops the time of both dates, then walks each day after the start up to and including the
    ''' end. Each day adds 1, and a Saturday, Sunday or holiday adds 1 more. Friday to Monday gives
    ''' Saturday 2, Sunday 2 and Monday 1, which is 5. An end on or before the start gives 0.
    ''' </summary>
    Public Shared Function RetornaPrazoReal(ByVal pDataInicial As Date, ByVal pDataFinal As Date) As Double
        Dim dblDias As Double = 0
        Dim dblFeriadoFdSemana As Double = 0
        Dim d As Date

        pDataInicial = DateSerial(pDataInicial.Year, pDataInicial.Month, pDataInicial.Day)
        pDataFinal = DateSerial(pDataFinal.Year, pDataFinal.Month, pDataFinal.Day)

        d = pDataInicial.AddDays(1)

        Do Until d > pDataFinal
            dblDias = dblDias + 1
            If Weekday(d, vbSunday) = vbSaturday Or Weekday(d, vbSunday) = vbSunday Or classPrincipal.VerificaFeriado(d) Then
                dblFeriadoFdSemana = dblFeriadoFdSemana + 1
            End If
            d = d.AddDays(1)
        Loop

        Return dblDias + dblFeriadoFdSemana
    End Function

    ''' <summary>
    ''' True when feriados has a row for the date part of adteVcto. A failed query leaves the
    ''' recordset closed and the result False.
    ''' </summary>
    Public Shared Function VerificaFeriado(ByVal adteVcto As Date) As Boolean
        Dim rs As New ADODB.Recordset
        VerificaFeriado = False

        classMySQL.Consultar("SELECT * FROM `feriados` WHERE `data` = '" & Format(adteVcto, "yyyy-MM-dd") & "' ", rs, True, True)
        With rs
            If .State = ADODB.ObjectStateEnum.adStateOpen Then
                VerificaFeriado = .RecordCount > 0
                .Close()
            End If
        End With

        rs = Nothing
    End Function

    ''' <summary>
    ''' Holidays on or after the date, in whatever order the query returns them, since there is no
    ''' ORDER BY.
    ''' </summary>
    Public Shared Function RetornaFeriadosApartirDaData(ByVal adteVcto As Date) As Date()
        Dim DataArray As New List(Of Date)
        Dim rs As New ADODB.Recordset

        classMySQL.Consultar("SELECT * FROM `feriados` WHERE `data` >= '" & Format(adteVcto, "yyyy-MM-dd") & "' ", rs, True, True)
        ' As in VerificaFeriado, a failed query leaves the recordset closed and gives no dates.
        While rs.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs.EOF = False
            DataArray.Add(CDate(rs.Fields("data").Value))
            rs.MoveNext()
        End While
        If rs.State = ADODB.ObjectStateEnum.adStateOpen Then rs.Close()
        Return DataArray.ToArray
    End Function

    ''' <summary>
    ''' "HS" gives the plain elapsed hours, rounded to 2 places, with no weekend or holiday logic.
    ''' "DC" and "DU" collect days into DiasPrazos and turn them into fractional days. Any other
    ''' code collects nothing and falls to the raw elapsed-days result below. dtmDataAtual keeps the
    ''' request's time of day as it advances, which matters for the weekend tests and for the first
    ''' stored element.
    ''' </summary>
    Public Shared Function GetQuantidadeHorasOuDias(ByVal pDataSolicitacao As Date, ByVal pDataConclusao As Date, ByVal pTipoCalculo As String) As Double
        Dim dblDiasPrazo As Double = 0
        Dim dblHorasIniciais As Double = 0
        Dim dblHorasFinais As Double = 0
        Dim lngDiasNaoUteis As Long = 0
        Dim dblDiasInteiros As Double
        Dim dtmDataAtual As Date
        Dim DiasPrazos() As Date = Nothing

        If pTipoCalculo = "HS" Then
            Return Math.Round(DateDiff(DateInterval.Second, pDataSolicitacao, pDataConclusao) / 3600, 2)
        End If

        dtmDataAtual = pDataSolicitacao

        ' Compares date parts only, so the request and conclusion days are both visited. A
        ' conclusion before the request means no pass at all, and the raw, negative elapsed days
        ' are returned.
        Do Until DateSerial(dtmDataAtual.Year, dtmDataAtual.Month, dtmDataAtual.Day) > DateSerial(pDataConclusao.Year, pDataConclusao.Month, pDataConclusao.Day)
            Select Case pTipoCalculo
                Case "DU"
                    ' Weekday without a first-day argument counts from Sunday. lngDiasNaoUteis
                    ' counts the skipped days: weekends and weekday holidays.
                    Select Case Weekday(dtmDataAtual)

                        Case vbSunday
                            ' A Sunday is collected only when it equals the conclusion exactly,
                            ' time included. That needs the same time of day as the request.
                            If dtmDataAtual = pDataConclusao Then
                                If DiasPrazos Is Nothing Then
                                    ' The first element keeps dtmDataAtual with the request's time
                                    ' of day, even when it is a later weekday than the request.
                                    ' Later elements are stored at midnight through DateSerial,
                                    ' and only the first one's time feeds dblHorasIniciais.
                                    ReDim DiasPrazos(0)
                                    DiasPrazos(DiasPrazos.Length - 1) = dtmDataAtual
                                Else
                                    ReDim Preserve DiasPrazos(DiasPrazos.Length)
                                    DiasPrazos(DiasPrazos.Length - 1) = DateSerial(dtmDataAtual.Year, dtmDataAtual.Month, dtmDataAtual.Day)
                                End If
                            End If
                            lngDiasNaoUteis += 1

                        Case vbMonday, vbTuesday, vbWednesday, vbThursday, vbFriday
                            If VerificaFeriado(dtmDataAtual) = False Then
                                If DiasPrazos Is Nothing Then
                                    ReDim DiasPrazos(0)
                                    DiasPrazos(DiasPrazos.Length - 1) = dtmDataAtual
                                Else
                                    ReDim Preserve DiasPrazos(DiasPrazos.Length)
                                    DiasPrazos(DiasPrazos.Length - 1) = DateSerial(dtmDataAtual.Year, dtmDataAtual.Month, dtmDataAtual.Day)
                                End If
                            Else
                                lngDiasNaoUteis += 1
                            End If

                        Case vbSaturday
                            ' A Saturday is collected only when the day after it, at the request's
                            ' time, equals the conclusion exactly.
                            If dtmDataAtual.AddDays(1) = pDataConclusao Then
                                If DiasPrazos Is Nothing Then
                                    ReDim DiasPrazos(0)
                                    DiasPrazos(DiasPrazos.Length - 1) = dtmDataAtual
                                Else
                                    ReDim Preserve DiasPrazos(DiasPrazos.Length)
                                    DiasPrazos(DiasPrazos.Length - 1) = DateSerial(dtmDataAtual.Year, dtmDataAtual.Month, dtmDataAtual.Day)
                                End If
                            End If
                            lngDiasNaoUteis += 1

                    End Select
                Case "DC"
                    If DiasPrazos Is Nothing Then
                        ReDim DiasPrazos(0)
                        DiasPrazos(DiasPrazos.Length - 1) = dtmDataAtual
                    Else
                        ReDim Preserve DiasPrazos(DiasPrazos.Length)
                        DiasPrazos(DiasPrazos.Length - 1) = DateSerial(dtmDataAtual.Year, dtmDataAtual.Month, dtmDataAtual.Day)
                    End If
            End Select

            dtmDataAtual = dtmDataAtual.AddDays(1)
        Loop

        ' Nothing collected ("DU" over weekends or holidays only, or an unknown code): the raw
        ' elapsed time in days, rounded to 4 places.
        If DiasPrazos Is Nothing Then
            Return Math.Round(DateDiff(DateInterval.Minute, New DateTime(pDataSolicitacao.Year, pDataSolicitacao.Month, pDataSolicitacao.Day, pDataSolicitacao.Hour, pDataSolicitacao.Minute, pDataSolicitacao.Second), New DateTime(pDataConclusao.Year, pDataConclusao.Month, pDataConclusao.Day, pDataConclusao.Hour, pDataConclusao.Minute, pDataConclusao.Second)) / 60 / 24, 4)
        End If

        ' With several elements, the last one becomes the real conclusion timestamp, so that the
        ' hours on the final day can be measured.
        If DiasPrazos.Length > 1 Then
            DiasPrazos(DiasPrazos.Length - 1) = pDataConclusao
        End If

        dblDiasInteiros = 0
        Select Case DiasPrazos.Length
            Case 0
                MsgBox("Problemas na contagem dos prazos!" & vbCrLf & vbCrLf & "Entre em contato com o helpdesk da WELDAVIK para solução do problema.", MsgBoxStyle.Exclamation)
                Return 1
            Case 1
                ' One collected day: the raw elapsed days, less the skipped days for "DU", but
                ' never below 1. Friday 08:00 to Sunday 20:00 is 2.5 days with 2 skipped days,
                ' which gives 0.5. If the elapsed days do not exceed the skipped ones, the result
                ' is 1.
                dblDiasInteiros = Math.Round(DateDiff(DateInterval.Minute, New DateTime(pDataSolicitacao.Year, pDataSolicitacao.Month, pDataSolicitacao.Day, pDataSolicitacao.Hour, pDataSolicitacao.Minute, pDataSolicitacao.Second), New DateTime(pDataConclusao.Year, pDataConclusao.Month, pDataConclusao.Day, pDataConclusao.Hour, pDataConclusao.Minute, pDataConclusao.Second)) / 60 / 24, 4)
                If pTipoCalculo = "DU" Then
                    If dblDiasInteiros > lngDiasNaoUteis Then
                        dblDiasInteiros -= lngDiasNaoUteis
                    Else
                        dblDiasInteiros = 1
                    End If
                End If
                Return dblDiasInteiros
            Case Else
                ' Hours from the first element's time to 23:59:59 of its day, plus 24 for each
                ' middle day, plus hours from midnight to the conclusion time. "DC" from Monday
                ' 10:00 to Wednesday 16:00 gives 839 minutes (13.98 h), 24 and 16, so 53.98 h and
                ' a result of 2.2492. "DU" from Friday 10:00 to Monday 16:00 has two elements and
                ' gives 29.98 h, or 1.2492.
                dblHorasIniciais = Math.Round(DateDiff(DateInterval.Minute, New DateTime(DiasPrazos(0).Year, DiasPrazos(0).Month, DiasPrazos(0).Day, DiasPrazos(0).Hour, DiasPrazos(0).Minute, DiasPrazos(0).Second), New DateTime(DiasPrazos(0).Year, DiasPrazos(0).Month, DiasPrazos(0).Day, 23, 59, 59)) / 60, 2)
                dblHorasFinais = Math.Round(DateDiff(DateInterval.Minute, New DateTime(DiasPrazos(DiasPrazos.Length - 1).Year, DiasPrazos(DiasPrazos.Length - 1).Month, DiasPrazos(DiasPrazos.Length - 1).Day, 0, 0, 0), New DateTime(DiasPrazos(DiasPrazos.Length - 1).Year, DiasPrazos(DiasPrazos.Length - 1).Month, DiasPrazos(DiasPrazos.Length - 1).Day, DiasPrazos(DiasPrazos.Length - 1).Hour, DiasPrazos(DiasPrazos.Length - 1).Minute, DiasPrazos(DiasPrazos.Length - 1).Second)) / 60, 2)
                dblDiasPrazo = (dblHorasIniciais) + ((DiasPrazos.Length - 2) * 24) + dblHorasFinais

                Return Math.Round(dblDiasPrazo / 24, 4)
        End Select
    End Function

    ''' <summary>
    ''' The deadline date after pPrazo units from the request. "HS" steps hour by hour and counts
    ''' only hours that land on a weekday that is not a holiday. "DU" steps day by day the same way.
    ''' "DC" adds calendar days. A zero or negative pPrazo, or an unknown code, returns the start
    ''' unchanged, apart from the "DU" weekend shift. Holidays are loaded once from the request date
    ''' on.
    ''' </summary>
    Public Shared Function GetDataLimite(ByVal pDataSolicitacao As Date, ByVal pTipoCalculo As String, ByVal pPrazo As Integer) As Date
        Dim result As Date = pDataSolicitacao
        Dim diasUteis As System.DayOfWeek() = {DayOfWeek.Monday, DayOfWeek.Tuesday, DayOfWeek.Wednesday, DayOfWeek.Thursday, DayOfWeek.Friday}
        Dim feriados As Date() = RetornaFeriadosApartirDaData(pDataSolicitacao)
        Select Case pTipoCalculo
            Case "HS"
                Dim i As Integer
                While i < pPrazo
                    result = result.AddHours(1)
                    ' Friday 23:30 with pPrazo 1 skips the weekend hours and ends on Monday 00:30.
                    If diasUteis.Contains(result.DayOfWeek) AndAlso (Not feriados.Contains(result.Date)) Then
                        i += 1
                    End If
                End While
            Case "DU"
                ' A weekend request first moves to Monday, keeping its time, before counting
                ' starts. So Saturday with pPrazo 1 ends on Tuesday, and Friday with pPrazo 1 ends
                ' on Monday, holidays aside.
                If result.DayOfWeek = DayOfWeek.Saturday Then
                    result = result.AddDays(2)
                ElseIf result.DayOfWeek = DayOfWeek.Sunday Then
                    result = result.AddDays(1)
                End If
                Dim i As Integer
                While i < pPrazo
                    result = result.AddDays(1)
                    If diasUteis.Contains(result.DayOfWeek) AndAlso (Not feriados.Contains(result.Date)) Then
                        i += 1
                    End If
                End While
            Case "DC"
                result = result.AddDays(pPrazo)
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Next matricula is the highest value across consumidor and reclamante plus one. MAX gives
    ''' NULL on empty tables, so that case, a failed query and any exception all give 1. The value
    ''' is held as Double and converted to Integer on return.
    ''' </summary>
    Public Shared Function GetMatricula() As Integer
        Dim dblNovaMatricula As Double = 1
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset
        Try

            strSQL = "SELECT MAX(`matricula`) + 1 AS `nova_matricula` FROM ("
            strSQL &= "SELECT `id`, `matricula`, 'C' AS `tipo` FROM `consumidor` "
            strSQL &= "UNION ALL "
            strSQL &= "SELECT `id`, `matricula`, 'R' AS `tipo` FROM `reclamante` "
            strSQL &= "ORDER BY `matricula`"
            strSQL &= ") AS `cons` "

            If Modulos.classMySQL.Consultar(strSQL, rs, True, True) Then
                With rs
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        If .RecordCount > 0 Then
                            dblNovaMatricula = IIf(IsDBNull(.Fields("nova_matricula").Value), 1, .Fields("nova_matricula").Value)
                        End If
                        .Close()
                    End If
                End With
            End If

            Return dblNovaMatricula
        Catch ex As Exception
            Return 1
        Finally
            rs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns "" on success, otherwise a text describing the problem. The server, sender and
    ''' credentials come from GetConfig settings. An empty diretorio_anexo sends no attachment, and
    ''' the body is always sent as HTML.
    ''' </summary>
    Public Shared Function EnviarEmail(ByVal email_destino() As String, ByVal diretorio_anexo As String, ByVal corpo_email As String, ByVal assunto As String, ByVal email_cc() As String) As String
        Dim str_ServidorSmtp As String = GetConfig("email.ServidorSMTP", Nothing, "", "")
        Dim str_MsgErro As String = ""

        If Trim(str_ServidorSmtp) = "" Then
            Return "Endereço SMTP não configurado, deve-se criar a configuração com a propriedade email.ServidorSMTP e tentar novamente."
        End If

        Dim smtp As SmtpClient = New SmtpClient(str_ServidorSmtp)
        Dim enderecoEmail As String = GetConfig("email.Endereco", Nothing, "", "")
        ' The port is always 587, whatever the settings hold.
        smtp.Port = 587

        If Trim(enderecoEmail) = "" Then
            Return "Endereço de Email da Empresa não configurado, deve-se criar a configuração com a propriedade email.endereco.email e tentar novamente."
        End If

        Dim mail = New MailMessage()

        ' Credentials are sent only when the setting is exactly "S", and then only over SSL.
        If GetConfig("email.autenticacao", Nothing, "", "") = "S" Then
            smtp.EnableSsl = True
            smtp.Credentials = New System.Net.NetworkCredential(CStr(GetConfig("email.Usuario", Nothing, "", "")), CStr(GetConfig("email.Senha", Nothing, "", "")))
        End If

        mail.Attachments.Clear()
        If diretorio_anexo <> "" Then
            mail.Attachments.Add(New Attachment(diretorio_anexo))
        End If
        mail.From = New MailAddress(enderecoEmail)
        mail.IsBodyHtml = True
        mail.Subject = assunto
        mail.Body = corpo_email

        ' A Nothing array or a malformed address stops here: nothing is sent and the problem is
        ' returned.
        Try
            If email_cc.Length > 0 Then
                For x As Integer = 0 To email_cc.Length - 1
                    ' In VB a string compared with Nothing is compared with "", so both Nothing
                    ' and empty entries are skipped.
                    If email_cc(x) <> Nothing Then
                        mail.CC.Add(New MailAddress(email_cc(x)))
                    End If
                Next
            End If

            If email_destino.Length > 0 Then
                For x As Integer = 0 To email_destino.Length - 1
                    If email_destino(x) <> Nothing Then
                        mail.To.Add(New MailAddress(email_destino(x)))
                    End If
                Next
            End If
        Catch ex As Exception
            mail.Dispose()
            Return "Problemas ao enviar email: " & ex.Message
        End Try
        ' Every message that gets this far also goes, as a blind copy, to one fixed address.
        mail.Bcc.Add(New MailAddress("helpdesk@drarorix.example"))

        ' Finally disposes the message, which releases any attachment file, and the client,
        ' whether Send succeeds or throws.
        Try
            smtp.Send(mail)
            Return ""
        Catch ex As Exception
            Return "Problemas ao enviar email: " & ex.Message
        Finally
            mail.Dispose()
            smtp.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts rows in the backup table of the schema named by strBD_PlanoContas for that date and
    ''' database name. The result is True only for a count above zero; a failed query or NULL leaves
    ''' False.
    ''' </summary>
    Public Shared Function BackupExiste(ByVal pDatabase As String, ByVal pData As Date) As Boolean
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset

        strSQL = "SELECT COUNT(*) "
        strSQL &= "FROM `" & strBD_PlanoContas & "`.`backup` "
        strSQL &= "WHERE `data` = '" & Format(pData, "yyyy-MM-dd") & "' "
        strSQL &= "AND `database` = '" & EscaparSQL(pDatabase) & "' "

        BackupExiste = False

        If classMySQL.Consultar(strSQL, rs, True, True) Then
            If rs.RecordCount > 0 Then
                If Not IsDBNull(rs.Fields(0).Value) Then
                    If rs.Fields(0).Value > 0 Then
                        BackupExiste = True
                    End If
                End If
            End If
        End If
    End Function

    Public Shared Function GetFileSize(ByVal pCaminhoArquivo As String) As Long
        ' FileInfo.Length throws when the file does not exist.
        Return New FileInfo(pCaminhoArquivo).Length
    End Function

    ''' <summary>
    ''' pCampo, pTabela and pCriterio are inserted as raw SQL, so pCriterio must be a whole
    ''' condition such as "id = 5". The result is True when at least one row matches; a failed query
    ''' or any exception gives False.
    ''' </summary>
    Public Shared Function VerificaRegistroTabela(ByVal pCampo As String, ByVal pTabela As String, Optional ByVal pCriterio As String = "") As Boolean
        Dim blnRetorno As Boolean = False
        Dim strSQL As String = ""
        Dim rs As New ADODB.Recordset

        Try
            strSQL = "SELECT " & pCampo & " "
            strSQL &= "  FROM " & pTabela & " "

            If pCriterio.Length > 0 Then
                strSQL &= "WHERE " & pCriterio & " "
            End If

            If classMySQL.Consultar(strSQL, rs, True, True) Then
                With rs
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        blnRetorno = .RecordCount > 0
                        .Close()
                    End If
                End With
            End If

            Return blnRetorno

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Shared Function VerificaSeExisteDabaBase(ByVal astr_DataBase As String) As Boolean
        Dim bln_DataBaseExiste As Boolean = False
        ' The name is checked against information_schema.schemata. A failed query or any exception
        ' gives False.
        Dim strSQL As String = "SELECT DISTINCT schema_name FROM information_schema.schemata WHERE schema_name = '" & EscaparSQL(astr_DataBase) & "'"
        Dim rs As New ADODB.Recordset
        Try
            If Modulos.classMySQL.Consultar(strSQL, rs, True, True) Then
                With rs
                    If .State = ADODB.ObjectStateEnum.adStateOpen Then
                        If .RecordCount > 0 Then
                            bln_DataBaseExiste = True
                        End If
                    End If
                    .Close()
                End With
            End If
            Return bln_DataBaseExiste
        Catch ex As Exception
            Return False
        Finally
            rs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Readies a text for a MySQL single-quoted literal. With pRetirar False, backslashes and single
    ''' quotes are doubled. With True they are dropped, so the text is already safe in a literal and
    ''' escaping it again leaves it unchanged. Nothing gives "".
    ''' </summary>
    Public Shared Function SetStringMySql(ByVal texto As String, ByVal pRetirar As Boolean) As String
        If texto Is Nothing Then Return ""
        If pRetirar Then Return texto.Replace("\", "").Replace("'", "")
        Return EscaparSQL(texto)
    End Function

    ''' <summary>
    ''' A number written for SQL with a dot as decimal separator in any culture: 2,5 gives "2.5".
    ''' </summary>
    Public Shared Function SetDoubleMySql(ByVal valor As Object) As String
        ' CDbl throws on DBNull or non-numeric text and turns Nothing into 0; text input is parsed
        ' in the current culture.
        Return CDbl(valor).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Only the digits of the text: "(48) 9888-7777" gives "4898887777". Nothing gives "".
    ''' </summary>
    Public Shared Function GetNumericFromString(ByVal texto As String) As String
        If texto Is Nothing Then Return ""
        Return System.Text.RegularExpressions.Regex.Replace(texto, "[^0-9]", "")
    End Function

    ''' <summary>
    ''' The text without any of the given characters: ("123.456-7", ".-") gives "1234567".
    ''' </summary>
    Public Shared Function RetirarCaracter(ByVal texto As String, ByVal caracteres As String) As String
        If texto Is Nothing Then Return ""
        ' A Nothing character list removes nothing.
        For Each caracter As Char In If(caracteres, "")
            texto = texto.Replace(caracter, "")
        Next
        Return texto
    End Function


#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Backslashes are doubled before quotes, so the quote step adds none for the first step to
    ''' see. "O'Brien" gives "O''Brien", and "C:\x" gives "C:\\x". Nothing is returned as Nothing,
    ''' which &amp; joins as empty text.
    ''' </summary>
    Private Shared Function EscaparSQL(ByVal pValor As String) As String
        If pValor Is Nothing Then Return pValor
        Return pValor.Replace("\", "\\").Replace("'", "''")
    End Function

#End Region

End Class
