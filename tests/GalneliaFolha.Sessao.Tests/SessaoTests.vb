Imports System.IO
Imports Galnelia.DBA
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

''' <summary>
''' Tests in the same xUnit collection run one after another rather than in parallel, which these
''' tests need because they share the Sessao database, the connection ini under CaminhoApp and
''' global flags such as ESPECIAL_MILLENIUM_PHD.
''' </summary>
<Collection("Sessao")>
Public Class SessaoTests

    <Fact>
    Public Sub ConfigsGravamSemDiferencaDeMaiusculasELogam()
        Dim s As Sessao = NovaSessao()
        ' The two saves differ only in letter case, so the second overwrites the first instead of
        ' adding a row, and LerConfig then finds it under any casing.
        s.SalvarConfig("Teste_Cfg", "1")
        s.SalvarConfig("TESTE_CFG", "2")
        Assert.Equal("2", s.LerConfig("teste_cfg"))
        Dim db As IDBConnection = Cria_Database(s)
        ' Only one configs row may exist for the name once both saves have run.
        Assert.Equal(1, db.RetornaTabela("select valor from configs where ucase(nome) = 'TESTE_CFG'").Rows.Count)
        ' Each SalvarConfig call writes its own log entry with action 3 and the config name in
        ' obs, so two saves give two log rows.
        Assert.Equal(2, db.RetornaTabela("select id from logs where acao_id = 3 and upper(obs) = 'TESTE_CFG'").Rows.Count)
        ' Nome ou valor barrados pelo AntiSQLIn: nada é gravado e a leitura volta vazia.
        s.SalvarConfig("Teste_Cfg", "x'; drop table configs")
        ' The blocked save leaves the earlier value "2" in place.
        Assert.Equal("2", s.LerConfig("Teste_Cfg"))
        ' A name that contains a quote and a comment marker reads back as empty, the same as a
        ' name that was never saved.
        Assert.Equal("", s.LerConfig("x' or 1=1 --"))
        Assert.Equal("", s.LerConfig("Inexistente"))

        s.SalvarConfig("Config_Especial", "HDX=1 millenium_phd")
        ' IniciaEspeciais reads Config_Especial and sets global flags from the tokens in its
        ' value; only the token present turns its flag on.
        s.IniciaEspeciais()
        Assert.True(ESPECIAL_MILLENIUM_PHD)
        Assert.False(ESPECIAL_WELLELIX_PHD)
        s.SalvarConfig("Config_Especial", "")
        ' Saving an empty value and calling IniciaEspeciais again turns the flag off, so the flags
        ' are recomputed on each call rather than only ever being set.
        s.IniciaEspeciais()
        Assert.False(ESPECIAL_MILLENIUM_PHD)
    End Sub

    <Fact>
    Public Sub ValoresIniciaisSemeiamUmaVezSo()
        Dim s As Sessao = NovaSessao()
        Dim db As IDBConnection = Cria_Database(s)
        ' Helper that returns the row count of any query, used for the seeding assertions below.
        Dim conta = Function(sql As String) db.RetornaTabela(sql).Rows.Count
        ' After seeding, the session user is the administrator with ID 1, and the reference tables
        ' hold the exact row counts asserted below.
        s.InsereValoresIniciais()
        Assert.Equal(1, s.DadosUsuario.ID)
        Assert.Equal(1, conta("select id from usuarios where nome = 'Administrador' and administrador = true"))
        Assert.Equal("Foto principal", db.RetornaTabela("select descricao from fotos_cadastro where id = 1").Rows(0)(0))
        Assert.Equal(73, conta("select id from logs_acoes where id between 1 and 73"))
        Assert.Equal(6, conta("select id from eventos"))
        Assert.Equal(2, conta("select id from tributacao"))
        Assert.Equal(8, conta("select evento_id from eventos_tributos"))
        Assert.Equal(8, conta("select aliquota from tributacoes_func_faixa"))
        Dim inss As DataRow = db.RetornaTabela("select id, teto from tributacoes_func where nome = 'INSS'").Rows(0)
        ' The ceiling is compared to two decimal places, so small floating-point differences in
        ' the stored value still pass.
        Assert.Equal(406.09, CDbl(inss("teto")), 2)
        Assert.Equal(1, conta("select tributacao_func_id from tributacoes_func_desc where tributacao_func_id_desc = " & CInt(inss("id"))))
        ' Converting through CDbl before ToString makes a stored 20 or 20.00 both read as "20".
        Assert.Equal("20", CDbl(db.RetornaTabela("select i.aliquota from tributacao_itens i join tributacao t on t.id = i.tributacao_id where t.descricao like 'Lucro%' and i.nome = 'INSS'").Rows(0)(0)).ToString)
    End Sub

    <Fact>
    Public Sub BackupFirebirdCopiaOBancoPeloNbackup()
        Dim s As Sessao = NovaSessao()
        ' A fresh GUID folder keeps this run from colliding with other runs; it does not exist
        ' yet, so the first backup must fail.
        Dim pasta As String = Path.Combine(Path.GetTempPath(), "bk_" & Guid.NewGuid().ToString("N"))
        ' A missing target directory comes back as a message string rather than an exception.
        Assert.Equal("Diretório informado para o arquivo de backup não existe", s.ExecutaBackup(Path.Combine(pasta, "a.fdb")))
        Directory.CreateDirectory(pasta)
        Dim cb As New ConexaoBancoDeDados(s)
        ' The saved connection settings give the path of the live database file, used for the size
        ' comparison.
        Dim cfg = cb.CarregaArquivo(s.CaminhoApp & "conexao_db.ini")
        Dim alvo As String = Path.Combine(pasta, "a.fdb")
        ' An empty return string means the backup succeeded.
        Assert.Equal("", s.ExecutaBackup(alvo))
        ' The copy must have the same byte length as the source database file.
        Assert.Equal(New FileInfo(cfg.NomeBanco).Length, New FileInfo(alvo).Length)
        ' Destravado (-N): estado de backup normal.
        Assert.Equal(0, CInt(Cria_Database(s).RetornaTabela("select mon$backup_state from mon$database").Rows(0)(0)))
        ' Sem nbackup no caminho configurado.
        cfg.CaminhoNBackup = "/nao/existe/nbackup"
        ' The broken nbackup path is written into the same ini file that ExecutaBackup reads.
        cb.SalvaArquivo(cfg, s.CaminhoApp & "conexao_db.ini")
        Assert.Equal("Arquivo não encontrado - nbackup.exe", s.ExecutaBackup(Path.Combine(pasta, "b.fdb")))
        ' Deletes the temp folder together with the copied backup file.
        Directory.Delete(pasta, True)
    End Sub

    <Fact>
    Public Sub AjudaEscreveAPaginaDeRedirecionamento()
        Dim s As Sessao = NovaSessao()
        ' CaminhoApp is concatenated directly, so it must already end with a path separator.
        Directory.CreateDirectory(s.CaminhoApp & "help")
        Dim pagina As String = s.CaminhoApp & "help\lkjs_bancos.html"
        ' Removing any earlier page ensures the assertion checks a file written by this call;
        ' File.Delete does not throw when the file is missing.
        File.Delete(pagina)
        ' Opening help for a screen writes a small HTML page that redirects the browser to
        ' index.html with that screen's page as the query.
        s.AbreAjudaEspecifica(TipoTelaAjuda.Bancos)
        Assert.Contains("window.location = ""index.html?bancos.html""", File.ReadAllText(pagina))
    End Sub

    <Fact>
    Public Sub IdiomaEstrangeiroLeOArquivoDeTraducao()
        ' The trailing "/" is needed because Sessao builds file paths by appending names to
        ' CaminhoApp.
        Dim pasta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(pasta)
        ' Each line maps a word to its translations separated by "|"; with English selected, the
        ' second column is returned.
        File.WriteAllLines(pasta & "Idioma.txt", {"Sim=Sim|Yes|Sí"}, Text.Encoding.UTF8)
        ' The session is built directly without NovaSessao, so no database is involved in the
        ' translation lookup.
        Dim s As New Sessao With {.CaminhoApp = pasta, .Idioma = Galnelia.Traducao.Idiomas.Ingles}
        s.LerArquivoIdioma()
        Assert.Equal("Yes", s.TraduzPalavra("Sim"))
    End Sub

    <Fact>
    Public Sub LogoutGravaLog2()
        Dim s As Sessao = NovaSessao()
        s.NomeSistema = "Teste"
        ' Logout records action 2 with obs built as "SISTEMA: " followed by NomeSistema.
        s.FazerLogout()
        Assert.True(Cria_Database(s).TemRegistros("select id from logs where acao_id = 2 and obs = 'SISTEMA: Teste'"))
    End Sub

    <Fact>
    Public Sub ConexaoGravaSenhaCifradaEMontaAsStrings()
        ' Using the temp folder as CaminhoApp keeps the SQL CE path built below predictable.
        Dim s As New Sessao With {.CaminhoApp = Path.GetTempPath()}
        Dim cb As New ConexaoBancoDeDados(s)
        Dim arq As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".ini")
        Dim cfg As New ConexaoBancoDeDados.stuCONFIG_BANCO With {.TipoBancoDados = TiposBancoDeDados.FirebirdServer,
            .NomeServidor = "localhost", .CaminhoNBackup = "/usr/bin/nbackup", .Usuario = "SYSDBA", .Senha = "se:gredo", .NomeBanco = "C:\db\x.fdb"}
        Assert.True(cb.SalvaArquivo(cfg, arq))
        Dim texto As String = File.ReadAllText(arq)
        ' The database type is written as a readable label.
        Assert.Contains("TIPO_BANCO: FIREBIRD SERVER", texto)
        Assert.DoesNotContain("gredo", texto)
        Dim lido = cb.CarregaArquivo(arq)
        Assert.Equal("se:gredo", lido.Senha)
        Assert.Equal("C:\db\x.fdb", lido.NomeBanco)
        Assert.Equal("/usr/bin/nbackup", lido.CaminhoNBackup)
        Assert.False(lido.SQLServerAutenticacaoWindows)
        ' The Firebird connection string joins database, server, user and password, and always
        ' sets the WIN1252 charset.
        Assert.Equal("Database=C:\db\x.fdb;Datasource=localhost;User=SYSDBA;Password=se:gredo;Charset=WIN1252", cb.RetornaStringConexao(lido))

        ' Sem arquivo: SQL Server com autenticação do Windows.
        Dim padrao = cb.CarregaArquivo(arq & ".nao")
        padrao.NomeServidor = "srv"
        padrao.NomeBanco = "folha"
        Assert.Equal("Data Source=srv;Integrated Security=True;Initial Catalog=folha", cb.RetornaStringConexao(padrao))
        ' Passing True leaves out Initial Catalog, giving a connection to the server without
        ' selecting a database.
        Assert.Equal("Data Source=srv;Integrated Security=True", cb.RetornaStringConexao(padrao, True))
        padrao.TipoBancoDados = TiposBancoDeDados.OracleMS
        padrao.SQLServerAutenticacaoWindows = False
        padrao.Usuario = "u"
        padrao.Senha = "p"
        ' With Windows authentication off, user and password replace Integrated Security, and no
        ' catalog is added for this type.
        Assert.Equal("Data Source=srv;User ID=u;Password=p", cb.RetornaStringConexao(padrao))
        ' SQL CE: o arquivo fica em NomeServidor, relativo a CaminhoApp.
        cb.SalvaArquivo(New ConexaoBancoDeDados.stuCONFIG_BANCO With {.TipoBancoDados = TiposBancoDeDados.SQLServerCE, .NomeBanco = "folha.sdf"}, arq)
        Dim ce = cb.CarregaArquivo(arq)
        Assert.Equal("folha.sdf", ce.NomeServidor)
        ' The SQL CE data source is the stored file name appended to CaminhoApp.
        Assert.Equal("Data Source=" & s.CaminhoApp & "folha.sdf", cb.RetornaStringConexao(ce))
        File.Delete(arq)
    End Sub

    <Fact>
    Public Sub ConexaoOracleDataAccessGeraERemoveORedirecionamento()
        Dim s As New Sessao With {.CaminhoApp = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))}
        Directory.CreateDirectory(s.CaminhoApp)
        Dim cb As New ConexaoBancoDeDados(s)
        ' A default structure with no version set gives an empty Data Access version.
        Assert.Equal("", cb.RetornarVersaoDataAccessOracle(New ConexaoBancoDeDados.stuCONFIG_BANCO))
        Dim cfg As New ConexaoBancoDeDados.stuCONFIG_BANCO With {.TipoBancoDados = TiposBancoDeDados.NativeOracle10, .VersaoDataAccess = "11.2.0.1"}
        ' GerarArquivoConfig writes a .config file for each executable, containing a binding
        ' redirect to the chosen Oracle.DataAccess version.
        cb.GerarArquivoConfig(cfg)
        Dim xml As String = File.ReadAllText(s.CaminhoApp & "MiniFolhaNet.exe.config")
        Assert.Contains("newVersion=""11.2.0.1""", xml)
        Assert.Contains("89b483f429c47342", xml)
        cfg.VersaoDataAccess = "12.1.0.2"
        cb.GerarArquivoConfig(cfg)
        Assert.Contains("newVersion=""12.1.0.2""", File.ReadAllText(s.CaminhoApp & "ConfiguradorBancoDeDados.exe.config"))
        ' Choosing the default version removes the redirect entirely instead of pointing it at the
        ' default.
        cfg.VersaoDataAccess = cb.VersaoPadraoDataAccess
        cb.GerarArquivoConfig(cfg)
        Assert.DoesNotContain("Oracle.DataAccess", File.ReadAllText(s.CaminhoApp & "MiniFolhaNetGerTarefas.exe.config"))
        Directory.Delete(s.CaminhoApp, True)
    End Sub

    <Fact>
    Public Sub ConsultasRodamScriptComEventosECancelamento()
        Dim s As Sessao = NovaSessao()
        Dim c As New Consultas(s)
        Dim msgs As New List(Of String), tabelas As New List(Of DataTable)
        ' The handler receives the command, its description and an error flag; failed commands are
        ' recorded with an "ERRO " prefix.
        AddHandler c.Mensagem, Sub(cmd, desc, erro) msgs.Add(If(erro, "ERRO ", "") & cmd)
        AddHandler c.RecebeTabela, Sub(dt) tabelas.Add(dt)
        ' The script is split at semicolons and each trimmed statement is reported; a failing
        ' statement is reported through the event, no exception is thrown, and only the select
        ' produces a table.
        c.ExecutaScripts("create table t_x (a integer); insert into t_x values (7); select a from t_x; select * from nada;")
        Assert.Equal({"create table t_x (a integer)", "insert into t_x values (7)", "select a from t_x", "ERRO select * from nada"}, msgs)
        Assert.Equal(7, CInt(Assert.Single(tabelas).Rows(0)(0)))

        c.PreparaSelectComando("select a from t_x where a = @a")
        ' The named parameter is bound with its type before RetornaSelectComando runs the prepared
        ' query.
        c.Insere_Parametro("@a", 7, TiposCampos.Inteiro)
        Assert.Single(c.RetornaSelectComando().Rows)
        Assert.True(c.TemRegistros("select a from t_x"))
        ' True means the text was flagged; a semicolon followed by a drop is caught, while
        ' accented words are not.
        Assert.True(c.TestaAntiSQLInjection("1; drop table t_x"))
        Assert.False(c.TestaAntiSQLInjection("Ação"))

        ' Cancelado depois do primeiro comando: o resto não roda.
        msgs.Clear()
        ' This second handler runs alongside the first, so cancellation is requested as soon as
        ' the first statement reports.
        AddHandler c.Mensagem, Sub(cmd, desc, erro) c.CancelaExecucaoScript()
        c.ExecutaScripts("insert into t_x values (8); insert into t_x values (9); insert into t_x values (10);")
        ' The table already held 7, so two rows means only the first insert ran after
        ' cancellation.
        Assert.Equal(2, c.RetornaTabela("select a from t_x").Rows.Count)
        Assert.StartsWith("ERRO ", msgs.Last())

        ' Restaurar é só SQL Server: aqui o erro vem pelo evento, sem exceção.
        msgs.Clear()
        ' On this database the restore's file-list query fails, and the single resulting message
        ' arrives through the event.
        c.ImportarBancoDeDados("/tmp/x.bak", "outro", True)
        Assert.StartsWith("ERRO RESTORE FILELISTONLY", Assert.Single(msgs))
    End Sub

    <Fact>
    Public Sub RegistroSemEmpresaNaoPassaEContaOAcesso()
        Dim s As Sessao = NovaSessao()
        ' With no company registered, the check fails but still increments the access counter,
        ' stored as text with a trailing space.
        Assert.False(s.TestaRegistroSistema())
        Assert.Equal("1 ", CStr(Cria_Database(s).RetornaTabela("select acessos from registro_sistema_config").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RegistroContaAcessosEListaPendentes()
        Dim s As Sessao = NovaSessao()
        Dim db As IDBConnection = Cria_Database(s)
        Dim acessos = Function() CStr(db.RetornaTabela("select acessos from registro_sistema_config").Rows(0)(0))
        ' Call is needed in VB to invoke a method directly on a New expression.
        Call New Empresas(s).IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Matriz", .CNPJ = "11.222.333/0001-81", .TributacaoID = 1})
        ' TDR_Config is set to today's date as ddMMyy before the checks run.
        s.SalvarConfig("TDR_Config", Now.ToString("ddMMyy"))
        Assert.False(s.TestaRegistroSistema())
        Assert.False(s.TestaRegistroSistema())
        ' Two failed checks raise the counter from nothing to "2 ".
        Assert.Equal("2 ", acessos())
        ' O contador para em 41, a menos que xPERMITIDO comece com "P".
        db.ExecutarComando("update registro_sistema_config set acessos = '41 '")
        s.TestaRegistroSistema()
        Assert.Equal("41 ", acessos())
        s.SalvarConfig("xPERMITIDO", "P")
        s.TestaRegistroSistema()
        Assert.Equal("42 ", acessos())
        ' Texto sem o espaço final é licença de acessos (lido como 99): não muda.
        db.ExecutarComando("update registro_sistema_config set acessos = 'ABC'")
        s.SalvarConfig("xPERMITIDO", "")
        s.TestaRegistroSistema()
        Assert.Equal("ABC", acessos())

        Dim r As New RegistroSistema(s)
        Dim dt As New DataTable
        ' With nothing configured, the situation is RegistroNaoConfigurado, and the table is still
        ' given its four columns.
        Assert.Equal(RegistroSistema.SituacoesRegistro.RegistroNaoConfigurado, r.RetornaRegistrosPendentes(dt))
        Assert.Equal({"IDProduto", "IDEmpresa", "Nome", "Registro"}, dt.Columns.Cast(Of DataColumn).Select(Function(col) col.ColumnName))
        Assert.False(r.PermiteRodarEmRede())
        ' Saves the person range, validity and monthly flag; RetornaConfigRegistro must hand back
        ' the same three values through its ByRef arguments.
        Assert.True(r.SalvarConfigRegistro(RegistroSistema.TiposQuantidadesPessoas.Ate400, New Date(2025, 3, 15), True))
        Assert.Equal("50315", s.LerConfig("ConfigDB"))
        Dim qtd As RegistroSistema.TiposQuantidadesPessoas, validade As Date, mensal As Boolean
        Assert.True(r.RetornaConfigRegistro(qtd, validade, mensal))
        Assert.Equal(RegistroSistema.TiposQuantidadesPessoas.Ate400, qtd)
        Assert.Equal(New Date(2025, 3, 15), validade)
        Assert.True(mensal)
        db.ExecutarComando("insert into registro_sistema (codigo_produto, chave, empresa_id) values (1, 'K', 1)")
        ' LimparRegistro deletes every row in registro_sistema, including the one just inserted.
        r.LimparRegistro()
        Assert.False(db.TemRegistros("select chave from registro_sistema"))
    End Sub

End Class
