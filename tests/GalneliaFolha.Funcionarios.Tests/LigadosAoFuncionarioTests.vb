Imports Galnelia.Folha
Imports Xunit
Imports Func = Galnelia.Folha.Funcionarios
Imports Dep = Galnelia.Folha.FuncionariosDependentes
Imports Resp = Galnelia.Folha.FuncionariosRespostas
Imports FE = Galnelia.Folha.FuncionariosEventos
Imports FF = Galnelia.Folha.FuncionariosFerias
Imports EM = Galnelia.Folha.ExamesMedicos

''' <summary>
''' Covers records tied to one employee; most tests start from the saved employee of ComFuncionario.
''' </summary>
Public Class LigadosAoFuncionarioTests

    <Fact>
    Public Sub DependentesDoFuncionario()
        Dim s As Sessao = Nothing
        Dim id = ComFuncionario(s)
        Dim dp As New Dep(s)
        ' Caio is inserted before Bia.
        Assert.Equal(Dep.ResultadoGravacaoDependente.OK, dp.InsereDependente(New Dep.stuDependente With {.Nome = "Caio", .FuncionarioID = id, .Nascimento = New Date(2015, 5, 1), .GrauParentesco = Dep.TipoGrauParentesco.Filho}))
        Assert.Equal(Dep.ResultadoGravacaoDependente.OK, dp.InsereDependente(New Dep.stuDependente With {.Nome = "Bia", .FuncionarioID = id}))
        Dim lista = dp.RetornaDependentes(id)
        ' The list comes back ordered by name, Bia before Caio.
        Assert.Equal({"Bia", "Caio"}, lista.Select(Function(x) x.Nome))
        Assert.Equal((Dep.TipoGrauParentesco.Filho, New Date(2015, 5, 1)), (lista(1).GrauParentesco, lista(1).Nascimento))
        ' A dependent saved without a birth date reads back as Date.MinValue.
        Assert.Equal(Date.MinValue, lista(0).Nascimento)
        Assert.Equal(Dep.ResultadoGravacaoDependente.NomeVazio, dp.InsereDependente(New Dep.stuDependente With {.FuncionarioID = id}))
        Assert.Equal(Dep.ResultadoGravacaoDependente.NomeCaracteresInvalidos, dp.InsereDependente(New Dep.stuDependente With {.Nome = "a; drop table x", .FuncionarioID = id}))
        ' id + 1 has no employee, so the insert is refused.
        Assert.Equal(Dep.ResultadoGravacaoDependente.FuncionarioNaoEncontrado, dp.InsereDependente(New Dep.stuDependente With {.Nome = "Rui", .FuncionarioID = id + 1}))
        ' ExcluiDependentes removes all of the employee's dependents at once.
        dp.ExcluiDependentes(id)
        Assert.Empty(dp.RetornaDependentes(id))
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        Assert.Equal(Dep.ResultadoGravacaoDependente.UsuarioNaoEncontrado, dp.InsereDependente(New Dep.stuDependente With {.Nome = "Rui", .FuncionarioID = id}))
    End Sub

    <Fact>
    Public Sub RespostasDoFuncionario()
        Dim s As Sessao = Nothing
        Dim id = ComFuncionario(s)
        Dim rp As New Resp(s)
        ' Builds an answer to question 7 for the saved employee.
        Dim dado = Function(texto As String) New Resp.stuRESPOSTA With {.FuncionarioID = id, .PerguntaID = 7, .Resposta = texto}
        Assert.Equal(Resp.ResultadoGravacaoResposta.OK, rp.IncluirResposta(dado("Azul")))
        ' One answer per employee and question; a second one is refused, and AlterarResposta finds
        ' the answer by employee and question ids.
        Assert.Equal(Resp.ResultadoGravacaoResposta.RespostaJaExiste, rp.IncluirResposta(dado("Verde")))
        Assert.Equal(Resp.ResultadoGravacaoResposta.OK, rp.AlterarResposta(id, 7, dado("Verde")))
        Dim lida As New Resp.stuRESPOSTA
        Assert.True(rp.LocalizarResposta(id, 7, lida))
        Assert.Equal("Verde", lida.Resposta)
        ' There is no answer to question 8, so locating fails and changing it gives
        ' RegistroNaoEncontrado.
        Assert.False(rp.LocalizarResposta(id, 8, lida))
        Assert.Equal(Resp.ResultadoGravacaoResposta.RegistroNaoEncontrado, rp.AlterarResposta(id, 8, dado("Verde")))
        Assert.Equal(Resp.ResultadoGravacaoResposta.RespostaVazia, rp.IncluirResposta(dado(" ")))
        Assert.Equal(Resp.ResultadoGravacaoResposta.RespostaCaracsInvalidos, rp.IncluirResposta(dado("x; drop table y")))
        ' A zero question id or employee id is refused.
        Assert.Equal(Resp.ResultadoGravacaoResposta.PerguntaIDVazia, rp.IncluirResposta(New Resp.stuRESPOSTA With {.FuncionarioID = id, .Resposta = "a"}))
        Assert.Equal(Resp.ResultadoGravacaoResposta.FuncionarioIDVazia, rp.IncluirResposta(New Resp.stuRESPOSTA With {.PerguntaID = 7, .Resposta = "a"}))
        Assert.Equal(Resp.ResultadoExclusaoResposta.OK, rp.ExcluirResposta(id, 7))
        Assert.Equal(Resp.ResultadoExclusaoResposta.RegistroNaoEncontrado, rp.ExcluirResposta(id, 7))
        ' After one successful include, change and delete, each of log action ids 31, 32 and 33
        ' must have exactly one row.
        For Each acao In {31, 32, 33}
            Assert.Equal(1, Conta(s, "select id from logs where acao_id = " & acao))
        Next
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        ' With an empty user both insert and delete are refused.
        Assert.Equal(Resp.ResultadoGravacaoResposta.UsuarioNaoEncontrado, rp.IncluirResposta(dado("Azul")))
        Assert.Equal(Resp.ResultadoExclusaoResposta.UsuarioNaoEncontrado, rp.ExcluirResposta(id, 7))
    End Sub

    <Fact>
    Public Sub EventosDoFuncionario()
        Dim s As Sessao = Nothing
        Dim id = ComFuncionario(s)
        ' O funcionário novo já recebe os itens de inclusão automática, sem valor, para a folha.
        Dim auto = Cria_Database(s).RetornaTabela("select id from eventos where incluir_auto = TRUE order by ordem", 0).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToArray
        Dim fe As New FE(s)
        Assert.NotEmpty(auto)
        ' The employee's events must match the incluir_auto ids in the same ordem order, not just
        ' as a set.
        Assert.Equal(auto, fe.RetornaEventosFuncionarios(id).Select(Function(x) x.EventoID))
        Assert.All(fe.RetornaEventosFuncionarios(id), Sub(x) Assert.Equal((FE.TipoFuncionarioEventoLancamento.PreenchidoFolhaPagamento, False), (x.Lancamento, x.Valor.HasValue)))
        Dim ev As New Eventos(s)
        ' A new event flagged to stay off the holerite.
        Assert.Equal(Eventos.ResultadoGravacaoEvento.OK, ev.IncluirEvento(New Eventos.stEvento With {.Descricao = "Bônus", .NomeReduzido = "BO", .IgnorarImpressaoHolerite = True}))
        Dim bo = ev.RetornaID("Bônus")

        ' A fixed value of 150,25 on day 5.
        Dim fixo As New FE.stFuncionariosEventos With {.FuncionarioID = id, .EventoID = bo, .Lancamento = FE.TipoFuncionarioEventoLancamento.ValorFixo, .Valor = 150.25, .Dia = 5}
        Assert.True(fe.IncluirFuncionariosEventos(fixo))
        Dim gravado = fe.RetornaEventosFuncionarios(id).Single(Function(x) x.EventoID = bo)
        Assert.Equal((150.25, CByte(5)), (gravado.Valor.Value, gravado.Dia.Value))
        ' With False the list holds only the automatic events and leaves out the flagged Bônus;
        ' the default call includes it, one more.
        Assert.Equal(auto, ev.RetornaEventosFuncionario(id, False))
        Assert.Equal(auto.Length + 1, ev.RetornaEventosFuncionario(id).Length)
        ' Lists the employees that have the given event.
        Assert.Equal({id}, fe.RetornaFuncionariosEventos(bo))

        Dim d As FE.stFuncionariosEventos
        ' Each case changes one field of the valid fixed entry: no employee, no event, value 0,
        ' day 32.
        d = fixo : d.FuncionarioID = 0 : Assert.Equal(FE.ResultadoGravacaoFuncionarioEvento.FuncionarioVazio, fe.ChecaDados(d))
        d = fixo : d.EventoID = 0 : Assert.Equal(FE.ResultadoGravacaoFuncionarioEvento.EventoVazio, fe.ChecaDados(d))
        d = fixo : d.Valor = 0 : Assert.Equal(FE.ResultadoGravacaoFuncionarioEvento.ValorInvalido, fe.ChecaDados(d))
        d = fixo : d.Dia = 32 : Assert.Equal(FE.ResultadoGravacaoFuncionarioEvento.DiaInvalido, fe.ChecaDados(d))
        ' The insert refuses the last case too, returning False.
        Assert.False(fe.IncluirFuncionariosEventos(d))
        ' Preenchido na folha: valor e dia enviados ficam nulos.
        d = fixo : d.Lancamento = FE.TipoFuncionarioEventoLancamento.PreenchidoFolhaPagamento : d.Dia = 40
        Assert.True(fe.IncluirFuncionariosEventos(d))
        ' Day 40 is not refused here; the new row for Bônus has null value and day, beside the
        ' earlier fixed row.
        Assert.Equal(1, Conta(s, "select * from funcionarios_eventos where valor is null and dia is null and evento_id = " & bo))
        ' Clears all of the employee's events, automatic ones included.
        fe.ExcluirFuncionariosEventos(id)
        Assert.Empty(fe.RetornaEventosFuncionarios(id))
    End Sub

    <Fact>
    Public Sub FeriasAquisicaoGozoESaldo()
        Dim s As Sessao = Nothing
        Dim id = ComFuncionario(s)
        Dim ff As New FF(s)
        Dim lanc = Function(tipo As FF.TipoLancamentoFerias, d1 As Date, d2 As Date, dias As Integer) New FF.DadosFerias With {.FuncionarioID = id, .TipoLancamento = tipo, .Data1 = d1, .Data2 = d2, .Dias = dias}
        ' A 30-day acquisition period for 2024.
        Dim aq = lanc(FF.TipoLancamentoFerias.Aquisicao, #1/1/2024#, #1/1/2025#, 30)
        Assert.Equal(FF.ResultadoGravacaoFerias.OK, ff.IncluirFerias(aq))
        ' Saving it again overlaps itself.
        Assert.Equal(FF.ResultadoGravacaoFerias.PeriodoSobreposto, ff.IncluirFerias(aq))
        Assert.Equal(FF.ResultadoGravacaoFerias.OK, ff.IncluirFerias(lanc(FF.TipoLancamentoFerias.Gozo, #3/1/2024#, #3/10/2024#, 10)))
        ' Balance is acquired minus taken days: 30 − 10 = 20; an employee with no records has 0.
        Assert.Equal(20, ff.CalcularSaldo(id))
        Assert.Equal(0, ff.CalcularSaldo(id + 1))
        ' Each period overlaps the leave of 1 to 10 March 2024: starting inside, ending on its
        ' first day, enclosing it, lying inside; touching a boundary day counts.
        For Each periodo In {(#3/5/2024#, #3/20/2024#), (#2/20/2024#, #3/1/2024#), (#2/1/2024#, #4/1/2024#), (#3/3/2024#, #3/4/2024#)}
            Assert.True(FF.ResultadoGravacaoFerias.PeriodoSobreposto = ff.IncluirFerias(lanc(FF.TipoLancamentoFerias.Gozo, periodo.Item1, periodo.Item2, 2)), periodo.ToString)
        Next
        ' Dates out of range, an end before the start and zero days are each refused with their
        ' own result.
        Assert.Equal(FF.ResultadoGravacaoFerias.Data1Invalida, ff.IncluirFerias(lanc(FF.TipoLancamentoFerias.Gozo, #12/31/1899#, #3/4/2025#, 2)))
        Assert.Equal(FF.ResultadoGravacaoFerias.Data2Invalida, ff.IncluirFerias(lanc(FF.TipoLancamentoFerias.Gozo, #3/4/2025#, #1/1/2080#, 2)))
        Assert.Equal(FF.ResultadoGravacaoFerias.PeriodoInvalido, ff.IncluirFerias(lanc(FF.TipoLancamentoFerias.Gozo, #3/4/2025#, #3/3/2025#, 2)))
        Assert.Equal(FF.ResultadoGravacaoFerias.QuantidadeDeDiasInvalido, ff.IncluirFerias(lanc(FF.TipoLancamentoFerias.Gozo, #3/4/2025#, #3/5/2025#, 0)))

        Dim lista = ff.ListarFerias(id)
        ' Leave shows both dates, acquisition shows its due date, and the leave is listed first.
        Assert.Equal({"Gozo de Férias 01/03/2024 - 10/03/2024", "Aquisição de Férias - Vencimento em 01/01/2025"}, lista.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Historico"))))
        Dim gozoId = CInt(lista.Rows(0)("id"))
        Dim lido As FF.DadosFerias = Nothing
        Assert.True(ff.LocalizarFerias(gozoId, lido))
        Assert.Equal((#3/10/2024#, 10, s.DadosUsuario.ID), (lido.Data2, lido.Dias, lido.CriacaoUsuarioId))
        ' Locating by data finds the acquisition already saved.
        Assert.True(ff.LocalizarFerias(aq))
        ' Alterar não colide consigo mesmo; id inexistente não é gravado.
        lido.Dias = 12
        ' Changing the leave to 12 days does not clash with itself; balance becomes 30 − 12 = 18.
        Assert.Equal(FF.ResultadoGravacaoFerias.OK, ff.AlterarFerias(lido))
        Assert.Equal(18, ff.CalcularSaldo(id))
        lido.Id = 999 : lido.Data1 = #6/1/2025# : lido.Data2 = #6/2/2025#
        ' An id with no record is not saved, even with a free period.
        Assert.Equal(FF.ResultadoGravacaoFerias.RegistroNaoEncontrado, ff.AlterarFerias(lido))
        Assert.Equal(FF.ResultadoExclusaoFerias.OK, ff.ExcluirFerias(gozoId))
        Assert.Equal(FF.ResultadoExclusaoFerias.RegistroNaoEncontrado, ff.ExcluirFerias(gozoId))
        ' Deleting the leave brings the balance back to 30.
        Assert.Equal(30, ff.CalcularSaldo(id))

        ' The next acquisition is the next 10 March, the anniversary of the Cenario admission of
        ' 10 Mar 2020; if that date is today or already past this year, it moves to next year.
        Dim proxima = New Date(Today.Year, 3, 10)
        If proxima <= Today Then proxima = proxima.AddYears(1)
        Assert.Equal(proxima, ff.RetornarProximaAquisicao(id))

        ' Sem usuário só a geração automática grava, em nome do usuário 1.
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        Dim auto = lanc(FF.TipoLancamentoFerias.Aquisicao, #1/1/2025#, #1/1/2026#, 30)
        Assert.Equal(FF.ResultadoGravacaoFerias.UsuarioNaoEncontrado, ff.IncluirFerias(auto))
        Assert.Equal(FF.ResultadoExclusaoFerias.UsuarioNaoEncontrado, ff.ExcluirFerias(1))
        auto.GeracaoAutomatica = True
        Assert.Equal(FF.ResultadoGravacaoFerias.OK, ff.IncluirFerias(auto))
        Assert.Equal(1, Conta(s, "select id from funcionarios_ferias where criacao_usu_id = 1 and data1 = '2025-01-01'"))
    End Sub

    <Fact>
    Public Sub FeriasGeracaoAutomaticaDosPeriodos()
        Dim s As Sessao = Nothing
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        Dim d = dados
        ' Cases are number, admission, invisible, dismissed today. The window runs from two days
        ' ago to today: employee 1's anniversary was yesterday, 2 and 3 have one today but are
        ' invisible or dismissed, 4 was admitted yesterday with no anniversary yet, and 5's
        ' anniversary is today.
        For Each caso In {(1, Today.AddDays(-1).AddYears(-2), False, False), (2, Today.AddYears(-1), True, False), (3, Today.AddYears(-1), False, True),
                          (4, Today.AddDays(-1), False, False), (5, Today.AddYears(-3), False, False)}
            d = dados : d.NFolha = CStr(caso.Item1) : d.RG = "" : d.NPis = "" : d.Admissao = caso.Item2 : d.Invisivel = caso.Item3
            If caso.Item4 Then d.Demissao = Today
            Assert.Equal(Func.ResultadoGravacaoFuncionario.OK, fu.IncluirFuncionario(d))
        Next
        ' Do dia seguinte ao último processado até hoje: aniversários de admissão de quem está ativo e visível.
        s.SalvarConfig("UltimaDataCriacaoFerias", Today.AddDays(-3).ToString())
        Call New Ferias(s).GerarPeriodosAquisicaoDeFerias()
        Dim t = Cria_Database(s).RetornaTabela("select funcionario_id, data1, data2, dias, tipo from funcionarios_ferias order by funcionario_id", 0)
        Assert.Equal({1, 5}, t.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("funcionario_id"))))
        ' Employee 1's period starts on the anniversary, ends one year later, has 30 days and tipo
        ' 1.
        Assert.Equal((Today.AddDays(-1), Today.AddDays(-1).AddYears(1), 30, 1), (CDate(t.Rows(0)("data1")), CDate(t.Rows(0)("data2")), CInt(t.Rows(0)("dias")), CInt(t.Rows(0)("tipo"))))
        ' The last processed date moves on to today.
        Assert.Equal(Today, CDate(s.LerConfig("UltimaDataCriacaoFerias")))
        ' Já processado hoje: nada novo; na primeira execução só o dia de hoje.
        Call New Ferias(s).GerarPeriodosAquisicaoDeFerias()
        Assert.Equal(2, Conta(s, "select id from funcionarios_ferias"))
        Cria_Database(s).ExecutarComando("delete from funcionarios_ferias")
        s.SalvarConfig("UltimaDataCriacaoFerias", "")
        ' Employee 1's anniversary, yesterday, now falls outside the window, so only employee 5
        ' gets a period.
        Call New Ferias(s).GerarPeriodosAquisicaoDeFerias()
        Assert.Equal(5, CInt(Assert.Single(Cria_Database(s).RetornaTabela("select funcionario_id from funcionarios_ferias", 0).Rows)(0)))
    End Sub

    <Fact>
    Public Sub ExamesMedicosDoFuncionario()
        Dim s As Sessao = Nothing
        Dim id = ComFuncionario(s)
        Dim em As New EM(s)
        ' Builds an admissional, fit exam on 2 May 2024 at the given hour and place.
        Dim exame = Function(hora As String, local As String) New EM.DadosExamesMedicos With {.FuncionarioId = id, .Data = #5/2/2024#, .Hora = hora, .Local = local, .TipoExame = EM.TipoExame.Admissional, .ResultadoExameMedico = EM.ResultadoExameMedico.Apto}
        Assert.Equal(EM.ResultadoGravacaoExame.OK, em.IncluirExameMedico(exame("09:00", "Clínica")))
        Assert.Equal(EM.ResultadoGravacaoExame.OK, em.IncluirExameMedico(exame("08:00", "Posto")))
        Dim t = em.RetornarExamesMedicos(id)
        ' Exams come back ordered by hour, with tipo as text.
        Assert.Equal({"08:00", "09:00"}, t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("hora"))))
        Assert.Equal(("Admissional", "Posto"), (CStr(t.Rows(0)("tipo")), CStr(t.Rows(0)("local"))))
        ' Row 1 is the 09:00 exam at the clinic, the first one saved.
        Dim primeiro = CInt(t.Rows(1)("id"))
        Dim lido = em.LocalizarExameMedico(primeiro)
        Assert.Equal(("Clínica", EM.ResultadoExameMedico.Apto, s.DadosUsuario.ID), (lido.Local, lido.ResultadoExameMedico, lido.ControleRegistroUsuario.CriacaoIDUsuario))
        ' An unknown id gives an empty record with Id 0.
        Assert.Equal(0, em.LocalizarExameMedico(999).Id)
        ' Locating by data matches the 09:00 exam though the place differs, so place is not part
        ' of the match; 10:00 has no exam.
        Assert.True(em.LocalizarExameMedico(exame("09:00", "")))
        Assert.False(em.LocalizarExameMedico(exame("10:00", "")))
        lido.Local = "Hospital" : lido.ResultadoExameMedico = EM.ResultadoExameMedico.Inapto
        Assert.Equal(EM.ResultadoGravacaoExame.OK, em.AlterarExameMedico(lido))
        ' The change stores the new place and the current user as the one who changed it.
        Assert.Equal(("Hospital", s.DadosUsuario.ID), (em.LocalizarExameMedico(primeiro).Local, em.LocalizarExameMedico(primeiro).ControleRegistroUsuario.AlteracaoIDUsuario))
        Assert.Equal(2, em.RetornarExamesMedicos(id).Rows.Count)
        ' A place with SQL-like text is refused.
        Assert.Equal(EM.ResultadoGravacaoExame.LocalCaracteresInvalidos, em.IncluirExameMedico(exame("10:00", "x; drop table y")))
        ' Um local maior que a coluna não é gravado, e a falha chega a quem chamou.
        Assert.ThrowsAny(Of Exception)(Function() em.IncluirExameMedico(exame("10:00", New String("x"c, 101))))
        Dim obs = exame("10:00", "") : obs.Observacao = "/* */"
        Assert.Equal(EM.ResultadoGravacaoExame.ObservacaoCaracteresInvalidos, em.IncluirExameMedico(obs))
        ' Exclusão de um exame só do próprio funcionário; sem exame, todos.
        em.ExcluirExames(id + 1, primeiro)
        Assert.Equal(2, em.RetornarExamesMedicos(id).Rows.Count)
        em.ExcluirExames(id, primeiro)
        Assert.Equal(1, em.RetornarExamesMedicos(id).Rows.Count)
        em.IncluirExameMedico(exame("11:00", ""))
        em.ExcluirExames(id)
        Assert.Equal(0, em.RetornarExamesMedicos(id).Rows.Count)
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        ' With an empty user the insert is refused.
        Assert.Equal(EM.ResultadoGravacaoExame.UsuarioNaoEncontrado, em.IncluirExameMedico(exame("12:00", "")))
    End Sub

End Class
