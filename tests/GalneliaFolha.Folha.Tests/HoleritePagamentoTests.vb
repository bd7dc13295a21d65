Imports System.IO
Imports Galnelia.Folha
Imports Xunit
Imports C = FolhaPagamento.Tests.Cenario
Imports L = Galnelia.Folha.HoleritesLayouts

''' <summary>
''' Holerite em texto por layout, layouts de holerite em arquivo, layouts bancários e o arquivo de
''' pagamento de uma conta da empresa.
''' </summary>
<Collection("Folha")>
Public Class HoleritePagamentoTests

    ''' <summary>
    ''' Adds one field row to a holerite layout through a new instance over the shared session C.S
    ''' and fails unless the result is Ok; every field gets Linhas = 8, so each holerite built from
    ''' these layouts is eight lines tall.
    ''' </summary>
    Private Shared Sub Campo(nome As String, secao As L.TSecaoLayout, campo As L.TCampoLayout, linha As Byte, ordem As Integer, tamanho As Integer,
                             Optional alinhamento As L.TipoAlinhamento = L.TipoAlinhamento.Esquerda, Optional formato As String = Nothing)
        Assert.Equal(L.ResultadoGravacaoLayout.Ok, New L(C.S).IncluirLayout(New L.stuLAYOUT With {.Nome = nome, .Secao = secao, .Campo = campo, .Linha = linha,
            .Ordem = ordem, .Tamanho = tamanho, .Alinhamento = alinhamento, .Formato = formato, .Linhas = 8}))
    End Sub

    ''' <summary>
    ''' Salário 2000: INSS 11% = 220,00; IR (2000 − 220) × 7,5% − 112,43 = 21,07; líquido 1758,93.
    ''' Faltas e Extras sem valor ficam fora do holerite.
    ''' </summary>
    <Fact>
    Public Sub HoleriteMontaTextoPeloLayout()
        Campo("Simples", L.TSecaoLayout.Cabecalho, L.TCampoLayout.EmpresaNome, 1, 1, 14)
        Campo("Simples", L.TSecaoLayout.Cabecalho, L.TCampoLayout.FuncionarioAdmissao, 1, 2, 8, L.TipoAlinhamento.Direito, "mm/aaaa")
        Campo("Simples", L.TSecaoLayout.Detalhe, L.TCampoLayout.EventoDescricao, 3, 1, 16)
        Campo("Simples", L.TSecaoLayout.Detalhe, L.TCampoLayout.FolhaItemQuantidade, 3, 2, 8, L.TipoAlinhamento.Direito)
        Campo("Simples", L.TSecaoLayout.Detalhe, L.TCampoLayout.FolhaItemTotalCredito, 3, 3, 9, L.TipoAlinhamento.Direito)
        Campo("Simples", L.TSecaoLayout.Detalhe, L.TCampoLayout.FolhaItemTotalDebitoTributo, 3, 4, 8, L.TipoAlinhamento.Direito)
        ' For TextoFixo the formato argument is the literal text: "Líquido" padded to 8, plus
        ' 1758,93 right-aligned in 9, gives "Líquido   1758,93".
        Campo("Simples", L.TSecaoLayout.Rodape, L.TCampoLayout.TextoFixo, 8, 1, 8, formato:="Líquido")
        Campo("Simples", L.TSecaoLayout.Rodape, L.TCampoLayout.FolhaSaldoReceber, 8, 2, 9, L.TipoAlinhamento.Direito)
        Assert.Equal(L.ResultadoGravacaoLayout.OrdemJaExiste, New L(C.S).IncluirLayout(New L.stuLAYOUT With {.Nome = "Simples", .Linha = 8, .Ordem = 2}))

        Dim func = C.NovoFuncionario(2000)
        Dim id = C.NovaFolha("Holerite março", #3/1/2026#, #3/31/2026#)
        Call New Folha(C.S).InsereFuncionarioFolha(func, id)
        Dim h As New Holerites(C.S) With {.FolhaId = id, .Layout = "Simples"}
        ' Eight lines: header on 1, details on 3 to 5, blanks on 2, 6 and 7, and the footer on 8,
        ' the last line the layout allows.
        Dim holerite = {"Empresa Folha  01/2026", "",
                        "Horas Normais        220  2000,00        ",
                        "INSS                  11           220,00",
                        "Imposto de Renda     7,5            21,07",
                        "", "", "Líquido   1758,93"}
        ' Splitting on both CRLF and LF accepts either line ending; the final empty element shows
        ' the text ends with a line break.
        Assert.Equal(holerite.Concat({""}), h.RetornaTextoHolerite(func).Split({vbCrLf, vbLf}, StringSplitOptions.None))
        ' Com o rodapé na última linha do layout, o holerite seguinte começa numa linha própria.
        Call New Folha(C.S).InsereFuncionarioFolha(C.NovoFuncionario(2000), id)
        ' With no employee argument every employee of the payroll is printed in turn; both earn
        ' 2000, so their blocks are identical and their order goes unchecked.
        Assert.Equal(holerite.Concat(holerite).Concat({""}), h.RetornaTextoHolerite().Split({vbCrLf, vbLf}, StringSplitOptions.None))
    End Sub

    ''' <summary>O layout exportado volta por importação com outro nome; um nome já usado é recusado.</summary>
    <Fact>
    Public Sub LayoutDeHoleriteExportaEImportaArquivo()
        Campo("Exporta", L.TSecaoLayout.Cabecalho, L.TCampoLayout.FolhaDescricao, 1, 1, 20, L.TipoAlinhamento.Centro)
        Campo("Exporta", L.TSecaoLayout.Rodape, L.TCampoLayout.TextoFixo, 2, 1, 5, L.TipoAlinhamento.Direito, "Fim")
        Dim lay As New L(C.S), arq = Path.GetTempFileName()
        lay.AlteraTextosMaiusculo("Exporta", True)
        ' The layout is found when named in capitals, and the file still carries the stored name
        ' "Exporta".
        Assert.True(lay.CriaArquivoLayout("EXPORTA", arq))
        Dim texto = File.ReadAllLines(arq, Text.Encoding.Default)
        ' The first line is name|uppercase flag|line count; each field line holds section, field
        ' label, formato, line, alignment, size and order, in accented text read back with the
        ' default encoding.
        Assert.Equal({"Exporta|True|8", "CABEÇALHO|Folha - Descrição||1|CENTRO|20|1", "RODAPE|Texto Fixo|Fim|2|DIREITA|5|1"}, texto)

        Dim nome As String = Nothing, maiusculo As Boolean, total As Integer, erros As New List(Of String)
        ' Importing the unchanged file fails with one error message because a layout named
        ' "Exporta" already exists.
        Assert.False(lay.ImportarArquivoLayout(arq, nome, maiusculo, erros, total))
        Assert.Single(erros)
        ' A new name in the header line, with the line count changed to 10, lets the import pass;
        ' the ByRef arguments return the three header values.
        texto(0) = "Importado|True|10"
        File.WriteAllLines(arq, texto, Text.Encoding.Default)
        erros.Clear()
        Assert.True(lay.ImportarArquivoLayout(arq, nome, maiusculo, erros, total))
        Assert.Equal({"Importado", "True", "10"}, {nome, maiusculo.ToString, total.ToString})
        Dim lido As New L.stuLAYOUT
        ' The id comes from a direct query on secao = 0; LocalizarLayout then shows that row is
        ' the centred FolhaDescricao field.
        Dim idCampo = CInt(New Galnelia.Folha.Consultas(C.S).RetornaTabela("select id from holerites_layouts where nome = 'Importado' and secao = 0", 0, False).Rows(0)(0))
        Assert.True(lay.LocalizarLayout(idCampo, lido))
        Assert.Equal(L.TCampoLayout.FolhaDescricao, lido.Campo)
        Assert.Equal(L.TipoAlinhamento.Centro, lido.Alinhamento)
        ' Both imported fields have order 1, and NovaOrdem gives 2.
        Assert.Equal(2, lay.NovaOrdem("Importado"))
        Assert.Equal(L.ResultadoExclusaoLayout.Ok, lay.ExcluirLayout("Importado"))
        Assert.Equal(L.ResultadoExclusaoLayout.RegistroNaoEncontrado, lay.ExcluirLayout("Importado"))
    End Sub

    ''' <summary>Arquivo de layout bancário (Windows-1252): nome, maiúsculas e "seção + campo=valor" por linha.</summary>
    Private Shared Function ArquivoLayout(ParamArray linhas As String()) As String
        Dim arq = Path.GetTempFileName()
        File.WriteAllLines(arq, linhas, Text.Encoding.GetEncoding(1252))
        Return arq
    End Function

    ''' <summary>
    ''' Layout importado de arquivo gera a remessa da conta da empresa: só os funcionários pagos por
    ''' ela, com líquido 1758,93 cada (salário 2000 menos INSS e IR), contador de linhas e soma.
    ''' </summary>
    <Fact>
    Public Sub ImportaLayoutBancarioEGeraRemessaDaConta()
        Dim pl As New PagamentosLayouts(C.S), nome As String = Nothing, maiusculo As Boolean
        Dim arq = ArquivoLayout("Remessa", "True", "0Geral - Texto Fixo=Hdr", "0Empresa - Nome=8",
            "1Geral - Contador=000", "1Funcionário - Nome=10", "1Funcionário - CPF=00000000000", "1Folha de Pagamento - Saldo à receber Funcionário Inteiro=000000",
            "1Folha de Pagamento - Saldo à receber Funcionário Decimal=00", "1Folha de Pagamento - Data de Pagamento=ddMMaaaa",
            "2Geral - Contador=000", "2Folha de Pagamento - Soma Saldos Inteiro=dddddddd", "2Geral - Espaços=2", "2Folha de Pagamento - Soma Saldos Decimal=ee")
        Assert.Equal(PagamentosLayouts.ResultadoGravacaoLayout.OK, pl.ImportarArquivoLayout(arq, nome, maiusculo))
        Assert.Equal({"Remessa", "True"}, {nome, maiusculo.ToString})
        Assert.Equal(6, pl.RetornarDadosLayout("Remessa", PagamentosLayouts.SecaoLayout.Detalhe).Count)

        Call New Bancos(C.S).IncluirBanco(New Bancos.stuBANCO With {.Descricao = "Banco Remessa", .Numero = "341"})
        Dim cc As New ContasCorrentes(C.S)
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.OK, cc.IncluirContaCorrente(New ContasCorrentes.DadosContaCorrente With {.Descricao = "Conta remessa", .BancoId = New Bancos(C.S).RetornaID("Banco Remessa"), .LayoutPagamentos = "Remessa"}))
        Dim conta = cc.RetornaId("Conta remessa")
        ' A layout linked to a company bank account cannot be deleted.
        Assert.Equal(PagamentosLayouts.ResultadoExclusaoLayout.RegistrosEmContasCorrentes, pl.ExcluirLayout("Remessa"))

        Dim id = C.NovaFolha("Remessa abril", #4/1/2026#, #4/30/2026#)
        Dim f As New Folha(C.S), dados As New Folha.stFolha
        ' This payment date is what the "ddMMaaaa" detail field prints as "05052026".
        f.LocalizarFolha(id, dados) : dados.DataPagamento = #5/5/2026# : f.AlterarFolha(id, dados)
        ' Only a and b are paid through the account; the third employee is in the payroll but must
        ' not reach the file. a's CPF has punctuation and is printed as 11 digits.
        Dim a = C.NovoFuncionario(2000, contaEmpresa:=conta, cpf:="123.456.789-09"), b = C.NovoFuncionario(2000, contaEmpresa:=conta)
        For Each func In {a, b, C.NovoFuncionario(2000)}
            f.InsereFuncionarioFolha(func, id)
        Next

        Dim passos As New List(Of String), saida = Path.GetTempFileName()
        ' Each progress event appends total/step; "2/1" and "2/2" mean two steps, one per employee
        ' paid through the account.
        AddHandler pl.Progresso, Sub(total, passo) passos.Add(total & "/" & passo)
        Assert.Equal(PagamentosLayouts.RespostaGeracaoExportacaoPagamento.OK, pl.ExportarPagamentos(id, conta, saida))
        Assert.Equal({"2/1", "2/2"}, passos)
        Dim nomes = New Funcionarios(C.S)
        ' A detail line: 3-digit counter, upper-case name padded to 10, 11-digit CPF, net 1758,93
        ' split into "001758" and "93", then the payment date.
        Dim detalhe = Function(n As Integer, func As Integer, cpf As String) n.ToString("000") & nomes.RetornaNome(func).ToUpper.PadRight(10) & cpf & "00175893" & "05052026"
        Dim linhas = File.ReadAllLines(saida, Text.Encoding.Default)
        ' "Hdr" is upper-cased by the layout flag, then "Empresa Folha" is cut to 8 characters,
        ' giving "EMPRESA ".
        Assert.Equal("HDREMPRESA ", linhas(0))
        ' The counter numbers every written line, so after the header the details are 002 and 003;
        ' their order is not fixed, so both sides are sorted ignoring the first three characters.
        Assert.Equal({detalhe(2, a, "12345678909"), detalhe(3, b, "00000000000")}.OrderBy(Function(x) x.Substring(3)), linhas.Skip(1).Take(2).OrderBy(Function(x) x.Substring(3)))
        ' Trailer: counter 004, then 2 × 1758,93 = 3517,86; "dddddddd" right-aligns 3517 in 8 with
        ' spaces, two spaces follow, and "ee" gives 86.
        Assert.Equal({"004    3517  86"}, linhas.Skip(3))

        Assert.Equal(PagamentosLayouts.RespostaGeracaoExportacaoPagamento.LayoutNaoExiste, pl.ExportarPagamentos(id, 99999, saida))
        ' Cancelada no meio, a próxima geração da mesma instância sai inteira e com os mesmos contadores.
        Dim cancelar = True
        ' This handler runs beside the first one and calls CancelaGeracao from inside a progress
        ' event while cancelar is True.
        AddHandler pl.Progresso, Sub(total, passo) If cancelar Then pl.CancelaGeracao()
        Assert.Equal(PagamentosLayouts.RespostaGeracaoExportacaoPagamento.CanceladoPeloUsuario, pl.ExportarPagamentos(id, conta, saida))
        cancelar = False
        Assert.Equal(PagamentosLayouts.RespostaGeracaoExportacaoPagamento.OK, pl.ExportarPagamentos(id, conta, saida))
        Assert.Equal(linhas, File.ReadAllLines(saida, Text.Encoding.Default))
    End Sub

    ''' <summary>
    ''' Import stops at the first line it rejects: the empty RG value gives ValorVazio, the line
    ''' before stays stored, the line after is not stored. After a later failed import under the
    ''' same name no detail entry remains, not even the kept one.
    ''' </summary>
    <Fact>
    Public Sub ImportacaoDeLayoutBancarioParaNaPrimeiraLinhaInvalida()
        Dim pl As New PagamentosLayouts(C.S), nome As String = Nothing, maiusculo As Boolean
        Assert.Equal(PagamentosLayouts.ResultadoGravacaoLayout.ValorVazio, pl.ImportarArquivoLayout(ArquivoLayout("Parcial", "False", "1Funcionário - Nome=20", "1Funcionário - RG=", "1Empresa - Nome=5"), nome, maiusculo))
        Assert.Single(pl.RetornarDadosLayout("Parcial", PagamentosLayouts.SecaoLayout.Detalhe))
        Assert.Equal(PagamentosLayouts.ResultadoGravacaoLayout.HouveErroInesperado, pl.ImportarArquivoLayout(ArquivoLayout("Parcial", "False", "1Campo inexistente=5"), nome, maiusculo))
        Assert.Empty(pl.RetornarDadosLayout("Parcial", PagamentosLayouts.SecaoLayout.Detalhe))
    End Sub

End Class
