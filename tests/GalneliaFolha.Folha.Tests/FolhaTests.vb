Imports Galnelia.Folha
Imports Xunit
Imports C = FolhaPagamento.Tests.Cenario

''' <summary>
''' Folha de pagamento: ciclo da folha, inclusão de funcionários, itens, lançamentos futuros e o
''' cálculo dos tributos (INSS e IR semeados pela sessão), conferido com contas feitas à mão.
''' </summary>
<Collection("Folha")>
Public Class FolhaTests

    ''' <summary>
    ''' Payroll lifecycle: a closed payroll refuses alteration and deletion until it is reopened,
    ''' and removing employees or deleting the payroll also clears their tax rows.
    ''' </summary>
    <Fact>
    Public Sub CicloDaFolhaFechaReabreEExclui()
        Dim f As New Folha(C.S)
        Dim id = C.NovaFolha("Ciclo 01/2026", #1/1/2026#, #1/31/2026#)
        ' A trimmed, case-different copy of an existing description is refused.
        Assert.Equal(Folha.ResultadoGravacaoFolha.DescricaoJaExiste, f.IncluirFolha(New Folha.stFolha With {.Descricao = " ciclo 01/2026 ", .PeriodoInicio = #1/1/2026#, .PeriodoFim = #1/31/2026#}))
        ' A description made only of spaces is reported as empty even though no period is given.
        Assert.Equal(Folha.ResultadoGravacaoFolha.DescricaoVazia, f.IncluirFolha(New Folha.stFolha With {.Descricao = "  "}))
        Assert.Contains(id, f.RetornaFolhasEmAberto())

        ' Closing takes the payroll off the open list and blocks both AlterarFolha and
        ' ExcluirFolha with FolhaEncerrada.
        f.FecharFolha(id)
        Assert.True(f.FolhaEncerrada(id))
        Assert.DoesNotContain(id, f.RetornaFolhasEmAberto())
        Assert.Equal(Folha.ResultadoGravacaoFolha.FolhaEncerrada, f.AlterarFolha(id, New Folha.stFolha With {.Descricao = "Outra", .PeriodoInicio = #1/1/2026#, .PeriodoFim = #1/31/2026#}))
        Assert.Equal(Folha.ResultadoExclusaoFolha.FolhaEncerrada, f.ExcluirFolha(id))

        ' Reopening clears EncerradoEm and leaves the period as it was.
        Assert.True(f.ReabreFolha(id))
        Dim st As New Folha.stFolha
        Assert.True(f.LocalizarFolha(id, st))
        Assert.Null(st.EncerradoEm)
        Assert.Equal(#1/31/2026#, st.PeriodoFim)
        Assert.Equal(Folha.ResultadoGravacaoFolha.OK, f.AlterarFolha(id, New Folha.stFolha With {.Descricao = "Ciclo jan", .PeriodoInicio = #1/1/2026#, .PeriodoFim = #1/31/2026#, .DataPagamento = #2/5/2026#}))
        Assert.Equal("Ciclo jan", f.RetornaDescricao(id))

        Dim func = C.NovoFuncionario(2000)
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.OK, f.InsereFuncionarioFolha(func, id))
        ' Cenario employees are created without an e-mail, so this check reports true.
        Assert.True(f.TemFuncionarioSemEmailCadastrado(id, func))
        f.RemoveFuncionarioFolha(func, id)
        ' With no employees left, the id list comes back as an empty string, and the employee's
        ' tax rows are gone as well.
        Assert.Equal("", f.RetornaIDsFuncionariosFolha(id))
        Assert.Equal(0, C.Tributos(id, func).Count)
        ' The employee is inserted again so the payroll deletion is shown to clear the employee
        ' link and tax rows too.
        f.InsereFuncionarioFolha(func, id)
        Assert.Equal(Folha.ResultadoExclusaoFolha.OK, f.ExcluirFolha(id))
        Assert.Equal(Folha.ResultadoExclusaoFolha.RegistroNaoEncontrado, f.ExcluirFolha(id))
        Assert.Equal("", f.RetornaIDsFuncionariosFolha(id))
        Assert.Equal(0, C.Tributos(id, func).Count)
    End Sub

    ''' <summary>
    ''' Mensalista de 3000 com um dependente: Horas Normais = salário (220 h em minutos), Faltas e
    ''' Extras pendentes. INSS: 3000 × 11% = 330,00. IR: base 3000 − 330 − 157,47 = 2512,53, faixa
    ''' de 15% com dedução de 280,94 = 95,94. Saldo 3000 − 330 − 95,94 = 2574,06.
    ''' </summary>
    <Fact>
    Public Sub InsereFuncionarioCalculaINSSeIRComoAMao()
        ' A single dependant is enough to bring the 157.47 deduction into the IR base.
        Dim func = C.NovoFuncionario(3000)
        Assert.Equal(FuncionariosDependentes.ResultadoGravacaoDependente.OK, New FuncionariosDependentes(C.S).InsereDependente(New FuncionariosDependentes.stuDependente With {.Nome = "Filho", .FuncionarioID = func, .Nascimento = #5/5/2015#}))
        Dim id = C.NovaFolha("Fevereiro 3000", #2/1/2026#, #2/28/2026#)
        Dim f As New Folha(C.S)
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.OK, f.InsereFuncionarioFolha(func, id))

        Dim item As New FolhaItens.stuFolhaItens
        Assert.True(New FolhaItens(C.S).LocalizaFolhaItemPorEventoID(id, C.Evento("Horas Normais"), func, item))
        ' Quantity is 220 h × 60 = 13200 minutes and the unit is 3000 / 220 = 13.636…, rounded to
        ' 13.64. The total stays at the 3000 salary, not 13200 / 60 × 13.64 = 3000.80.
        Assert.Equal({13200.0, 13.64, 3000.0}, {item.Quantidade.Value, item.Unitario.Value, item.Total.Value})
        ' The Faltas and Extras items still await values, so the employee counts as pending.
        Assert.True(f.TemPendencia(id, func))

        Dim t = C.Tributos(id, func)
        Assert.Equal(330D, t("INSS"))
        Assert.Equal(95.94D, t("Imposto de Renda"))
        Assert.Equal(2574.06, New FolhaItens(C.S).RetornarSaldoTotalFuncionario(id, func), 2)

        Dim saldo, total As Double, pendente As Boolean
        ' saldo, total and pendente are filled by the call, alongside the table with one row per
        ' employee.
        Dim resumo = f.RetornaTabelaResumoFolha(id, saldo, total, pendente)
        Assert.Equal(1, resumo.Rows.Count)
        ' With one employee in the payroll, saldo and total are the same value.
        Assert.Equal({2574.06, 2574.06}, {Math.Round(saldo, 2), Math.Round(total, 2)})
        Assert.True(pendente)
        Assert.Equal("Pessoal", resumo.Rows(0)("departamento"))
    End Sub

    ''' <summary>
    ''' Salário 4000: INSS 440 passa do teto e fica 406,09; IR sobre 3593,91 na faixa de 22,5% −
    ''' 505,62 = 303,01. Uma falta de 1000 reduz as duas bases e é recalculada ao gravar o item.
    ''' </summary>
    <Fact>
    Public Sub TetoDoINSSEItemRecalculaTributos()
        Dim func = C.NovoFuncionario(4000)
        Dim id = C.NovaFolha("Fevereiro 4000", #2/1/2026#, #2/28/2026#)
        Call New Folha(C.S).InsereFuncionarioFolha(func, id)
        ' There is no dependant here, so the IR base is only 4000 − 406.09.
        Assert.Equal(406.09D, C.Tributos(id, func)("INSS"))
        Assert.Equal(303.01D, C.Tributos(id, func)("Imposto de Renda"))

        ' Falta: 1000 de desconto → INSS 3000 × 11% = 330; IR (3000 − 330) × 15% − 280,94 = 119,56.
        Dim itens As New FolhaItens(C.S), falta As New FolhaItens.stuFolhaItens
        Assert.True(itens.LocalizaFolhaItemPorEventoID(id, C.Evento("Horas Falta"), func, falta))
        ' Total is set directly to 1000, so both bases become 4000 − 1000 = 3000.
        falta.Quantidade = 4400 : falta.Unitario = 13.64 : falta.Total = 1000
        ' Altering the item is enough to recalculate the employee's taxes, with no separate call.
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.OK, itens.AlteraFolhaItem(falta, falta.ID))
        Assert.Equal(330D, C.Tributos(id, func)("INSS"))
        Assert.Equal(119.56D, C.Tributos(id, func)("Imposto de Renda"))

        Assert.Equal(FolhaItens.RespostaExclusaoFolhaItem.OK, itens.ExcluiItem(falta.ID))
        ' Deleting the absence item brings the base back to 4000, so INSS returns to the ceiling
        ' value.
        Assert.Equal(406.09D, C.Tributos(id, func)("INSS"))
        Assert.Equal(FolhaItens.RespostaExclusaoFolhaItem.RegistroNaoEncontrado, itens.ExcluiItem(falta.ID))

        ' Linhas de tributo gravadas à parte somam no total; a exclusão limpa a folha toda.
        Dim ftf As New FolhaTributosFuncionario(C.S)
        Assert.Equal(FolhaTributosFuncionario.ResultadoGravacaoFolhaTributoFuncionario.OK, ftf.IncluirFolhaTributacaoFuncionario(New FolhaTributosFuncionario.stFolhaTributosFuncionario With {.FolhaId = id, .FuncionarioId = func, .TributoFuncionarioId = C.Tributo("INSS"), .Total = 10D}))
        ' 406.09 + 303.01 + the extra 10 = 719.10, so the total adds up every recorded row,
        ' including the one inserted by hand.
        Assert.Equal(719.1, New Calculos(C.S).RetornaTotalTributacoesFuncionario(id, func), 2)
        ' Only the payroll id is passed, so the tax rows of every employee in that payroll are
        ' removed.
        ftf.ExcluirFolhaTributacaoFuncionario(id)
        Assert.Equal(0, C.Tributos(id, func).Count)
    End Sub

    ''' <summary>
    ''' Every Cenario employee is admitted on 1/1/2026, so December 2025 comes before admission, and
    ''' March 2026 comes after the dismissal on 31/1.
    ''' </summary>
    <Fact>
    Public Sub InsercaoRecusaFolhaOuFuncionarioForaDoPeriodo()
        Dim f As New Folha(C.S)
        Dim id = C.NovaFolha("Dezembro 2025", #12/1/2025#, #12/31/2025#)
        Dim demitido = C.NovoFuncionario(1000, demissao:=#1/31/2026#)
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.FuncionarioNaoAdmitido, f.InsereFuncionarioFolha(demitido, id))
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.FuncionarioDemitido, f.InsereFuncionarioFolha(demitido, C.NovaFolha("Março demitido", #3/1/2026#, #3/31/2026#)))
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.FolhaNaoEncontrada, f.InsereFuncionarioFolha(demitido, 99999))
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.FuncionarioNaoEncontrado, f.InsereFuncionarioFolha(99999, id))
    End Sub

    ''' <summary>
    ''' Lançamento futuro entra na folha que cobre sua data; valor fixo cai no dia do evento e some
    ''' se passar do fim do período; com a folha aberta não se lança mais futuro naquela data.
    ''' </summary>
    <Fact>
    Public Sub LancamentosFuturosEValoresFixosEntramNaFolha()
        Dim func = C.NovoFuncionario(2000)
        Dim comissoes = C.Evento("Comissões"), vale = C.Evento("Vale Transporte")
        Dim fe As New FuncionariosEventos(C.S)
        ' Fixed values: commission 150 on day 10 and transport voucher 80 on day 25.
        Assert.True(fe.IncluirFuncionariosEventos(New FuncionariosEventos.stFuncionariosEventos With {.FuncionarioID = func, .EventoID = comissoes, .Lancamento = FuncionariosEventos.TipoFuncionarioEventoLancamento.ValorFixo, .Valor = 150, .Dia = 10}))
        Assert.True(fe.IncluirFuncionariosEventos(New FuncionariosEventos.stFuncionariosEventos With {.FuncionarioID = func, .EventoID = vale, .Lancamento = FuncionariosEventos.TipoFuncionarioEventoLancamento.ValorFixo, .Valor = 80, .Dia = 25}))

        Dim itens As New FolhaItens(C.S)
        ' With no FolhaID this is a future posting. The unit 50.555 is later expected stored as
        ' 50.56.
        Dim futuro As New FolhaItens.stuFolhaItens With {.EventoID = comissoes, .FuncionarioID = func, .Data = #4/15/2026#, .Quantidade = 1, .Unitario = 50.555, .Total = 50.555}
        ' A missing quantity gives QuantidadeVazio, and a zero total gives TotalVazio.
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.QuantidadeVazio, itens.IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.EventoID = comissoes, .FuncionarioID = func, .Data = #4/15/2026#, .Unitario = 1, .Total = 1}))
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.TotalVazio, itens.IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.EventoID = comissoes, .FuncionarioID = func, .Data = #4/15/2026#, .Quantidade = 1, .Unitario = 1, .Total = 0}))
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.OK, itens.IncluiFolhaItem(futuro))
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.OK, itens.IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.EventoID = comissoes, .FuncionarioID = func, .Data = #5/15/2026#, .Quantidade = 1, .Unitario = 70, .Total = 70}))
        Assert.Equal(2, itens.RetornaLancamentosFuturos(func).Rows.Count)
        ' Filtering by April and by the parenthesised id list leaves only the 15/4 posting.
        Assert.Equal(1, itens.RetornaLancamentosFuturos(#4/1/2026#, #4/30/2026#, "(" & func & ")").Rows.Count)

        ' The period ends on 20/4, so the fixed value on day 25 falls outside it.
        Dim id = C.NovaFolha("Abril fixos", #4/1/2026#, #4/20/2026#)
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.OK, New Folha(C.S).InsereFuncionarioFolha(func, id))
        ' Insertion moves the April posting into the payroll, leaving only the May one as future.
        Assert.Equal(1, itens.RetornaLancamentosFuturos(func).Rows.Count)

        Dim fixo As New FolhaItens.stuFolhaItens
        Assert.False(itens.LocalizaFolhaItemPorEventoID(id, vale, func, fixo))
        Dim tab = New Galnelia.Folha.Consultas(C.S).RetornaTabela("select data, total from folha_itens where folha_id = " & id & " and evento_id = " & comissoes & " order by data", 0, False)
        ' The fixed commission is dated day 10 of the period's month, and the moved posting keeps
        ' its own date, 15/4.
        Assert.Equal({#4/10/2026#, #4/15/2026#}, {CDate(tab.Rows(0)("data")), CDate(tab.Rows(1)("data"))})
        Assert.Equal({150.0, 50.56}, {CDbl(tab.Rows(0)("total")), CDbl(tab.Rows(1)("total"))})

        ' The lancamentoid column of the remaining row gives the May item's id, which ExcluiItem
        ' accepts.
        Dim maio = CInt(itens.RetornaLancamentosFuturos(func).Rows(0)("lancamentoid"))
        Assert.Equal(FolhaItens.RespostaExclusaoFolhaItem.OK, itens.ExcluiItem(maio))
        Assert.Equal(0, itens.RetornaLancamentosFuturos(func).Rows.Count)

        ' 18/4 lies inside the employee's open April payroll, so a future posting for that date is
        ' refused.
        Assert.True(itens.TemFolhaAberta(func, #4/18/2026#))
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.LancamentoFuturoFolhaJaAberta, itens.IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.EventoID = comissoes, .FuncionarioID = func, .Data = #4/18/2026#}))
    End Sub

    <Fact>
    Public Sub ItemValidaDatasValoresELimiteDeDesconto()
        Dim func = C.NovoFuncionario(3000)
        Dim id = C.NovaFolha("Junho itens", #6/1/2026#, #6/30/2026#)
        Dim ev = C.NovoEvento("Adiantamento limitado", TipoEvento.Debito, 10)
        Dim itens As New FolhaItens(C.S)
        ' The builder sets quantity 1 and puts v in both the unit value and the total.
        Dim novo = Function(d As Date, v As Double?) New FolhaItens.stuFolhaItens With {.FolhaID = id, .EventoID = ev, .FuncionarioID = func, .Data = d, .Quantidade = 1, .Unitario = v, .Total = v}
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.DataVazia, itens.IncluiFolhaItem(novo(Nothing, 1)))
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.DataForaFolha, itens.IncluiFolhaItem(novo(#7/1/2026#, 1)))
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.TotalNegativo, itens.IncluiFolhaItem(novo(#6/10/2026#, -1)))
        Dim semEvento = novo(#6/10/2026#, 1) : semEvento.EventoID = 99999
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.EventoNaoEncontrado, itens.IncluiFolhaItem(semEvento))
        Dim obs = novo(#6/10/2026#, 1) : obs.OBS = "x; drop table folha"
        ' The test expects this observation text to be refused with ObsCaracsInvalidos.
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.ObsCaracsInvalidos, itens.IncluiFolhaItem(obs))

        ' 10% de 3000 = 300: o total acima disso é rebaixado sem erro.
        Assert.Equal(300.0, itens.RetornaValorDesconto(ev, func))
        ' 500 is above the 300 limit, yet the insert still answers OK, and the total read back is
        ' capped at 300.
        Assert.Equal(FolhaItens.RespostaGravacaoFolhaItem.OK, itens.IncluiFolhaItem(novo(#6/10/2026#, 500)))
        Dim st As New FolhaItens.stuFolhaItens
        Assert.True(itens.LocalizaFolhaItemPorEventoID(id, ev, func, st))
        Assert.Equal(300.0, st.Total.Value)
    End Sub

    ''' <summary>Tributo próprio com piso, teto e desconto de outro tributo, ligado a um evento de bônus.</summary>
    <Fact>
    Public Sub PisoTetoEDescontoEntreTributos()
        Dim tf As New TributacoesFuncionarios(C.S), faixas As New TributacoesFuncionariosFaixas(C.S)
        Dim bonus = C.NovoEvento("Bônus sindical", TipoEvento.Credito)
        ' Sindical has a floor of 10 and a ceiling of 50. Assistencial, below, deducts Sindical
        ' from its base.
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.OK, tf.IncluirTributacaoFuncionario(New TributacoesFuncionarios.stTributacoesFuncionarios With {.Nome = "Sindical", .Piso = 10, .Teto = 50}))
        Dim sind = C.Tributo("Sindical")
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.OK, tf.IncluirTributacaoFuncionario(New TributacoesFuncionarios.stTributacoesFuncionarios With {.Nome = "Assistencial", .TributacoesDescontos = {sind}}))
        Dim assist = C.Tributo("Assistencial")
        ' Both taxes have a single band from 0: Sindical at 1%, and Assistencial at 10% minus a
        ' fixed 5.
        faixas.IncluirTribucacaoFuncionarioFaixa(New TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas With {.TributacaoId = sind, .BaseAcimaDe = 0, .Aliquota = 1})
        faixas.IncluirTribucacaoFuncionarioFaixa(New TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas With {.TributacaoId = assist, .BaseAcimaDe = 0, .Aliquota = 10, .Desconto = 5})
        Dim ev As New Eventos(C.S)
        ev.IncluirTributoFuncionario(bonus, sind)
        ev.IncluirTributoFuncionario(bonus, assist)
        ' The bonus event now carries both taxes, read back in the order sind, assist.
        Assert.Equal({sind, assist}, ev.RetornaTributosFuncionarios(bonus))

        Dim func = C.NovoFuncionario(1000)
        Dim id = C.NovaFolha("Julho bônus", #7/1/2026#, #7/31/2026#)
        Dim itens As New FolhaItens(C.S)
        Dim item As New FolhaItens.stuFolhaItens With {.FolhaID = id, .EventoID = bonus, .FuncionarioID = func, .Data = #7/5/2026#, .Quantidade = 1, .Unitario = 500, .Total = 500}
        ' The result is not checked. The figures below use 500, not the 1000 salary, so only the
        ' bonus is expected in these two bases.
        itens.IncluiFolhaItem(item)
        ' 1% de 500 = 5 → piso 10; assistencial: (500 − 10) × 10% − 5 = 44.
        Assert.Equal(10D, C.Tributos(id, func)("Sindical"))
        Assert.Equal(44D, C.Tributos(id, func)("Assistencial"))

        itens.LocalizaFolhaItemPorEventoID(id, bonus, func, item)
        item.Total = 8000
        itens.AlteraFolhaItem(item, item.ID)
        ' 1% de 8000 = 80 → teto 50; assistencial: 7950 × 10% − 5 = 790.
        Assert.Equal(50D, C.Tributos(id, func)("Sindical"))
        Assert.Equal(790D, C.Tributos(id, func)("Assistencial"))

        ' Sindical is deducted by Assistencial (RegistrosEmDescontos). Assistencial is linked to
        ' the bonus, and that incidence is reported before its payroll rows.
        Assert.Equal(TributacoesFuncionarios.ResultadoExclusaoTributacaoFuncionario.RegistrosEmDescontos, tf.ExcluirTributacaoFuncionario(sind))
        Assert.Equal(TributacoesFuncionarios.ResultadoExclusaoTributacaoFuncionario.RegistrosEmIncidencias, tf.ExcluirTributacaoFuncionario(assist))
        ev.ExcluirTributosFuncionarios(bonus)
        ' With the incidences removed, the tax rows already recorded in the payroll still block
        ' the deletion.
        Assert.Equal(TributacoesFuncionarios.ResultadoExclusaoTributacaoFuncionario.RegistrosEmFolhas, tf.ExcluirTributacaoFuncionario(assist))
    End Sub

End Class
