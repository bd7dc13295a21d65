Imports Galnelia.DBA
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

Public Class BancoTests

    <Fact>
    Public Sub GeraLogGravaLinhaQueOsLogsListam()
        Dim s As Sessao = NovaSessao()
        GeraLog(s, TiposLogs.InclusaoContaCorrente, "ID 7")
        Dim linhas = New LogsDeInformacoes(s).RetornaTabelaLogs(s.DadosUsuario.ID).Select("obs = 'ID 7'")
        Assert.Single(linhas)
        Assert.Equal("Adiciona nova conta corrente", linhas(0)("descricao"))
    End Sub

    <Fact>
    Public Sub LicencaRecusaQualquerChave()
        Dim s As Sessao = NovaSessao()
        ' Saves today's date as ddMMyy under TDR_Config before registering.
        s.SalvarConfig("TDR_Config", Now.ToString("ddMMyy"))
        Dim db = Cria_Database(s)
        db.Inicia_Insert("empresas")
        db.Insere_Campo("nome", "Empresa Teste")
        db.Insere_Campo("cnpj", "11222333000181")
        db.Atualiza()

        ' The key is refused, nothing is written to registro_sistema, and both session checks
        ' still report unregistered.
        Assert.False(New RegistroSistema(s).RegistraSistema(1, db.RetornaUltimoID("empresas", ""), "QUALQUER-CHAVE"))
        Assert.False(db.TemRegistros("select chave from registro_sistema"))
        Assert.False(s.TestaRegistroSistema())
        Assert.False(s.EhSistemaRegistrado())
    End Sub

End Class
