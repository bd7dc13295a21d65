Imports System.IO
Imports System.Threading
Imports Galnelia.Folha
Imports Servicos = Galnelia.Folha.ServicosOnline
Imports Xunit
Imports Tarefa = Galnelia.Folha.AgendaTarefas.TipoTarefa
Imports Momento = Galnelia.Folha.AgendaTarefas.TipoMomento

''' <summary>
''' Os serviços online pelo código de 004 (e pelo serviço GerTarefas) contra o substituto, o FTP
''' (vsftpd) e o SMTP local que stubs/ServicosOnline/iniciar.sh prepara.
''' </summary>
Public Class ServicosOnlineTests
    Implements IClassFixture(Of Substituto)

    ''' <summary>
    ''' Same CNPJ as the company that ServicoDeTeste's constructor inserts; requests carry it either
    ''' formatted or as digits only.
    ''' </summary>
    Private Const CNPJ As String = "11.222.333/0001-81"
    Private ReadOnly sub_ As Substituto
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own service and session,
    ''' while the Substituto fixture is shared by the class and redefined in the constructor.
    ''' </summary>
    Private ReadOnly svc As New ServicoDeTeste
    Private ReadOnly so As New Servicos(svc.Sessao)

    Public Sub New(substituto As Substituto)
        sub_ = substituto
        sub_.Redefinir()
    End Sub

    ''' <summary>
    ''' Polls at most 100 times at 200 ms each (about 20 s), for effects that reach the server
    ''' asynchronously.
    ''' </summary>
    Private Function Esperar(condicao As Func(Of Boolean)) As Boolean
        For i = 1 To 100
            If condicao() Then Return True
            Thread.Sleep(200)
        Next
        Return False
    End Function

    <Fact>
    Public Sub PropagandasSeguemOsDadosEOCliqueEhGravado()
        ' After one entry is added, dtPropagandas holds 2 rows, the added one at index 1 with
        ' typed id, screen, text, colour, image and link; once all entries are removed, it is
        ' empty.
        sub_.Dados.Add(<propaganda id="8" tela="7" texto="Folha" cor="255" imagem="f.png" link="http://x"/>)
        sub_.Gravar()
        so.VerificaPropaganda()
        Assert.Equal(2, svc.Sessao.dtPropagandas.Rows.Count)
        Assert.Equal({8, 7, "Folha", 255, "f.png", "http://x"}, svc.Sessao.dtPropagandas.Rows(1).ItemArray)

        sub_.Dados.<propaganda>.Remove()
        sub_.Gravar()
        so.VerificaPropaganda()
        Assert.Equal(0, svc.Sessao.dtPropagandas.Rows.Count)

        ' The click is posted asynchronously, so the test waits for the received request that
        ' carries the ID and the CNPJ digits.
        so.SalvaClickPropaganda(8)
        Assert.True(Esperar(Function() sub_.Recebidos().Contains("PropagandaID=8&EmpresaCNPJ=11222333000181")))
    End Sub

    <Fact>
    Public Sub AtualizacaoAutomaticaRespondeConformeContratoVersaoEChave()
        Dim id As Integer, versao As String = Nothing, url As String = Nothing
        ' Installed version 1.4.0 is older than the offered 9.0.0, so OK comes back with service
        ' ID 7, version and URL through ByRef; reporting 9.0.0 gives SemAtualizacaoDisponivel.
        so.InformaVersao("1", "4", "0")
        Assert.Equal(Servicos.ResultadoVerificacaoAtualizacaoAutomatica.OK, so.VerificaAtualizacaoAutomatica(CNPJ, id, versao, url))
        Assert.Equal({"7", "9.0.0", "http://www.servicos-online.example/ws_so/arquivos/at-MiniFolhaNet.exe"}, {id.ToString, versao, url})

        so.InformaVersao("9", "0", "0")
        Assert.Equal(Servicos.ResultadoVerificacaoAtualizacaoAutomatica.SemAtualizacaoDisponivel, so.VerificaAtualizacaoAutomatica(CNPJ, id, versao, url))
        Assert.Equal(Servicos.ResultadoVerificacaoAtualizacaoAutomatica.EmpresaNaoEncontrada, so.VerificaAtualizacaoAutomatica("99.999.999/0001-99", id, versao, url))

        ' A contract valid only until yesterday gives ValidadeExcedida.
        sub_.Contrato.@validade = Today.AddDays(-1).ToString("yyyy-MM-dd")
        sub_.Gravar()
        Assert.Equal(Servicos.ResultadoVerificacaoAtualizacaoAutomatica.ValidadeExcedida, so.VerificaAtualizacaoAutomatica(CNPJ, id, versao, url))

        ' Changing deslocamento_chave in the server data makes the exchange end as
        ' ErroAutenticacao.
        sub_.Dados.@deslocamento_chave = "44"
        sub_.Gravar()
        Assert.Equal(Servicos.ResultadoVerificacaoAtualizacaoAutomatica.ErroAutenticacao, so.VerificaAtualizacaoAutomatica(CNPJ, id, versao, url))
    End Sub

    <Fact>
    Public Sub BackupRemotoDevolveOsDadosFtpDoContratoESalvarLogEhGravado()
        Dim id, mb As Integer, ftp As String = Nothing, usuario As String = Nothing, senha As String = Nothing
        ' OK returns service ID 7, 100 MB and the FTP folder, user and password through ByRef.
        Assert.Equal(Servicos.ResultadoVerificacaoBackupRemoto.OK, so.VerificaBackupRemoto(CNPJ, id, mb, ftp, usuario, senha))
        Assert.Equal({"7", "100", "ftp://127.0.0.1/empresa1/", "bkremoto", "bkremoto"}, {id.ToString, mb.ToString, ftp, usuario, senha})

        ' A blank mbytes on the contract gives FaltaConfigFTP.
        sub_.Contrato.@mbytes = ""
        sub_.Gravar()
        Assert.Equal(Servicos.ResultadoVerificacaoBackupRemoto.FaltaConfigFTP, so.VerificaBackupRemoto(CNPJ, id, mb, ftp, usuario, senha))

        ' SalvarLog posts the log to the server and also writes it to servicos_logs.
        Assert.Equal(Servicos.ResultadoSalvarLogRemoto.OK, so.SalvarLog(7, Now.AddMinutes(-1), Now, "Backup Remoto - OK", Servicos.TipoServicoOnline.BackupRemoto))
        Assert.Contains("ServicoID=7", sub_.Recebidos())
        Assert.Contains("Obs=Backup Remoto - OK", sub_.Recebidos())
        Assert.Equal("Backup Remoto - OK", svc.Tabela("select obs from servicos_logs").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ServidorForaDoArDaErroRede()
        ' With the server stopped, each call returns ErroRede instead of throwing; Finally
        ' restarts it for the tests that follow.
        sub_.Parar()
        Try
            Assert.Equal(Servicos.ResultadoVerificacaoAtualizacaoAutomatica.ErroRede, so.VerificaAtualizacaoAutomatica(CNPJ, 0, "", ""))
            Assert.Equal(Servicos.ResultadoVerificacaoBackupRemoto.ErroRede, so.VerificaBackupRemoto(CNPJ, 0, 0, "", "", ""))
            Assert.Equal(Servicos.ResultadoSalvarLogRemoto.ErroRede, so.SalvarLog(7, Now, Now, "x", Servicos.TipoServicoOnline.AtualizacaoAutomatica))
        Finally
            sub_.Iniciar()
        End Try
    End Sub

    <Fact>
    Public Sub DesregistroApagaRegistroQuandoAEmpresaEstaListada()
        Dim db = Cria_Database(svc.Sessao)
        db.Inicia_Insert("registro_sistema")
        db.Insere_Campo("chave", "ABC", Galnelia.DBA.TiposCampos.Texto)
        db.Atualiza()
        ' While the company is not listed for unregistration, the check returns False and the row
        ' stays.
        Assert.False(so.VerificaTabelaDesregistro(CNPJ))

        sub_.Dados.Add(<desregistro cnpj=<%= CNPJ %>/>)
        sub_.Gravar()
        svc.Sessao.TestaRegistroSistema()
        Assert.Equal(0, CInt(svc.Tabela("select count(*) from registro_sistema").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub EnviarDadosPesquisaPostaEmpresaEPesquisaPorHttps()
        Dim db = Cria_Database(svc.Sessao)
        ' The update has no condition, so it sets acessos on the config row, which is then posted
        ' as quantidade_acessos together with version 1.4.0 before the survey post (tipo=2).
        db.Inicia_Update("registro_sistema_config")
        db.Insere_Campo("acessos", "12", Galnelia.DBA.TiposCampos.Texto)
        db.Atualiza()
        Call New EnviarDadosSoftware(svc.Sessao, "1.4.0").EnviarDadosPesquisa(
            New EnviarDadosSoftware.DadosPesquisaSatisfacao With {.SatisfacaoSoftware = 9, .Observacoes = "Bom", .Nome = "Ana", .Email = "ana@exemplo.com.br"})

        Dim recebidos = sub_.Recebidos()
        Assert.Matches("GravaDC\.aspx\t\?encoding=utf8\ttipo=0&.*quantidade_acessos=12&versao_atual=1\.4\.0&.*documento=11\.222\.333/0001-81&nome=Empresa Teste", recebidos)
        Assert.Matches("tipo=2&.*documento_empresa_principal=11\.222\.333/0001-81&satisfacao_software=9&observacoes=Bom&nome=Ana&email=ana@exemplo\.com\.br", recebidos)
    End Sub

    <Fact>
    Public Sub EmailComAnexoChegaAoServidorSmtp()
        ' Each "key=value" pair is split at "=" and saved as the SMTP config.
        For Each c In {"Email_Servidor_SMTP=127.0.0.1", "Email_Porta_SMTP=25", "Email_Endereco_Origem=folha@exemplo.com.br"}
            svc.Sessao.SalvarConfig(c.Split("="c)(0), c.Split("="c)(1))
        Next
        Dim assunto = "Holerite " & Guid.NewGuid.ToString("N")
        Dim anexo = ServicoDeTeste.NovaPasta() & "/holerite.txt"
        File.WriteAllText(anexo, "salario")

        Assert.True(New Emails(svc.Sessao).Enviar("ana@exemplo.com.br", assunto, "Segue", New String() {anexo}))
        ' Reads the delivered mail files; Single requires exactly one message with the unique
        ' subject.
        Dim msg = Directory.GetFiles("/var/mail/servicos-online/new").Select(Function(f) File.ReadAllText(f)).Single(Function(t) t.Contains(assunto))
        Assert.Contains("filename=holerite.txt", msg)
    End Sub

    <Fact>
    Public Sub ServicoEnviaBackupRemotoAoFtp()
        ' Remote backup must be enabled in config as well as marked on the schedule; Rodar stops
        ' once the server receives GravaServicoLog, and the FTP copy is then compared by size and
        ' deleted in Finally.
        svc.Sessao.SalvarConfig("HabilitaBacRemoto", "True")
        Dim nome = "bk_" & Guid.NewGuid.ToString("N") & ".fbk"
        Dim copia = ServicoDeTeste.NovaPasta() & "\" & nome
        svc.Agendar(Tarefa.Backup, Momento.Diaria, Today, ServicoDeTeste.Agora(), copia, remoto:=True)

        Assert.True(svc.Rodar(Function() sub_.Recebidos().Contains("GravaServicoLog")))

        Dim remoto = "/srv/backup-remoto/empresa1/" & nome
        Try
            Assert.True(Esperar(Function() File.Exists(remoto)))
            Assert.Equal(New FileInfo(copia.Replace("\", "/")).Length, New FileInfo(remoto).Length)
            Assert.Contains("Obs=Backup Remoto - OK", sub_.Recebidos())
        Finally
            File.Delete(remoto)
        End Try
    End Sub

    <Fact>
    Public Sub ServicoBaixaAtualizacaoMaisNova()
        svc.Sessao.SalvarConfig("HabilitaAtAuto", "True")
        ' Copies ServicosOnline.exe under the name MiniFolhaNet.exe in the service folder,
        ' overwriting any earlier copy.
        File.Copy(svc.Pasta & "ServicosOnline.exe", svc.Pasta & "MiniFolhaNet.exe", True)
        svc.Agendar(Tarefa.AtualizacaoAutomatica, Momento.Diaria, Today, ServicoDeTeste.Agora())

        Assert.True(svc.Rodar(Function() svc.LogTarefas().Contains("Fim da tarefa (Atualização automática)")))

        ' The download is saved under Atualizacoes with the version as a suffix, must match the
        ' served file's content, and UltVersaoBaixada records 9.0.0.
        Dim baixado = svc.Pasta & "Atualizacoes/at-MiniFolhaNet_9.0.0.exe"
        Assert.Equal(File.ReadAllText(svc.Pasta & "arquivos/at-MiniFolhaNet.exe"), File.ReadAllText(baixado))
        Assert.Equal("9.0.0", svc.Sessao.LerConfig("UltVersaoBaixada"))
        Assert.Contains("Obs=Atualização automática - OK", sub_.Recebidos())
        File.Delete(baixado)
    End Sub

End Class
