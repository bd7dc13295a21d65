Imports System.Text
Imports System.IO
Imports System.Drawing
Imports Galnelia.DBA
Imports System.Data

''' <summary>
''' Copies the contents of an external payroll database into the database behind the current Sessao,
''' one table group at a time. Internal and external IDs differ, so rows are matched by a natural
''' key such as description, name or date. References are translated by the Buscar* helpers: each
''' reads the external row's key and asks the matching internal class for its ID. The Progresso
''' event reports progress, and Cancelar stops the run at the next check of the shared flag.
''' </summary>
Public Class ImportacaoBanco

#Region "Declarações"

    ''' <summary>
    ''' Passed to every internal business class built here. Also used for translating messages and
    ''' for reading and saving configuration values.
    ''' </summary>
    Private _sessao As Sessao
    ''' <summary>
    ''' Source connection parameters: Tipo, Servidor, Usuario, Senha, NomeBanco and CaminhoFotos.
    ''' Only CaminhoFotos is read after the connection is opened; it is the folder scanned for logo
    ''' and photo files.
    ''' </summary>
    Private _dadosBancoExterno As BancoExternoImportacao
    ''' <summary>
    ''' Step recorded in every ImportacaoBancoTabelaException thrown here. Nested helpers (items,
    ''' restrictions, dependents, photos) never set it, so their failures report the step of the
    ''' method that called them.
    ''' </summary>
    Private _passoImportacao As PassosImportacao
    ''' <summary>
    ''' Created by AbrirConexaoComBancoExterno and released in ImportarFolhaNet's Finally; every
    ''' read of the source goes through it. If Tipo matches no case of the Select, it stays Nothing,
    ''' so the connection test fails and ImportarFolhaNet returns the "could not connect" message.
    ''' </summary>
    Private _conexaoExterna As Galnelia.DBA.IDBConnection
    ''' <summary>
    ''' Set to True only by Cancelar and never set back to False here. Once cancelled, every later
    ''' ImportarFolhaNet call on the same instance skips all steps and returns the cancellation
    ''' message.
    ''' </summary>
    Private _cancelar As Boolean
    ''' <summary>
    ''' Text sent with Progresso. Nested helpers overwrite it, so after an items or descontos call
    ''' returns, the outer loop's next progress event carries the nested text, not the outer one.
    ''' </summary>
    Private _mensagemProgresso As String
    ''' <summary>
    ''' Maps internal employee ID to external estrutura ID. Employees are imported before
    ''' structures, so the link is queued here by ImportarFuncionarios and applied by
    ''' AssociarFuncionariosEstruturas once ImportarEstruturas has created the structures. It is
    ''' recreated at the start of each run.
    ''' </summary>
    Private _listaFuncionariosEstruturas As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Runs queries against the internal database: existence checks in the order-bumping loops and
    ''' code lookups in ObterCodigoEstrutura.
    ''' </summary>
    Private _consultas As Consultas
    ''' <summary>
    ''' Cache from external employee ID to internal ID, created and filled by ImportarFuncionarios.
    ''' BuscarIdFuncionarioExterno calls ContainsKey on it, so that lookup must not run before
    ''' ImportarFuncionarios has created the dictionary. The step order in ImportarFolhaNet keeps to
    ''' this.
    ''' </summary>
    Private _dicionarioFuncionariosId As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' One Funcionarios instance shared by the employee, photo and structure steps.
    ''' CadastroViaImportacao, set on it in ImportarFuncionarios, therefore stays set for the later
    ''' steps.
    ''' </summary>
    Private _funcionarios As Funcionarios
    ''' <summary>
    ''' True when the imported CONFIG_NFolha_Auto value equals "True". When set,
    ''' BuscarIdFuncionarioExterno does not use n_folha to match employees.
    ''' </summary>
    Private _usaNroFolhaAutomatico As Boolean

    ' Same key Usuarios encrypts the passwords with, so the source passwords can be read.
    Private Const CHAVE As String = "SecAcesso"

#End Region

#Region "Enumeradores"

    ''' <summary>
    ''' Step identifiers passed into ImportacaoBancoTabelaException. The member order is not the
    ''' execution order: Estruturas is listed before Funcionarios, yet ImportarFolhaNet imports
    ''' structures after employees. Some members, such as Configuracoes in nested code, are shared
    ''' by several methods.
    ''' </summary>
    Public Enum PassosImportacao
        Configuracoes
        TributacoesEmpresas
        TributacoesFuncionarios
        Empresas
        Bancos
        Feriados
        FiltrosFuncionario
        Usuarios
        Estruturas
        TiposDeFotos
        Eventos
        PlanoSaude
        Funcionarios
        ArquivosFotos
        PerguntasAdicionais
        LayoutsHolerite
        Folhas
        LancamentosFuturos
        TarefasAgendadas
        RelatoriosPersonalizados
        ExamesMedicos
        FuncionariosFerias
        LayoutsPagamentos
        ContasCorrentes
        ImportacaoPessoas
    End Enum

#End Region

#Region "Eventos"

    ''' <summary>
    ''' passo is the 1-based row counter and total is the row count of the table being read.
    ''' ImportarConfiguracoes sends Integer.MinValue for both, since it reads no row set.
    ''' </summary>
    Public Event Progresso(mensagem As String, passo As Integer, total As Integer)

#End Region

#Region "Construtor"

    ''' <summary>
    ''' Only stores the session and connection data and builds the shared helpers. No connection is
    ''' opened until ImportarFolhaNet.
    ''' </summary>
    Public Sub New(sessao As Sessao, dadosBancoExterno As BancoExternoImportacao)
        _sessao = sessao
        _dadosBancoExterno = dadosBancoExterno
        _consultas = New Consultas(_sessao)
        _funcionarios = New Funcionarios(_sessao)
    End Sub

#End Region

#Region "Métodos Publicos"

    ''' <summary>
    ''' Runs the whole import and returns String.Empty on success. On failure or cancellation it
    ''' returns a translated message. The step order matters because later steps resolve references
    ''' by looking up rows created earlier. For example, an employee's EmpresaID is found by the
    ''' company name, which ImportarEmpresas must already have written internally.
    ''' </summary>
    Public Function ImportarFolhaNet() As String
        ' Runs outside the Try, so an exception while building the connection propagates to the
        ' caller instead of being turned into a returned message. This includes starting nbackup
        ' for Firebird.
        AbrirConexaoComBancoExterno()

        ' A failed probe returns before the Try, so the Finally does not run and _conexaoExterna
        ' keeps its reference.
        If Not TestaConexaoBancoExterno() Then
            Return _sessao.TraduzPalavra("Não foi possível conectar com o banco de dados")
        End If

        ' Reset for each run so that structure links from an earlier run are not applied again.
        _listaFuncionariosEstruturas = New Dictionary(Of Integer, Integer)

        Try
            ' Runs first so that _usaNroFolhaAutomatico is set before any employee matching
            ' happens.
            If Not _cancelar Then ImportarConfiguracoes()
            ' Runs before ImportarEmpresas because companies resolve tributacao_id through
            ' BuscarTributacaoEmpresaBancoExterno, which needs the internal tributação to exist.
            ' Tributações funcionários must also exist before events and folha tributos reference
            ' them.
            If Not _cancelar Then ImportarTributacoes()
            If Not _cancelar Then ImportarEmpresas()
            ' Runs before ImportarContasCorrentes and ImportarFuncionarios, which both translate
            ' banco_id through BuscarBancoExterno.
            If Not _cancelar Then ImportarBancos()
            If Not _cancelar Then ImportarFeriados()
            ' Functions, departments and filters must exist internally before users (department
            ' restrictions) and employees (their foreign keys) are imported.
            If Not _cancelar Then ImportarFiltrosFuncionarios()
            If Not _cancelar Then ImportarUsuarios()
            If Not _cancelar Then ImportarTiposDeFotos()
            ' Runs before ImportarPlanosDeSaude and before the folha steps, which all translate
            ' evento_id by event description.
            If Not _cancelar Then ImportarEventos()
            If Not _cancelar Then ImportarPlanosDeSaude()
            If Not _cancelar Then ImportarLayoutsPagamentos()
            ' Runs before ImportarFuncionarios, which resolves conta_empresa_id through
            ' BuscarContaExterno.
            If Not _cancelar Then ImportarContasCorrentes()
            ' Builds _dicionarioFuncionariosId and queues structure links. Every step after it
            ' that refers to employees depends on that mapping.
            If Not _cancelar Then ImportarFuncionarios()
            If Not _cancelar Then ImportarArquivosFotos()
            If Not _cancelar Then ImportarPerguntasAdicionais()
            ' Runs after employees because structure responsáveis are translated through the
            ' employee mapping, and the queued employee-to-structure links are applied at the end
            ' of this step.
            If Not _cancelar Then ImportarEstruturas()
            If Not _cancelar Then ImportarLayoutsHolerite()
            If Not _cancelar Then ImportarFolhas()
            ' Imports folha items that have no folha. It must run after ImportarFolhas, which
            ' shares the same item import routine.
            If Not _cancelar Then ImportarLancamentosFuturos()
            If Not _cancelar Then ImportarTarefasAgendadas()
            If Not _cancelar Then ImportarRelatoriosPersonalizados()
            If Not _cancelar Then ImportarExamesMedicos()
            If Not _cancelar Then ImportarFuncionariosFerias()
            If Not _cancelar Then ImportarFuncionariosLayoutImportarcao()

            ' A step that stopped early because of the flag returns normally, so the cancellation
            ' is only detected here and reported instead of success.
            If _cancelar Then
                Return _sessao.TraduzPalavra("Importação foi cancelada")
            End If
        Catch ex As ImportacaoBancoTabelaException
            Dim msg As New StringBuilder
            msg.Append(_sessao.TraduzPalavra("Houve um erro ao abrir tabela de"))
            msg.Append(" ")
            msg.Append(ex.Tabela)
            msg.Append(" (")
            msg.Append(_sessao.TraduzPalavra("Linha"))
            msg.Append(" ")
            msg.Append(ex.Linha)
            msg.Append(")")
            Return msg.ToString
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return ex.Message
        Finally
            ' Runs on every exit from the Try, including the early cancellation return. The next
            ' call must reopen the connection, which ImportarFolhaNet does at its start.
            _conexaoExterna = Nothing
        End Try

        ' Reached only when all steps ran without throwing and without cancellation.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Only raises the flag. The running import notices it at the next check: between steps, or at
    ''' the top of a row loop that tests it. Loops without a check, such as ImportarFolhas' outer
    ''' loop, ImportarArquivosFotos and the per-parent sub-imports, keep running until a later
    ''' check.
    ''' </summary>
    Public Sub Cancelar()
        _cancelar = True
    End Sub

#End Region

#Region "Métodos Privados"

    ''' <summary>
    ''' Picks the provider class from Tipo. ADONet maps to the Access class with a Jet OLE DB
    ''' string. A Tipo with no case leaves _conexaoExterna as Nothing.
    ''' </summary>
    Private Sub AbrirConexaoComBancoExterno()
        ' For Firebird, building the string also runs nbackup as a side effect, before the
        ' connection object is created.
        Dim conectionString As String = RetornaConectionStringBancoExterno()

        Select Case _dadosBancoExterno.Tipo
            Case TiposBancoDeDados.ADONet
                _conexaoExterna = New clsACCESS(conectionString)
            Case TiposBancoDeDados.SQLServer
                _conexaoExterna = New clsSQLSERVER(conectionString)
            Case TiposBancoDeDados.NativeOracle10
                _conexaoExterna = New clsORACLE(conectionString)
            Case TiposBancoDeDados.OracleMS
                _conexaoExterna = New clsMS_ORACLE(conectionString)
            Case TiposBancoDeDados.FirebirdServer
                _conexaoExterna = New clsFIREBIRD(conectionString)
            Case TiposBancoDeDados.SQLServerCE
                _conexaoExterna = New clsSQLCE(conectionString)
        End Select
    End Sub

    ''' <summary>
    ''' Builds a provider-specific connection string from the stored fields. For example, SQLServer
    ''' with Servidor "srv", Usuario "u", Senha "p" and NomeBanco "folha" gives "Data
    ''' Source=srv;User ID=u;Password=p;Initial Catalog=folha". Field values are appended as they
    ''' are, without quoting. A Tipo that matches no branch gives an empty string.
    ''' </summary>
    Private Function RetornaConectionStringBancoExterno() As String
        Dim stb As New StringBuilder

        If _dadosBancoExterno.Tipo = TiposBancoDeDados.ADONet Then
            ' For Jet, Servidor holds the database file path and no credentials are sent.
            stb.Append("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=")
            stb.Append(_dadosBancoExterno.Servidor)
        ElseIf _dadosBancoExterno.Tipo = TiposBancoDeDados.SQLServer Then
            stb.Append("Data Source=")
            stb.Append(_dadosBancoExterno.Servidor)
            stb.Append(";User ID=")
            stb.Append(_dadosBancoExterno.Usuario)
            stb.Append(";Password=")
            stb.Append(_dadosBancoExterno.Senha)
            stb.Append(";Initial Catalog=")
            stb.Append(_dadosBancoExterno.NomeBanco)
        ElseIf _dadosBancoExterno.Tipo = TiposBancoDeDados.NativeOracle10 Or _dadosBancoExterno.Tipo = TiposBancoDeDados.OracleMS Then
            stb.Append("Data Source=")
            stb.Append(_dadosBancoExterno.Servidor)
            stb.Append(";User ID=")
            stb.Append(_dadosBancoExterno.Usuario)
            stb.Append(";Password=")
            stb.Append(_dadosBancoExterno.Senha)
        ElseIf _dadosBancoExterno.Tipo = TiposBancoDeDados.FirebirdServer Then
            ' For Firebird, NomeBanco is the database file and Servidor the host, with the WIN1252
            ' character set fixed.
            stb.Append("Database=")
            stb.Append(_dadosBancoExterno.NomeBanco)

            stb.Append(";Datasource=")
            stb.Append(_dadosBancoExterno.Servidor)

            stb.Append(";User=")
            stb.Append(_dadosBancoExterno.Usuario)

            stb.Append(";Password=")
            stb.Append(_dadosBancoExterno.Senha)

            stb.Append(";Charset=WIN1252")

            ' An empty result from RetornaCaminhoFB means the nbackup path is read from
            ' CaminhoNBackup in conexao_db.ini under the application folder. Otherwise the value
            ' is treated as a folder prefix and the executable name is appended to it.
            Dim caminhoNBackup As String = RetornaCaminhoFB()

            If caminhoNBackup = String.Empty Then
                Dim conex As New ConexaoBancoDeDados(_sessao)
                Dim configConexao As ConexaoBancoDeDados.stuCONFIG_BANCO = conex.CarregaArquivo(_sessao.CaminhoApp + "\conexao_db.ini")

                caminhoNBackup = configConexao.CaminhoNBackup
            Else
                ' nbackup.exe on Windows, nbackup on Linux.
                caminhoNBackup += If(IO.File.Exists(caminhoNBackup & "nbackup.exe"), "nbackup.exe", "nbackup")
            End If

            ' If no file exists at the resolved path, nbackup is silently not run and the
            ' connection string is still returned.
            If IO.File.Exists(caminhoNBackup) Then
                Using pros As New Process
                    ' Runs nbackup with "-f" and the database name, then blocks until the process
                    ' exits. The exit code is not read, so a failed run does not stop the import.
                    Dim psi As New ProcessStartInfo(caminhoNBackup, "-f " + _dadosBancoExterno.NomeBanco)
                    pros.StartInfo = psi
                    pros.Start()
                    pros.WaitForExit()
                End Using
            End If
        ElseIf _dadosBancoExterno.Tipo = TiposBancoDeDados.SQLServerCE Then
            stb.Append("Data Source=")
            stb.Append(_dadosBancoExterno.NomeBanco)
        End If

        Return stb.ToString
    End Function

    ''' <summary>
    ''' A successful read of configs proves two things: the connection works, and the source has the
    ''' expected schema. Any exception is logged and turned into False, including the
    ''' NullReferenceException raised when no provider was created.
    ''' </summary>
    Private Function TestaConexaoBancoExterno() As Boolean
        Dim tblSalarios As DataTable

        Try
            tblSalarios = _conexaoExterna.RetornaTabela("select nome from configs", 1)
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return False
        End Try

        tblSalarios.Dispose()
        tblSalarios = Nothing

        Return True
    End Function

#Region "Importações"

    ''' <summary>
    ''' Copies a fixed list of named settings one by one. Progress is raised once with
    ''' Integer.MinValue because there is no row count. A failure on any key is logged and reported
    ''' as table "configs" with Integer.MinValue as the row.
    ''' </summary>
    Private Sub ImportarConfiguracoes()
        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("configurações").ToLower()
        _passoImportacao = PassosImportacao.Configuracoes
        RaiseEvent Progresso(_mensagemProgresso, Integer.MinValue, Integer.MinValue)

        Try
            ' Keys missing in the source are still written internally, as empty strings, by
            ' ImportaConfig.
            ImportaConfig("Nome_Filtro1")
            ImportaConfig("Nome_Filtro1_Plural")
            ImportaConfig("Nome_Filtro2")
            ImportaConfig("Nome_Filtro2_Plural")
            ImportaConfig("Nome_Filtro3")
            ImportaConfig("Nome_Filtro3_Plural")
            ImportaConfig("Nome_Filtro4")
            ImportaConfig("Nome_Filtro4_Plural")
            ImportaConfig("Nome_Filtro5")
            ImportaConfig("Nome_Filtro5_Plural")
            ImportaConfig("CONFIG_Nome_Pessoas_NFolha")
            ImportaConfig("CONFIG_NFolha_Auto")
            ImportaConfig("CONFIG_NFolha_MultiEmpresa")
            ImportaConfig("CONFIG_Desabilita_Mascara_CNPJ")
            ImportaConfig("PastaFotos")
            ImportaConfig("CONFIG_NFolha_ME_Ponto4")
            ImportaConfig("CONFIG_Desabilita_PIS")
            ImportaConfig("SuporteNome")
            ImportaConfig("SuporteEmail")
            ImportaConfig("SuporteEndereco")
            ImportaConfig("Config_Especial")
            ImportaConfig("Email_Endereco_Origem")
            ImportaConfig("Email_Servidor_SMTP")
            ImportaConfig("Email_Credencial_Usuario")
            ImportaConfig("Email_Credencial_Senha")
            ImportaConfig("Email_Usar_SSL")
            ImportaConfig("Email_Porta_SMTP")
            ImportaConfig("SalvarImagensNoBancoDeDados")
            ImportaConfig("ConfigDB")
            ImportaConfig("SisConfig")
            ImportaConfig("RegMensalidade")
            ImportaConfig("Nao_Exibir_Aviso_Senha_Login")
            ImportaConfig("HabilitaAtAuto")
            ImportaConfig("HabilitaBacRemoto")
            ImportaConfig("BacRemotoSemEspaco")
            ImportaConfig("BacRemotoArquivoExiste")
            ImportaConfig("AvisoAniversario")
            ImportaConfig("AvisoExamesMedicos")
            ImportaConfig("AvisoFerias")

            ' Read back from the internal configuration after CONFIG_NFolha_Auto was saved above.
            ' The comparison is exact and case-sensitive, so "true" or "1" gives False.
            _usaNroFolhaAutomatico = _sessao.LerConfig("CONFIG_NFolha_Auto").Equals("True")
            ImportaConfig("ImpPesArquivo")
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(PassosImportacao.Configuracoes, Integer.MinValue, "configs")
        End Try
    End Sub

    ''' <summary>
    ''' Reads one setting from the source and saves it internally under the same name. A missing row
    ''' or a NULL value saves an empty string, which overwrites any existing internal value. Single
    ''' quotes in the name are doubled before it goes into the SQL literal.
    ''' </summary>
    Private Sub ImportaConfig(nomeConfiguracao As String)
        Using tblSalarios As DataTable = _conexaoExterna.RetornaTabela("select valor from configs where nome = '" + Replace(nomeConfiguracao, "'", "''") + "'", 0)
            Dim valor As String = ""

            If tblSalarios.Rows.Count <> 0 Then
                If tblSalarios.Rows(0)("valor") IsNot DBNull.Value Then
                    valor = tblSalarios.Rows(0)("valor").ToString
                End If
            End If

            _sessao.SalvarConfig(nomeConfiguracao, valor)
        End Using
    End Sub

    ''' <summary>
    ''' Upserts companies by name: RetornaID returning 0 means the name is new. Nullable columns are
    ''' copied only when present, so NULL leaves the struct's default. Each row also gets its
    ''' tributação and its logo from the photo folder.
    ''' </summary>
    Private Sub ImportarEmpresas()
        Dim empresa As New Empresas(_sessao, False)
        Dim dadosEmpresa As Empresas.stuEMPRESA
        Dim tbl As DataTable
        Dim conta As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("empresas").ToLower()
        _passoImportacao = PassosImportacao.Empresas

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from empresas", 0)

            For Each rw As DataRow In tbl.Rows
                conta += 1
                RaiseEvent Progresso(_mensagemProgresso, conta, tbl.Rows.Count)
                If _cancelar Then Return

                dadosEmpresa = New Empresas.stuEMPRESA
                dadosEmpresa.Nome = rw("nome").ToString
                If rw("inscricao") IsNot DBNull.Value Then dadosEmpresa.Inscricao = rw("inscricao").ToString
                If rw("cnpj") IsNot DBNull.Value Then dadosEmpresa.CNPJ = rw("cnpj").ToString
                If rw("endereco") IsNot DBNull.Value Then dadosEmpresa.Endereco = rw("endereco").ToString
                If rw("bairro") IsNot DBNull.Value Then dadosEmpresa.Bairro = rw("bairro").ToString
                If rw("cidade") IsNot DBNull.Value Then dadosEmpresa.Cidade = rw("cidade").ToString
                If rw("cep") IsNot DBNull.Value Then dadosEmpresa.CEP = rw("cep").ToString
                If rw("uf") IsNot DBNull.Value Then dadosEmpresa.UF = rw("uf").ToString
                If rw("telefone") IsNot DBNull.Value Then dadosEmpresa.Telefone = rw("telefone").ToString
                If rw("fax") IsNot DBNull.Value Then dadosEmpresa.Fax = rw("fax").ToString
                If rw("obs") IsNot DBNull.Value Then dadosEmpresa.Obs = rw("obs").ToString
                If rw("responsavel") IsNot DBNull.Value Then dadosEmpresa.Responsavel = rw("responsavel").ToString
                ' tributacao_id is passed as an object to an Integer parameter, so a NULL there
                ' throws and the row fails the step. An unmatched tributação yields
                ' Integer.MinValue.
                dadosEmpresa.TributacaoID = BuscarTributacaoEmpresaBancoExterno(rw("tributacao_id"))

                ' Reads the logo from the photo folder. ImportarArquivosFotos may later replace it
                ' with a logo stored in the database.
                dadosEmpresa.Logo = BuscarLogoEmpresaExterno(rw("id"))

                ' Matching is by name only, so a renamed company in the source is inserted as a
                ' new internal company.
                dadosEmpresa.ID = empresa.RetornaID(dadosEmpresa.Nome)
                If dadosEmpresa.ID = 0 Then
                    empresa.IncluirEmpresa(dadosEmpresa)
                Else
                    empresa.AlterarEmpresa(dadosEmpresa.ID, dadosEmpresa)
                End If

                dadosEmpresa = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            Throw New ImportacaoBancoTabelaException(_passoImportacao, conta, "empresas")
        End Try
    End Sub

    ''' <summary>
    ''' Looks in CaminhoFotos for files named "l&lt;externalId&gt;*" and returns the image of the
    ''' first entry GetFiles lists, or Nothing if the folder is not set or nothing matches. For ID
    ''' 1, the pattern "l1*" also matches "l12.png", so which file is used depends on the order
    ''' GetFiles returns.
    ''' </summary>
    Private Function BuscarLogoEmpresaExterno(empresaIdExterno As Integer) As Bitmap

        If Not String.IsNullOrEmpty(_dadosBancoExterno.CaminhoFotos) Then
            Dim files As String() = Directory.GetFiles(_dadosBancoExterno.CaminhoFotos, "l" & empresaIdExterno & "*")
            For i As Integer = 0 To files.Length - 1
                Return AbrirImagem(files(i))
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Company tributações are imported first, then employee tributações with their descontos and
    ''' faixas.
    ''' </summary>
    Private Sub ImportarTributacoes()
        ImportarTributacoesEmpresas()
        ImportarTributacoesFuncionarios()
    End Sub

    ''' <summary>
    ''' Upserts company tributações by description, then replaces each one's items with the source's
    ''' items. Only the external ID links a tributação to its items, so both IDs are handed to the
    ''' items import.
    ''' </summary>
    Private Sub ImportarTributacoesEmpresas()
        Dim trib As New Tributacoes(_sessao)
        Dim dadosTributacao As Tributacoes.stuTRIBUTACAO
        Dim tbl As DataTable
        Dim ctrInterno As Integer = 0
        Dim ctrExterno As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("tributações empresas").ToLower()
        _passoImportacao = PassosImportacao.TributacoesEmpresas

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from tributacao", 0)

            For Each rw As DataRow In tbl.Rows
                ctrInterno += 1
                RaiseEvent Progresso(_mensagemProgresso, ctrInterno, tbl.Rows.Count)
                If _cancelar Then Return

                dadosTributacao = New Tributacoes.stuTRIBUTACAO
                dadosTributacao.Descricao = rw("descricao").ToString

                dadosTributacao.ID = trib.RetornaID(dadosTributacao.Descricao)
                If dadosTributacao.ID = 0 Then
                    trib.IncluiTributacao(dadosTributacao)
                    ' IncluiTributacao's result is not used, so the new internal ID is fetched
                    ' again by description; the items need it.
                    dadosTributacao.ID = trib.RetornaID(dadosTributacao.Descricao)
                Else
                    trib.AlteraTributacao(dadosTributacao, dadosTributacao.ID)
                End If

                ctrExterno = rw("id")
                ImportarTributacoesEmpresasItens(dadosTributacao.ID, ctrExterno)
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctrInterno, "tributacao")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the internal items of the tributação and then inserts the source items, so running
    ''' the import twice does not duplicate them. Cancelling mid-loop leaves the tributação with
    ''' only the items inserted so far.
    ''' </summary>
    Private Sub ImportarTributacoesEmpresasItens(tributacaoIdInterno As Integer, tributacaoIdExterno As Integer)
        Dim tribItens As New TributacoesItens(_sessao)
        Dim dadosTributacaoItem As TributacoesItens.stuTRIBUTACAO_ITENS
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("tributações empresas itens").ToLower()

        Try
            tribItens.ExcluiItensTributacao(tributacaoIdInterno)

            tbl = _conexaoExterna.RetornaTabela("select * from tributacao_itens where tributacao_id =" + tributacaoIdExterno.ToString, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosTributacaoItem = New TributacoesItens.stuTRIBUTACAO_ITENS
                dadosTributacaoItem.Nome = rw("nome").ToString
                dadosTributacaoItem.Base = rw("base").ToString
                dadosTributacaoItem.Aliquota = rw("aliquota").ToString
                ' The item's tributação is resolved again through its own external tributacao_id.
                ' Because the query filtered on that ID, the lookup normally yields the same
                ' tributação as tributacaoIdInterno.
                dadosTributacaoItem.TributacaoID = BuscarTributacaoEmpresaBancoExterno(rw("tributacao_id"))

                tribItens.IncluiItemTributacao(dadosTributacaoItem)
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "tributacao_itens")
        End Try
    End Sub

    ''' <summary>
    ''' Translates an external company tributação ID. It reads the external description and asks
    ''' Tributacoes for the internal ID with that description. It returns Integer.MinValue when the
    ''' external row is missing or the internal lookup gives 0 or less.
    ''' </summary>
    Private Function BuscarTributacaoEmpresaBancoExterno(idExterno As Integer) As Integer
        Dim trib As New Tributacoes(_sessao)
        Dim tbl As DataTable
        Dim temID As Integer

        tbl = _conexaoExterna.RetornaTabela("select descricao from tributacao where id =" + idExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = trib.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Upserts employee tributações by name and clears each one's faixas. The faixas are then
    ''' reinserted in bulk from the source, and the descontos are set after every tributação exists,
    ''' because a desconto links two tributações.
    ''' </summary>
    Private Sub ImportarTributacoesFuncionarios()
        Dim tributacaoFuncionario As New TributacoesFuncionarios(_sessao)
        Dim dadosTributacaoFuncionario As TributacoesFuncionarios.stTributacoesFuncionarios
        Dim tributacaoFuncionarioFaixas As New TributacoesFuncionariosFaixas(_sessao)
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("tributações funcionários").ToLower()
        _passoImportacao = PassosImportacao.TributacoesFuncionarios

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from tributacoes_func", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosTributacaoFuncionario = New TributacoesFuncionarios.stTributacoesFuncionarios
                dadosTributacaoFuncionario.Nome = rw("nome").ToString
                ' The lookup runs before the nullable fields are read; 0 means the name is new.
                dadosTributacaoFuncionario.Id = tributacaoFuncionario.RetornaId(dadosTributacaoFuncionario.Nome)
                If rw("piso") IsNot DBNull.Value Then dadosTributacaoFuncionario.Piso = rw("piso").ToString
                If rw("teto") IsNot DBNull.Value Then dadosTributacaoFuncionario.Teto = rw("teto").ToString
                If rw("desconto_dependentes") IsNot DBNull.Value Then dadosTributacaoFuncionario.DescontoDependentes = rw("desconto_dependentes").ToString

                If dadosTributacaoFuncionario.Id = 0 Then
                    tributacaoFuncionario.IncluirTributacaoFuncionario(dadosTributacaoFuncionario)
                    dadosTributacaoFuncionario.Id = tributacaoFuncionario.RetornaId(dadosTributacaoFuncionario.Nome)
                Else
                    tributacaoFuncionario.AlterarTributacaoFuncionario(dadosTributacaoFuncionario.Id, dadosTributacaoFuncionario)
                End If

                'Excluir para evitar duplicidade
                tributacaoFuncionarioFaixas.ExcluirTributacaoFuncionarioFaixas(dadosTributacaoFuncionario.Id)
            Next rw
            tbl.Dispose()
            tbl = Nothing

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "tributacoes_func")
        End Try

        ' Runs after the Try, so failures here are already wrapped with their own table names. An
        ' early cancel Return inside the loop skips both calls.
        ImportarTributacoesFuncionarioDescontos(tributacaoFuncionario)
        ImportarTributacoesFuncionarioFaixas(tributacaoFuncionario, tributacaoFuncionarioFaixas)
    End Sub

    ''' <summary>
    ''' Collects the source pairs (tributacao_func_id, tributacao_func_id_desc) into a dictionary
    ''' keyed by internal ID, then writes each list onto its tributação. For example, external rows
    ''' (1,2) and (1,3), with internal IDs 10, 20 and 30, give key 10 with [20, 30]. Tributações
    ''' with no source rows are not touched. Unresolved IDs become Integer.MinValue keys or values.
    ''' </summary>
    Private Sub ImportarTributacoesFuncionarioDescontos(ByRef tributacaoFuncionario As TributacoesFuncionarios)
        Dim idTributacaoFuncionario As Integer
        Dim idTributacaoDesconto As Integer
        Dim tbl As DataTable
        Dim ctr As Integer = 0
        Dim dadosTributacaoFuncionario As New TributacoesFuncionarios.stTributacoesFuncionarios
        Dim listaTributacoesFuncionariosDescontos As New Dictionary(Of Integer, List(Of Integer))

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("tributações funcionários descontos").ToLower()

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from tributacoes_func_desc", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                idTributacaoFuncionario = BuscarTributacaoFuncionarioBancoExterno(rw("tributacao_func_id"))

                ' The first pair for a tributação creates its list; later pairs append to it.
                If Not listaTributacoesFuncionariosDescontos.ContainsKey(idTributacaoFuncionario) Then
                    listaTributacoesFuncionariosDescontos.Add(idTributacaoFuncionario, New List(Of Integer))
                End If

                idTributacaoDesconto = BuscarTributacaoFuncionarioBancoExterno(rw("tributacao_func_id_desc"))

                listaTributacoesFuncionariosDescontos(idTributacaoFuncionario).Add(idTributacaoDesconto)
            Next rw
            tbl.Dispose()
            tbl = Nothing

            For Each dic As KeyValuePair(Of Integer, List(Of Integer)) In listaTributacoesFuncionariosDescontos
                dadosTributacaoFuncionario = New TributacoesFuncionarios.stTributacoesFuncionarios
                ' The full internal record is loaded before TributacoesDescontos is replaced, so
                ' AlterarTributacaoFuncionario writes the other fields back unchanged.
                tributacaoFuncionario.LocalizarTributacaoFuncionario(dic.Key, dadosTributacaoFuncionario)
                dadosTributacaoFuncionario.TributacoesDescontos = dic.Value.ToArray
                tributacaoFuncionario.AlterarTributacaoFuncionario(dadosTributacaoFuncionario.Id, dadosTributacaoFuncionario)
            Next

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "tributacoes_func_desc")
        End Try
    End Sub

    ''' <summary>
    ''' Inserts the source faixas without deleting first. The faixas of every tributação found in
    ''' the source were already deleted in ImportarTributacoesFuncionarios, so internal-only
    ''' tributações keep theirs.
    ''' </summary>
    Private Sub ImportarTributacoesFuncionarioFaixas(ByRef tributacaoFuncionario As TributacoesFuncionarios, ByRef tributacaoFuncionarioFaixas As TributacoesFuncionariosFaixas)
        Dim dadosTributacaoFuncionarioFaixas As TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("tributações funcionários faixas").ToLower()

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from tributacoes_func_faixa", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosTributacaoFuncionarioFaixas = New TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas
                dadosTributacaoFuncionarioFaixas.TributacaoId = BuscarTributacaoFuncionarioBancoExterno(rw("tributacao_func_id"))
                ' base_acima_de and aliquota are assigned without a NULL check, so a NULL fails
                ' the step with the current row counter.
                dadosTributacaoFuncionarioFaixas.BaseAcimaDe = rw("base_acima_de")
                dadosTributacaoFuncionarioFaixas.Aliquota = rw("aliquota")
                If rw("desconto") IsNot DBNull.Value Then dadosTributacaoFuncionarioFaixas.Desconto = rw("desconto").ToString

                tributacaoFuncionarioFaixas.IncluirTribucacaoFuncionarioFaixa(dadosTributacaoFuncionarioFaixas)
            Next rw
            tbl.Dispose()
            tbl = Nothing

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "tributacoes_func_faixa")
        End Try
    End Sub

    ''' <summary>
    ''' Translates an external employee tributação ID through its name. It returns Integer.MinValue
    ''' when the external row is missing or the internal lookup gives 0 or less.
    ''' </summary>
    Private Function BuscarTributacaoFuncionarioBancoExterno(idExterno As Integer) As Integer
        Dim tributacaoFuncionario As New TributacoesFuncionarios(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select nome from tributacoes_func where id =" + idExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = tributacaoFuncionario.RetornaId(tbl.Rows(0)("nome").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Upserts banks by description; numero is copied only when present.
    ''' </summary>
    Private Sub ImportarBancos()
        Dim boco As New Bancos(_sessao)
        Dim dadosBancos As Bancos.stuBANCO
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("bancos").ToLower()
        _passoImportacao = PassosImportacao.Bancos

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from bancos", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosBancos = New Bancos.stuBANCO
                dadosBancos.Descricao = rw("descricao").ToString
                If rw("numero") IsNot DBNull.Value Then dadosBancos.Numero = rw("numero").ToString

                dadosBancos.ID = boco.RetornaID(dadosBancos.Descricao)
                If dadosBancos.ID = 0 Then
                    boco.IncluirBanco(dadosBancos)
                Else
                    boco.AlterarBanco(dadosBancos.ID, dadosBancos)
                End If
                dadosBancos = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "bancos")
        End Try
    End Sub

    ''' <summary>
    ''' Upserts holidays by date: a holiday with the same date internally is updated, otherwise
    ''' inserted. Its company links are then replaced with the source's.
    ''' </summary>
    Private Sub ImportarFeriados()
        Dim feriado As New Feriados(_sessao)
        Dim dadosFeriado As Feriados.stuFERIADO
        Dim tblInterno As DataTable
        Dim ctrInterno As Integer = 0
        Dim ctrExterno As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("feriados").ToLower()
        _passoImportacao = PassosImportacao.Feriados

        Try
            tblInterno = _conexaoExterna.RetornaTabela("select * from feriados", 0)

            For Each rw As DataRow In tblInterno.Rows
                ctrInterno += 1
                RaiseEvent Progresso(_mensagemProgresso, ctrInterno, tblInterno.Rows.Count)
                If _cancelar Then Return

                dadosFeriado = New Feriados.stuFERIADO
                dadosFeriado.Data = rw("data")
                If rw("descricao") IsNot DBNull.Value Then dadosFeriado.Descricao = rw("descricao").ToString
                dadosFeriado.ID = feriado.RetornaID(dadosFeriado.Data)

                dadosFeriado.ID = feriado.RetornaID(dadosFeriado.Data)
                If dadosFeriado.ID = 0 Then
                    feriado.IncluirFeriado(dadosFeriado)
                    ' The new ID is read back by date because the company links need it.
                    dadosFeriado.ID = feriado.RetornaID(dadosFeriado.Data)
                Else
                    feriado.AlterarFeriado(dadosFeriado.ID, dadosFeriado)
                End If

                ctrExterno = rw("id")
                ImportarFeriadosEmpresas(feriado, dadosFeriado.ID, ctrExterno)

                dadosFeriado = Nothing
            Next rw

            tblInterno.Dispose()
            tblInterno = Nothing

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctrInterno, "feriados")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the source links first, then deletes the internal links of the holiday and re-adds one
    ''' per source row. Companies are translated by name, and an unresolved company is passed on as
    ''' Integer.MinValue. Errors report Integer.MinValue as the row.
    ''' </summary>
    Private Sub ImportarFeriadosEmpresas(ByRef feriado As Feriados, feriadoIdInterno As Integer, feriadoIdExterno As Integer)
        Dim tblExterno As DataTable
        Dim empresaIdInterno As Integer = 0

        Try
            tblExterno = _conexaoExterna.RetornaTabela("select * from feriados_empresas where feriado_id = " + feriadoIdExterno.ToString, 0)

            feriado.ApagaFeriadosEmpresas(feriadoIdInterno)

            For Each rwExterno As DataRow In tblExterno.Rows
                empresaIdInterno = BuscarEmpresaBancoExterno(rwExterno("empresa_id"))
                feriado.IncluiFeriadosEmpresas(feriadoIdInterno, empresaIdInterno)
            Next rwExterno
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, Integer.MinValue, "feriados")
        End Try
    End Sub

    ''' <summary>
    ''' Each filter table is imported by the same upsert-by-description routine, one table after
    ''' another.
    ''' </summary>
    Private Sub ImportarFiltrosFuncionarios()
        ImportarFuncoes()
        ImportarDepartamentos()
        ImportaFiltro1()
        ImportaFiltro2()
        ImportaFiltro3()
        ImportaFiltro4()
        ImportaFiltro5()
    End Sub

    ''' <summary>
    ''' Upserts functions by description: 0 from RetornaID means insert, otherwise update.
    ''' Departments and filters 1 to 5 below follow the same pattern with their own classes.
    ''' </summary>
    Private Sub ImportarFuncoes()
        Dim funcao As New Funcoes(_sessao)
        Dim dadosFuncao As Funcoes.stuFuncao
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("funções").ToLower()
        _passoImportacao = PassosImportacao.FiltrosFuncionario

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from funcoes", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosFuncao = New Funcoes.stuFuncao
                dadosFuncao.Descricao = rw("descricao").ToString

                dadosFuncao.ID = funcao.RetornaID(dadosFuncao.Descricao)
                If dadosFuncao.ID = 0 Then
                    funcao.IncluirFuncao(dadosFuncao)
                Else
                    funcao.AlterarFuncao(dadosFuncao.ID, dadosFuncao)
                End If
                dadosFuncao = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcoes")
        End Try
    End Sub

    ''' <summary>
    ''' Same upsert-by-description pattern as ImportarFuncoes, for departments.
    ''' </summary>
    Private Sub ImportarDepartamentos()
        Dim depto As New Departamentos(_sessao)
        Dim dadosDepto As Departamentos.stuDepartamento
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("departamentos").ToLower()
        _passoImportacao = PassosImportacao.FiltrosFuncionario

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from departamentos", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosDepto = New Departamentos.stuDepartamento
                dadosDepto.Descricao = rw("descricao").ToString

                dadosDepto.ID = depto.RetornaID(dadosDepto.Descricao)
                If dadosDepto.ID = 0 Then
                    depto.IncluirDepartamento(dadosDepto)
                Else
                    depto.AlterarDepartamento(dadosDepto.ID, dadosDepto)
                End If
                dadosDepto = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "departamentos")
        End Try
    End Sub

    ''' <summary>
    ''' Same upsert-by-description pattern, for filtro1.
    ''' </summary>
    Private Sub ImportaFiltro1()
        Dim filtro1 As New Filtro1(_sessao)
        Dim dadosFiltro1 As Filtro1.stuFILTRO1
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("filtro1").ToLower()
        _passoImportacao = PassosImportacao.FiltrosFuncionario

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from filtro1", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosFiltro1 = New Filtro1.stuFILTRO1
                dadosFiltro1.Descricao = rw("descricao").ToString

                dadosFiltro1.ID = filtro1.RetornaID(dadosFiltro1.Descricao)
                If dadosFiltro1.ID = 0 Then
                    filtro1.IncluirFiltro1(dadosFiltro1)
                Else
                    filtro1.AlterarFiltro1(dadosFiltro1.ID, dadosFiltro1)
                End If
                dadosFiltro1 = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "filtro1")
        End Try
    End Sub

    ''' <summary>
    ''' Same upsert-by-description pattern, for filtro2.
    ''' </summary>
    Private Sub ImportaFiltro2()
        Dim filtro2 As New Filtro2(_sessao)
        Dim dadosFiltro2 As Filtro2.stuFILTRO2
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("filtro2").ToLower()
        _passoImportacao = PassosImportacao.FiltrosFuncionario

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from filtro2", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosFiltro2 = New Filtro2.stuFILTRO2
                dadosFiltro2.Descricao = rw("descricao").ToString

                dadosFiltro2.ID = filtro2.RetornaID(dadosFiltro2.Descricao)
                If dadosFiltro2.ID = 0 Then
                    filtro2.IncluirFiltro2(dadosFiltro2)
                Else
                    filtro2.AlterarFiltro2(dadosFiltro2.ID, dadosFiltro2)
                End If
                dadosFiltro2 = Nothing
            Next
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "filtro2")
        End Try
    End Sub

    ''' <summary>
    ''' Same upsert-by-description pattern, for filtro3.
    ''' </summary>
    Private Sub ImportaFiltro3()
        Dim filtro3 As New Filtro3(_sessao)
        Dim dadosFiltro3 As Filtro3.stuFILTRO3
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("filtro3").ToLower()
        _passoImportacao = PassosImportacao.FiltrosFuncionario

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from filtro3", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosFiltro3 = New Filtro3.stuFILTRO3
                dadosFiltro3.Descricao = rw("descricao").ToString

                dadosFiltro3.ID = filtro3.RetornaID(dadosFiltro3.Descricao)
                If dadosFiltro3.ID = 0 Then
                    filtro3.IncluirFiltro3(dadosFiltro3)
                Else
                    filtro3.AlterarFiltro3(dadosFiltro3.ID, dadosFiltro3)
                End If
                dadosFiltro3 = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "filtro3")
        End Try
    End Sub

    ''' <summary>
    ''' Same upsert-by-description pattern, for filtro4.
    ''' </summary>
    Private Sub ImportaFiltro4()
        Dim filtro4 As New Filtro4(_sessao)
        Dim dadosFiltro4 As Filtro4.stuFILTRO4
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("filtro4").ToLower()
        _passoImportacao = PassosImportacao.FiltrosFuncionario

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from filtro4", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosFiltro4 = New Filtro4.stuFILTRO4
                dadosFiltro4.Descricao = rw("descricao").ToString
                dadosFiltro4.ID = filtro4.RetornaID(dadosFiltro4.Descricao)

                If dadosFiltro4.ID = 0 Then
                    filtro4.IncluirFiltro4(dadosFiltro4)
                Else
                    filtro4.AlterarFiltro4(dadosFiltro4.ID, dadosFiltro4)
                End If
                dadosFiltro4 = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "filtro4")
        End Try
    End Sub

    ''' <summary>
    ''' Same upsert-by-description pattern, for filtro5.
    ''' </summary>
    Private Sub ImportaFiltro5()
        Dim filtro5 As New Filtro5(_sessao)
        Dim dadosFiltro5 As Filtro5.stuFILTRO5
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("filtro5").ToLower()
        _passoImportacao = PassosImportacao.FiltrosFuncionario

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from filtro5", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosFiltro5 = New Filtro5.stuFILTRO5
                dadosFiltro5.Descricao = rw("descricao").ToString

                dadosFiltro5.ID = filtro5.RetornaID(dadosFiltro5.Descricao)
                If dadosFiltro5.ID = 0 Then
                    filtro5.IncluirFiltro5(dadosFiltro5)
                Else
                    filtro5.AlterarFiltro5(dadosFiltro5.ID, dadosFiltro5)
                End If
                dadosFiltro5 = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "filtro5")
        End Try
    End Sub

    ''' <summary>
    ''' Upserts photo types by description. A new type's ordem is moved past existing internal ones;
    ''' updated types keep the source ordem unchecked.
    ''' </summary>
    Private Sub ImportarTiposDeFotos()
        Dim fotos As New TiposFotos(_sessao)
        Dim dadosFotos As TiposFotos.stuFOTO
        Dim tbl As DataTable
        Dim ctrInterno As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("Tipos de fotos de cadastro").ToLower()
        _passoImportacao = PassosImportacao.TiposDeFotos

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from fotos_cadastro", 0)

            For Each rw As DataRow In tbl.Rows
                ctrInterno += 1
                RaiseEvent Progresso(_mensagemProgresso, ctrInterno, tbl.Rows.Count)
                If _cancelar Then Return

                dadosFotos = New TiposFotos.stuFOTO
                dadosFotos.Descricao = rw("descricao").ToString
                If rw("ordem") IsNot DBNull.Value Then dadosFotos.Ordem = rw("ordem")

                dadosFotos.ID = fotos.RetornaID(dadosFotos.Descricao)
                If dadosFotos.ID = 0 Then
                    'Verifica se já existe um tipo de foto com esta ORDEM
                    Do While _consultas.TemRegistros("select id from fotos_cadastro where ordem = " + dadosFotos.Ordem.ToString, 0)
                        dadosFotos.Ordem += 1
                    Loop
                    fotos.IncluirTipoFoto(dadosFotos)
                Else
                    fotos.AlterarTipoFoto(dadosFotos.ID, dadosFotos)
                End If
                dadosFotos = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctrInterno, "fotos_cadastro")
        End Try
    End Sub

    ''' <summary>
    ''' Upserts users by name, decrypting the three source passwords, and then replaces the user's
    ''' menu, cadastro, department and company restrictions with the source's.
    ''' </summary>
    Private Sub ImportarUsuarios()
        Dim usr As New Usuarios(_sessao)
        Dim dadosUsr As Usuarios.stuUSUARIOS
        Dim tbl As DataTable
        Dim ctrInterno As Integer = 0
        Dim ctrExterno As Integer

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("usuários").ToLower()
        _passoImportacao = PassosImportacao.Usuarios

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from usuarios", 0)

            For Each rw As DataRow In tbl.Rows
                ctrInterno += 1
                RaiseEvent Progresso(_mensagemProgresso, ctrInterno, tbl.Rows.Count)
                If _cancelar Then Return

                dadosUsr = New Usuarios.stuUSUARIOS
                dadosUsr.Nome = rw("nome").ToString
                ' administrador, bloqueado and desativado are assigned without NULL checks, so a
                ' NULL in any of them fails the step.
                dadosUsr.Administrador = rw("administrador")

                ' The source stores Base64 ciphertext made with the CHAVE key. DecryptData turns
                ' it into plain text before it is placed in the struct.
                If rw("senha_entrada") IsNot DBNull.Value Then dadosUsr.SenhaEntrada = DecryptData(rw("senha_entrada").ToString)
                If rw("senha_cadastro") IsNot DBNull.Value Then dadosUsr.SenhaCadastro = DecryptData(rw("senha_cadastro").ToString)
                If rw("senha_exclusao") IsNot DBNull.Value Then dadosUsr.SenhaExclusao = DecryptData(rw("senha_exclusao").ToString)

                If rw("dica_senha_entrada") IsNot DBNull.Value Then dadosUsr.DicaSenhaEntrada = rw("dica_senha_entrada").ToString
                If rw("validade_senha_entrada") IsNot DBNull.Value Then dadosUsr.ValidadeSenhaEntrada = rw("validade_senha_entrada")
                dadosUsr.Bloqueado = rw("bloqueado")
                dadosUsr.Desativado = rw("desativado")

                dadosUsr.ID = usr.RetornaID(dadosUsr.Nome)
                If dadosUsr.ID = 0 Then
                    'cria usuários
                    usr.IncluirUsuario(dadosUsr)
                    dadosUsr.ID = usr.RetornaID(dadosUsr.Nome)
                Else
                    'altera usuários
                    usr.AlterarUsuario(dadosUsr.ID, dadosUsr)
                End If

                ' The restriction tables are keyed by the external user ID; the writes use the
                ' internal dadosUsr.ID.
                ctrExterno = rw("id")

                'Importação de menus que o usuário tem acesso
                ImportarUsuariosRestricoesMenus(usr, dadosUsr.ID, ctrExterno)

                'Importação de tabelas de cadastro que o usuário NÃO tem acesso
                ImportarUsuariosRestricoesCadastros(usr, dadosUsr.ID, ctrExterno)

                'Importação de departamentos que o usuário NÃO tem acesso
                ImportarUsuariosRestricoesDepartamentos(usr, dadosUsr.ID, ctrExterno)

                'Importação de empresas que o usuário NÃO tem acesso
                ImportarUsuariosRestricoesEmpresas(usr, dadosUsr.ID, ctrExterno)

                dadosUsr = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As ImportacaoBancoTabelaException
            ' Restriction failures are rethrown as they are, so the reported table is the
            ' restriction table, not "usuarios".
            Throw ex
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctrInterno, "usuarios")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all internal menu entries of the user before reading the source. If the source query
    ''' then fails, the user is left with none.
    ''' </summary>
    Private Sub ImportarUsuariosRestricoesMenus(ByRef usuario As Usuarios, IdInterno As Integer, idExterno As Integer)
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            usuario.ApagaRestricaoMenuTodos(IdInterno)
            tbl = _conexaoExterna.RetornaTabela("select nome_menu from usuarios_menus where usuario_id = " + idExterno.ToString, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                usuario.IncluiRestricaoMenu(IdInterno, rw("nome_menu").ToString)
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "usuarios_menus")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the source first and only then clears the internal restrictions, so a failed read
    ''' leaves the existing restrictions in place. tela and acao are passed on as raw column values.
    ''' </summary>
    Private Sub ImportarUsuariosRestricoesCadastros(ByRef usuario As Usuarios, IdInterno As Integer, idExterno As Integer)
        Dim rest As New RestricoesCadastros(_sessao)
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from restricoes_cadastros where usuario_id = " + idExterno.ToString, 0)
            rest.ExcluirRestricoes(IdInterno)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                rest.IncluirRestricao(IdInterno, rw("tela"), rw("acao"))
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "restricoes_cadastros")
        End Try
    End Sub

    ''' <summary>
    ''' The join keeps only restrictions whose department still exists in the source. Each
    ''' department is translated by description through BuscarDepartamentoExterno.
    ''' </summary>
    Private Sub ImportarUsuariosRestricoesDepartamentos(ByRef usuario As Usuarios, IdInterno As Integer, idExterno As Integer)
        Dim tbl As DataTable
        Dim idInternoTemp As Integer
        Dim ctr As Integer = 0

        Try
            usuario.ApagaUsuariosDepartamentos(IdInterno)
            tbl = _conexaoExterna.RetornaTabela("select d.id departamento_id from usuarios_restricoes_depart urd, departamentos d where urd.departamento_id = d.id and urd.usuario_id = " + idExterno.ToString, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                idInternoTemp = BuscarDepartamentoExterno(rw("departamento_id"))
                'se não tem IdInterno o departamento não existe na estrutura interna
                If Not idInternoTemp = 0 Then
                    usuario.IncluiUsuariosDepartamentos(IdInterno, idInternoTemp)
                End If
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "usuarios_restricoes_depart")
        End Try
    End Sub

    ''' <summary>
    ''' The join keeps only restrictions whose company still exists in the source. Each company is
    ''' translated by name through BuscarEmpresaBancoExterno after the internal list is cleared.
    ''' </summary>
    Private Sub ImportarUsuariosRestricoesEmpresas(ByRef usuario As Usuarios, IdInterno As Integer, idExterno As Integer)
        Dim tbl As DataTable
        Dim idInternoTemp As Integer
        Dim ctr As Integer = 0

        Try
            usuario.ApagaUsuariosEmpresas(IdInterno)
            tbl = _conexaoExterna.RetornaTabela("select e.id empresa_id from usuarios_restricoes_empresa ure, empresas e where ure.empresa_id = e.id and ure.usuario_id = " + idExterno.ToString, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                idInternoTemp = BuscarEmpresaBancoExterno(rw("empresa_id"))
                'se não tem IdInterno a empresa não existe na estrutura interna
                If Not idInternoTemp = 0 Then
                    usuario.IncluiUsuariosEmpresas(IdInterno, idInternoTemp)
                End If
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "usuarios_restricoes_empresa")
        End Try
    End Sub

    ''' <summary>
    ''' Upserts events by description. After each event, its equivalence rows and employee
    ''' tributações are replaced with the source's.
    ''' </summary>
    Private Sub ImportarEventos()
        Dim eventos As New Eventos(_sessao)
        Dim dadosEventos As New Eventos.stEvento
        Dim tbl As DataTable
        Dim ctrInterno As Integer = 0
        Dim ctrExterno As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("eventos").ToLower()
        _passoImportacao = PassosImportacao.Eventos

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from eventos", 0)

            For Each rwExterno As DataRow In tbl.Rows
                ctrInterno += 1
                RaiseEvent Progresso(_mensagemProgresso, ctrInterno, tbl.Rows.Count)
                If _cancelar Then Return

                ' CarregarDadosEvento replaces the whole struct through ByRef, so no field from
                ' the previous row carries over.
                CarregarDadosEvento(dadosEventos, rwExterno)
                dadosEventos.ID = eventos.RetornaID(dadosEventos.Descricao)
                If dadosEventos.ID = 0 Then
                    'cria eventos
                    eventos.IncluirEvento(dadosEventos)
                    dadosEventos.ID = eventos.RetornaID(dadosEventos.Descricao)
                Else
                    'altera eventos
                    eventos.AlterarEvento(dadosEventos.ID, dadosEventos)
                End If
                ' The external ID keys the two sub-imports; both write under the internal
                ' dadosEventos.ID.
                ctrExterno = rwExterno("id")

                'Importação de equivalências do evento
                ImportarEventosEquivalenciaFaixas(dadosEventos.ID, ctrExterno)

                'Importação de tributações do empregado
                ImportarEventosTributos(eventos, dadosEventos.ID, ctrExterno)

                dadosEventos = New Eventos.stEvento
            Next rwExterno
            tbl.Dispose()
            tbl = Nothing
        Catch ex As ImportacaoBancoTabelaException
            Throw ex
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctrInterno, "eventos")
        End Try
    End Sub

    ''' <summary>
    ''' Fills an event from a source row. tipo, tipo_valor, agrupar, incluir_auto,
    ''' import_uso_mensalista, ordem and the three ignore and permit flags are assigned without NULL
    ''' checks, so a NULL in any of them fails the events step.
    ''' </summary>
    Private Sub CarregarDadosEvento(ByRef dadosEvento As Eventos.stEvento, ByVal linhaEvento As DataRow)
        dadosEvento = New Eventos.stEvento
        dadosEvento.Descricao = linhaEvento("descricao").ToString
        dadosEvento.NomeReduzido = linhaEvento("nome_reduzido").ToString
        dadosEvento.Numero = linhaEvento("numero").ToString
        dadosEvento.Tipo = linhaEvento("tipo")
        dadosEvento.TipoValor = linhaEvento("tipo_valor")
        dadosEvento.Agrupar = linhaEvento("agrupar")
        dadosEvento.IncluirAuto = linhaEvento("incluir_auto")
        If linhaEvento("coluna_p4") IsNot DBNull.Value Then dadosEvento.ColunaP4 = linhaEvento("coluna_p4").ToString
        If linhaEvento("import_multiplicador") IsNot DBNull.Value Then dadosEvento.ImportMultiplicador = linhaEvento("import_multiplicador")
        dadosEvento.ImportUsoMensalista = linhaEvento("import_uso_mensalista")
        dadosEvento.Ordem = linhaEvento("ordem")
        dadosEvento.IgnorarCustoMensal = linhaEvento("ignorar_custo_mensal")
        dadosEvento.PermiteLancamentoFuturo = linhaEvento("permite_lanc_futuro")
        dadosEvento.IgnorarImpressaoHolerite = linhaEvento("ignorar_impressao_holerite")
        If linhaEvento("tipo_coluna_p4") IsNot DBNull.Value Then dadosEvento.TipoColunaP4 = linhaEvento("tipo_coluna_p4")
        dadosEvento.ImportarColunaEmDias = linhaEvento("coluna_p4_dias")
        If linhaEvento("percentual_desc_salario_base") IsNot DBNull.Value Then dadosEvento.PercentualMaximoDesconto = linhaEvento("percentual_desc_salario_base")
        If linhaEvento("import_modo_calculo") IsNot DBNull.Value Then dadosEvento.ImportModoCalculo = linhaEvento("import_modo_calculo")
        If linhaEvento("import_multiplicador") IsNot DBNull.Value Then dadosEvento.ImportMultiplicador = linhaEvento("import_multiplicador")
    End Sub

    ''' <summary>
    ''' Deletes the internal equivalence rows of the event, then inserts the source rows under the
    ''' internal event ID.
    ''' </summary>
    Private Sub ImportarEventosEquivalenciaFaixas(eventoIdInterno As Integer, eventoIdExterno As Integer)
        Dim eventosImportacaoEquivalenciaFaixa As New Galnelia.Folha.EventosImportacaoEquivalenciaFaixa(_sessao)
        Dim dadosEventoEquivalenciaFaixa As Galnelia.Folha.EventosImportacaoEquivalenciaFaixa.stEventoEquivalenciaFaixa
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            eventosImportacaoEquivalenciaFaixa.ExcluirEquivalenciaFaixas(eventoIdInterno)
            tbl = _conexaoExterna.RetornaTabela("select * from eventos_equivalencia where evento_id = " + eventoIdExterno.ToString, 0)
            For Each rw As DataRow In tbl.Rows
                ctr += 1
                dadosEventoEquivalenciaFaixa = New Galnelia.Folha.EventosImportacaoEquivalenciaFaixa.stEventoEquivalenciaFaixa
                dadosEventoEquivalenciaFaixa.EventoId = eventoIdInterno
                dadosEventoEquivalenciaFaixa.TipoImportado = rw("tipo_importado")
                dadosEventoEquivalenciaFaixa.Importado = rw("importado")
                dadosEventoEquivalenciaFaixa.Equivalente = rw("equivalente")
                eventosImportacaoEquivalenciaFaixa.IncluirLinhaTabelaEquivalencia(dadosEventoEquivalenciaFaixa)
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "eventos_equivalencia")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the event's internal employee tributações, then adds each source link. The tributação
    ''' is translated by name, and Integer.MinValue is passed on when it cannot be found.
    ''' </summary>
    Private Sub ImportarEventosTributos(ByRef evento As Eventos, eventoIdInterno As Integer, eventoIdExterno As Integer)
        Dim tbl As DataTable
        Dim ctr As Integer = 0
        Dim tributoFuncionarioIDInterno As Integer = Integer.MinValue

        Try
            evento.ExcluirTributosFuncionarios(eventoIdInterno)
            tbl = _conexaoExterna.RetornaTabela("select * from eventos_tributos where evento_id = " + eventoIdExterno.ToString, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                tributoFuncionarioIDInterno = BuscarTributacaoFuncionarioBancoExterno(rw("tributos_func_id"))
                evento.IncluirTributoFuncionario(eventoIdInterno, tributoFuncionarioIDInterno)
                tributoFuncionarioIDInterno = Integer.MinValue
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "eventos_tributos")
        End Try
    End Sub

    ''' <summary>
    ''' For each source employee it finds the internal match, inserts or updates, and records the ID
    ''' pair in _dicionarioFuncionariosId. It then queues the structure link and replaces
    ''' dependents, photos, history and events. A non-OK result from the insert or update stops the
    ''' step.
    ''' </summary>
    Private Sub ImportarFuncionarios()
        Dim dadosFuncionarios As New Funcionarios.stuFuncionario
        Dim tbl As DataTable
        Dim ctr As Integer = 0
        Dim listaDepen As New Dictionary(Of Integer, List(Of FuncionariosDependentes.stuDependente))
        Dim idExterno As Integer = 0

        _dicionarioFuncionariosId = New Dictionary(Of Integer, Integer)

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("funcionários").ToLower()
        _passoImportacao = PassosImportacao.Funcionarios
        Try
            ' Set on the shared instance and left set for the rest of this object's use.
            _funcionarios.CadastroViaImportacao = True

            tbl = _conexaoExterna.RetornaTabela("select * from funcionarios", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                CarregarDadosFuncionario(dadosFuncionarios, rw)

                idExterno = rw("id")

                ' The cache has no entry for this employee yet, so this searches by PIS, n_folha,
                ' RG, CPF and then name.
                dadosFuncionarios.ID = BuscarIdFuncionarioExterno(idExterno)

                Dim funcionariorr As Funcionarios.ResultadoGravacaoFuncionario
                ' 0 and Integer.MinValue both mean no match.
                If dadosFuncionarios.ID <= 0 Then 'inclui se não existe
                    funcionariorr = _funcionarios.IncluirFuncionario(dadosFuncionarios)
                    If funcionariorr = Funcionarios.ResultadoGravacaoFuncionario.OK Then
                        dadosFuncionarios.ID = _funcionarios.RetornaUltimoID
                    End If
                Else 'se já existe altera dados do funcionário
                    funcionariorr = _funcionarios.AlterarFuncionario(dadosFuncionarios.ID, dadosFuncionarios)
                End If

                ' A failed insert also lands here, before the mapping and the sub-imports, because
                ' its result is not OK.
                If funcionariorr <> Funcionarios.ResultadoGravacaoFuncionario.OK Then
                    Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcionarios")
                End If

                ' Two source rows that match the same internal employee, for example by equal PIS,
                ' both map to that employee, and the second row updates it.
                _dicionarioFuncionariosId.Add(idExterno, dadosFuncionarios.ID)

                If rw("estrutura_id") IsNot DBNull.Value Then 'Verifica se funcionário foi associado a uma estrutura, caso tenha associa posteriormente
                    ' Dictionary.Add throws if an internal ID is queued twice, which fails the
                    ' step as "funcionarios".
                    _listaFuncionariosEstruturas.Add(dadosFuncionarios.ID, rw("estrutura_id"))
                End If

                If rw("calc_plano_saude_auto") IsNot DBNull.Value Then
                    _funcionarios.AlteraCalculoAutomaticoPlanoSaude(dadosFuncionarios.ID, rw("calc_plano_saude_auto"))
                End If

                'Importação dos dependentes do empregado
                ImportarFuncionarioDependentes(idExterno, dadosFuncionarios.ID)

                'Importação de fotos do empregado
                ImportarFuncionarioFotos(_funcionarios, idExterno, dadosFuncionarios.ID)

                'Importação de historico de afastamentos do empregado
                ImportarFuncionarioHistorico(_funcionarios, idExterno, dadosFuncionarios.ID)

                'Importação de eventos do empregado
                ImportarFuncionarioEventos(idExterno, dadosFuncionarios.ID)

                dadosFuncionarios = New Funcionarios.stuFuncionario
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As ImportacaoBancoTabelaException
            Throw
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcionarios")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the struct and fills it from a source row. Foreign keys are translated through the
    ''' Buscar* helpers, with Integer.MinValue meaning none. admissao, tipo_contrato, carga_horaria,
    ''' salario, especie_pagto and sexo_masculino have no NULL check.
    ''' </summary>
    Private Sub CarregarDadosFuncionario(ByRef dadosFuncionario As Funcionarios.stuFuncionario, ByVal linhaFuncionario As DataRow)
        dadosFuncionario = New Funcionarios.stuFuncionario
        dadosFuncionario.Nome = linhaFuncionario("nome").ToString
        ' Set to an empty string instead of left unassigned when the source value is NULL.
        dadosFuncionario.NFolha = String.Empty
        If linhaFuncionario("n_folha") IsNot DBNull.Value Then
            dadosFuncionario.NFolha = linhaFuncionario("n_folha").ToString
        End If
        dadosFuncionario.NPis = String.Empty
        If linhaFuncionario("n_pis") IsNot DBNull.Value Then
            dadosFuncionario.NPis = linhaFuncionario("n_pis").ToString
        End If
        If linhaFuncionario("rg") IsNot DBNull.Value Then dadosFuncionario.RG = linhaFuncionario("rg").ToString
        If linhaFuncionario("ctps") IsNot DBNull.Value Then dadosFuncionario.CTPS = linhaFuncionario("ctps").ToString
        dadosFuncionario.Admissao = linhaFuncionario("admissao")
        If linhaFuncionario("demissao") IsNot DBNull.Value Then dadosFuncionario.Demissao = linhaFuncionario("demissao")
        dadosFuncionario.TipoContrato = linhaFuncionario("tipo_contrato")
        dadosFuncionario.CargaHoraria = linhaFuncionario("carga_horaria")
        dadosFuncionario.Salario = linhaFuncionario("salario")

        dadosFuncionario.EspeciePagto = linhaFuncionario("especie_pagto")
        If linhaFuncionario("agencia") IsNot DBNull.Value Then dadosFuncionario.Agencia = linhaFuncionario("agencia").ToString
        If linhaFuncionario("agencia_digito") IsNot DBNull.Value Then dadosFuncionario.AgenciaDigito = linhaFuncionario("agencia_digito").ToString

        If linhaFuncionario("n_conta_corrente") IsNot DBNull.Value Then dadosFuncionario.ContaCorrenteNumero = linhaFuncionario("n_conta_corrente").ToString
        If linhaFuncionario("conta_corrente_digito") IsNot DBNull.Value Then dadosFuncionario.ContaCorrenteDigito = linhaFuncionario("conta_corrente_digito").ToString
        ' BancoID and ContaEmpresa are left at their default when NULL, unlike the company,
        ' function, department and filter IDs below, which are set to Integer.MinValue.
        If linhaFuncionario("banco_id") IsNot DBNull.Value Then dadosFuncionario.BancoID = BuscarBancoExterno(linhaFuncionario("banco_id"))
        If linhaFuncionario("conta_empresa_id") IsNot DBNull.Value Then dadosFuncionario.ContaEmpresa = BuscarContaExterno(linhaFuncionario("conta_empresa_id"))
        If linhaFuncionario("obs") IsNot DBNull.Value Then dadosFuncionario.Obs = linhaFuncionario("obs").ToString
        If linhaFuncionario("endereco") IsNot DBNull.Value Then dadosFuncionario.Endereco = linhaFuncionario("endereco").ToString
        If linhaFuncionario("bairro") IsNot DBNull.Value Then dadosFuncionario.Bairro = linhaFuncionario("bairro").ToString
        If linhaFuncionario("cidade") IsNot DBNull.Value Then dadosFuncionario.Cidade = linhaFuncionario("cidade").ToString
        If linhaFuncionario("cep") IsNot DBNull.Value Then dadosFuncionario.Cep = linhaFuncionario("cep").ToString
        If linhaFuncionario("uf") IsNot DBNull.Value Then dadosFuncionario.UF = linhaFuncionario("uf").ToString
        If linhaFuncionario("pais") IsNot DBNull.Value Then dadosFuncionario.Pais = linhaFuncionario("pais").ToString
        If linhaFuncionario("telefone") IsNot DBNull.Value Then dadosFuncionario.Telefone = linhaFuncionario("telefone").ToString
        If linhaFuncionario("celular") IsNot DBNull.Value Then dadosFuncionario.Celular = linhaFuncionario("celular").ToString
        If linhaFuncionario("cpf") IsNot DBNull.Value Then dadosFuncionario.CPF = linhaFuncionario("cpf").ToString
        If linhaFuncionario("nascimento") IsNot DBNull.Value Then dadosFuncionario.Nascimento = linhaFuncionario("nascimento")
        If linhaFuncionario("email") IsNot DBNull.Value Then dadosFuncionario.EMail = linhaFuncionario("email").ToString
        If linhaFuncionario("nome_pai") IsNot DBNull.Value Then dadosFuncionario.NomePai = linhaFuncionario("nome_pai").ToString
        If linhaFuncionario("nome_mae") IsNot DBNull.Value Then dadosFuncionario.NomeMae = linhaFuncionario("nome_mae").ToString
        If linhaFuncionario("ramal") IsNot DBNull.Value Then dadosFuncionario.Ramal = linhaFuncionario("ramal").ToString
        If linhaFuncionario("rg_exped") IsNot DBNull.Value Then dadosFuncionario.RGExped = linhaFuncionario("rg_exped")
        If linhaFuncionario("rg_ssp") IsNot DBNull.Value Then dadosFuncionario.RGSSP = linhaFuncionario("rg_ssp").ToString
        If linhaFuncionario("naturalidade") IsNot DBNull.Value Then dadosFuncionario.Naturalidade = linhaFuncionario("naturalidade").ToString
        If linhaFuncionario("estado_civil") IsNot DBNull.Value Then dadosFuncionario.EstadoCivil = linhaFuncionario("estado_civil")
        dadosFuncionario.SexoMasculino = linhaFuncionario("sexo_masculino")
        dadosFuncionario.EmpresaID = Integer.MinValue
        If linhaFuncionario("empresa_id") IsNot DBNull.Value Then
            dadosFuncionario.EmpresaID = BuscarEmpresaBancoExterno(linhaFuncionario("empresa_id"))
        End If
        dadosFuncionario.FuncaoID = Integer.MinValue
        If linhaFuncionario("funcao_id") IsNot DBNull.Value Then
            dadosFuncionario.FuncaoID = BuscarFuncaoBancoExterno(linhaFuncionario("funcao_id"))
        End If
        dadosFuncionario.DepartamentoID = Integer.MinValue
        If linhaFuncionario("departamento_id") IsNot DBNull.Value Then
            dadosFuncionario.DepartamentoID = BuscarDepartamentoExterno(linhaFuncionario("departamento_id"))
        End If
        dadosFuncionario.Filtro1ID = Integer.MinValue
        If linhaFuncionario("filtro1_id") IsNot DBNull.Value Then dadosFuncionario.Filtro1ID = BuscarFiltro1Externo(linhaFuncionario("filtro1_id"))
        dadosFuncionario.Filtro2ID = Integer.MinValue
        If linhaFuncionario("filtro2_id") IsNot DBNull.Value Then dadosFuncionario.Filtro2ID = BuscarFiltro2Externo(linhaFuncionario("filtro2_id"))
        dadosFuncionario.Filtro3ID = Integer.MinValue
        If linhaFuncionario("filtro3_id") IsNot DBNull.Value Then dadosFuncionario.Filtro3ID = BuscarFiltro3Externo(linhaFuncionario("filtro3_id"))
        dadosFuncionario.Filtro4ID = Integer.MinValue
        If linhaFuncionario("filtro4_id") IsNot DBNull.Value Then dadosFuncionario.Filtro4ID = BuscarFiltro4Externo(linhaFuncionario("filtro4_id"))
        dadosFuncionario.Filtro5ID = Integer.MinValue
        If linhaFuncionario("filtro5_id") IsNot DBNull.Value Then dadosFuncionario.Filtro5ID = BuscarFiltro5Externo(linhaFuncionario("filtro5_id"))
        ' The structure is never taken from the row here. AssociarFuncionariosEstruturas sets it
        ' later from the queued link.
        dadosFuncionario.EstruturaID = Integer.MinValue
    End Sub

    ''' <summary>
    ''' Translates an external company ID by reading its name and asking Empresas for the internal
    ''' ID. It returns Integer.MinValue when the external row is missing or the internal lookup
    ''' gives 0 or less.
    ''' </summary>
    Private Function BuscarEmpresaBancoExterno(IdExterno As Integer) As Integer
        Dim empresa As New Empresas(_sessao, False)
        Dim tbl As DataTable
        Dim temID As Integer

        tbl = _conexaoExterna.RetornaTabela("select nome from empresas where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = empresa.RetornaID(tbl.Rows(0)("nome").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Translates an external bank ID through its description; Integer.MinValue when not found.
    ''' </summary>
    Private Function BuscarBancoExterno(IdExterno As Integer) As Integer
        Dim banco As New Bancos(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from bancos where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = banco.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Translates an external current-account ID through its description; Integer.MinValue when not
    ''' found.
    ''' </summary>
    Private Function BuscarContaExterno(IdExterno As Integer) As Integer
        Dim conta As New ContasCorrentes(_sessao)
        Dim temId As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from contas_correntes where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temId = conta.RetornaId(tbl.Rows(0)("descricao").ToString)
            If temId > 0 Then Return temId
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Translates an external function ID through its description; Integer.MinValue when not found.
    ''' </summary>
    Private Function BuscarFuncaoBancoExterno(IdExterno As Integer) As Integer
        Dim funcao As New Funcoes(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from funcoes where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = funcao.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Translates an external department ID through its description; Integer.MinValue when not
    ''' found.
    ''' </summary>
    Private Function BuscarDepartamentoExterno(IdExterno As Integer) As Integer
        Dim departamento As New Departamentos(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from departamentos where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = departamento.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Translates an external filtro1 ID through its description; Integer.MinValue when not found.
    ''' The four functions after it do the same for filtro2 to filtro5.
    ''' </summary>
    Private Function BuscarFiltro1Externo(IdExterno As Integer) As Integer
        Dim filtro1 As New Filtro1(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from filtro1 where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = filtro1.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Same lookup as BuscarFiltro1Externo against filtro2.
    ''' </summary>
    Private Function BuscarFiltro2Externo(IdExterno As Integer) As Integer
        Dim filtro2 As New Filtro2(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from filtro2 where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = filtro2.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Same lookup as BuscarFiltro1Externo against filtro3.
    ''' </summary>
    Private Function BuscarFiltro3Externo(IdExterno As Integer) As Integer
        Dim filtro3 As New Filtro3(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from filtro3 where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = filtro3.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Same lookup as BuscarFiltro1Externo against filtro4.
    ''' </summary>
    Private Function BuscarFiltro4Externo(IdExterno As Integer) As Integer
        Dim filtro4 As New Filtro4(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from filtro4 where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = filtro4.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Same lookup as BuscarFiltro1Externo against filtro5.
    ''' </summary>
    Private Function BuscarFiltro5Externo(IdExterno As Integer) As Integer
        Dim filtro5 As New Filtro5(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from filtro5 where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = filtro5.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Reads the source dependents, deletes all internal dependents of the employee and inserts the
    ''' source ones. An employee with no source dependents ends up with none internally.
    ''' </summary>
    Private Sub ImportarFuncionarioDependentes(funcionarioIdExterno As Integer, funcionarioIdInterno As Integer)
        Dim funcionarioDependente As New FuncionariosDependentes(_sessao)
        Dim dadosFuncionarioDependente As New FuncionariosDependentes.stuDependente
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            tbl = _conexaoExterna.RetornaTabela("SELECT * FROM funcionarios_dependentes WHERE funcionario_id = " + funcionarioIdExterno.ToString, 0)
            funcionarioDependente.ExcluiDependentes(funcionarioIdInterno)

            For Each rw As DataRow In tbl.Rows
                ctr += 1

                dadosFuncionarioDependente = New FuncionariosDependentes.stuDependente
                dadosFuncionarioDependente.FuncionarioID = funcionarioIdInterno
                dadosFuncionarioDependente.Nome = rw("nome").ToString
                dadosFuncionarioDependente.GrauParentesco = rw("grau_parentesco")
                If rw("nascimento") IsNot DBNull.Value Then dadosFuncionarioDependente.Nascimento = rw("nascimento")

                funcionarioDependente.InsereDependente(dadosFuncionarioDependente)
                dadosFuncionarioDependente = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcionarios_dependentes")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the employee's internal history with the source rows. Each entry keeps its change
    ''' date and the user who made it, translated by name. ImportarUsuarios runs earlier, so those
    ''' users exist.
    ''' </summary>
    Private Sub ImportarFuncionarioHistorico(funcionario As Funcionarios, funcionarioIdExterno As Integer, funcionarioIdInterno As Integer)
        Dim dadosFuncionario As Funcionarios.stuFuncionario
        Dim dataAlteracao As DateTime
        Dim usuarioIdInterno As Integer
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            tbl = _conexaoExterna.RetornaTabela("SELECT * FROM funcionarios_historico WHERE funcionario_id = " + funcionarioIdExterno.ToString, 0)
            funcionario.ExcluirHistorico(funcionarioIdInterno)

            For Each rw As DataRow In tbl.Rows
                ctr += 1

                dadosFuncionario = New Funcionarios.stuFuncionario
                dataAlteracao = rw("data_alteracao")
                usuarioIdInterno = BuscarUsuarioExterno(rw("usuario_alteracao_id"))

                dadosFuncionario.ID = funcionarioIdInterno
                dadosFuncionario.Admissao = rw("admissao")
                If rw("demissao") IsNot DBNull.Value Then dadosFuncionario.Demissao = rw("demissao")

                ' Company, department and function are assigned only when present; a NULL leaves
                ' the struct's default instead of Integer.MinValue.
                If rw("empresa_id") IsNot DBNull.Value Then
                    dadosFuncionario.EmpresaID = BuscarEmpresaBancoExterno(rw("empresa_id"))
                End If
                If rw("departamento_id") IsNot DBNull.Value Then
                    dadosFuncionario.DepartamentoID = BuscarDepartamentoExterno(rw("departamento_id"))
                End If
                If rw("funcao_id") IsNot DBNull.Value Then
                    dadosFuncionario.FuncaoID = BuscarFuncaoBancoExterno(rw("funcao_id"))
                End If

                dadosFuncionario.TipoContrato = rw("tipo_contrato")
                dadosFuncionario.CargaHoraria = rw("carga_horaria")
                dadosFuncionario.Salario = rw("salario")

                funcionario.InsereHistorico(dadosFuncionario, usuarioIdInterno, dataAlteracao)

                dadosFuncionario = Nothing
            Next
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcionarios_historico")
        End Try
    End Sub

    ''' <summary>
    ''' Translates an external user ID through its name; Integer.MinValue when not found.
    ''' </summary>
    Private Function BuscarUsuarioExterno(IdExterno As Integer) As Integer
        Dim usr As New Usuarios(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select nome from usuarios where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = usr.RetornaID(tbl.Rows(0)("nome").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Replaces the employee's internal event entries with the source's, translating each event by
    ''' description.
    ''' </summary>
    Private Sub ImportarFuncionarioEventos(funcionarioIdExterno As Integer, funcionarioIdInterno As Integer)
        Dim funcionarioEventos As New FuncionariosEventos(_sessao)
        Dim dadosFuncionarioEvento As New FuncionariosEventos.stFuncionariosEventos
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            tbl = _conexaoExterna.RetornaTabela("SELECT * FROM funcionarios_eventos WHERE funcionario_id = " + funcionarioIdExterno.ToString, 0)
            funcionarioEventos.ExcluirFuncionariosEventos(funcionarioIdInterno)

            For Each rw As DataRow In tbl.Rows
                ctr += 1

                dadosFuncionarioEvento = New FuncionariosEventos.stFuncionariosEventos
                dadosFuncionarioEvento.EventoID = BuscarEventoExterno(rw("evento_id"))
                dadosFuncionarioEvento.FuncionarioID = funcionarioIdInterno
                dadosFuncionarioEvento.Lancamento = rw("lancamento")

                ' CByte throws for a dia outside 0 to 255, which fails the employee step with this
                ' table's name.
                If rw("dia") IsNot DBNull.Value Then dadosFuncionarioEvento.Dia = CByte(rw("dia"))
                If rw("valor") IsNot DBNull.Value Then dadosFuncionarioEvento.Valor = CDbl(rw("valor"))
                funcionarioEventos.IncluirFuncionariosEventos(dadosFuncionarioEvento)

                dadosFuncionarioEvento = New FuncionariosEventos.stFuncionariosEventos
            Next
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcionarios_eventos")
        End Try
    End Sub


    ''' <summary>
    ''' Scans CaminhoFotos for files named "&lt;externalId&gt;-&lt;photoTypeId&gt;.&lt;ext&gt;". For
    ''' "7-3.jpg", the text after the last '-' is "3.jpg" and the text before its last '.' is "3",
    ''' so external photo type 3 is used. A file name with no '.', or with a non-numeric part,
    ''' throws and fails the employee step.
    ''' </summary>
    Private Sub ImportarFuncionarioFotos(ByRef funcionario As Funcionarios, funcionarioIdExterno As Integer, funcionarioIdInterno As Integer)
        Dim idFoto As Integer
        Dim idTipoFoto As Integer
        Dim strIdFoto As String

        If Not String.IsNullOrEmpty(_dadosBancoExterno.CaminhoFotos) Then
            Dim files As String() = Directory.GetFiles(_dadosBancoExterno.CaminhoFotos, funcionarioIdExterno & "-*")
            For i As Integer = 0 To files.Length - 1
                strIdFoto = files(i)
                strIdFoto = strIdFoto.Substring(strIdFoto.LastIndexOf("-"c) + 1)
                strIdFoto = strIdFoto.Substring(0, strIdFoto.LastIndexOf("."c))
                idFoto = CInt(strIdFoto)

                idTipoFoto = BuscarTipoFotoBancoExterno(idFoto)
                ' Files whose photo type cannot be translated are skipped.
                If idTipoFoto > 0 Then
                    funcionario.SalvaFoto(funcionarioIdInterno, idTipoFoto, AbrirImagem(files(i)))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Translates an external photo-type ID through its description; Integer.MinValue when not
    ''' found.
    ''' </summary>
    Private Function BuscarTipoFotoBancoExterno(IdExterno As Integer) As Integer
        Dim fotos As New TiposFotos(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from fotos_cadastro where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = fotos.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Imports images stored in the source table arquivo_fotos. Keys starting with "l" are company
    ''' logos; all other keys are employee photos. This loop raises no progress and has no cancel
    ''' check. ctr is never incremented here, so a wrapped failure reports row 0.
    ''' </summary>
    Private Sub ImportarArquivosFotos()
        Dim tbl As DataTable
        Dim ctr As Integer = 0
        Dim chave As String = ""
        Dim bytes As Byte()
        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("arquivos de fotos").ToLower()
        _passoImportacao = PassosImportacao.ArquivosFotos

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from arquivo_fotos", 0)
            For Each rw As DataRow In tbl.Rows
                chave = rw("chave").ToString
                ' A NULL dados value cannot be cast to Byte(), so it fails the step.
                bytes = rw("dados")

                If chave.StartsWith("l") Then
                    ImportaLogoEmpresaExterno(chave, bytes)
                Else
                    ImportaFotoFuncionarioBancoExterno(chave, bytes)
                End If
            Next

        Catch ex As ImportacaoBancoTabelaException
            Throw ex
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "arquivo_fotos")
        End Try
    End Sub

    ''' <summary>
    ''' The key has the form "&lt;employeeId&gt;-&lt;photoTypeId&gt;.&lt;ext&gt;" with a
    ''' three-character extension. For "12-3.jpg", the employee ID is "12", the rest is "3.jpg", and
    ''' dropping the last four characters leaves "3". The translated IDs are passed to SalvaFoto
    ''' without a positive check.
    ''' </summary>
    Private Sub ImportaFotoFuncionarioBancoExterno(chave As String, bytes() As Byte)
        Dim idFuncionarioExterno As Integer = CInt(chave.Substring(0, chave.LastIndexOf("-"c)))
        Dim idFuncionarioInterno As Integer
        Dim tipoFotoId As Integer
        Dim tipoFotoIdInterno As Integer
        Dim chaveTemp As String

        chaveTemp = chave.Substring(chave.ToString.LastIndexOf("-"c) + 1)
        tipoFotoId = CInt(chaveTemp.Substring(0, chaveTemp.Length - 4))

        'Busca funcionário ID interno
        idFuncionarioInterno = BuscarIdFuncionarioExterno(idFuncionarioExterno)

        'Busca tipo foto ID interno
        tipoFotoIdInterno = BuscarTipoFotoBancoExterno(tipoFotoId)

        Dim img As Bitmap = RetornaImagemBytes(bytes)
        _funcionarios.SalvaFoto(idFuncionarioInterno, tipoFotoIdInterno, img)
    End Sub

    ''' <summary>
    ''' The logo key is "l&lt;companyId&gt;.&lt;ext&gt;". The length passed to Substring equals the
    ''' position of the first '.', so the text taken runs through that dot: "l12.png" gives "12." to
    ''' CInt.
    ''' </summary>
    Private Sub ImportaLogoEmpresaExterno(chave As String, bytes() As Byte)
        Dim empresas As New Empresas(_sessao, False)
        Dim dadosEmpresa As New Empresas.stuEMPRESA
        Dim idExterno As Integer = CInt(chave.Substring(1, chave.IndexOf("."c)))

        Dim idInterno As Integer = BuscarEmpresaBancoExterno(idExterno)
        ' The full record is loaded first, so AlterarEmpresa rewrites only the logo and keeps the
        ' other fields.
        empresas.LocalizarEmpresa(idInterno, dadosEmpresa)
        dadosEmpresa.Logo = RetornaImagemBytes(bytes)
        empresas.AlterarEmpresa(idInterno, dadosEmpresa)
    End Sub

    ''' <summary>
    ''' The MemoryStream is not closed here because a Bitmap built from a stream needs that stream
    ''' for as long as the Bitmap is used.
    ''' </summary>
    Private Function RetornaImagemBytes(bytes() As Byte) As Bitmap
        Dim stream As New IO.MemoryStream(bytes)
        Return New Bitmap(stream)
    End Function

    ''' <summary>
    ''' Upserts extra questions by description and then imports their answers. The ordem is moved
    ''' past used values before the existence check, so a question already stored internally is
    ''' affected too. For example, a question already stored with ordem 5 finds itself at 5 and is
    ''' updated with ordem 6 or higher.
    ''' </summary>
    Private Sub ImportarPerguntasAdicionais()
        Dim pergunta As New PerguntasAdicionais(_sessao)
        Dim dadosPerguntas As New PerguntasAdicionais.stuPERGUNTA
        Dim idPerguntaExterna As Integer
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("perguntas adicionais").ToLower()
        _passoImportacao = PassosImportacao.PerguntasAdicionais

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from perguntas_adicionais", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosPerguntas = New PerguntasAdicionais.stuPERGUNTA
                dadosPerguntas.Descricao = rw("descricao").ToString
                If rw("grupo") IsNot DBNull.Value Then dadosPerguntas.Grupo = rw("grupo").ToString
                If rw("ordem") IsNot DBNull.Value Then dadosPerguntas.Ordem = rw("ordem")
                If rw("tamanho") IsNot DBNull.Value Then dadosPerguntas.Tamanho = rw("tamanho")
                dadosPerguntas.NaoImprimir = rw("nao_imprimir")

                'verifica se a ordem já existe, se existir incrementa uma unidade
                Do While _consultas.TemRegistros("select id from perguntas_adicionais where ordem = " + dadosPerguntas.Ordem.ToString, 0)
                    dadosPerguntas.Ordem += 1
                Loop

                'verifica se já existe pergunta no banco interno com a mesma descrição
                dadosPerguntas.ID = pergunta.RetornaID(dadosPerguntas.Descricao)
                If dadosPerguntas.ID = 0 Then
                    pergunta.IncluirPergunta(dadosPerguntas)
                    dadosPerguntas.ID = pergunta.RetornaID(dadosPerguntas.Descricao)
                Else
                    pergunta.AlterarPergunta(dadosPerguntas.ID, dadosPerguntas)
                End If

                ' The external ID keys the answers query; the answers are written under the
                ' internal question ID.
                idPerguntaExterna = rw("id")
                ImportarPerguntasRespostas(idPerguntaExterna, dadosPerguntas.ID)

                dadosPerguntas = New PerguntasAdicionais.stuPERGUNTA
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As ImportacaoBancoTabelaException
            Throw ex
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "perguntas_adicionais")
        End Try
    End Sub

    ''' <summary>
    ''' Imports the answers to one question. The employee is translated through the employee
    ''' mapping, and answers whose employee resolves to Integer.MinValue are skipped. An existing
    ''' answer for the same employee and question is updated, otherwise one is inserted. Progress is
    ''' raised with the questions message, but the loop has no cancel check.
    ''' </summary>
    Private Sub ImportarPerguntasRespostas(ByVal perguntaIdExterno As Integer, ByVal perguntaIdInterno As Integer)
        Dim resposta As New FuncionariosRespostas(_sessao)
        Dim dadosRespostas As New FuncionariosRespostas.stuRESPOSTA
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from funcionarios_respostas where pergunta_id = " + perguntaIdExterno.ToString, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)

                dadosRespostas = New FuncionariosRespostas.stuRESPOSTA
                dadosRespostas.FuncionarioID = BuscarIdFuncionarioExterno(rw("funcionario_id"))
                dadosRespostas.PerguntaID = perguntaIdInterno
                dadosRespostas.Resposta = rw("resposta").ToString

                If dadosRespostas.FuncionarioID > Integer.MinValue Then
                    If Not resposta.LocalizarResposta(dadosRespostas.FuncionarioID, perguntaIdInterno, New FuncionariosRespostas.stuRESPOSTA) Then
                        resposta.IncluirResposta(dadosRespostas)
                    Else
                        resposta.AlterarResposta(dadosRespostas.FuncionarioID, perguntaIdInterno, dadosRespostas)
                    End If
                End If

                dadosRespostas = New FuncionariosRespostas.stuRESPOSTA
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcionarios_respostas")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every internal health-plan band and reinserts the source bands. Each band's event is
    ''' translated by description, so ImportarEventos must have run first.
    ''' </summary>
    Private Sub ImportarPlanosDeSaude()
        Dim PlanoSaude As New PlanoSaude(_sessao)
        Dim planos As New PlanoSaude.stuPLANO_SAUDE_FAIXA
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("planos de saúde").ToLower()
        _passoImportacao = PassosImportacao.PlanoSaude

        Try
            PlanoSaude.ExcluirFaixas()
            tbl = _conexaoExterna.RetornaTabela("select * from plano_saude_faixas", 0)
            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                planos = New PlanoSaude.stuPLANO_SAUDE_FAIXA
                planos.EventoID = BuscarEventoExterno(rw("evento_id"))
                planos.Custo = rw("custo")
                planos.Idade = rw("idade")

                PlanoSaude.IncluirFaixa(planos)
                planos = New PlanoSaude.stuPLANO_SAUDE_FAIXA
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "plano_saude_faixas")
        End Try
    End Sub

    ''' <summary>
    ''' Resolves an external employee ID to an internal ID. The cache is checked first; otherwise
    ''' the first non-empty field in the order PIS, n_folha, RG, CPF, name decides. That field's
    ''' lookup result is returned even when it finds nothing: a PIS not found internally does not
    ''' fall through to RG. A missing source row gives Integer.MinValue.
    ''' </summary>
    Private Function BuscarIdFuncionarioExterno(IdExterno As Integer) As Integer
        If _dicionarioFuncionariosId.ContainsKey(IdExterno) Then
            Return _dicionarioFuncionariosId(IdExterno)
        End If

        Dim idInterno As Integer = Integer.MinValue

        Using tbl As DataTable = _conexaoExterna.RetornaTabela("SELECT n_pis, n_folha, rg, cpf, nome FROM funcionarios WHERE id = " & IdExterno, 0)
            If tbl.Rows.Count > 0 Then
                Dim rw As DataRow = tbl.Rows(0)

                If rw("n_pis") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(rw("n_pis").ToString) Then
                    idInterno = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.NPis, rw("n_pis").ToString)
                    Return idInterno
                End If

                ' n_folha is skipped when automatic numbering is on, so matching moves on to RG.
                If rw("n_folha") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(rw("n_folha").ToString) AndAlso Not _usaNroFolhaAutomatico Then
                    idInterno = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.NFolha, rw("n_folha").ToString)
                    Return idInterno
                End If

                If rw("rg") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(rw("rg").ToString) Then
                    idInterno = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.RG, rw("rg").ToString)
                    Return idInterno
                End If

                If rw("cpf") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(rw("cpf").ToString) Then
                    idInterno = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.CPF, rw("cpf").ToString)
                    Return idInterno
                End If

                If rw("nome") IsNot DBNull.Value AndAlso Not String.IsNullOrEmpty(rw("nome").ToString) Then
                    idInterno = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.Nome, rw("nome").ToString)
                End If
            End If
        End Using

        Return idInterno
    End Function

    ''' <summary>
    ''' Upserts structures by description. The rows are ordered by cod_estrutura so that a
    ''' three-character parent is handled before its longer child codes; ObterCodigoEstrutura needs
    ''' the parent to exist internally. After the loop, the employee links queued during
    ''' ImportarFuncionarios are applied.
    ''' </summary>
    Private Sub ImportarEstruturas()
        Dim estrutura As New Estruturas(_sessao)
        Dim dadosEstrutura As New Estruturas.stuESTRUTURA
        Dim tbl As DataTable
        Dim idExterno As Integer = 0
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("estruturas").ToLower()
        _passoImportacao = PassosImportacao.Estruturas

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from estruturas order by cod_estrutura", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                CarregarDadosEstrutura(dadosEstrutura, rw)

                idExterno = rw("id")
                dadosEstrutura.ID = estrutura.RetornaIDDescricao(rw("descricao").ToString)
                If dadosEstrutura.ID = 0 Then
                    ' A new internal code is generated only for new structures. Existing ones keep
                    ' their internal code, which may differ from the source code.
                    dadosEstrutura.CodEstrutura = ObterCodigoEstrutura(rw("cod_estrutura").ToString)
                    estrutura.IncluirEstrutura(dadosEstrutura)
                Else
                    estrutura.AlterarEstrutura(dadosEstrutura.ID, dadosEstrutura)
                End If

                dadosEstrutura = New Estruturas.stuESTRUTURA
            Next rw
            tbl.Dispose()
            tbl = Nothing

            ' Inside the Try and after the loop, so a cancel Return inside the loop skips the
            ' association.
            AssociarFuncionariosEstruturas()

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "estruturas")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the struct and fills it from a source row. A NULL data_desativado becomes
    ''' Date.MinValue. A NULL responsavel_id becomes 0; otherwise the responsável is translated
    ''' through the employee mapping.
    ''' </summary>
    Private Sub CarregarDadosEstrutura(ByRef dadosEstrutura As Estruturas.stuESTRUTURA, ByVal linhaEstrutura As DataRow)
        dadosEstrutura = New Estruturas.stuESTRUTURA
        If linhaEstrutura("codigo") IsNot DBNull.Value Then dadosEstrutura.Codigo = linhaEstrutura("codigo").ToString
        dadosEstrutura.Descricao = linhaEstrutura("descricao").ToString
        If linhaEstrutura("data_desativado") IsNot DBNull.Value Then
            dadosEstrutura.DataDesativado = linhaEstrutura("data_desativado")
        Else
            dadosEstrutura.DataDesativado = Date.MinValue
        End If
        If linhaEstrutura("responsavel_id") IsNot DBNull.Value Then
            dadosEstrutura.ResponsavelID = BuscarIdFuncionarioExterno(linhaEstrutura("responsavel_id"))
        Else
            dadosEstrutura.ResponsavelID = 0
        End If
    End Sub

    ''' <summary>
    ''' Generates internal structure codes in three-digit segments. Codes of exactly three
    ''' characters are top-level. Longer codes get the internal code of their source parent, found
    ''' through its description, plus the next free three-digit suffix. For example, source "002001"
    ''' with a parent stored internally as "005" and an existing child "005003" gives "005004".
    ''' </summary>
    Private Function ObterCodigoEstrutura(codigoExterno As String) As String
        Dim tbl, tbl2, tblExterno As DataTable
        Dim ultimoCodigo As String
        Dim ultimoNumeroCodigo As Integer = 0
        Dim codigoMascara As String
        Dim maiorCodigo As String

        'Se o código possuir exatamente 3 dígitos
        If codigoExterno.Length = 3 Then
            'Buscar o último código de 3 dígitos (Considerados estruturas principais)
            tbl = _consultas.RetornaTabela("select cod_estrutura from estruturas where len(cod_estrutura) = 3 order by cod_estrutura desc", 1, False)

            ' Top-level example: no three-character code yet gives "001"; an internal maximum of
            ' "009" gives "010". Values above 999 produce four digits.
            If tbl.Rows.Count = 0 Then
                codigoMascara = "001" 'É o primeiro cadastro. Utilizar o máximo de dígitos
            Else
                ultimoCodigo = tbl.Rows(0)("cod_estrutura").ToString()
                ultimoNumeroCodigo = CInt(ultimoCodigo) + 1
                codigoMascara = ultimoNumeroCodigo.ToString("000")
            End If
            tbl.Dispose()
        Else
            'Obter o código principal original para posterior localização no valor interno
            tblExterno = _conexaoExterna.RetornaTabela("select descricao from estruturas where cod_estrutura = '" & codigoExterno.Substring(0, codigoExterno.Length - 3).Replace("'", "''") & "'", 0)
            ultimoCodigo = tblExterno.Rows(0)("descricao").ToString()

            'Verificando se o último código de 3 dígitos (Considerados estruturas principais) existe no banco de dados interno
            tbl = _consultas.RetornaTabela("select cod_estrutura from estruturas where descricao = '" & ultimoCodigo.Replace("'", "''") & "'", 0, False)

            'Verificando se há alguma subestrutura com código maior que o principal para iniciar a próxima sequencia
            Dim codigoBase As String = tbl.Rows(0)("cod_estrutura").ToString
            ' Finds the greatest internal code that starts with the parent's code and is longer
            ' than it.
            tbl2 = _consultas.RetornaTabela("select cod_estrutura from estruturas where cod_estrutura like '" & codigoBase.Replace("'", "''") & "%' and len(cod_estrutura) > " & codigoBase.Length & " order by cod_estrutura desc", 1, False)
            If tbl2.Rows.Count = 0 Then
                'Grava o original inicial
                codigoMascara = tbl.Rows(0)("cod_estrutura").ToString() & "001"
                codigoMascara = codigoBase & "001"
            Else
                maiorCodigo = tbl2.Rows(0)("cod_estrutura").ToString()
                ' The last three digits of the greatest child plus one, padded to three digits:
                ' "005003" gives "004".
                codigoMascara = (Integer.Parse(maiorCodigo.Substring(maiorCodigo.Length - 3, 3)) + 1).ToString("000")
                codigoMascara = codigoBase & codigoMascara
            End If

            tbl.Dispose()
            tbl2.Dispose()
            tblExterno.Dispose()
        End If

        Return codigoMascara
    End Function

    ''' <summary>
    ''' Applies the queued employee-to-structure links. Each external structure is translated by
    ''' description; unresolved ones are skipped. The employee's full record is loaded and written
    ''' back with only EstruturaID changed.
    ''' </summary>
    Private Sub AssociarFuncionariosEstruturas()
        Dim dadosFuncionario As New Funcionarios.stuFuncionario
        Dim idInterno As Integer
        For Each k As KeyValuePair(Of Integer, Integer) In _listaFuncionariosEstruturas
            idInterno = BuscarEstruturaBancoExterno(k.Value)

            If idInterno > Integer.MinValue Then
                _funcionarios.LocalizarFuncionario(k.Key, dadosFuncionario)
                dadosFuncionario.EstruturaID = idInterno
                _funcionarios.AlterarFuncionario(k.Key, dadosFuncionario)
                dadosFuncionario = New Funcionarios.stuFuncionario
            End If
        Next
    End Sub

    ''' <summary>
    ''' Translates an external structure ID through its description; Integer.MinValue when not
    ''' found.
    ''' </summary>
    Private Function BuscarEstruturaBancoExterno(IdExterno As Integer) As Integer
        Dim estrutura As New Estruturas(_sessao)
        Dim tbl As DataTable
        Dim temID As Integer

        tbl = _conexaoExterna.RetornaTabela("select descricao from estruturas where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = estrutura.RetornaIDDescricao(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' First deletes the internal payslip layouts whose names appear in the source, then inserts
    ''' every source layout row. Layouts that exist only internally are kept.
    ''' </summary>
    Private Sub ImportarLayoutsHolerite()
        Dim layouts As New HoleritesLayouts(_sessao)
        Dim dadosLayout As HoleritesLayouts.stuLAYOUT
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("layouts de holerite").ToLower()
        _passoImportacao = PassosImportacao.LayoutsHolerite

        Try
            ApagaHolerites()
            tbl = _conexaoExterna.RetornaTabela("select * from holerites_layouts", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosLayout = New HoleritesLayouts.stuLAYOUT
                dadosLayout.Nome = rw("nome").ToString
                dadosLayout.Campo = rw("comando")
                dadosLayout.Linha = rw("linha")
                dadosLayout.Linhas = rw("linhas")
                dadosLayout.Ordem = rw("ordem")
                dadosLayout.Secao = rw("secao")
                dadosLayout.Alinhamento = rw("alinhamento")
                dadosLayout.TextosEmMaiusculo = rw("textos_maiusculo")
                If rw("formato") IsNot DBNull.Value Then dadosLayout.Formato = rw("formato").ToString

                layouts.IncluirLayout(dadosLayout)
                dadosLayout = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "holerites_layouts")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes, by name, each internal layout that the source also has, so the import replaces them
    ''' instead of adding duplicate rows.
    ''' </summary>
    Private Sub ApagaHolerites()
        Dim holerites As New HoleritesLayouts(_sessao)
        Dim tbl As DataTable

        Try
            tbl = _conexaoExterna.RetornaTabela("select distinct(nome) from holerites_layouts", 0)

            For Each rw As DataRow In tbl.Rows
                holerites.ExcluirLayout(rw("nome").ToString)
            Next rw
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Upserts payrolls by description, then imports each payroll's items and employee tributos.
    ''' The outer loop has no cancel check; cancellation is seen only inside the item import, which
    ''' returns, and the loop continues with the next payroll.
    ''' </summary>
    Private Sub ImportarFolhas()
        Dim folha As New Folha(_sessao)
        Dim dadosFolha As New Folha.stFolha
        Dim tbl As DataTable
        Dim ctrInterno As Integer = 0
        Dim ctrExterno As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("Folhas").ToLower()
        _passoImportacao = PassosImportacao.Folhas
        Try
            tbl = _conexaoExterna.RetornaTabela("select * from folha", 0)

            For Each rw As DataRow In tbl.Rows
                ctrInterno += 1
                RaiseEvent Progresso(_mensagemProgresso, ctrInterno, tbl.Rows.Count)

                CarregarDadosFolha(dadosFolha, rw)

                ' Matching is by description only, so two source payrolls with the same
                ' description update one internal payroll.
                dadosFolha.ID = folha.RetornaID(dadosFolha.Descricao)
                If dadosFolha.ID = 0 Then
                    folha.IncluirFolha(dadosFolha)
                    dadosFolha.ID = folha.RetornaID(dadosFolha.Descricao)
                Else
                    folha.AlterarFolha(dadosFolha.ID, dadosFolha)
                End If

                ctrExterno = rw("id")

                'Importação dos itens da folha
                ImportarFolhaItens(dadosFolha.ID, ctrExterno)

                'Importação dos tributos da folha
                ImportarFolhaTributos(dadosFolha.ID, ctrExterno)

                dadosFolha = New Folha.stFolha
            Next rw

            tbl.Dispose()
            tbl = Nothing
        Catch ex As ImportacaoBancoTabelaException
            Throw ex
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctrInterno, "folha")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the struct and fills it from a source row. periodo_inicio, periodo_fim and
    ''' decimo_terceiro have no NULL check.
    ''' </summary>
    Private Sub CarregarDadosFolha(ByRef dadosFolha As Folha.stFolha, ByVal linhaFolha As DataRow)
        dadosFolha = New Folha.stFolha
        dadosFolha.PeriodoInicio = linhaFolha("periodo_inicio")
        dadosFolha.PeriodoFim = linhaFolha("periodo_fim")
        dadosFolha.Descricao = linhaFolha("descricao").ToString
        If linhaFolha("encerrado_em") IsNot DBNull.Value Then
            dadosFolha.EncerradoEm = linhaFolha("encerrado_em")
        End If
        dadosFolha.DecimoTerceiro = linhaFolha("decimo_terceiro")
        If linhaFolha("data_pagamento") IsNot DBNull.Value Then
            dadosFolha.DataPagamento = linhaFolha("data_pagamento")
        End If
    End Sub

    ''' <summary>
    ''' Inserts the source items of one payroll under the given internal payroll ID. No internal
    ''' items are deleted first, so each run inserts the source items again.
    ''' </summary>
    Private Sub ImportarFolhaItens(folhaIdInterno As Integer, folhaIdExterno As Integer)
        Dim folhitem As New FolhaItens(_sessao)
        Dim dadosFolhaItens As New FolhaItens.stuFolhaItens
        Dim tbl As DataTable
        Dim ctr As Integer = 0
        Dim SQLColunaFolha As String

        Try
            ' Turned off on this instance before inserting; the payroll's tributos are copied as
            ' stored by ImportarFolhaTributos right after.
            folhitem.RecalcularTributos = False
            ' A non-positive external ID selects items with no payroll. ImportarLancamentosFuturos
            ' passes Integer.MinValue to reach that branch.
            If folhaIdExterno > 0 Then
                SQLColunaFolha = " where folha_id = " & folhaIdExterno
            Else
                SQLColunaFolha = " where folha_id is null"
            End If

            tbl = _conexaoExterna.RetornaTabela("select * from folha_itens" & SQLColunaFolha, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1

                If _cancelar Then Return

                CarregarDadosFolhaItem(dadosFolhaItens, rw)
                ' Set after CarregarDadosFolhaItem, which replaces the struct and would otherwise
                ' reset it.
                dadosFolhaItens.FolhaID = folhaIdInterno
                folhitem.IncluiFolhaItem(dadosFolhaItens)
                dadosFolhaItens = New FolhaItens.stuFolhaItens
            Next

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "folha_itens")
        End Try
    End Sub

    ''' <summary>
    ''' Imports medical exams and inserts each one only when LocalizarExameMedico finds no matching
    ''' internal exam; existing exams are not updated. data, hora, tipo and resultado have no NULL
    ''' check.
    ''' </summary>
    Private Sub ImportarExamesMedicos()
        Dim examesMedicos As New ExamesMedicos(_sessao)
        Dim dadosExame As ExamesMedicos.DadosExamesMedicos
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("exames médicos").ToLower()
        _passoImportacao = PassosImportacao.ExamesMedicos
        Try
            Using tbl As DataTable = _conexaoExterna.RetornaTabela("select * from exames_medicos", 0)
                For Each rw As DataRow In tbl.Rows
                    ctr += 1
                    RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                    If _cancelar Then Return

                    dadosExame = New ExamesMedicos.DadosExamesMedicos
                    dadosExame.Data = rw("data")
                    dadosExame.Hora = rw("hora")
                    dadosExame.TipoExame = rw("tipo")
                    If rw("local") IsNot DBNull.Value Then dadosExame.Local = rw("local")
                    If rw("observacao") IsNot DBNull.Value Then dadosExame.Observacao = rw("observacao")
                    dadosExame.FuncionarioId = BuscarIdFuncionarioExterno(rw("funcionario_id"))
                    dadosExame.ResultadoExameMedico = rw("resultado")

                    If Not examesMedicos.LocalizarExameMedico(dadosExame) Then
                        examesMedicos.IncluirExameMedico(dadosExame)
                    End If
                Next
            End Using
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "exames_medicos")
        End Try
    End Sub

    ''' <summary>
    ''' Imports vacations and inserts each one only when LocalizarFerias finds no match. The
    ''' employee is translated through the employee mapping, and all five columns are read without
    ''' NULL checks.
    ''' </summary>
    Private Sub ImportarFuncionariosFerias()
        Dim funcionariosFerias As New FuncionariosFerias(_sessao)
        Dim dadosFerias As FuncionariosFerias.DadosFerias
        Dim ctr As Integer

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("férias").ToLower()
        _passoImportacao = PassosImportacao.FuncionariosFerias

        Try
            Using tbl As DataTable = _conexaoExterna.RetornaTabela("select * from funcionarios_ferias", 0)
                For Each rw As DataRow In tbl.Rows
                    ctr += 1
                    RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                    If _cancelar Then Return

                    dadosFerias = New FuncionariosFerias.DadosFerias
                    dadosFerias.FuncionarioID = BuscarIdFuncionarioExterno(rw("funcionario_id"))
                    dadosFerias.Data1 = rw("data1")
                    dadosFerias.Data2 = rw("data2")
                    dadosFerias.Dias = rw("dias")
                    dadosFerias.TipoLancamento = rw("tipo")

                    If Not funcionariosFerias.LocalizarFerias(dadosFerias) Then
                        funcionariosFerias.IncluirFerias(dadosFerias)
                    End If
                Next
            End Using
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "funcionarios_ferias")
        End Try
    End Sub

    ''' <summary>
    ''' Reads the source layout for employee file import, clears the internal layout with
    ''' ExcluirLayout(0), then inserts each source field definition.
    ''' </summary>
    Private Sub ImportarFuncionariosLayoutImportarcao()
        Dim importarLayoutFuncionario As New ImportacaoFuncionariosLayout(_sessao)

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("Funcionários layout de importação").ToLower()
        _passoImportacao = PassosImportacao.ImportacaoPessoas
        Dim tbl As DataTable

        Dim ctr As Integer
        Dim dadosLayout As DadosImportacaoLayout
        Try
            tbl = _conexaoExterna.RetornaTabela("select * from importacao_func_layout", 0)
            importarLayoutFuncionario.ExcluirLayout(0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosLayout = New DadosImportacaoLayout
                dadosLayout.Campo = rw("campo")
                dadosLayout.Posicao = rw("posicao")
                dadosLayout.Tamanho = rw("tamanho")

                importarLayoutFuncionario.IncluirLayout(dadosLayout)
            Next
            tbl.Dispose()
            tbl = Nothing
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "importacao_func_layout")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the struct and fills an item from a source row. Event and employee are translated,
    ''' with Integer.MinValue when NULL. data is required; quantidade, unitario, total and obs are
    ''' optional.
    ''' </summary>
    Private Sub CarregarDadosFolhaItem(ByRef dadosFolhaItem As FolhaItens.stuFolhaItens, ByVal linhaFolhaItem As DataRow)
        dadosFolhaItem = New FolhaItens.stuFolhaItens
        dadosFolhaItem.EventoID = Integer.MinValue
        If linhaFolhaItem("evento_id") IsNot DBNull.Value Then
            dadosFolhaItem.EventoID = BuscarEventoExterno(linhaFolhaItem("evento_id"))
        End If
        dadosFolhaItem.FuncionarioID = Integer.MinValue
        If linhaFolhaItem("funcionario_id") IsNot DBNull.Value Then
            dadosFolhaItem.FuncionarioID = BuscarIdFuncionarioExterno(linhaFolhaItem("funcionario_id"))
        End If

        dadosFolhaItem.Data = linhaFolhaItem("data")
        If linhaFolhaItem("quantidade") IsNot DBNull.Value Then dadosFolhaItem.Quantidade = linhaFolhaItem("quantidade")
        If linhaFolhaItem("unitario") IsNot DBNull.Value Then dadosFolhaItem.Unitario = linhaFolhaItem("unitario")
        If linhaFolhaItem("total") IsNot DBNull.Value Then dadosFolhaItem.Total = linhaFolhaItem("total")
        If linhaFolhaItem("obs") IsNot DBNull.Value Then dadosFolhaItem.OBS = linhaFolhaItem("obs").ToString
    End Sub

    ''' <summary>
    ''' Deletes the internal employee tributos of the payroll, then inserts the source rows under
    ''' the internal payroll ID.
    ''' </summary>
    Private Sub ImportarFolhaTributos(folhaIdInterno As Integer, folhaIdExterno As Integer)
        Dim folhitem As New FolhaTributosFuncionario(_sessao)
        Dim dadosFolhaTributoFuncionario As New FolhaTributosFuncionario.stFolhaTributosFuncionario
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        Try
            folhitem.ExcluirFolhaTributacaoFuncionario(folhaIdInterno)
            tbl = _conexaoExterna.RetornaTabela("select * from folha_tributos_func where folha_id = " & folhaIdExterno, 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1

                CarregarDadosFolhaTributos(dadosFolhaTributoFuncionario, rw)
                dadosFolhaTributoFuncionario.FolhaId = folhaIdInterno
                folhitem.IncluirFolhaTributacaoFuncionario(dadosFolhaTributoFuncionario)
                dadosFolhaTributoFuncionario = New FolhaTributosFuncionario.stFolhaTributosFuncionario
            Next
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "folha_tributos_func")
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the struct and fills a tributo row. The tributação and the employee are translated,
    ''' with Integer.MinValue for NULL, and base, aliquota and total are copied when present.
    ''' </summary>
    Private Sub CarregarDadosFolhaTributos(ByRef dadosFolhaTributoFuncionario As FolhaTributosFuncionario.stFolhaTributosFuncionario, ByVal linhaFolhaItem As DataRow)
        dadosFolhaTributoFuncionario = New FolhaTributosFuncionario.stFolhaTributosFuncionario
        dadosFolhaTributoFuncionario.TributoFuncionarioId = Integer.MinValue
        If linhaFolhaItem("tributo_func_id") IsNot DBNull.Value Then
            dadosFolhaTributoFuncionario.TributoFuncionarioId = BuscarTributacaoFuncionarioBancoExterno(linhaFolhaItem("tributo_func_id"))
        End If
        dadosFolhaTributoFuncionario.FuncionarioId = Integer.MinValue
        If linhaFolhaItem("funcionario_id") IsNot DBNull.Value Then
            dadosFolhaTributoFuncionario.FuncionarioId = BuscarIdFuncionarioExterno(linhaFolhaItem("funcionario_id"))
        End If
        If linhaFolhaItem("base") IsNot DBNull.Value Then dadosFolhaTributoFuncionario.Base = linhaFolhaItem("base")
        If linhaFolhaItem("aliquota") IsNot DBNull.Value Then dadosFolhaTributoFuncionario.Aliquota = linhaFolhaItem("aliquota")
        If linhaFolhaItem("total") IsNot DBNull.Value Then dadosFolhaTributoFuncionario.Total = linhaFolhaItem("total")
    End Sub

    ''' <summary>
    ''' Translates an external event ID through its description; Integer.MinValue when not found.
    ''' </summary>
    Private Function BuscarEventoExterno(IdExterno As Integer) As Integer
        Dim eventos As New Eventos(_sessao)
        Dim temID As Integer
        Dim tbl As DataTable

        tbl = _conexaoExterna.RetornaTabela("select descricao from eventos where id = " + IdExterno.ToString, 0)

        If tbl.Rows.Count <> 0 Then
            temID = eventos.RetornaID(tbl.Rows(0)("descricao").ToString)
            If temID > 0 Then Return temID
        End If

        tbl.Dispose()
        tbl = Nothing

        Return Integer.MinValue
    End Function

    ''' <summary>
    ''' Future entries are folha_itens rows with a NULL folha_id. Passing Integer.MinValue as the
    ''' external ID selects them, and the same value is stored as their internal FolhaID. No
    ''' progress message is set and none is raised.
    ''' </summary>
    Private Sub ImportarLancamentosFuturos()
        _passoImportacao = PassosImportacao.LancamentosFuturos
        ImportarFolhaItens(Integer.MinValue, Integer.MinValue)
    End Sub

    ''' <summary>
    ''' Inserts every source scheduled task with no matching step, so each run adds the tasks again.
    ''' lido and backup_remoto have no NULL check.
    ''' </summary>
    Private Sub ImportarTarefasAgendadas()
        Dim agenda As New AgendaTarefas(_sessao)
        Dim dadosAgenda As AgendaTarefas.stuAGENDA
        Dim tbl As DataTable
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("tarefas agendadas").ToLower()
        _passoImportacao = PassosImportacao.TarefasAgendadas

        Try
            tbl = _conexaoExterna.RetornaTabela("select * from agenda_tarefas", 0)

            For Each rw As DataRow In tbl.Rows
                ctr += 1
                RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                If _cancelar Then Return

                dadosAgenda = New AgendaTarefas.stuAGENDA
                If rw("tipo_tarefa") IsNot DBNull.Value Then dadosAgenda.TipoTarefa = rw("tipo_tarefa")
                If rw("tipo_momento") IsNot DBNull.Value Then dadosAgenda.TipoMomento = rw("tipo_momento")
                If rw("data") IsNot DBNull.Value Then
                    dadosAgenda.Data = rw("data")
                End If
                If rw("hora") IsNot DBNull.Value Then
                    dadosAgenda.Hora = rw("hora").ToString
                End If
                If rw("obs") IsNot DBNull.Value Then dadosAgenda.Obs = rw("obs").ToString
                If rw("ultima_execucao") IsNot DBNull.Value Then dadosAgenda.UltimaExecucao = rw("ultima_execucao")
                dadosAgenda.Lido = rw("lido")
                If rw("ultima_execucao") IsNot DBNull.Value Then dadosAgenda.UltimaExecucao = rw("ultima_execucao")
                If rw("resultado_execucao") IsNot DBNull.Value Then dadosAgenda.Resultado = rw("resultado_execucao").ToString
                dadosAgenda.BackupRemoto = rw("backup_remoto")

                agenda.IncluirAgenda(dadosAgenda)
                dadosAgenda = Nothing
            Next rw
            tbl.Dispose()
            tbl = Nothing

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "agenda_tarefas")
        End Try
    End Sub

    ''' <summary>
    ''' Upserts custom reports by name. The SQL is validated through InformarComandoSql: a non-empty
    ''' response aborts the step as "rel_personalizados". The parameter types come from the
    ''' parameters table before Salvar is called. Progress is raised twice per row with the same
    ''' text.
    ''' </summary>
    Private Sub ImportarRelatoriosPersonalizados()
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("Relatórios Personalizados").ToLower()
        _passoImportacao = PassosImportacao.RelatoriosPersonalizados

        Try
            Using tbl As DataTable = _conexaoExterna.RetornaTabela("select * from rel_personalizados", 0)
                For Each rw As Data.DataRow In tbl.Rows
                    ctr += 1
                    RaiseEvent Progresso(_sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("Relatórios Personalizados").ToLower, ctr, tbl.Rows.Count)
                    RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                    If _cancelar Then Return

                    Dim rp As New RelatoriosPersonalizados(_sessao)
                    Dim rel As New RelatoriosPersonalizados.DadosRelatorioPersonalizado
                    rel.DadosSql = New RelatoriosPersonalizados.DadosSql(_sessao)
                    rel.Id = rp.RetornarId(rw("nome").ToString)
                    rel.Nome = rw("nome").ToString
                    ' DirectCast needs the column to hold a Byte array, so a NULL arquivo_mrt
                    ' fails the step.
                    rel.ArquivoMrt = DirectCast(rw("arquivo_mrt"), Byte())
                    Dim response As String = rel.DadosSql.InformarComandoSql(rw("sql").ToString)
                    If Not String.IsNullOrEmpty(response) Then
                        Throw New Exception(response)
                    End If

                    Dim sql As New StringBuilder
                    sql.Append("select * from rel_personalizados_parametros where rel_personalizado_id = ")

                    sql.Append(rw("id").ToString)

                    Using tblParam As DataTable = _conexaoExterna.RetornaTabela(sql.ToString, 0)
                        For Each rwParam As DataRow In tblParam.Rows
                            rel.DadosSql.DefinirTipoParametro(rwParam("nome").ToString, rwParam("tipo"))
                        Next
                        rp.Salvar(rel)
                    End Using
                Next rw
            End Using
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "rel_personalizados")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the internal payment layouts whose names appear in the source, then inserts the
    ''' source rows ordered by name and ordem. A non-OK insert result throws; the Catch below wraps
    ''' it again with the same step, row and table.
    ''' </summary>
    Private Sub ImportarLayoutsPagamentos()
        Dim layout As New PagamentosLayouts(_sessao)
        Dim dadosPagamentoLayout As PagamentosLayouts.DadosPagamentoLayout
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("layouts de exportação de pagamentos").ToLower()
        _passoImportacao = PassosImportacao.LayoutsPagamentos
        Try
            ApagarBoletosLayoutBancos(layout)

            Using tbl As DataTable = _conexaoExterna.RetornaTabela("select * from pagamentos_layouts order by nome, ordem ", 0)
                For Each rw As DataRow In tbl.Rows
                    ctr += 1
                    RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                    If _cancelar Then Return

                    dadosPagamentoLayout = New PagamentosLayouts.DadosPagamentoLayout
                    dadosPagamentoLayout.Campo = rw("comando")
                    dadosPagamentoLayout.Secao = rw("secao")
                    dadosPagamentoLayout.Nome = rw("nome")
                    dadosPagamentoLayout.Ordem = rw("ordem")
                    dadosPagamentoLayout.TextosEmMaiusculo = rw("textos_maiusculo")
                    dadosPagamentoLayout.Valor = rw("valor").ToString

                    If layout.IncluirLayout(dadosPagamentoLayout) <> PagamentosLayouts.ResultadoGravacaoLayout.OK Then
                        Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "pagamentos_layouts")
                    End If
                Next rw
            End Using
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "pagamentos_layouts")
        End Try
    End Sub

    ''' <summary>
    ''' Upserts current accounts by description, translating banco_id through the bank import. A
    ''' non-OK result from the insert or update fails the step with the current row.
    ''' </summary>
    Private Sub ImportarContasCorrentes()
        Dim contasCorrentesFuncionario As New ContasCorrentes(_sessao)
        Dim dadosContaCorrente As ContasCorrentes.DadosContaCorrente
        Dim resultadoGravacaoConta As ContasCorrentes.ResultadoGravacaoContaCorrente
        Dim ctr As Integer = 0

        _mensagemProgresso = _sessao.TraduzPalavra("Importando") + " " + _sessao.TraduzPalavra("contas correntes").ToLower()
        _passoImportacao = PassosImportacao.ContasCorrentes

        Try
            Using tbl As DataTable = _conexaoExterna.RetornaTabela("select * from contas_correntes order by descricao ", 0)
                For Each rw As DataRow In tbl.Rows
                    ctr += 1
                    RaiseEvent Progresso(_mensagemProgresso, ctr, tbl.Rows.Count)
                    If _cancelar Then Return

                    dadosContaCorrente = New ContasCorrentes.DadosContaCorrente
                    dadosContaCorrente.Descricao = rw("descricao").ToString
                    dadosContaCorrente.ContaId = contasCorrentesFuncionario.RetornaId(dadosContaCorrente.Descricao)
                    dadosContaCorrente.Agencia = rw("agencia").ToString
                    dadosContaCorrente.AgenciaDigito = rw("agencia_digito").ToString
                    dadosContaCorrente.ContaCorrenteDigito = rw("conta_corrente_digito").ToString
                    dadosContaCorrente.NumeroContaCorrente = rw("n_conta_corrente").ToString
                    If Not IsDBNull(rw("banco_id")) Then
                        dadosContaCorrente.BancoId = BuscarBancoExterno(rw("banco_id"))
                    End If
                    If Not IsDBNull(rw("numero_convenio")) Then dadosContaCorrente.NumeroConvenio = rw("numero_convenio").ToString
                    If Not IsDBNull(rw("mensagem")) Then
                        dadosContaCorrente.Mensagem = rw("mensagem").ToString
                    End If
                    If Not IsDBNull(rw("layout_pagamentos")) Then
                        dadosContaCorrente.LayoutPagamentos = rw("layout_pagamentos").ToString
                    End If

                    If dadosContaCorrente.ContaId = 0 Then
                        resultadoGravacaoConta = contasCorrentesFuncionario.IncluirContaCorrente(dadosContaCorrente)
                    Else
                        resultadoGravacaoConta = contasCorrentesFuncionario.AlterarContaCorrente(dadosContaCorrente.ContaId, dadosContaCorrente)
                    End If

                    If resultadoGravacaoConta <> ContasCorrentes.ResultadoGravacaoContaCorrente.OK Then
                        Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "contas_correntes")
                    End If
                Next rw
            End Using
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw New ImportacaoBancoTabelaException(_passoImportacao, ctr, "contas_correntes")
        End Try
    End Sub

    ''' <summary>
    ''' Reverses the source password encryption. The key is the MD5 of CHAVE's ASCII bytes, used
    ''' with TripleDES in ECB mode. The input is Base64 text and the output is decoded as ASCII. An
    ''' empty input returns an empty string. Input that is not valid Base64 throws, which fails the
    ''' users step.
    ''' </summary>
    Private Function DecryptData(ByVal dados As String) As String
        If dados = "" Then Return ""

        Dim cryptoService As New System.Security.Cryptography.TripleDESCryptoServiceProvider
        Dim hashMD5 As New System.Security.Cryptography.MD5CryptoServiceProvider

        cryptoService.Key = hashMD5.ComputeHash(System.Text.ASCIIEncoding.ASCII.GetBytes(CHAVE))
        cryptoService.Mode = System.Security.Cryptography.CipherMode.ECB
        Dim Decryptor As System.Security.Cryptography.ICryptoTransform = cryptoService.CreateDecryptor
        Dim TextDecryptBuffer() As Byte = Convert.FromBase64String(dados)

        Return System.Text.ASCIIEncoding.ASCII.GetString(Decryptor.TransformFinalBlock(TextDecryptBuffer, 0, TextDecryptBuffer.Length))
    End Function

    ''' <summary>
    ''' Deletes each internal layout whose trimmed name appears in the source, so
    ''' ImportarLayoutsPagamentos replaces them instead of adding duplicate rows.
    ''' </summary>
    Private Sub ApagarBoletosLayoutBancos(pagamentosLayout As PagamentosLayouts)
        Using tbl As DataTable = _conexaoExterna.RetornaTabela("select distinct nome from pagamentos_layouts", 0)
            For Each rw As DataRow In tbl.Rows
                pagamentosLayout.ExcluirLayout(rw("nome").ToString.Trim)
            Next
        End Using
    End Sub

#End Region

#End Region

End Class
