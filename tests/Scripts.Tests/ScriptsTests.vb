Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

Public Class ScriptsTests

    <Fact>
    Public Sub ScriptsCriamEAtualizamOBancoQueOCodigoUsa()
        ' Criação e atualização pelo caminho do configurador; a atualização roda de novo sem erro.
        Dim s As Sessao = NovaSessao()
        ' Runs the update script over the database that NovaSessao already built, with an empty
        ' second argument.
        ExecutaScript(s, "2 - atualiza FIREBIRD.sql", "")

        Dim u As New Usuarios(s), st As New Usuarios.stuUSUARIOS
        ' Seed check: ID 1 is "system" with its last-login column filled, and ID 2 is the
        ' administrator.
        Assert.True(u.LocalizarUsuario(1, st))
        Assert.Equal("system", st.Nome)
        Assert.NotEqual(Date.MinValue, st.UltimoLogin)
        Assert.Equal(2, u.RetornaID("Administrador"))
        Assert.Equal("Foto principal", New TiposFotos(s).RetornaDescricao(1))
        Assert.True(New Eventos(s).RetornaID("Horas Normais") > 0)
        Assert.True(New Tributacoes(s).RetornaID("Simples Nacional") > 0)
        Assert.True(New TributacoesFuncionarios(s).RetornaId("INSS") > 0)
        Assert.Equal("True", s.LerConfig("JaIncluiuTribFuncXEvento"))
        ' Só grava com exatamente uma linha em registro_sistema_config.
        Assert.True(New RegistroSistema(s).SalvarConfigRegistro(RegistroSistema.TiposQuantidadesPessoas.Ilimitado, Date.MinValue, False))
        ' The scripts leave log rows readable through RetornaTabelaLogs.
        Assert.NotEmpty(New LogsDeInformacoes(s).RetornaTabelaLogs(1).Rows)
    End Sub

End Class
