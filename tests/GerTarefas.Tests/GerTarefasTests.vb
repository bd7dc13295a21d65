Imports System.IO
Imports Galnelia.Folha
Imports Xunit
Imports Tarefa = Galnelia.Folha.AgendaTarefas.TipoTarefa
Imports Momento = Galnelia.Folha.AgendaTarefas.TipoMomento

Public Class GerTarefasTests

    <Fact>
    Public Sub BackupDiarioNaHoraGeraArquivoEAtualizaAgenda()
        Dim svc As New ServicoDeTeste
        Dim copia = ServicoDeTeste.NovaPasta() & "\copia.fbk"
        ' Agora gives the current minute, so the daily backup is due on the scheduler's first
        ' pass.
        svc.Agendar(Tarefa.Backup, Momento.Diaria, Today, ServicoDeTeste.Agora(), copia)

        ' Rodar starts the service, polls until ultima_execucao is filled (at most 60 s), then
        ' stops it.
        Assert.True(svc.Rodar(Function() Not IsDBNull(svc.Tabela("select ultima_execucao from agenda_tarefas").Rows(0)(0))))

        Dim linha = svc.Tabela("select ultima_execucao, resultado_execucao from agenda_tarefas").Rows(0)
        Assert.Equal(Today, CDate(linha(0)).Date)
        Assert.Equal("OK", linha(1))
        Dim banco = New ConexaoBancoDeDados(svc.Sessao).CarregaArquivo(svc.Pasta & "conexao_db.ini").NomeBanco
        ' The copy path is built with backslashes and converted to "/" to open it here; a matching
        ' size shows the whole database file was copied.
        Assert.Equal(New FileInfo(banco).Length, New FileInfo(copia.Replace("\", "/")).Length)
        ' nbackup -N desbloqueou o banco: sem arquivo delta
        Assert.False(File.Exists(banco & ".delta"))
        Assert.Contains("Backup gerado com êxito", svc.LogTarefas())
        ' OnStop fez o logout (ação 2) do usuário que o OnStart conectou
        Assert.Equal(1, CInt(svc.Tabela("select count(*) from logs where acao_id = 2").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ImportaPessoasNaHoraEBackupsNaoDevidosNaoRodam()
        Dim svc As New ServicoDeTeste
        Dim layout As New ImportacaoFuncionariosLayout(svc.Sessao)
        ' Fixed-width layout: number in columns 1–5, name in 6–35, admission in 36–45; the line
        ' written below follows it, with 5 digits, the name padded to 30 and a 10-character date,
        ' in code page 1252.
        layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = ImportacaoFuncionariosLayout.CampoImportacao.NumeroFolha, .Posicao = 1, .Tamanho = 5})
        layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = ImportacaoFuncionariosLayout.CampoImportacao.Nome, .Posicao = 6, .Tamanho = 30})
        layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = ImportacaoFuncionariosLayout.CampoImportacao.Admissao, .Posicao = 36, .Tamanho = 10})
        Dim arquivo = ServicoDeTeste.NovaPasta() & "/pessoas.txt"
        File.WriteAllText(arquivo, "00042" & "Maria da Silva".PadRight(30) & "01/03/2024" & vbCrLf, Text.Encoding.GetEncoding(1252))
        svc.Sessao.SalvarConfig("ImpPesArquivo", arquivo)

        Dim copia = ServicoDeTeste.NovaPasta() & "\copia.fbk"
        Dim agora = ServicoDeTeste.Agora()
        ' Of these schedules only the import is due: one backup is an hour ahead, the weekly and
        ' monthly ones dated yesterday are not due today, and the last is marked as already run
        ' now.
        svc.Agendar(Tarefa.ImportarPessoas, Momento.Diaria, Today, agora)
        svc.Agendar(Tarefa.Backup, Momento.Diaria, Today, Now.AddHours(1).ToString("HH:mm"), copia)
        svc.Agendar(Tarefa.Backup, Momento.Semanal, Today.AddDays(-1), agora, copia)
        svc.Agendar(Tarefa.Backup, Momento.Mensal, Today.AddDays(-1), agora, copia)
        svc.Agendar(Tarefa.Backup, Momento.Diaria, Today, agora, copia, ultima:=Now)

        Assert.True(svc.Rodar(Function() svc.LogTarefas().Contains("Importar pessoas")))

        Assert.Contains("Importar pessoas: Importação concluída com êxito", svc.LogTarefas())
        Assert.Equal("Maria da Silva", svc.Tabela("select nome from funcionarios").Rows(0)(0))
        ' No backup ran, so the copy file was never created.
        Assert.False(File.Exists(copia.Replace("\", "/")))
        Dim executadas = svc.Tabela("select tipo_tarefa from agenda_tarefas where resultado_execucao is not null and resultado_execucao <> ''")
        Assert.Equal(1, executadas.Rows.Count)
        ' Only one schedule has a result, and its type 0 is the ImportarPessoas row.
        Assert.Equal(0, CInt(executadas.Rows(0)(0)))
    End Sub

End Class
