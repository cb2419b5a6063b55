''' <summary>Dates, periods, deadlines and holidays. 21/04/2031 is a Monday holiday.</summary>
Public Class DatasTests
    ''' <summary>
    ''' Monday 21 April 2031. The weekend and deadline expectations below depend on this date
    ''' falling on a Monday.
    ''' </summary>
    Private Shared ReadOnly Feriado As New Date(2031, 4, 21)

    Public Sub New()
        Conecta()
        ' REPLACE lets this constructor, which runs before every test, rewrite the row left by an
        ' earlier run instead of failing on it.
        Sql("REPLACE INTO feriados (data, descricao) VALUES (?, ?)", Feriado, "Tiradentes")
    End Sub

    <Fact>
    Public Sub Datas_do_servidor()
        ' The month comes before the year. February 2024 is a leap month, so the result is 29.
        Assert.Equal(29, classPrincipal.GetUltimoDiaMes(2, 2024))
        Assert.Equal(31, classPrincipal.GetUltimoDiaMes(12, 2023))
        ' Today is taken from the database server, so the date strings are compared against the
        ' server's day.
        Dim hoje As Date = CDate(Valor("SELECT CURRENT_DATE"))
        ' Type 1 gives dd/MM/yyyy and type 2 gives yyyy-MM-dd.
        Assert.Equal(hoje.ToString("dd/MM/yyyy"), classPrincipal.BuscarDataAtual(1))
        Assert.Equal(hoje.ToString("yyyy-MM-dd"), classPrincipal.BuscarDataAtual(2))
        Assert.Matches("^\d\d:\d\d:\d\d$", classPrincipal.BuscarHoraAtual())
        Assert.InRange(classPrincipal.BuscaDataHoraAtual(), Now.AddMinutes(-1), Now.AddMinutes(1))
        ' The first and last day of the current month come back as the CStr text of those dates.
        Assert.Equal(CStr(New Date(hoje.Year, hoje.Month, 1)), classPrincipal.PeriodoInicial())
        Assert.Equal(CStr(New Date(hoje.Year, hoje.Month, Date.DaysInMonth(hoje.Year, hoje.Month))), classPrincipal.PeriodoFinal())
    End Sub

    <Fact>
    Public Sub BuscarDataAtual_com_tipo_invalido_avisa()
        Dim texto As String = Nothing
        ' Type 3 matches neither format. It returns an empty string and shows one warning, whose
        ' text ends in a space.
        Dim textos = Mensagens(Sub() texto = classPrincipal.BuscarDataAtual(3))
        Assert.Equal("", texto)
        Assert.Equal("Parâmetro de data inválido ", Assert.Single(textos))
    End Sub

    <Fact>
    Public Sub Feriados()
        Assert.True(classPrincipal.VerificaFeriado(Feriado))
        Assert.False(classPrincipal.VerificaFeriado(Feriado.AddDays(1)))
        ' The list covers holidays on or after the given date: from 18 April it contains the 21st,
        ' and from the 22nd it does not.
        Assert.Contains(Feriado, classPrincipal.RetornaFeriadosApartirDaData(Feriado.AddDays(-3)))
        Assert.DoesNotContain(Feriado, classPrincipal.RetornaFeriadosApartirDaData(Feriado.AddDays(1)))
    End Sub

    <Fact>
    Public Sub RetornaPrazoReal_conta_fim_de_semana_e_feriado_duas_vezes()
        ' Thursday to Tuesday: five days, of which Saturday, Sunday and the holiday count again.
        Assert.Equal(8, classPrincipal.RetornaPrazoReal(New Date(2031, 4, 17, 15, 0, 0), New Date(2031, 4, 22)))
        ' An empty span counts zero days.
        Assert.Equal(0, classPrincipal.RetornaPrazoReal(New Date(2031, 4, 18), New Date(2031, 4, 18)))
    End Sub

    <Fact>
    Public Sub GetQuantidadeHorasOuDias_por_tipo()
        Dim segunda As New Date(2031, 4, 14, 14, 0, 0)
        Dim quarta As New Date(2031, 4, 16, 10, 0, 0)
        ' From Monday 14:00 to Wednesday 10:00 is 44 hours.
        Assert.Equal(44, classPrincipal.GetQuantidadeHorasOuDias(segunda, quarta, "HS"))
        Assert.Equal(1.8325, classPrincipal.GetQuantidadeHorasOuDias(segunda, quarta, "DC"))
        ' With no weekend or holiday inside the span, calendar days and working days agree.
        Assert.Equal(1.8325, classPrincipal.GetQuantidadeHorasOuDias(segunda, quarta, "DU"))
        ' Friday to Tuesday: working days leave out the weekend and the holiday.
        Dim sexta As New Date(2031, 4, 18, 14, 0, 0)
        Dim terca As New Date(2031, 4, 22, 10, 0, 0)
        ' Working days come out exactly three below calendar days here, one each for Saturday,
        ' Sunday and the Monday holiday. Both spans end 20 hours past a whole number of days and
        ' share the fraction 0.8325.
        Assert.Equal(0.8325, classPrincipal.GetQuantidadeHorasOuDias(sexta, terca, "DU"))
        Assert.Equal(3.8325, classPrincipal.GetQuantidadeHorasOuDias(sexta, terca, "DC"))
        ' For the unrecognised type "XX", 08:00 Monday to 20:00 Tuesday is 36 hours, returned as
        ' 1.5.
        Assert.Equal(1.5, classPrincipal.GetQuantidadeHorasOuDias(New Date(2031, 4, 14, 8, 0, 0), New Date(2031, 4, 15, 20, 0, 0), "XX"))
    End Sub

    <Fact>
    Public Sub GetDataLimite_pula_fim_de_semana_e_feriado()
        ' Ten hours from Friday 17:00: seven reach midnight, the weekend is passed over, and the
        ' remaining three end at Monday 03:00.
        Assert.Equal(New Date(2031, 4, 14, 3, 0, 0), classPrincipal.GetDataLimite(New Date(2031, 4, 11, 17, 0, 0), "HS", 10))
        ' The same ten hours from Friday 18 April also pass over the Monday holiday and end on
        ' Tuesday at 03:00.
        Assert.Equal(New Date(2031, 4, 22, 3, 0, 0), classPrincipal.GetDataLimite(New Date(2031, 4, 18, 17, 0, 0), "HS", 10))
        ' One working day from Saturday 12 April ends on Tuesday 15. From Saturday 19 it ends on
        ' Tuesday 22, because Monday 21 is the holiday.
        Assert.Equal(New Date(2031, 4, 15), classPrincipal.GetDataLimite(New Date(2031, 4, 12), "DU", 1))
        Assert.Equal(New Date(2031, 4, 22), classPrincipal.GetDataLimite(New Date(2031, 4, 19), "DU", 1))
        ' Three calendar days from Friday 18 land on Monday 21, counting the weekend and the
        ' holiday.
        Assert.Equal(New Date(2031, 4, 21), classPrincipal.GetDataLimite(New Date(2031, 4, 18), "DC", 3))
        ' An unrecognised type returns the start date unchanged.
        Assert.Equal(New Date(2031, 4, 18), classPrincipal.GetDataLimite(New Date(2031, 4, 18), "ZZ", 3))
    End Sub

    <Fact>
    Public Sub Tempo_de_atendimento_e_conclusao_da_vistoria()
        Sql("DELETE FROM os WHERE id = '880001'")
        ' Order 880001 has sub 1 concluded on 16 April. Subs 2 and 3 have sub 1 as parent, and
        ' only sub 3 carries a rejection date.
        Sql("INSERT INTO os (id, id_sub, id_class_comercial, id_uc, data_conclusao) VALUES ('880001', 1, '30.01', 5, ?)", New Date(2031, 4, 16, 12, 0, 0))
        Sql("INSERT INTO os (id, id_sub, id_sub_parent, id_uc, data_conclusao) VALUES ('880001', 2, 1, 5, ?)", New Date(2031, 4, 14, 12, 0, 0))
        Sql("INSERT INTO os (id, id_sub, id_sub_parent, id_uc, data_conclusao, data_reprovacao) VALUES ('880001', 3, 1, 5, ?, ?)", New Date(2031, 4, 15, 12, 0, 0), New Date(2031, 4, 15, 13, 0, 0))
        ' The 48 hours equal the span from sub 2's conclusion, which GetDataConclusaoVistoria
        ' returns below, to sub 1's conclusion. The minute interval gives 0 here.
        Assert.Equal(2, classPrincipal.GetTempoAtendimento(880001, 1, DateInterval.Day))
        Assert.Equal(48, classPrincipal.GetTempoAtendimento(880001, 1, DateInterval.Hour))
        Assert.Equal(0, classPrincipal.GetTempoAtendimento(880001, 1, DateInterval.Minute))
        ' Sub 2 has no child rows and gives 0 days.
        Assert.Equal(0, classPrincipal.GetTempoAtendimento(880001, 2, DateInterval.Day))
        ' An order not yet concluded gives 0 hours, as it gives 0 days.
        Sql("UPDATE os SET data_conclusao = NULL WHERE id = '880001' AND id_sub = 1")
        Assert.Equal(0, classPrincipal.GetTempoAtendimento(880001, 1, DateInterval.Hour))
        Assert.Equal(New Date(2031, 4, 14, 12, 0, 0), classPrincipal.GetDataConclusaoVistoria(880001, 1, 5))
        ' Asking with UC 6 instead of 5 finds no match, and the result is Date.MinValue.
        Assert.Equal(Date.MinValue, classPrincipal.GetDataConclusaoVistoria(880001, 1, 6))
    End Sub
End Class
