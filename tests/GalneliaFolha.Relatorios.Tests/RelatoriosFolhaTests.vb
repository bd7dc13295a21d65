Imports Galnelia.Folha
Imports Xunit

''' <summary>
''' Same collection as the other report classes, so xUnit runs them one after another.
''' </summary>
<Collection("BancoDeTeste")>
Public Class RelatoriosFolhaTests

    ''' <summary>Valor da matriz do custo na linha (id da pessoa, -1 = total) e na coluna de nome dado.</summary>
    Private Shared Function Custo(d As RelatorioCustoFolha.Dados, linha As Integer, coluna As String) As Decimal
        ' The column is found by its display name in colunas_eventos, and the cell by the key (row
        ' id, column id) of valores. A missing cell reads as 0, and an unknown column name makes
        ' the indexing (0) throw.
        Dim col As DataRow = d.TabelasRelatorio.Tables("source.colunas_eventos").Select("nome = '" & coluna & "'")(0)
        Dim v As DataRow = d.TabelasRelatorio.Tables("source.valores").Rows.Find({linha, col("id")})
        Return If(v Is Nothing, 0D, CDec(v("valor")))
    End Function

    Private Shared Function Linhas(d As RelatorioCustoFolha.Dados) As String
        ' Person names in report order; the total row closes the list, which is why a trailing
        ' comma appears.
        Return String.Join(",", d.TabelasRelatorio.Tables("source.linhas_pessoas").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("nome"))))
    End Function

    <Fact>
    Public Sub CustoDaFolhaComEncargosProvisoesETotais()
        Dim c As New Cenario
        Dim rel As New RelatorioCustoFolha(c.S)
        ' Only the payroll id is set; every other filter keeps its default.
        Dim d As RelatorioCustoFolha.Dados = rel.RetornarDados(New RelatorioCustoFolha.Filtros With {.FolhaID = c.Folha})

        Assert.Equal("Ana,Bruno,Carla,", Linhas(d)) ' a última é a linha do total
        Assert.Equal("Folha: Janeiro. ", d.Subtitulo)
        ' Ana: 1000 - 100 de falta; FGTS 8% de 900; 13º = 972/12; ⅓ = 81/3; o benefício só entra no geral.
        Dim esperado As New Dictionary(Of String, Decimal) From {{"Normais", 1000}, {"Faltas", 100}, {"FGTS", 72}, {"Total", 972},
            {"Prov 13º", 81}, {"Prov ⅓", 27}, {"V. Trans.", 50}, {"Geral", 1130}}
        ' Tracing Ana: total = 1000 - 100 + 72 = 972, 13th = 972 / 12 = 81, one third = 81 / 3 =
        ' 27, and Geral = 972 + 81 + 27 + 50 = 1130.
        For Each par In esperado
            Assert.Equal(par.Value, Custo(d, c.Ana, par.Key))
        Next
        ' Bruno's FGTS is 8% of 2000 + 300 = 2300, which gives 184.
        Assert.Equal(184D, Custo(d, c.Bruno, "FGTS"))
        ' The -1 row adds up the people: 1130 (Ana) + 2760 (Bruno: 2484 + 207 + 69) + 600 (Carla:
        ' 540 + 45 + 15) = 4490.
        Assert.Equal(4490D, Custo(d, -1, "Geral"))
        Assert.Equal(100D, Custo(d, -1, "Faltas"))

        ' Evento marcado para ignorar no custo mensal sai da base de Bruno.
        Dim ev As New Eventos(c.S), extras As Eventos.stEvento
        ' LocalizarEvento fills extras by reference; the record is saved back with the flag on
        ' before the report is built again.
        ev.LocalizarEvento(3, extras)
        extras.IgnorarCustoMensal = True
        Assert.Equal(Eventos.ResultadoGravacaoEvento.OK, ev.AlterarEvento(3, extras))
        ' This pass also filters by contract type, which leaves only the hourly worker.
        d = rel.RetornarDados(New RelatorioCustoFolha.Filtros With {.FolhaID = c.Folha, .TipoContrato = TipoContrato.Horista})
        Assert.Equal("Bruno,", Linhas(d))
        ' Without the 300 of extras, Bruno's base is 2000 and 8% of it is 160; the Extras column
        ' disappears altogether.
        Assert.Equal(160D, Custo(d, c.Bruno, "FGTS"))
        Assert.Empty(d.TabelasRelatorio.Tables("source.colunas_eventos").Select("nome = 'Extras'"))
        Assert.Equal("Folha: Janeiro. Tipo Contrato: Horista. ", d.Subtitulo)

        ' Um débito maior que os créditos não gera encargo negativo.
        c.Item(c.Folha, c.Carla, 2, 800, 1)
        ' The Beta filter keeps only Carla, who now has a 500 credit against an 800 debit.
        d = rel.RetornarDados(New RelatorioCustoFolha.Filtros With {.FolhaID = c.Folha, .EmpresaID = c.Beta})
        Assert.Equal(0D, Custo(d, c.Carla, "FGTS"))
        Assert.Equal(0D, Custo(d, c.Carla, "Geral"))

        ' Quem só tem benefício na folha ganha a sua linha.
        c.Item(c.Fevereiro, c.Carla, 5, 40, 1)
        ' In February, Carla's only item is the 40 benefit.
        d = rel.RetornarDados(New RelatorioCustoFolha.Filtros With {.FolhaID = c.Fevereiro})
        Assert.Equal(40D, Custo(d, c.Carla, "V. Trans."))

        ' Under the Alfa and Vendas scope the default report shows only Ana. An explicit
        ' department or function filter replaces the department scope, so Fábrica brings Bruno,
        ' and Operador finds nobody in February.
        c.Restringe({c.Alfa}, {c.Vendas})
        Assert.Equal("Ana,", Linhas(rel.RetornarDados(New RelatorioCustoFolha.Filtros With {.FolhaID = c.Folha})))
        Assert.Equal("Bruno,", Linhas(rel.RetornarDados(New RelatorioCustoFolha.Filtros With {.FolhaID = c.Folha, .DepartamentoID = c.Fabrica})))
        Assert.Equal("", Linhas(rel.RetornarDados(New RelatorioCustoFolha.Filtros With {.FolhaID = c.Fevereiro, .FuncaoID = c.Operador})))
    End Sub

    <Fact>
    Public Sub EventosPorEstruturaSemEmpresaTrazOLogoDaEmpresaDaPrimeiraLinha()
        Dim c As New Cenario
        Dim emp As New Empresas(c.S), d As New Empresas.stuEMPRESA
        emp.LocalizarEmpresa(c.Beta, d)
        ' Only Beta gets a 4-by-3 logo.
        d.Logo = New Drawing.Bitmap(4, 3)
        emp.AlterarEmpresa(c.Beta, d)
        ' With only event "4" and no company filter, the single row is Carla's in Diretoria. A
        ' logo width of 4 therefore shows the logo was taken from that row's company.
        Dim rel = New RelatorioEventosPorFolhaEstrutura(c.S).RetornaDadosRelatorio(c.Folha, {"4"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0, True)
        Assert.Equal("Diretoria", rel.DT.Rows(0)("estrutura_descricao"))
        Assert.Equal(4, rel.Logo.Width)
    End Sub

    <Fact>
    Public Sub EventosPorEstruturaSomaNasSuperioresEOmiteOQuintoEvento()
        Dim c As New Cenario
        Dim e As New RelatorioEventosPorFolhaEstrutura(c.S)
        ' All five events are requested, and the last argument True adds each structure into its
        ' ancestors.
        Dim dt As DataTable = e.RetornaDadosRelatorio(c.Folha, {"1", "2", "3", "4", "5"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0, True).DT
        Dim col = {"estrutura_descricao", "evento1_total", "evento2_quantidade", "evento2_total", "evento3_total", "evento4_total", "estrutura_total_final"}

        ' Diretoria (Carla, comissão 500) recebe Comercial (Ana: 1000 - 100 + 50).
        Assert.Equal("Diretoria|500|00:10|1000|100|50|1450", RelatoriosTests.Campos(dt.Rows(0), col))
        ' Child rows are indented by four spaces, and an empty value comes out as different text
        ' in different rows (0,00 here, 0 for Produção), which is why the comparison is done on
        ' text.
        Assert.Equal("    Comercial|0,00|00:10|1000|100|50|950", RelatoriosTests.Campos(dt.Rows(1), col))
        Assert.Equal("Produção|0|00:20|2000|0|0|2000", RelatoriosTests.Campos(dt.Rows(2), col))
        ' The default indexer returns the name of the event in each report column, in column
        ' order.
        Assert.Equal("Comissões|Horas Normais|Horas Falta|Vale Transporte", String.Join("|", Enumerable.Range(0, 4).Select(Function(i) e(i))))
        ' Column 2 totals 10 + 20 hours = 00:30 and 1000 + 2000 = 3000.
        Assert.Equal("00:30|3000", e.EventoQuantidadeTotal(1) & "|" & e.EventoTotal(1))
        ' TotalFinal adds only root rows: 1450 + 2000 = 3450, since Comercial is already inside
        ' Diretoria.
        Assert.Equal("3450", e.TotalFinal)
        ' Only four event columns exist; the one left out, Horas Extras, is reported by name.
        Assert.Equal("Horas Extras", e.EventosOmitidos)

        ' Sem somar as estruturas: só as que têm itens, cada uma com o seu.
        dt = e.RetornaDadosRelatorio(c.Folha, {"1", "3"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0, False).DT
        ' Column 1 is now normal hours and column 2 extras. Comercial has no extras, so its column
        ' 2 shows 00:00 and 0,00, and columns 3 and 4 are empty.
        Assert.Equal("    Comercial|1000|00:00|0,00|||1000", RelatoriosTests.Campos(dt.Rows(0), col))
        ' Bruno's 3 extra hours show as 00:03, and his row totals 2000 + 300 = 2300.
        Assert.Equal("Produção|2000|00:03|300|||2300", RelatoriosTests.Campos(dt.Rows(1), col))
        ' 1000 + 2300 = 3300.
        Assert.Equal("3300", e.TotalFinal)
        Assert.Equal("0", e.EventoTotal(2)) ' nada sobra da pesquisa anterior

        ' Filtro sem ninguém: relatório vazio, totais zerados.
        Assert.Empty(e.RetornaDadosRelatorio(c.Folha, {"1"}, 0, Nothing, c.Operador, c.Vendas, 0, 0, 0, 0, 0, True).DT.Rows)
        Assert.Equal("0", e.TotalFinal)
        ' A fresh session with no data also gives an empty table rather than an error.
        Assert.Empty(New RelatorioEventosPorFolhaEstrutura(Galnelia.Testes.NovaSessao()).RetornaDadosRelatorio(1, {"1"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0, True).DT.Rows)

        ' Escopo: Eva (Beta) na mesma estrutura de Ana não entra nos valores de quem só vê Alfa; a Diretoria
        ' continua recebendo a Comercial.
        c.Item(c.Folha, c.Pessoa("4", "Eva", c.Beta, c.Vendas, c.Vendedor, c.Comercial, #1/1/1990#, TipoContrato.Mensalista), 1, 400, 4)
        ' An empty department list leaves only the company restriction.
        c.Restringe({c.Alfa}, {})
        dt = e.RetornaDadosRelatorio(c.Folha, {"1"}, 0, Nothing, 0, 0, 0, 0, 0, 0, 0, True).DT
        Assert.Equal("Diretoria|1000|||||1000", RelatoriosTests.Campos(dt.Rows(0), col))
        Assert.Equal("    Comercial|1000|||||1000", RelatoriosTests.Campos(dt.Rows(1), col))
        ' Eva's 400 is left out of the scoped report, so the total is Ana's 1000 plus Bruno's 2000
        ' under Produção.
        Assert.Equal("3000", e.TotalFinal)
        ' An explicit Beta filter overrides the Alfa scope. Without summing, the first row is
        ' Comercial, holding only Eva's 400.
        Assert.Equal("400", e.RetornaDadosRelatorio(c.Folha, {"1"}, c.Beta, Nothing, 0, 0, 0, 0, 0, 0, 0, False).DT.Rows(0)("evento1_total"))
    End Sub

End Class
