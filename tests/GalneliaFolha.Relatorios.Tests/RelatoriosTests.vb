Imports Galnelia.Folha
Imports Xunit
Imports Rel = Galnelia.Folha.Relatorios

<Collection("BancoDeTeste")>
Public Class RelatoriosTests

    Private Shared Function Nomes(dt As DataTable) As String
        ' Joins the nome column in table order, so the assertions check the sorting as well.
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("nome"))))
    End Function

    Friend Shared Function Campos(r As DataRow, ParamArray colunas() As String) As String
        ' Values go through ToString, so numbers and dates are compared in the text form the data
        ' table produces.
        Return String.Join("|", colunas.Select(Function(x) r(x).ToString))
    End Function

    Private Shared Function Pessoas(Optional nome As String = "") As Rel.DadosPessoas
        ' Text filters are set to empty strings rather than Nothing, and the fixed Vencimento
        ' serves as the cutoff for the vacation and exam reports.
        Return New Rel.DadosPessoas With {.Nome = nome, .NFolha = "", .DataInicialAniversario = "", .DataFinalAniversario = "", .Vencimento = #3/1/2026#}
    End Function

    <Fact>
    Public Sub RelacaoDePagamentosDescontaTributosEAgrupaPorForma()
        Dim c As New Cenario
        Dim r As New Rel(c.S)
        ' The third argument is an SQL fragment added to the query (empty here). True groups by
        ' payment form, which puts Bruno's cheque group first.
        Dim pag As Rel.stuRELATORIO = r.RelacaoPagamentos(c.Folha, 0, "", True)

        ' Ana: 1000 + 50 de benefício - 100 de falta - 72 de INSS; o saldo só conta créditos. Fevereiro fica de fora.
        Assert.Equal("Bruno,Ana,Carla", Nomes(pag.DT))
        Dim ana As DataRow = pag.DT.Select("nome = 'Ana'")(0)
        ' valor = 1000 + 50 - 100 - 72 = 878, and saldo leaves out the 50 benefit, giving 828.
        Assert.Equal(878.0, CDbl(ana("valor")), 2)
        Assert.Equal(828.0, CDbl(ana("saldo")), 2)
        Assert.Equal("Cheque", pag.DT.Rows(0)("formapagto"))
        Assert.Equal("Folha: Janeiro. ", pag.Subtitulo)

        ' Without grouping, Bruno no longer comes first.
        Assert.Equal("Ana,Bruno,Carla", Nomes(r.RelacaoPagamentos(c.Folha, 0, "", False).DT))
        ' The fragment refers to the alias f, so conditions from the caller must be written
        ' against that alias.
        Assert.Equal("Carla", Nomes(r.RelacaoPagamentos(c.Folha, 0, " and f.empresa_id = " & c.Beta, False).DT))
        ' A nonzero second argument limits the list to one person and adds the name to the
        ' subtitle.
        Dim so As Rel.stuRELATORIO = r.RelacaoPagamentos(c.Folha, c.Bruno, "", False)
        Assert.Equal("Bruno", Nomes(so.DT))
        Assert.Equal("Folha: Janeiro. Funcionário: Bruno. ", so.Subtitulo)
        ' RetornaID for a missing description gives an id with no payroll, and the report comes
        ' back empty instead of failing.
        Assert.Equal(0, r.RelacaoPagamentos(New Folha(c.S).RetornaID("Nenhuma"), 0, "", False).DT.Rows.Count)
    End Sub

    <Fact>
    Public Sub ReciboDetalhadoTrazItensTributosETextos()
        Dim c As New Cenario
        ' The second argument is the extra filter (empty here) and the third is the person id.
        Dim rec As DataTable = New Rel(c.S).ReciboDetalhado(c.Folha, "", c.Ana).DT

        ' The INSS row computed for the receipt comes after the payroll items.
        Assert.Equal({"Horas Normais", "Horas Falta", "Vale Transporte", "INSS"}, rec.Rows.Cast(Of DataRow).Select(Function(x) CStr(x("evento"))))
        Dim inss As DataRow = rec.Rows(3)
        Assert.Equal("Tributos", inss("tipo_evento"))
        ' The tax row is dated at the end of the payroll period, not at an item's date.
        Assert.Equal(#1/31/2026#, CDate(inss("data")))
        Assert.Equal(72.0, CDbl(inss("total")), 2)
        Assert.Equal(828.0, CDbl(rec.Rows(0)("total_saldo")), 2)
        ' The place-and-date line uses the company's city and the payroll's payment date written
        ' out in Portuguese.
        Assert.Equal("Santos, 5 de fevereiro de 2026.", rec.Rows(0)("FolhaPagtoExtenso"))
        Assert.Equal("Recebi de Alfa, CNPJ 11.222.333/0001-81 a importância abaixo discriminada, referente ao período de 01/01/2026 até 31/01/2026.", rec.Rows(0)("texto"))
        Assert.Equal("Janeiro", rec.Rows(0)("FolhaDesc"))

        ' Os filtros do chamador entram como vieram; sem data de pagamento a data é a de hoje.
        Dim beta As DataTable = New Rel(c.S).ReciboDetalhado(c.Fevereiro, " and f.empresa_id = " & c.Alfa).DT
        Assert.True(beta.Rows.Cast(Of DataRow).All(Function(x) CInt(x("FuncID")) = c.Ana))
        ' February has no payment date, so the line ends with the current month and year, and the
        ' month name follows the current culture.
        Assert.EndsWith(Now.ToString("MMMM") & " de " & Now.Year & ".", CStr(beta.Rows(0)("FolhaPagtoExtenso")))
        ' Beta has no items in February, so the receipt has no rows.
        Assert.Empty(New Rel(c.S).ReciboDetalhado(c.Fevereiro, " and f.empresa_id = " & c.Beta).DT.Rows)
    End Sub

    <Fact>
    Public Sub EventosPorFolhaSomaSoOsEscolhidosNoEscopoDoUsuario()
        Dim c As New Cenario
        Dim r As New Rel(c.S)
        Dim ev As Rel.stuRELATORIO = r.EventosPorFolha(c.Folha, {"1", " 2", "4"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0)
        ' Each row nets credits against debits among the chosen events: Ana 1000 - 100 = 900, and
        ' Bruno only 2000 because extras (3) is not chosen. The leading space in " 2" is accepted.
        Assert.Equal({2000.0, 900.0, 500.0}, ev.DT.Rows.Cast(Of DataRow).Select(Function(x) CDbl(x("valor"))))
        Assert.Equal("Bruno,Ana,Carla", Nomes(ev.DT)) ' agrupado pela forma de pagamento

        ' Every filter here matches Bruno, and each one chosen adds its own part to the subtitle.
        Dim h As Rel.stuRELATORIO = r.EventosPorFolha(c.Folha, {"1"}, c.Alfa, TipoContrato.Horista, c.Operador, c.Fabrica, 0, 0, 0, 0, 0)
        Assert.Equal("Bruno", Nomes(h.DT))
        Assert.Equal("Folha: Janeiro.Empresa: Alfa. Tipo Contrato: Horista. Função: Operador. Departamento: Fábrica. ", h.Subtitulo)
        ' Só saldos positivos: só descontos não entram.
        Assert.Empty(r.EventosPorFolha(c.Folha, {"2"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0).DT.Rows)
        ' An event entry that is not a number throws FormatException instead of producing a
        ' report.
        Assert.Throws(Of FormatException)(Sub() r.EventosPorFolha(c.Folha, {"1) or (1=1"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0))

        ' Escopo: empresas e departamentos do usuário, a não ser que o filtro escolha um.
        c.Restringe({c.Alfa}, {c.Vendas})
        ' The Alfa and Vendas scope keeps only Ana. An explicit company or department filter
        ' replaces that part of the scope and brings in Carla or Bruno.
        Assert.Equal("Ana", Nomes(r.EventosPorFolha(c.Folha, {"1", "4"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0).DT))
        Assert.Equal("Carla", Nomes(r.EventosPorFolha(c.Folha, {"1", "4"}, c.Beta, Nothing, 0, 0, 0, 0, 0, 0, 0).DT))
        Assert.Equal("Bruno", Nomes(r.EventosPorFolha(c.Folha, {"1", "4"}, 0, Nothing, 0, c.Fabrica, 0, 0, 0, 0, 0).DT))
    End Sub

    <Fact>
    Public Sub ListaDeFuncionariosFiltraOrdenaERespeitaOEscopo()
        Dim c As New Cenario(False)
        Dim r As New Rel(c.S)
        ' lista wraps RelListaFuncionarios, keeping the seven remaining filters at 0; ordem
        ' selects the sort and desc reverses it.
        Dim lista = Function(nome As String, nFolha As String, ini As Date, fim As Date, emp As Integer, ordem As Integer, desc As Boolean) _
            r.RelListaFuncionarios(nome, nFolha, ini, fim, emp, 0, 0, 0, 0, 0, 0, 0, ordem, desc)

        Dim todos As Rel.stuRELATORIO = lista("", "", Nothing, Nothing, 0, 0, False)
        Assert.Equal("Ana,Bruno,Carla", Nomes(todos.DT))
        ' The department, company and function ids come back as their descriptions.
        Assert.Equal("Vendas|Alfa|Vendedor", Campos(todos.DT.Rows(0), "departamento", "empresa", "funcao"))
        Assert.Equal("Carla,Bruno,Ana", Nomes(lista("", "", Nothing, Nothing, 0, 1, True).DT))
        ' The company filter alone removes Carla, and this ordering puts Bruno before Ana.
        Assert.Equal("Bruno,Ana", Nomes(lista("", "", Nothing, Nothing, c.Alfa, 3, False).DT))
        ' A partial name finds Bruno. Everyone shares one admission date, equal to the upper bound
        ' here, so the bounds are inclusive; a range starting a day later finds nobody.
        Dim b As Rel.stuRELATORIO = lista("Br", "", #1/1/2019#, #1/1/2020#, 0, 0, False)
        Assert.Equal("Bruno", Nomes(b.DT))
        Assert.Equal("Funcionário: Br. Admissão entre 01/01/2019 e 01/01/2020. ", b.Subtitulo)
        Assert.Empty(lista("", "", #1/2/2020#, #1/1/2021#, 0, 0, False).DT.Rows)
        ' Payroll number "3" finds Carla.
        Assert.Equal("Carla", Nomes(lista("", "3", Nothing, Nothing, 0, 0, False).DT))
        ' A name made of quotes and an or clause is matched as plain text and finds nobody.
        Assert.Empty(lista("x' or 'a'='a", "", Nothing, Nothing, 0, 0, False).DT.Rows)

        c.Restringe({c.Beta}, {})
        ' Under the Beta scope only Carla appears, and choosing Alfa explicitly overrides the
        ' scope.
        Assert.Equal("Carla", Nomes(lista("", "", Nothing, Nothing, 0, 0, False).DT))
        Assert.Equal("Ana,Bruno", Nomes(lista("", "", Nothing, Nothing, c.Alfa, 0, False).DT))
    End Sub

    <Fact>
    Public Sub AniversariantesPorDiaEMesComIdade()
        Dim c As New Cenario(False)
        Dim r As New Rel(c.S)
        ' Ana was born 30 years before today plus 3 days, so on that day the report still gives
        ' her age as 29. Day ranges are passed as dd/MM text.
        Dim diaAna As String = Now.Date.AddDays(3).ToString("dd/MM")
        Dim p As Rel.DadosPessoas = Pessoas()
        p.DataInicialAniversario = diaAna : p.DataFinalAniversario = diaAna

        Dim dt As DataTable = r.RelatorioAniversariantes(p).DT
        Assert.Equal("Ana", Nomes(dt))
        ' The nascimento column returns only day and month.
        Assert.Equal(diaAna, dt.Rows(0)("nascimento"))
        Assert.Equal(29, dt.Rows(0)("idade"))

        ' Name matching ignores case: "carla" finds Carla.
        Assert.Equal("Carla", Nomes(r.RelatorioAniversariantes(Pessoas("carla")).DT))
        p = Pessoas() : p.OrdenadoPor = 5
        ' With no day range, all three people are listed.
        Assert.Equal(3, r.RelatorioAniversariantes(p).DT.Rows.Count)
        p.EmpresaID = c.Alfa : p.DepartamentoID = c.Fabrica
        ' Company Alfa together with department Fábrica narrows the list to Bruno.
        Assert.Equal("Bruno", Nomes(r.RelatorioAniversariantes(p).DT))

        c.Restringe({}, {c.Fabrica})
        ' A restriction by department alone, with no company, limits the list to Bruno.
        Assert.Equal("Bruno", Nomes(r.RelatorioAniversariantes(Pessoas()).DT))
    End Sub

    <Fact>
    Public Sub FeriasVencidasSoComSaldo()
        Dim c As New Cenario(False)
        Dim ff As New FuncionariosFerias(c.S)
        Dim lanca = Sub(func As Integer, tipo As FuncionariosFerias.TipoLancamentoFerias, d1 As Date, d2 As Date, dias As Integer) _
            ff.IncluirFerias(New FuncionariosFerias.DadosFerias With {.FuncionarioID = func, .TipoLancamento = tipo, .Data1 = d1, .Data2 = d2, .Dias = dias})
        lanca(c.Ana, FuncionariosFerias.TipoLancamentoFerias.Aquisicao, #1/1/2024#, #12/31/2024#, 30)
        lanca(c.Ana, FuncionariosFerias.TipoLancamentoFerias.Aquisicao, #1/1/2025#, #12/31/2025#, 30)
        lanca(c.Ana, FuncionariosFerias.TipoLancamentoFerias.Gozo, #2/1/2025#, #2/10/2025#, 10)
        lanca(c.Bruno, FuncionariosFerias.TipoLancamentoFerias.Aquisicao, #1/1/2025#, #12/31/2025#, 30)
        lanca(c.Bruno, FuncionariosFerias.TipoLancamentoFerias.Gozo, #2/1/2025#, #3/2/2025#, 30)
        lanca(c.Carla, FuncionariosFerias.TipoLancamentoFerias.Aquisicao, #6/1/2025#, #5/31/2026#, 30)

        Dim r As New Rel(c.S)
        Dim dt As DataTable = r.RelatorioFerias(Pessoas()).DT
        Assert.Equal("Ana", Nomes(dt))
        ' Ana's balance is 30 + 30 - 10 = 50 days across both periods, and the row shows her
        ' second period. Bruno is missing because he used all 30 days, and Carla's period ends
        ' after the cutoff.
        Assert.Equal("Vendas|50|01/01/2025|31/12/2025", Campos(dt.Rows(0), "departamento", "dias", "aquisicao", "vencimento"))

        Dim p As Rel.DadosPessoas = Pessoas() : p.Vencimento = #6/1/2026#
        ' Moving the cutoff past the end of Carla's period brings her in.
        Assert.Equal("Ana,Carla", Nomes(r.RelatorioFerias(p).DT))
        p.FuncaoID = c.Vendedor : p.EmpresaID = c.Beta
        ' Function Vendedor matches Ana and Carla, and company Beta keeps only Carla.
        Assert.Equal("Carla", Nomes(r.RelatorioFerias(p).DT))
        c.Restringe({c.Beta}, {})
        ' Under the Beta scope with the default cutoff nobody qualifies: Carla's period has not
        ' ended and Ana is out of scope.
        Assert.Empty(r.RelatorioFerias(Pessoas()).DT.Rows)
    End Sub

    <Fact>
    Public Sub ExamesARealizarAteOVencimento()
        Dim c As New Cenario(False)
        Dim ex As New ExamesMedicos(c.S)
        ' Every exam is booked at the same clinic and hour; only person, date, type and result
        ' vary.
        Dim exame = Sub(func As Integer, data As Date, tipo As ExamesMedicos.TipoExame, res As ExamesMedicos.ResultadoExameMedico) _
            ex.IncluirExameMedico(New ExamesMedicos.DadosExamesMedicos With {.FuncionarioId = func, .Data = data, .Hora = "08:00", .Local = "Clínica", .TipoExame = tipo, .ResultadoExameMedico = res})
        exame(c.Ana, #2/10/2026#, ExamesMedicos.TipoExame.Periodico, ExamesMedicos.ResultadoExameMedico.ARealizar)
        exame(c.Bruno, #1/10/2026#, ExamesMedicos.TipoExame.Admissional, ExamesMedicos.ResultadoExameMedico.ARealizar)
        exame(c.Bruno, #1/5/2026#, ExamesMedicos.TipoExame.Periodico, ExamesMedicos.ResultadoExameMedico.Apto)
        exame(c.Carla, #4/10/2026#, ExamesMedicos.TipoExame.Demissional, ExamesMedicos.ResultadoExameMedico.ARealizar)

        Dim r As New Rel(c.S)
        Dim dt As DataTable = r.RelatorioExamesMedicos(Pessoas()).DT
        ' Only exams still to be done up to the cutoff count. Bruno's earlier pending exam comes
        ' first, his exam with result Apto is ignored, and Carla's exam falls after the cutoff.
        Assert.Equal("Bruno,Ana", Nomes(dt))
        Assert.Equal("Admissional|10/01/2026|Clínica", Campos(dt.Rows(0), "tipo", "data", "local"))
        Assert.Equal("Ana", Nomes(r.RelatorioExamesMedicos(Pessoas("a")).DT))
        c.Restringe({c.Alfa}, {c.Vendas})
        Dim p As Rel.DadosPessoas = Pessoas() : p.Vencimento = #5/1/2026#
        ' With the later cutoff Carla's exam falls inside the dates, but the Alfa and Vendas scope
        ' leaves only Ana.
        Assert.Equal("Ana", Nomes(r.RelatorioExamesMedicos(p).DT))
        p.EmpresaID = c.Beta
        ' Choosing Beta explicitly brings in Carla's demissional exam as the single row.
        Assert.Equal("Demissional", Assert.Single(r.RelatorioExamesMedicos(p).DT.Rows)("tipo"))
    End Sub

End Class
