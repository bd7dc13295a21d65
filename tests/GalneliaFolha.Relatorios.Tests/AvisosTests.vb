Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

' NovaSessao grava o conexao_db.ini comum: as classes não rodam em paralelo.
<Collection("BancoDeTeste")>
Public Class AvisosTests

    <Fact>
    Public Sub AvisosGravamLeemEValidamOsDias()
        ' Each session comes from NovaSessao, so the first LerAvisos finds no saved settings and
        ' all three warning switches read False.
        Dim s As Sessao = NovaSessao()
        Dim av As New AvisosSistema(s)
        Dim lido As AvisosSistema.DadosConfigAvisos = av.LerAvisos()
        Assert.False(lido.AvisarAniversarios OrElse lido.AvisarExamesMedicos OrElse lido.AvisarFerias)

        ' The exam switch is left off, so its antecedence of -3 is not validated; the read-back
        ' shows it stored as 0.
        Dim d As New AvisosSistema.DadosConfigAvisos With {.AvisarAniversarios = True, .AvisarAniversariosDiasAntecedencia = 5,
            .AvisarExamesMedicosDiasAntecedencia = -3, .AvisarFerias = True, .AvisarFeriasDiasAntecedencias = 30}
        Assert.Equal(AvisosSistema.ResultadoGravacaoAvisos.OK, av.SalvarAvisos(d))
        lido = av.LerAvisos()
        ' A disabled warning keeps neither its flag nor its days: exams read back False|0 and the
        ' AvisoExamesMedicos key stays empty, while the enabled warnings keep 5 and 30.
        Assert.Equal("True|5|False|0|True|30", String.Join("|", lido.AvisarAniversarios, lido.AvisarAniversariosDiasAntecedencia, lido.AvisarExamesMedicos,
            lido.AvisarExamesMedicosDiasAntecedencia, lido.AvisarFerias, lido.AvisarFeriasDiasAntecedencias))
        Assert.Equal("", s.LerConfig("AvisoExamesMedicos"))

        ' Só o primeiro erro volta, e nada é gravado.
        d.AvisarExamesMedicos = True : d.AvisarFeriasDiasAntecedencias = 0
        ' The checks run exams first, then vacation, then birthdays. With three bad values only
        ' the exam error comes back; each fix below moves the answer on to the next check.
        Assert.Equal(AvisosSistema.ResultadoGravacaoAvisos.DiasExamexMedicosInvalido, av.SalvarAvisos(d))
        d.AvisarExamesMedicosDiasAntecedencia = 7
        ' With exams at 7 days, the zero vacation antecedence is now the first failure.
        Assert.Equal(AvisosSistema.ResultadoGravacaoAvisos.DiasFeriasInvalido, av.SalvarAvisos(d))
        d.AvisarAniversariosDiasAntecedencia = 0
        ' Zero days is refused for birthdays just as for the other two warnings.
        Assert.Equal(AvisosSistema.ResultadoGravacaoAvisos.DiasAnivesarioInvalido, av.SalvarAvisos(d))
        Assert.Equal("30", s.LerConfig("AvisoFerias"))
        ' With an empty user record, SalvarAvisos fails on the user lookup even for default data,
        ' so that lookup is checked before anything is saved.
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        Assert.Equal(AvisosSistema.ResultadoGravacaoAvisos.UsuarioNaoEncontrado, av.SalvarAvisos(New AvisosSistema.DadosConfigAvisos))
    End Sub

    <Fact>
    Public Sub AvisosContamAniversariosExamesEFeriasNoEscopo()
        ' Cenario(False) creates companies, people and structures but no payroll, which the
        ' warnings do not use.
        Dim c As New Cenario(False)
        Dim av As New AvisosSistema(c.S)
        ' config switches all three warnings on together when aniv is positive, with fixed windows
        ' of 10 days for exams and 30 for vacation; aniv = 0 switches everything off.
        Dim config = Sub(aniv As Integer) av.SalvarAvisos(New AvisosSistema.DadosConfigAvisos With {.AvisarAniversarios = aniv > 0, .AvisarAniversariosDiasAntecedencia = aniv,
            .AvisarExamesMedicos = aniv > 0, .AvisarExamesMedicosDiasAntecedencia = 10, .AvisarFerias = aniv > 0, .AvisarFeriasDiasAntecedencias = 30})
        ' contagem joins the count and the window of each of the three checks, so one assertion
        ' covers all six numbers.
        Dim contagem = Function() String.Join("|", av.VerificarAniversariantes().QuantidadeAniversariantes, av.VerificarAniversariantes().QuantidadeDiasAviso,
            av.VerificarExamesMedicos().QuantidadeExamesMedicos, av.VerificarExamesMedicos().QuantidadeDiasAviso, av.VerificarFerias().QuantidadePessoas, av.VerificarFerias().QuantidadeDiasAviso)

        Dim ex As New ExamesMedicos(c.S), hoje As Date = Now.Date
        ' Each tuple is (person, days from today, result code). Ana has exams yesterday, in 5 and
        ' in 10 days, and Bruno in 3. Carla's exam is today but uses result 1 instead of 0.
        For Each e In {(c.Ana, -1, 0), (c.Ana, 5, 0), (c.Ana, 10, 0), (c.Bruno, 3, 0), (c.Carla, 0, 1)}
            ex.IncluirExameMedico(New ExamesMedicos.DadosExamesMedicos With {.FuncionarioId = e.Item1, .Data = hoje.AddDays(e.Item2), .Hora = "08:00", .ResultadoExameMedico = CType(e.Item3, ExamesMedicos.ResultadoExameMedico)})
        Next
        Dim ff As New FuncionariosFerias(c.S)
        ' Every person acquires 30 days, and Ana uses 10, Bruno 30 and Carla 5. Only Ana (20 left)
        ' and Carla (25 left) keep a balance.
        For Each f In {(c.Ana, 10), (c.Bruno, 30), (c.Carla, 5)}
            ff.IncluirFerias(New FuncionariosFerias.DadosFerias With {.FuncionarioID = f.Item1, .TipoLancamento = FuncionariosFerias.TipoLancamentoFerias.Aquisicao, .Data1 = #1/1/2024#, .Data2 = #12/31/2024#, .Dias = 30})
            ff.IncluirFerias(New FuncionariosFerias.DadosFerias With {.FuncionarioID = f.Item1, .TipoLancamento = FuncionariosFerias.TipoLancamentoFerias.Gozo, .Data1 = #2/1/2025#, .Data2 = #2/1/2025#.AddDays(f.Item2 - 1), .Dias = f.Item2})
        Next

        ' Before any save, every count and every window is zero.
        Assert.Equal("0|0|0|0|0|0", contagem())
        config(5)
        ' Aniversário de Ana daqui a 3 dias; exames a realizar antes de hoje + 10 (Carla já fez o seu); férias com saldo.
        Assert.Equal("1|5|3|10|2|30", contagem())
        c.Restringe({c.Alfa}, {c.Vendas})
        ' The scope keeps only Ana: Bruno drops out by department and Carla by company. Exams fall
        ' to Ana's two, and vacation to her alone.
        Assert.Equal("1|5|2|10|1|30", contagem())

        ' A janela que passa do ano pega o começo de janeiro.
        c.Pessoa("4", "Davi", c.Alfa, c.Vendas, c.Vendedor, c.Comercial, #1/5/1990#, TipoContrato.Mensalista)
        ' The window now runs to the 10th of January of next year, so it crosses the year end.
        ' Davi's January birthday falls inside it, and with Ana that gives 2.
        config((New Date(hoje.Year + 1, 1, 10) - hoje).Days)
        Assert.Equal(2, av.VerificarAniversariantes().QuantidadeAniversariantes)
    End Sub

    <Fact>
    Public Sub AvisoDeFeriasContaQuemTemPeriodoAVencer()
        Dim c As New Cenario(False)
        ' Only the vacation warning is on, with a 10-day window.
        Call New AvisosSistema(c.S).SalvarAvisos(New AvisosSistema.DadosConfigAvisos With {.AvisarFerias = True, .AvisarFeriasDiasAntecedencias = 10})
        ' The acquisition period ends 5 days from now, inside the window, and nothing is used from
        ' it, so Ana has a period about to expire.
        Call New FuncionariosFerias(c.S).IncluirFerias(New FuncionariosFerias.DadosFerias With {.FuncionarioID = c.Ana,
            .TipoLancamento = FuncionariosFerias.TipoLancamentoFerias.Aquisicao, .Data1 = Now.Date.AddDays(-360), .Data2 = Now.Date.AddDays(5), .Dias = 30})
        Assert.Equal(1, New AvisosSistema(c.S).VerificarFerias().QuantidadePessoas)
    End Sub

    <Fact>
    Public Sub AvisoDeTarefaSoDasNaoLidasQueFalharamAntesDeHoje()
        Dim s As Sessao = NovaSessao()
        ' ontem keeps the time of day from Now, which is why the stored last run is compared only
        ' down to the minute.
        Dim ag As New AgendaTarefas(s), ontem As Date = Now.AddDays(-1)
        ' inclui varies only the result, the last run and the read flag. Task type, schedule and
        ' time are the same for every entry.
        Dim inclui = Sub(resultado As String, ultima As Date, lido As Boolean) ag.IncluirAgenda(New AgendaTarefas.stuAGENDA With {
            .TipoTarefa = AgendaTarefas.TipoTarefa.ImportarPessoas, .TipoMomento = AgendaTarefas.TipoMomento.Mensal, .Data = #1/5/2026#,
            .Hora = "07:30", .Resultado = resultado, .UltimaExecucao = ultima, .Lido = lido})
        ' Of the five entries, only this one should come back: an error result, a last run before
        ' today, and unread. The others drop out by the OK result, a run today, the read flag, and
        ' never having run.
        inclui("Arquivo não encontrado", ontem, False)
        inclui("OK", ontem, False)
        inclui("Falhou", Now, False)
        inclui("Falhou", ontem, True)
        inclui(Nothing, Nothing, False)

        Dim aviso As AvisoTarefa = New AvisoTarefa(s)
        ' Assert.Single also fails if the pending list holds this entry more than once.
        Dim linha As DataRow = Assert.Single(aviso.RetornarAvisosPendentes().Rows)
        ' The tarefa column carries a display text for the task type, not the enum name.
        Assert.Equal("Importar pessoas|Arquivo não encontrado", RelatoriosTests.Campos(linha, "tarefa", "resultado"))
        Assert.Equal(ontem.ToString("dd/MM/yyyy HH:mm"), CDate(linha("ultimaExecucao")).ToString("dd/MM/yyyy HH:mm"))
        ' The monthly description is built from the schedule type and the time; the empty date
        ' argument does not appear in it.
        Assert.Equal("Mensalmente às 07:30", aviso.RetornarDescricaoDataAgendada(AgendaTarefas.TipoMomento.Mensal, "", "07:30"))
    End Sub

End Class
