Imports Galnelia.DBA
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

Public Class CadastrosTests

    <Fact>
    Public Sub AgendaListaAsTarefasDoDiaEGravaAHoraDoAviso()
        ' Each test gets its own new Firebird database.
        Dim s As Sessao = NovaSessao()
        Dim agenda As New AgendaTarefas(s)
        agenda.IncluirAgenda(New AgendaTarefas.stuAGENDA With {.TipoTarefa = AgendaTarefas.TipoTarefa.Backup,
            .TipoMomento = AgendaTarefas.TipoMomento.Semanal, .Data = New Date(2026, 1, 5), .Hora = "08:30", .Obs = "/tmp/b.fbk", .BackupRemoto = True})
        agenda.IncluirAgenda(New AgendaTarefas.stuAGENDA With {.TipoTarefa = AgendaTarefas.TipoTarefa.AtualizacaoAutomatica,
            .TipoMomento = AgendaTarefas.TipoMomento.Diaria, .Data = New Date(2026, 2, 1), .Hora = "09:00"})

        ' A tarefa que só começa em fevereiro fica de fora.
        Dim linha As DataRow = Assert.Single(agenda.RetornaTarefasAgendadas(New Date(2026, 1, 10)).Rows)
        ' tipo_tarefa holds 1 for the Backup task.
        Assert.Equal(1, CInt(linha("tipo_tarefa")))
        Assert.Equal("08:30", CStr(linha("hora")))
        Assert.Equal("/tmp/b.fbk", CStr(linha("obs")))
        Assert.True(CBool(linha("backup_remoto")))
        Assert.True(IsDBNull(linha("ultima_execucao")))

        ' The exact time 23:59 must survive the round trip.
        Dim quando As New Date(2026, 1, 9, 23, 59, 0)
        agenda.AtualizaUltimaExecucao(New AgendaTarefas.stuAVISOTAREFA With {.ID = CInt(linha("ID")), .ResultadoExecucao = "Falhou", .UltimaAtualizacao = quando})
        Assert.Equal(quando, CDate(agenda.RetornaTarefasAgendadas(New Date(2026, 1, 10)).Rows(0)("ultima_execucao")))

        ' Once a result is recorded, the task has one pending warning. momento combines the weekly
        ' type, the start date in dd/MM/yyyy and the hour.
        Dim aviso As DataRow = Assert.Single(New AvisoTarefa(s).RetornarAvisosPendentes().Rows)
        Assert.Equal("Cópia de segurança", aviso("tarefa"))
        Assert.Equal("Semanalmente, a partir de 05/01/2026 às 08:30", aviso("momento"))
        Assert.Equal("Falhou", aviso("resultado"))
    End Sub

    <Fact>
    Public Sub Filtro4CadastroComRegrasELogs()
        Dim s As Sessao = NovaSessao()
        Dim f As New Filtro4(s)
        Dim db As IDBConnection = Cria_Database(s)
        Dim dados = Function(d As String) New Filtro4.stuFILTRO4 With {.Descricao = d}

        ' Surrounding spaces are dropped: the trimmed name finds the entry, and a second insert
        ' counts as a duplicate.
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.OK, f.IncluirFiltro4(dados(" Zona Norte ")))
        Dim id As Integer = f.RetornaID("Zona Norte")
        Assert.NotEqual(0, id)
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.DescricaoJaExistente, f.IncluirFiltro4(dados("Zona Norte")))
        ' A lone space counts as empty; a semicolon is rejected as an invalid character.
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.DescricaoVazia, f.IncluirFiltro4(dados(" ")))
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.DescricaoCaracsInvalidos, f.IncluirFiltro4(dados("x; drop table filtro4")))
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.RegistroNaoEncontrado, f.AlterarFiltro4(id + 100, dados("Zona Sul")))
        f.IncluirFiltro4(dados("Centro"))
        Dim centro As Integer = f.RetornaID("Centro")
        ' Renaming onto another existing description is refused, just like inserting one.
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.DescricaoJaExistente, f.AlterarFiltro4(id, dados("Centro")))
        Assert.Equal(Filtro4.ResultadoGravacaoFiltro4.OK, f.AlterarFiltro4(id, dados("Zona Sul")))
        Dim achado As Filtro4.stuFILTRO4
        Assert.True(f.LocalizarFiltro4("Zona Sul", achado))
        Assert.Equal(id, achado.ID)
        Assert.Equal("Zona Sul", f.RetornaDescricao(id))

        ' Inserted straight into funcionarios through the DBA layer, bypassing the cadastro
        ' classes.
        db.Inicia_Insert("funcionarios")
        db.Insere_Campo("nome", "Ana", TiposCampos.Texto)
        db.Insere_Campo("filtro4_id", id, TiposCampos.Inteiro)
        db.Atualiza()
        ' An employee row points at the entry, so it cannot be excluded; Centro has none.
        Assert.Equal(Filtro4.ResultadoExclusaoFiltro4.RegistrosEmFuncionarios, f.ExcluirFiltro4(id))
        Assert.Equal(Filtro4.ResultadoExclusaoFiltro4.OK, f.ExcluirFiltro4(centro))
        ' Excluding the same id again finds nothing.
        Assert.Equal(Filtro4.ResultadoExclusaoFiltro4.RegistroNaoEncontrado, f.ExcluirFiltro4(centro))
        For Each acao In {45, 46, 47}
            Assert.True(db.TemRegistros("select id from logs where acao_id = " & acao))
        Next

        ' Usuário com restrição de inclusão: nada é gravado.
        db.Inicia_Insert("restricoes_cadastros")
        ' Once a restriction row for this user is stored, inclusion silently does nothing, and
        ' RetornaID gives 0 for an unknown description.
        db.Insere_Campo("usuario_id", s.DadosUsuario.ID, TiposCampos.Inteiro)
        db.Insere_Campo("tela", 7, TiposCampos.Inteiro)
        db.Insere_Campo("acao", 0, TiposCampos.Inteiro)
        db.Atualiza()
        f.IncluirFiltro4(dados("Oeste"))
        Assert.Equal(0, f.RetornaID("Oeste"))
    End Sub

    <Fact>
    Public Sub Filtro5IncluiEExcluiNaSuaTabela()
        Dim s As Sessao = NovaSessao()
        Dim f As New Filtro5(s)
        f.IncluirFiltro5(New Filtro5.stuFILTRO5 With {.Descricao = "Turno A"})
        Dim id As Integer = f.RetornaID("Turno A")
        Assert.Equal("Turno A", f.RetornaDescricao(id))
        Assert.Equal(Filtro5.ResultadoExclusaoFiltro5.OK, f.ExcluirFiltro5(id))
        ' A removed id gives an empty description rather than an error.
        Assert.Equal("", f.RetornaDescricao(id))
        Dim db As IDBConnection = Cria_Database(s)
        Assert.True(db.TemRegistros("select id from logs where acao_id = 48"))
        Assert.True(db.TemRegistros("select id from logs where acao_id = 50"))
    End Sub

    <Fact>
    Public Sub RelatorioPersonalizadoValidaOSqlESalvaComParametros()
        Dim s As Sessao = NovaSessao()
        Dim rp As New RelatoriosPersonalizados(s)
        Dim comando As New RelatoriosPersonalizados.DadosSql(s)
        Const sql As String = "select id, nome from funcionarios where id = @id"
        ' An empty string means the SQL was accepted; an unknown table or a non-select statement
        ' returns an error text.
        Assert.Equal("", comando.InformarComandoSql(sql))
        Assert.NotEqual("", comando.InformarComandoSql("select x from tabela_inexistente"))
        Assert.NotEqual("", comando.InformarComandoSql("delete from funcionarios"))
        ' The parameter type is passed as a Short of the TiposCampos value and saved with the
        ' report.
        comando.DefinirTipoParametro("@id", CShort(TiposCampos.Inteiro))

        ' Saving with Id 0 inserts. After Id is set, the second save must update the same row, so
        ' the join yields one row with the new file bytes and one parameter.
        Dim rel As New RelatoriosPersonalizados.DadosRelatorioPersonalizado With {.Nome = "Pessoas", .ArquivoMrt = {1, 2, 3}, .DadosSql = comando}
        Assert.Equal(0, rp.RetornarId("Pessoas"))
        rp.Salvar(rel)
        rel.Id = rp.RetornarId("Pessoas")
        rel.ArquivoMrt = {9}
        rp.Salvar(rel)

        Dim linha As DataRow = Assert.Single(Cria_Database(s).RetornaTabela(
            "select r.id, r.arquivo_mrt, r.sql, p.nome, p.tipo from rel_personalizados r join rel_personalizados_parametros p on p.rel_personalizado_id = r.id").Rows)
        Assert.Equal(rel.Id, CInt(linha("id")))
        Assert.Equal(New Byte() {9}, CType(linha("arquivo_mrt"), Byte()))
        Assert.Equal(sql, CStr(linha("sql")))
        Assert.Equal("@id", CStr(linha("nome")))
        Assert.Equal(CInt(TiposCampos.Inteiro), CInt(linha("tipo")))
    End Sub

End Class
