Imports Galnelia.Folha
Imports Xunit
Imports C = FolhaPagamento.Tests.Cenario

''' <summary>
''' Cadastros da folha: eventos e sua incidência de tributos, tabela de equivalência, tributações
''' da empresa, tributos dos funcionários e plano de saúde.
''' </summary>
<Collection("Folha")>
Public Class CadastrosFolhaTests

    ''' <summary>
    ''' Includes one event with every optional field filled, reads it back by id, then checks
    ''' reordering, renaming and the not-found result of AlterarEvento.
    ''' </summary>
    <Fact>
    Public Sub EventoGravaNoFimDaOrdemEReleTudo()
        Dim e As New Eventos(C.S)
        Dim ordem = e.NovaOrdem()
        Dim st As New Eventos.stEvento With {.Descricao = " Gratificação ", .NomeReduzido = "Grat.", .Numero = "105", .Tipo = TipoEvento.Credito,
            .TipoValor = Eventos.TipoValor.Numerico, .TipoColunaP4 = Eventos.TipoColunaP4.Eventos, .ColunaP4 = "GRAT", .UsaImportMultiplicador = True,
            .ImportMultiplicador = 1.5, .PercentualMaximoDesconto = 30, .PermiteLancamentoFuturo = True, .ImportModoCalculo = Eventos.ModoCalculoImportacao.TabelaEquivalencia}
        Assert.Equal(Eventos.ResultadoGravacaoEvento.OK, e.IncluirEvento(st))
        ' The lookup uses the upper-case form, so RetornaID has to match descriptions without
        ' regard to case.
        Dim id = e.RetornaID("GRATIFICAÇÃO")
        Dim lido As New Eventos.stEvento
        Assert.True(e.LocalizarEvento(id, lido))
        Assert.Equal({"Gratificação", "105", "GRAT"}, {lido.Descricao, lido.Numero, lido.ColunaP4})
        Assert.Equal(ordem, lido.Ordem)
        Assert.Equal(Eventos.TipoColunaP4.Eventos, lido.TipoColunaP4)
        Assert.Equal(Eventos.ModoCalculoImportacao.TabelaEquivalencia, lido.ImportModoCalculo)
        ' ImportMultiplicador and PercentualMaximoDesconto come back as nullable values, which is
        ' why .Value is read.
        Assert.Equal({1.5, 30.0}, {lido.ImportMultiplicador.Value, lido.PercentualMaximoDesconto.Value})
        Assert.True(lido.UsaImportMultiplicador AndAlso lido.PermiteLancamentoFuturo)

        ' The result of AlteraOrdem is not checked. The test only requires that an AlterarEvento
        ' on the same id still succeeds afterwards.
        e.AlteraOrdem(id, 1)
        lido.Descricao = "Gratificação anual"
        Assert.Equal(Eventos.ResultadoGravacaoEvento.OK, e.AlterarEvento(id, lido))
        Assert.Equal("Gratificação anual", e.RetornaDescricao(id))
        ' Id 99999 is taken to be absent from the test database, so AlterarEvento must answer
        ' RegistroNaoEncontrado and not throw.
        Assert.Equal(Eventos.ResultadoGravacaoEvento.RegistroNaoEncontrado, e.AlterarEvento(99999, lido))
    End Sub

    ''' <summary>
    ''' Each case starts from a fresh struct built by valido and breaks a single rule, so each
    ''' assertion isolates one validation result.
    ''' </summary>
    <Fact>
    Public Sub EventoRecusaDadosInvalidos()
        Dim e As New Eventos(C.S)
        Dim valido = Function() New Eventos.stEvento With {.Descricao = "Evento válido", .NomeReduzido = "Válido"}
        ' A description made only of a space counts as empty, so trimming happens before the
        ' emptiness check.
        Dim st = valido() : st.Descricao = " "
        Assert.Equal(Eventos.ResultadoGravacaoEvento.DescricaoVazia, e.IncluirEvento(st))
        ' "horas NORMAIS" clashes with the seeded "Horas Normais" event, which shows the duplicate
        ' check ignores case.
        st = valido() : st.Descricao = "horas NORMAIS"
        Assert.Equal(Eventos.ResultadoGravacaoEvento.DescricaoJaExiste, e.IncluirEvento(st))
        ' "faltas" is expected to clash with a reduced name already present among the seeded
        ' events.
        st = valido() : st.NomeReduzido = "faltas"
        Assert.Equal(Eventos.ResultadoGravacaoEvento.NomeReduzidoJaExiste, e.IncluirEvento(st))
        ' A multiplier of 0 is refused when UsaImportMultiplicador is switched on.
        st = valido() : st.UsaImportMultiplicador = True : st.ImportMultiplicador = 0
        Assert.Equal(Eventos.ResultadoGravacaoEvento.ImportMultiplicadorInvalido, e.IncluirEvento(st))
        ' Importing the column in days is refused when the P4 column type is Eventos.
        st = valido() : st.ImportarColunaEmDias = True : st.TipoColunaP4 = Eventos.TipoColunaP4.Eventos
        Assert.Equal(Eventos.ResultadoGravacaoEvento.EventoNaoPodeSerEmDias, e.IncluirEvento(st))
        ' Importing in days also needs a numeric value type, so Horas is refused.
        st = valido() : st.ImportarColunaEmDias = True : st.TipoValor = Eventos.TipoValor.Horas
        Assert.Equal(Eventos.ResultadoGravacaoEvento.ColunaEmDiasDeveSerNumerico, e.IncluirEvento(st))
        ' A maximum discount of 0 is invalid. Nothing, as Cenario.NovoEvento passes by default, is
        ' accepted.
        st = valido() : st.PercentualMaximoDesconto = 0
        Assert.Equal(Eventos.ResultadoGravacaoEvento.PercentualMaximoDescontoInvalido, e.IncluirEvento(st))
        ' None of the refused attempts may leave a row behind. RetornaID gives 0 for a description
        ' it cannot find.
        Assert.Equal(0, e.RetornaID("Evento válido"))
    End Sub

    ''' <summary>Exclusão recusada enquanto o evento está em uso; senão leva incidências e equivalências.</summary>
    <Fact>
    Public Sub ExclusaoDeEventoConfereUsoELevaLigacoes()
        Dim e As New Eventos(C.S)
        Dim futuro = C.NovoEvento("Prêmio futuro", TipoEvento.Credito), lancado = C.NovoEvento("Prêmio lançado", TipoEvento.Credito)
        ' Linking the event to an employee through FuncionariosEventos is enough to block its
        ' deletion with RegistrosEmFuncionarios.
        Dim func = C.NovoFuncionario(1500), itens As New FolhaItens(C.S), ligado = C.NovoEvento("Prêmio ligado", TipoEvento.Credito)
        Call New FuncionariosEventos(C.S).IncluirFuncionariosEventos(New FuncionariosEventos.stFuncionariosEventos With {.FuncionarioID = func, .EventoID = ligado})
        Assert.Equal(Eventos.ResultadoExclusaoEvento.RegistrosEmFuncionarios, e.ExcluirEvento(ligado))
        ' An item with no FolhaID is a future posting, and its existence blocks deletion with
        ' RegistroEmLancamentosFuturos.
        itens.IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.EventoID = futuro, .FuncionarioID = func, .Data = #9/9/2026#, .Quantidade = 1, .Unitario = 1, .Total = 1})
        ' The same kind of item attached to a payroll blocks deletion with RegistroEmFolha
        ' instead.
        itens.IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.FolhaID = C.NovaFolha("Agosto prêmio", #8/1/2026#, #8/31/2026#), .EventoID = lancado, .FuncionarioID = func, .Data = #8/9/2026#, .Total = 1})
        Assert.Equal(Eventos.ResultadoExclusaoEvento.RegistroEmLancamentosFuturos, e.ExcluirEvento(futuro))
        Assert.Equal(Eventos.ResultadoExclusaoEvento.RegistroEmFolha, e.ExcluirEvento(lancado))

        Dim ev = C.NovoEvento("Ajuda de custo", TipoEvento.Beneficio)
        ' Marks the event as subject to INSS. RetornaEventosIncidemTributacao is the reverse
        ' lookup, from tax to events.
        e.IncluirTributoFuncionario(ev, C.Tributo("INSS"))
        Assert.Contains(ev, e.RetornaEventosIncidemTributacao(C.Tributo("INSS")))
        Dim eq As New EventosImportacaoEquivalenciaFaixa(C.S)
        ' The bands are inserted out of order (10, 2.5, 5), so the next assertion proves the read
        ' sorts by Importado and not by insertion.
        For Each v In {10D, 2.5D, 5D}
            eq.IncluirLinhaTabelaEquivalencia(New EventosImportacaoEquivalenciaFaixa.stEventoEquivalenciaFaixa With {.EventoId = ev, .Importado = v, .Equivalente = v * 100, .TipoImportado = Eventos.TipoValor.Horas})
        Next
        Assert.Equal({2.5D, 5D, 10D}, eq.RetornaFaixasEventoEquivalencia(ev).Select(Function(x) x.Importado))
        ' Passing True reverses the order, so element 0 is the largest band: imported 10 maps to
        ' 10 × 100 = 1000.
        Dim maior = eq.RetornaFaixasEventoEquivalencia(ev, True)(0)
        Assert.Equal({10D, 1000D}, {maior.Importado, maior.Equivalente})
        Assert.Equal(Eventos.TipoValor.Horas, maior.TipoImportado)

        ' With no employee links, payroll items or future postings, deletion succeeds. It also
        ' removes the tax incidences and equivalence bands, as the next two assertions check.
        Assert.Equal(Eventos.ResultadoExclusaoEvento.OK, e.ExcluirEvento(ev))
        Assert.Empty(e.RetornaTributosFuncionarios(ev))
        Assert.Empty(eq.RetornaFaixasEventoEquivalencia(ev))
        ' Deleting the same id a second time reports RegistroNaoEncontrado.
        Assert.Equal(Eventos.ResultadoExclusaoEvento.RegistroNaoEncontrado, e.ExcluirEvento(ev))
    End Sub

    ''' <summary>
    ''' Company taxations: descriptions are compared trimmed and without case, item names are unique
    ''' within a taxation, and deletion is refused while a company uses the taxation.
    ''' </summary>
    <Fact>
    Public Sub TributacaoDaEmpresaEItens()
        Dim t As New Tributacoes(C.S), it As New TributacoesItens(C.S)
        Assert.Equal(Tributacoes.ResultadoGravacaoTributacao.OK, t.IncluiTributacao(New Tributacoes.stuTRIBUTACAO With {.Descricao = "MEI"}))
        ' " mei " clashes with "MEI", so the description is trimmed and compared without regard to
        ' case.
        Assert.Equal(Tributacoes.ResultadoGravacaoTributacao.DescricaoJaExistente, t.IncluiTributacao(New Tributacoes.stuTRIBUTACAO With {.Descricao = " mei "}))
        Dim id = t.RetornaID("MEI")
        ' "simples nacional" is expected to clash with a taxation already present in the seeded
        ' data.
        Assert.Equal(Tributacoes.ResultadoGravacaoTributacao.DescricaoJaExistente, t.AlteraTributacao(New Tributacoes.stuTRIBUTACAO With {.Descricao = "simples nacional"}, id))
        ' Renaming to a case variant of its own description is accepted, so the duplicate check on
        ' alteration leaves out the record being altered.
        Assert.Equal(Tributacoes.ResultadoGravacaoTributacao.OK, t.AlteraTributacao(New Tributacoes.stuTRIBUTACAO With {.Descricao = "Mei"}, id))
        Assert.Equal(TributacoesItens.ResultadoGravacaoTributacaoItens.OK, it.IncluiItemTributacao(New TributacoesItens.stuTRIBUTACAO_ITENS With {.TributacaoID = id, .Nome = "INSS", .Base = 100, .Aliquota = 5}))
        ' An item name that differs from an existing one only by case is refused.
        Assert.Equal(TributacoesItens.ResultadoGravacaoTributacaoItens.ItemJaExistente, it.IncluiItemTributacao(New TributacoesItens.stuTRIBUTACAO_ITENS With {.TributacaoID = id, .Nome = "inss"}))
        Assert.Equal(TributacoesItens.ResultadoGravacaoTributacaoItens.NomeVazio, it.IncluiItemTributacao(New TributacoesItens.stuTRIBUTACAO_ITENS With {.TributacaoID = id, .Nome = " "}))

        ' Taxation 1 is the one Cenario.CriaCadastros gives to the test company, so its deletion
        ' is refused with RegistrosEmEmpresas.
        Assert.Equal(Tributacoes.ResultadoExclusaoTributacao.RegistrosEmEmpresas, t.ExcluirTributacao(1))
        Assert.Equal(Tributacoes.ResultadoExclusaoTributacao.OK, t.ExcluirTributacao(id))
        ' The direct query confirms that deleting the taxation also removed its items.
        Assert.Equal(0, New Galnelia.Folha.Consultas(C.S).RetornaTabela("select id from tributacao_itens where tributacao_id = " & id, 0, False).Rows.Count)
        Assert.Equal(Tributacoes.ResultadoExclusaoTributacao.RegistroNaoEncontrado, t.ExcluirTributacao(id))
    End Sub

    ''' <summary>INSS e IR semeados, e as regras de piso/teto e da cadeia de descontos de um nível.</summary>
    <Fact>
    Public Sub TributosDosFuncionariosSemeadosERegras()
        Dim tf As New TributacoesFuncionarios(C.S)
        Dim inss = C.Tributo("INSS"), ir = C.Tributo("Imposto de Renda")
        Dim st As New TributacoesFuncionarios.stTributacoesFuncionarios
        ' The seeded Imposto de Renda deducts INSS from its base and carries a deduction of 157.47
        ' per dependant.
        Assert.True(tf.LocalizarTributacaoFuncionario(ir, st))
        Assert.Equal({inss}, st.TributacoesDescontos)
        Assert.Equal(157.47D, st.DescontoDependentes.Value)
        ' Passing True gives the INSS bands in descending order of BaseAcimaDe, ending with the 0
        ' band.
        Assert.Equal({1845.88D, 1107.53D, 0D}, New TributacoesFuncionariosFaixas(C.S).RetornaFaixasTributacaoFuncionario(inss, True).Select(Function(x) x.BaseAcimaDe))
        Dim lista = tf.RetornaListaTributacoesFuncionarios()
        ' The list is expected to put INSS ahead of Imposto de Renda, the tax that deducts it.
        Assert.True(Array.FindIndex(lista, Function(x) x.Id = inss) < Array.FindIndex(lista, Function(x) x.Id = ir))

        Dim novo = Function(nome As String) New TributacoesFuncionarios.stTributacoesFuncionarios With {.Nome = nome}
        ' Names are unique, and "INSS" is already seeded.
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.NomeJaExiste, tf.IncluirTributacaoFuncionario(novo("INSS")))
        Dim x1 = novo("Taxa") : x1.Piso = -1
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.PisoInvalido, tf.IncluirTributacaoFuncionario(x1))
        x1 = novo("Taxa") : x1.Piso = 100 : x1.Teto = 50
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.PisoMaiorTeto, tf.IncluirTributacaoFuncionario(x1))
        ' Deductions go only one level deep. IR already deducts INSS, so a new tax may not deduct
        ' IR, and the offending id is exposed through TributacaoQueJaTemDescontoId.
        x1 = novo("Taxa") : x1.TributacoesDescontos = {ir}
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.TributacaoDescontoTemDesconto, tf.IncluirTributacaoFuncionario(x1))
        Assert.Equal(ir, tf.TributacaoQueJaTemDescontoId)
        Assert.True(tf.LocalizarTributacaoFuncionario(inss, st))
        ' The reverse chain fails too: INSS is already deducted by IR, so INSS may not itself
        ' deduct IR (OutraTributacaoDesconta).
        st.TributacoesDescontos = {ir}
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.OutraTributacaoDesconta, tf.AlterarTributacaoFuncionario(inss, st))
        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.RegistroNaoEncontrado, tf.AlterarTributacaoFuncionario(99999, novo("Sem registro")))

        Assert.Equal(TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.OK, tf.IncluirTributacaoFuncionario(novo("Taxa")))
        Dim taxa = C.Tributo("Taxa")
        ' A band is attached so that the deletion below can be shown to take the tax's bands with
        ' it.
        Call New TributacoesFuncionariosFaixas(C.S).IncluirTribucacaoFuncionarioFaixa(New TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas With {.TributacaoId = taxa, .Aliquota = 1})
        Assert.Equal(TributacoesFuncionarios.ResultadoExclusaoTributacaoFuncionario.OK, tf.ExcluirTributacaoFuncionario(taxa))
        Assert.Empty(New TributacoesFuncionariosFaixas(C.S).RetornaFaixasTributacaoFuncionario(taxa, False))
        ' Once the tax is deleted, RetornaNome yields an empty string for its id.
        Assert.Equal("", tf.RetornaNome(taxa))
    End Sub

    ''' <summary>
    ''' Faixas até 18 = 100, até 40 = 200, até 59 = 300: titular de 35 anos com filhos de 10 e 12
    ''' custa 400 e vira item da folha; quem passa da última faixa paga a última.
    ''' </summary>
    <Fact>
    Public Sub PlanoDeSaudeCustaPorIdadeEEntraNaFolha()
        Dim p As New PlanoSaude(C.S), ev = C.Evento("Plano de Saúde")
        ' Existing bands are cleared first, so only the three bands below set the cost.
        p.ExcluirFaixas()
        ' Each tuple is (upper age, cost), with Item1 going to Idade and Item2 to Custo.
        For Each f In {(18, 100.0F), (40, 200.0F), (59, 300.0F)}
            p.IncluirFaixa(New PlanoSaude.stuPLANO_SAUDE_FAIXA With {.EventoID = ev, .Idade = f.Item1, .Custo = f.Item2})
        Next
        Assert.True(p.ExistePlanoSaude())
        Assert.Equal(ev, p.RetornarEventoID())

        ' The holder, aged 35, falls in the up-to-40 band (200). The dependants, aged 10 and 12,
        ' each fall in the up-to-18 band (100), so the total is 200 + 100 + 100 = 400.
        Dim func = C.NovoFuncionario(2000, nascimento:=Today.AddYears(-35))
        Dim dep As New FuncionariosDependentes(C.S)
        For Each idade In {10, 12}
            dep.InsereDependente(New FuncionariosDependentes.stuDependente With {.Nome = "Dep " & idade, .FuncionarioID = func, .Nascimento = Today.AddYears(-idade)})
        Next
        Dim dados = p.RetornarDadosPlanoSaude(func)
        Assert.Equal(PlanoSaude.ResultadoValidacaoCalculoPlanoSaude.OK, dados.ResultadoValidacaoCalculo)
        Assert.Equal(400.0, dados.ValorTotalPlano)
        ' Age 70 is beyond the last band (59), so BuscaCustoFaixa returns that last band's cost,
        ' 300.
        Assert.Equal(300.0F, p.BuscaCustoFaixa(70, dados.ListaFaixas))
        ' An employee created without a birth date cannot be priced, and the result is
        ' DataNascimentoVazia.
        Assert.Equal(PlanoSaude.ResultadoValidacaoCalculoPlanoSaude.DataNascimentoVazia, p.RetornarDadosPlanoSaude(C.NovoFuncionario(2000)).ResultadoValidacaoCalculo)
        ' The event referenced by the plan bands cannot be deleted (RegistrosEmPlanoSaude).
        Assert.Equal(Eventos.ResultadoExclusaoEvento.RegistrosEmPlanoSaude, New Eventos(C.S).ExcluirEvento(ev))

        Dim fn As New Funcionarios(C.S)
        ' Automatic plan calculation is switched on for the employee. With it on, inserting the
        ' employee into a payroll creates the plan item checked below.
        Assert.Equal(Funcionarios.ResultadoGravacaoFuncionario.OK, fn.AlteraCalculoAutomaticoPlanoSaude(func, True))
        Dim id = C.NovaFolha("Maio plano", #5/1/2026#, #5/31/2026#)
        Call New Folha(C.S).InsereFuncionarioFolha(func, id)
        Dim item As New FolhaItens.stuFolhaItens
        Assert.True(New FolhaItens(C.S).LocalizaFolhaItemPorEventoID(id, ev, func, item))
        ' The plan becomes one item with quantity 1 and a unit value equal to the 400 total, dated
        ' on the first day of the payroll.
        Assert.Equal({1.0, 400.0, 400.0}, {item.Quantidade.Value, item.Unitario.Value, item.Total.Value})
        Assert.Equal(#5/1/2026#, item.Data)
    End Sub

End Class
