Imports System.IO
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

''' <summary>
''' A integração com o Ponto Galnelia 4 pela própria IntegracaoSistemas, com o stand-in do Ponto4
''' (stubs/Ponto4) numa pasta de instalação e um banco Firebird.
''' </summary>
Public Class IntegracaoPonto4Tests
    ''' <summary>
    ''' Shared by every test in the class; PastaPonto4 is declared after Sessao because
    ''' InstalaPonto4 reads Sessao and shared fields initialise in order.
    ''' </summary>
    Private Shared ReadOnly Sessao As Sessao = BancoDeTeste.NovaSessao()
    Private Shared ReadOnly PastaPonto4 As String = InstalaPonto4()

    ''' <summary>Pasta de instalação do Ponto4 com o stand-in e seus dados; salvar a configuração
    ''' copia a interop para a pasta do aplicativo antes de qualquer uso.</summary>
    Private Shared Function InstalaPonto4() As String
        ' The data file gives employee 77 March rows for Normais and Extras but an April row for
        ' Faltas, and gives employee 79 March rows for Normais and Faltas; column matching ignores
        ' case ("normais").
        Dim pasta As String = Path.Combine(Path.GetTempPath(), "ponto4_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(pasta)
        File.Copy(Path.Combine(Sessao.CaminhoApp.TrimEnd("\"c), "Ponto4", "Interop.Ponto4DLL.dll"), Path.Combine(pasta, "Interop.Ponto4DLL.dll"))
        File.WriteAllLines(Path.Combine(pasta, "Ponto4.txt"), {"TotaisDecimais=True", "Colunas=Normais||Faltas|Extras|", "Eventos=DSR",
            "Valores=77|2026-03-10|0|normais|10|220|2200", "Valores=77|2026-03-10|0|Extras|15,5|2|31", "Valores=77|2026-04-10|0|Faltas|1|1|1",
            "Valores=79|2026-03-10|0|Normais|12,5|176|2200", "Valores=79|2026-03-10|0|Faltas|12,5|5|62,5"})
        Call New IntegracaoSistemas(Sessao).SalvarConfigIntegracaoP4(New IntegracaoSistemas.stConfigP4 With {.Ativar = True, .Caminho = pasta})
        Return pasta
    End Function

    ''' <summary>
    ''' Writes the two config keys directly, so each test can switch folder or state without the
    ''' copy step of SalvarConfigIntegracaoP4.
    ''' </summary>
    Private Shared Sub Configura(ativar As Boolean, caminho As String)
        Sessao.SalvarConfig("IntegraAtivarP4", ativar.ToString)
        Sessao.SalvarConfig("IntegraCaminhoP4", caminho)
    End Sub

    ''' <summary>Funcionário (com os eventos automáticos Normais, Faltas e Extras) inserido numa folha de março.</summary>
    Private Shared Function FolhaComFuncionario(nFolha As String, ByRef funcID As Integer, Optional contrato As TipoContrato = TipoContrato.Mensalista) As Integer
        ' Employee and payroll descriptions carry the given number, so tests on the shared session
        ' do not collide; the employee ID returns through the ByRef argument and the payroll ID as
        ' the result.
        Dim func As New Funcionarios(Sessao)
        Assert.Equal(Funcionarios.ResultadoGravacaoFuncionario.OK, func.IncluirFuncionario(New Funcionarios.stuFuncionario With {.Nome = "Func " & nFolha, .NFolha = nFolha, .EmpresaID = 1, .EstruturaID = 1, .Admissao = #1/1/2026#, .CargaHoraria = 220, .Salario = 2200, .TipoContrato = contrato}))
        funcID = func.RetornaUltimoID()
        Dim folha As New Folha(Sessao)
        folha.IncluirFolha(New Folha.stFolha With {.Descricao = "Março " & nFolha, .PeriodoInicio = #3/1/2026#, .PeriodoFim = #3/31/2026#})
        Dim folhaID As Integer = folha.RetornaID("Março " & nFolha)
        Assert.Equal(Folha.ResultadoInserirFuncionarioFolha.OK, folha.InsereFuncionarioFolha(funcID, folhaID))
        Return folhaID
    End Function

    <Fact>
    Public Sub ConfiguracaoColunasEventosETotaisVemDoPonto4()
        Configura(True, PastaPonto4)
        Dim integra As New IntegracaoSistemas(Sessao)
        Assert.Equal(PastaPonto4, integra.RetornaConfigIntegracaoP4().Caminho)
        Assert.Equal({"Normais", "Faltas", "Extras"}, integra.RetornaColunasP4())
        Assert.Equal({"DSR"}, integra.RetornaEventosP4())
        Assert.True(integra.TotaisDecimaisP4())
    End Sub

    <Fact>
    Public Sub ImportaPreencheItensDaFolhaEApontaColunasNaoEncontradas()
        Configura(True, PastaPonto4)
        Dim abortar As Boolean, funcID As Integer, folhaID As Integer = FolhaComFuncionario("77", funcID)
        ' Employee 77's Faltas row is dated April, outside the March period, so it is reported as
        ' not found while abortar stays False.
        Assert.Equal("Colunas não encontradas no Ponto Galnelia 4: Faltas.", New IntegracaoSistemas(Sessao).ImportaEventosPonto4(folhaID, funcID, abortar))
        Assert.False(abortar)
        Dim normais, extras As New FolhaItens.stuFolhaItens
        ' 220 h of Normais arrive as 13200 minutes (220 × 60), and unit 10 and total 2200 pass
        ' through unchanged.
        Call New FolhaItens(Sessao).LocalizaFolhaItemPorEventoID(folhaID, New Eventos(Sessao).RetornaID("Horas Normais"), funcID, normais)
        Call New FolhaItens(Sessao).LocalizaFolhaItemPorEventoID(folhaID, New Eventos(Sessao).RetornaID("Horas Extras"), funcID, extras)
        ' Mensalista: o salário base fica como a folha o preencheu; as 2 h extras vêm em minutos.
        Assert.Equal(New Double?() {10, 13200, 2200, 15.5, 120, 31}, {normais.Unitario, normais.Quantidade, normais.Total, extras.Unitario, extras.Quantidade, extras.Total})
    End Sub

    ''' <summary>
    ''' Returns the quantity of one payroll item, found by event name, payroll and employee.
    ''' </summary>
    Private Shared Function Quantidade(folhaID As Integer, evento As String, funcID As Integer) As Double?
        Dim item As New FolhaItens.stuFolhaItens
        Call New FolhaItens(Sessao).LocalizaFolhaItemPorEventoID(folhaID, New Eventos(Sessao).RetornaID(evento), funcID, item)
        Return item.Quantidade
    End Function

    <Fact>
    Public Sub ImportaHorasEmMinutosDeTotaisDecimaisEHHMMETabelaDeEquivalencia()
        ' Faltas pela tabela de equivalência (de 4 h em diante, 8 h) e com multiplicador 2.
        Dim ev As New Eventos(Sessao), faltas As New Eventos.stEvento, faltasID As Integer = ev.RetornaID("Horas Falta")
        ' Loads the Faltas event, switches its import to the equivalence table with multiplier 2,
        ' and saves it before any import runs.
        ev.LocalizarEvento(faltasID, faltas)
        faltas.ImportModoCalculo = Eventos.ModoCalculoImportacao.TabelaEquivalencia
        faltas.UsaImportMultiplicador = True
        faltas.ImportMultiplicador = 2
        Assert.Equal(Eventos.ResultadoGravacaoEvento.OK, ev.AlterarEvento(faltasID, faltas))
        Dim faixas As New EventosImportacaoEquivalenciaFaixa(Sessao)
        ' Two bands: from 0 imported minutes the result is 0, and from 240 (4 h) it is 480 (8 h);
        ' 5 h of Faltas is 300 min, which lands in the second band, giving 480 × 2 = 960.
        faixas.IncluirLinhaTabelaEquivalencia(New EventosImportacaoEquivalenciaFaixa.stEventoEquivalenciaFaixa With {.EventoId = faltasID, .TipoImportado = Eventos.TipoValor.Horas, .Importado = 0, .Equivalente = 0})
        faixas.IncluirLinhaTabelaEquivalencia(New EventosImportacaoEquivalenciaFaixa.stEventoEquivalenciaFaixa With {.EventoId = faltasID, .TipoImportado = Eventos.TipoValor.Horas, .Importado = 240, .Equivalente = 480})

        Dim pastaHHMM As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        ' This second source has decimal totals off, so quantities are "HH:MM": 02:30 becomes 150
        ' minutes, against 176 h × 60 = 10560 from the first source.
        File.WriteAllLines(Path.Combine(pastaHHMM, "Ponto4.txt"), {"TotaisDecimais=False", "Valores=80|2026-03-10|0|Normais|10|02:30|25", "Valores=80|2026-03-10|0|Faltas|10|05:00|50"})
        ' Horistas: 176 h decimais e 02:30; 5 h de faltas caem na faixa de 4 h.
        For Each caso In {(PastaPonto4, "79", 10560), (pastaHHMM, "80", 150)}
            Configura(True, caso.Item1)
            Dim abortar As Boolean, funcID As Integer, folhaID As Integer = FolhaComFuncionario(caso.Item2, funcID, TipoContrato.Horista)
            ' Neither source has an Extras column for these employees.
            Assert.Equal("Colunas não encontradas no Ponto Galnelia 4: Extras.", New IntegracaoSistemas(Sessao).ImportaEventosPonto4(folhaID, funcID, abortar))
            Assert.Equal(New Double?() {caso.Item3, 960}, {Quantidade(folhaID, "Horas Normais", funcID), Quantidade(folhaID, "Horas Falta", funcID)})
        Next
    End Sub

    <Fact>
    Public Sub SemPonto4OuComIntegracaoDesligadaNadaRetornaEAbortaImportacao()
        ' Employee 78 has no rows in any data file.
        Dim abortar As Boolean, funcID As Integer, folhaID As Integer = FolhaComFuncionario("78", funcID)
        Configura(True, Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName & "/")   ' pasta sem os dados do Ponto4: Inicializar falha
        Dim integra As New IntegracaoSistemas(Sessao)
        ' When opening fails, the list functions return Nothing and the import sets abortar with a
        ' message.
        Assert.Null(integra.RetornaColunasP4())
        Assert.Equal("Não foi possível abrir o Ponto Galnelia 4.", integra.ImportaEventosPonto4(folhaID, funcID, abortar))
        Assert.True(abortar)

        ' With the integration switched off the result is the same Nothing and abort, with a
        ' different message.
        Configura(False, "")
        abortar = False
        Assert.Null(integra.TotaisDecimaisP4())
        Assert.Equal("A integração com o Ponto Galnelia 4 está desativada.", integra.ImportaEventosPonto4(folhaID, funcID, abortar))
        Assert.True(abortar)

        ' Same database settings, but an app folder without the interop DLL; the calls still
        ' return Nothing or abort rather than throw.
        Dim semInterop As New Sessao With {.CaminhoApp = Path.GetTempPath() & "sem_interop\", .TipoBancoDeDados = Sessao.TipoBancoDeDados, .ConexaoBancoDeDados = Sessao.ConexaoBancoDeDados}
        abortar = False
        Assert.Null(New IntegracaoSistemas(semInterop).RetornaEventosP4())
        Call New IntegracaoSistemas(semInterop).ImportaEventosPonto4(folhaID, funcID, abortar)
        Assert.True(abortar)
    End Sub
End Class
