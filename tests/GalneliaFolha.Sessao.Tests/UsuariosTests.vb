Imports Galnelia.DBA
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

<Collection("Sessao")>
Public Class UsuariosTests

    ''' <summary>
    ''' Counts the rows a query returns, through a new database object for the session; the tests
    ''' use it to check how many log, menu or message rows a step left behind.
    ''' </summary>
    Private Shared Function Conta(s As Sessao, sql As String) As Integer
        Return Cria_Database(s).RetornaTabela(sql).Rows.Count
    End Function

    <Fact>
    Public Sub LoginDoAdministradorSemeadoESuasRegras()
        ' The seeded administrator has ID 2 and an empty password, as the assertions below expect.
        Dim s As Sessao = NovaSessao()
        Dim u As New Usuarios(s)
        Dim st As Usuarios.stuUSUARIOS
        ' Name matching ignores case: "ADMINISTRADOR" here and "Administrador" further down reach
        ' the same seeded user, and st is filled through the ByRef argument.
        Assert.Equal(Usuarios.ResultadoLoginUsuario.OK, u.TentaLogin("ADMINISTRADOR", "", st))
        Assert.Equal(2, st.ID)
        Assert.True(st.Administrador)
        ' The administrator password warning is reported until the config key is saved as "True";
        ' after that the same call returns False.
        Assert.True(u.MostrarAvisoSenhaAdministrador())
        s.SalvarConfig("Nao_Exibir_Aviso_Senha_Login", "True")
        Assert.False(u.MostrarAvisoSenhaAdministrador())
        ' The seeded "system" row (ID 1 in ScriptsTests), an unknown name and a name holding
        ' quotes are all matched literally and come back as NomeIncorreto rather than raising.
        For Each nome In {"system", "Ninguem", "x' or '1'='1"}
            Assert.Equal(Usuarios.ResultadoLoginUsuario.NomeIncorreto, u.TentaLogin(nome, "", st))
        Next
        Assert.Equal(Usuarios.ResultadoLoginUsuario.SenhaIncorreta, u.TentaLogin("Administrador", "x", st))

        ' Expiry set to today still lets the login through; moving it to yesterday further down
        ' gives SenhaExpirada.
        Dim ana As New Usuarios.stuUSUARIOS With {.Nome = "Ana", .SenhaEntrada = "s1", .SenhaCadastro = "c1", .DicaSenhaEntrada = "gato", .ValidadeSenhaEntrada = Today}
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.OK, u.IncluirUsuario(ana))
        Dim id As Integer = u.RetornaID("Ana")
        ' The name ignores case ("ana" finds "Ana"), but the password does not: "S1" fails where
        ' "s1" passes.
        Assert.Equal(Usuarios.ResultadoLoginUsuario.SenhaIncorreta, u.TentaLogin("ana", "S1", st))
        Assert.Equal(Usuarios.ResultadoLoginUsuario.OK, u.TentaLogin("ana", "s1", st))
        ana.ValidadeSenhaEntrada = Today.AddDays(-1)
        ' AlterarUsuario stores the whole struct, so flags pile up: first only expired, then
        ' expired and blocked (blocked wins), then all three set (deactivated wins).
        u.AlterarUsuario(id, ana)
        Assert.Equal(Usuarios.ResultadoLoginUsuario.SenhaExpirada, u.TentaLogin("ana", "s1", st))
        ana.Bloqueado = True
        u.AlterarUsuario(id, ana)
        Assert.Equal(Usuarios.ResultadoLoginUsuario.UsuarioBloqueado, u.TentaLogin("ana", "s1", st))
        ana.Desativado = True
        u.AlterarUsuario(id, ana)
        Assert.Equal(Usuarios.ResultadoLoginUsuario.UsuarioDesativado, u.TentaLogin("ana", "s1", st))
        ' Senha errada vence bloqueio e desativação.
        Assert.Equal(Usuarios.ResultadoLoginUsuario.SenhaIncorreta, u.TentaLogin("ana", "s2", st))

        ' Senhas guardadas cifradas; a técnica é fixa e a de entrada nunca confere aqui.
        Assert.NotEqual("c1", Cria_Database(s).RetornaTabela("select senha_cadastro from usuarios where id = " & id).Rows(0)(0))
        ' The stored value is ciphered, but VerificaSenha compares against the plain text that was
        ' given.
        Assert.True(u.VerificaSenha(id, Usuarios.TipoSenha.Cadastro, "c1"))
        Assert.False(u.VerificaSenha(id, Usuarios.TipoSenha.Cadastro, "c2"))
        Assert.False(u.VerificaSenha(id, Usuarios.TipoSenha.Entrada, "s1"))
        Assert.True(u.VerificaSenha(id, Usuarios.TipoSenha.Tecnica, "43690"))
        Assert.True(u.ExisteSenhaCadastrada(id, Usuarios.TipoSenha.Cadastro))
        ' No exclusion password was set on this user, so only the Cadastro type reports one.
        Assert.False(u.ExisteSenhaCadastrada(id, Usuarios.TipoSenha.Exclusao))
        Dim dica As String = ""
        ' Hint lookup ignores case ("ANA") and returns the hint through the ByRef argument; an
        ' unknown name returns False.
        Assert.True(u.RetornaDicaSenha("ANA", dica))
        Assert.Equal("gato", dica)
        Assert.False(u.RetornaDicaSenha("Ninguem", dica))
    End Sub

    <Fact>
    Public Sub CadastroDeUsuariosRecusaEExclui()
        Dim s As Sessao = NovaSessao()
        Dim u As New Usuarios(s)
        ' Builds a user with only a name and a login password; every other field keeps its
        ' default.
        Dim novo = Function(nome As String, senha As String) New Usuarios.stuUSUARIOS With {.Nome = nome, .SenhaEntrada = senha}
        ' A name or password made only of spaces counts as empty.
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.NomeVazio, u.IncluirUsuario(novo(" ", "a")))
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.SenhaEntradaVazia, u.IncluirUsuario(novo("Bia", " ")))
        ' A name holding a quote and a semicolon is refused as NomeCaracsInvalidos, before any
        ' duplicate check.
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.NomeCaracsInvalidos, u.IncluirUsuario(novo("Bia'; delete from usuarios", "a")))
        ' The duplicate check ignores case, so "administrador" collides with the seeded user.
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.NomeJaExistente, u.IncluirUsuario(novo("administrador", "a")))
        ' With True as the second constructor argument, an empty login password is accepted; the
        ' name is trimmed, so " Bia " is found as "Bia" below.
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.OK, New Usuarios(s, True).IncluirUsuario(novo(" Bia ", "")))
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.OK, u.IncluirUsuario(novo("Caio", "a")))
        Dim bia As Integer = u.RetornaID("Bia")
        Assert.Equal("Bia", u.RetornaNome(bia))
        ' An ID with no row gives RegistroNaoEncontrado; renaming to another user's name in a
        ' different case gives NomeJaExistente.
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.RegistroNaoEncontrado, u.AlterarUsuario(999, novo("Zé", "a")))
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.NomeJaExistente, u.AlterarUsuario(bia, novo("CAIO", "a")))
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.OK, u.AlterarUsuario(bia, novo("Beatriz", "b")))
        Dim st As Usuarios.stuUSUARIOS
        Assert.True(u.LocalizarUsuario("Beatriz", st))
        Assert.Equal("b", st.SenhaEntrada)
        ' The change is stamped with user ID 1, the ID the seeded "system" row carries.
        Assert.Equal(1, st.ControleReg.AlteracaoIDUsuario)

        ' A message sent by Bia is inserted directly, so that deleting her has a related row to
        ' take with it.
        Dim db As IDBConnection = Cria_Database(s)
        db.Inicia_Insert("usuarios_mensagens")
        db.Insere_Campo("remetente_id", bia, TiposCampos.Inteiro)
        db.Insere_Campo("destino_id", 2, TiposCampos.Inteiro)
        db.Atualiza()
        ' Usuário com logs não sai; sem logs sai levando as mensagens.
        Assert.Equal(Usuarios.ResultadoExclusaoUsuario.RegistrosRelacionados, u.ExcluirUsuario(1))
        Assert.Equal(Usuarios.ResultadoExclusaoUsuario.OK, u.ExcluirUsuario(bia))
        ' Zero rows means Bia's message was removed along with her.
        Assert.Equal(0, Conta(s, "select remetente_id from usuarios_mensagens"))
        ' Deleting the same ID a second time reports RegistroNaoEncontrado instead of failing.
        Assert.Equal(Usuarios.ResultadoExclusaoUsuario.RegistroNaoEncontrado, u.ExcluirUsuario(bia))
        ' Each of action codes 4, 5 and 6 must have left at least one log row by this point.
        For Each acao In {4, 5, 6}
            Assert.True(db.TemRegistros("select id from logs where acao_id = " & acao))
        Next

        ' Restrição de cadastro: devolve OK e nada grava.
        Dim r As New RestricoesCadastros(s)
        ' The restrictions are keyed to user ID 1, the ID the earlier change was stamped with, so
        ' they act on u.
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Incluir)
        r.IncluirRestricao(1, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Excluir)
        Assert.Equal(Usuarios.ResultadoGravacaoUsuario.OK, u.IncluirUsuario(novo("Davi", "a")))
        ' RetornaID gives 0 for a name that has no row.
        Assert.Equal(0, u.RetornaID("Davi"))
        Assert.Equal(Usuarios.ResultadoExclusaoUsuario.OK, u.ExcluirUsuario(u.RetornaID("Caio")))
        Assert.NotEqual(0, u.RetornaID("Caio"))
        ' The check matches user, screen and action exactly: Alterar is not restricted for user 1,
        ' and user 2 has nothing.
        Assert.True(r.VerificaRestricaoCadastro(1, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Excluir))
        Assert.False(r.VerificaRestricaoCadastro(1, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Alterar))
        Assert.False(r.VerificaRestricaoCadastro(2, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Excluir))
        ' ExcluirRestricoes removes all of user 1's restrictions in one call.
        r.ExcluirRestricoes(1)
        Assert.False(r.VerificaRestricaoCadastro(1, RestricoesCadastros.TiposTelasCadastro.Usuarios, RestricoesCadastros.TiposAcao.Excluir))
        ' Um log 54 por objeto.
        Assert.Equal(1, Conta(s, "select id from logs where acao_id = 54"))
    End Sub

    <Fact>
    Public Sub RestricoesDeMenuEmpresaEDepartamento()
        Dim s As Sessao = NovaSessao()
        Dim u As New Usuarios(s)
        ' Os Booleanos são invertidos: False quando uma linha foi gravada.
        Assert.False(u.IncluiRestricaoMenu(2, "mnuBancos"))
        Assert.False(u.IncluiRestricaoMenu(2, "mnuFolha"))
        ' The name with a quote and a comment marker is not stored; the count of 2 below holds
        ' only the two earlier menus.
        u.IncluiRestricaoMenu(2, "mnu'; --")
        Assert.Equal(2, Conta(s, "select id from usuarios_menus"))
        Assert.True(u.VerificaMenuRestrito(2, "mnuBancos"))
        ' Restrictions belong to one user: user 3 has none.
        Assert.False(u.VerificaMenuRestrito(3, "mnuBancos"))
        Dim idMenu As Integer = CInt(Cria_Database(s).RetornaTabela("select id from usuarios_menus where nome_menu = 'mnuFolha'").Rows(0)(0))
        ' The first delete removes the row and returns False; the second finds nothing and returns
        ' True.
        Assert.False(u.ApagaRestricaoMenu(idMenu))
        Assert.True(u.ApagaRestricaoMenu(idMenu))
        Assert.False(u.ApagaRestricaoMenuTodos(2))
        Assert.False(u.VerificaMenuRestrito(2, "mnuBancos"))
        Assert.Equal(1, Conta(s, "select id from logs where acao_id = 55"))

        ' Company restrictions come back as "(id, id)" in the order they were added, or an empty
        ' string when there are none.
        Assert.Equal("", u.RetornaRestricoesEmpresas(2))
        u.IncluiUsuariosEmpresas(2, 1)
        u.IncluiUsuariosEmpresas(2, 3)
        Assert.Equal("(1, 3)", u.RetornaRestricoesEmpresas(2))
        ' The two-argument form removes one company; the one-argument form removes all, and
        ' calling it again finds nothing and returns True.
        Assert.False(u.ApagaUsuariosEmpresas(2, 1))
        Assert.Equal("(3)", u.RetornaRestricoesEmpresas(2))
        Assert.False(u.ApagaUsuariosEmpresas(2))
        Assert.True(u.ApagaUsuariosEmpresas(2))
        u.IncluiUsuariosDepartamentos(2, 5)
        u.IncluiUsuariosDepartamentos(2, 6)
        ' Departments follow the same pattern: the singular method removes one, the plural removes
        ' all.
        Assert.False(u.ApagaUsuariosDepartamento(2, 6))
        Assert.Equal("(5)", u.RetornaRestricoesDepartamentos(2))
        Assert.False(u.ApagaUsuariosDepartamentos(2))
        Assert.Equal("", u.RetornaRestricoesDepartamentos(2))

        ' Telas de filtro só aparecem com nome configurado.
        Dim r As New RestricoesCadastros(s)
        ' Screen 4 is missing until the plural filter name is configured; after that one row
        ' appears whose path joins its parts with "|" and ends with the configured name.
        Assert.Empty(r.RetornaDtTelasCadastro().Select("id = 4"))
        s.SalvarConfig("Nome_Filtro1_Plural", "Setores")
        Assert.Equal("Cadastros|Filtro de funcionários|Setores", Assert.Single(r.RetornaDtTelasCadastro().Select("id = 4"))("caminho"))
    End Sub

    <Fact>
    Public Sub LogsListamFiltramEApenasAdministradorApaga()
        Dim s As Sessao = NovaSessao()
        Dim l As New LogsDeInformacoes(s)
        ' Writes a log with action 7 and a marker obs, then moves its timestamp back with plain
        ' SQL so that the date range and the deletion cutoff have an old row to act on.
        GeraLog(s, 7, "antigo")
        Cria_Database(s).ExecutarComando("update logs set data_hora = '2020-01-01' where obs = 'antigo'")
        ' A range of one day on either side of the moved timestamp returns only that row; the
        ' third argument caps the row count, 2 on the next line.
        Assert.Equal(1, l.RetornaTabelaLogs(1, "data_hora", 100, New Date(2019, 12, 31), New Date(2020, 1, 2)).Rows.Count)
        Assert.Equal(2, l.RetornaTabelaLogs(0, "data_hora DESC", 2).Rows.Count)
        ' An order text that is not a plain column and direction raises ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() l.RetornaTabelaLogs(0, "nome; drop table logs"))
        ' With no logged user in the session, ExcluirLogs returns False; once the administrator's
        ' data is placed in s.DadosUsuario, the one-argument call succeeds.
        Assert.False(l.ExcluirLogs(New Date(2021, 1, 1)))

        Dim st As Usuarios.stuUSUARIOS
        Call New Usuarios(s).TentaLogin("Administrador", "", st)
        s.DadosUsuario = st
        Assert.False(l.ExcluirLogs(New Date(2021, 1, 1), 2))
        Assert.True(l.ExcluirLogs(New Date(2021, 1, 1)))
        ' Rows older than the cutoff are gone, but newer rows remain.
        Assert.Empty(l.RetornaTabelaLogs(1).Select("obs = 'antigo'"))
        Assert.NotEmpty(l.RetornaTabelaLogs(1).Rows)
    End Sub

End Class
