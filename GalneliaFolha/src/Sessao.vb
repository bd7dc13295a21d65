' Holds one session's settings (connection string, database type, app folder, current user,
' language, and the web and network flags) and passes itself as Me to Cria_Database, GeraLog,
' GravaErro and the controller constructors. Settings live as name/value rows in the configs
' table, read by LerConfig and written by SalvarConfig; TestaRegistroSistema, IniciaEspeciais,
' RetornaNomeCampo and InsereValoresIniciais are built on these two calls. TestaRegistroSistema
' computes the registered state and caches it, and EhSistemaRegistrado only returns that cached
' value. InsereValoresIniciais seeds users, photo types, action log names, default events and tax
' tables, and marks each seeding step done with a flag so it is not repeated. The language and the
' normalized app path are stored in one Traducao instance, and every translation method forwards
' to it.
Imports System.Data.SqlClient

Imports Galnelia.DBA
Imports Galnelia.Traducao

Public Class Sessao
#Region "Config do Sistema"

    ''' <summary>
    ''' Returned as it is by ConexaoBancoDeDados. ExecutaBackup opens a SqlConnection with it in the
    ''' SQL Server branch and hands it to clsSQLCE in the compact branch.
    ''' </summary>
    Dim meuConexaoBancoDeDados As String
    ''' <summary>
    ''' Selects the branch that ExecutaBackup takes. A value not handled there produces no backup
    ''' and no message.
    ''' </summary>
    Dim meuTipoBancoDeDados As TiposBancoDeDados
    ''' <summary>
    ''' Once set through CaminhoApp it always ends with a backslash, because the setter appends one.
    ''' AbreAjudaEspecifica and ExecutaBackup build file paths from it.
    ''' </summary>
    Dim meuCaminhoApp As String
    ''' <summary>
    ''' The current user. InsereValoresIniciais replaces it with a record that carries only ID 1
    ''' before seeding the tables.
    ''' </summary>
    Dim meustUsuario As Usuarios.stuUSUARIOS = Nothing
    Dim meuNomeSistema As String
    ''' <summary>
    ''' Holds the result of the last TestaRegistroSistema run. It stays False until that method has
    ''' run at least once.
    ''' </summary>
    Dim mSistemaRegistrado As Boolean
    Dim meuUsaRede As Boolean
    Dim meuTituloAplicacao As String
    ''' <summary>
    ''' When True, TestaRegistroSistema also requires a registro_sistema_config row with tipo_web
    ''' set to true before it treats the system as registered.
    ''' </summary>
    Dim meuRodandoWeb As Boolean
    ''' <summary>
    ''' The single translator for the session. Idioma and CaminhoApp write straight into it, so the
    ''' class keeps no separate language field and every translation call depends on this instance's
    ''' state.
    ''' </summary>
    Dim meuTradutor As New Galnelia.Traducao.Traducao

    Public Property RodandoWeb As Boolean
        Get
            Return meuRodandoWeb
        End Get
        Set(value As Boolean)
            meuRodandoWeb = value
        End Set
    End Property
    Public Property TituloAplicacao As String
        Get
            Return meuTituloAplicacao
        End Get
        Set(value As String)
            meuTituloAplicacao = value
        End Set
    End Property

    Public Property ExecutandoViaRede As Boolean
        Get
            Return meuUsaRede
        End Get
        Set(value As Boolean)
            meuUsaRede = value
        End Set
    End Property

    Public Property NomeSistema As String
        Get
            Return meuNomeSistema
        End Get
        Set(value As String)
            meuNomeSistema = value
        End Set
    End Property

    Public Property TipoBancoDeDados As TiposBancoDeDados
        Get
            Return meuTipoBancoDeDados
        End Get
        Set(value As TiposBancoDeDados)
            meuTipoBancoDeDados = value
        End Set
    End Property


    Public Property ConexaoBancoDeDados() As String
        Get
            Return meuConexaoBancoDeDados
        End Get
        Set(value As String)
            meuConexaoBancoDeDados = value
        End Set
    End Property

    Public Property DadosUsuario As Usuarios.stuUSUARIOS
        Get
            Return meustUsuario
        End Get
        Set(value As Usuarios.stuUSUARIOS)
            meustUsuario = value
        End Set
    End Property
    Public Property Idioma() As Idiomas
        Get
            ' Idioma has no backing field of its own. Reading or writing it goes to the
            ' translator, so a change here alters TraduzPalavra, TraduzTela and
            ' RetornaArquivoIdiomaStimulsoft at once, but the language file is loaded only when
            ' LerArquivoIdioma is called.
            Return meuTradutor.Idioma
        End Get
        Set(value As Idiomas)
            meuTradutor.Idioma = value
        End Set
    End Property

    Public Property CaminhoApp() As String
        Get
            Return meuCaminhoApp
        End Get
        Set(value As String)
            ' Normalizes the path to end with one backslash. For example "C:\App" becomes
            ' "C:\App\", and "C:\App\" is kept as it is. A Nothing value throws here, because
            ' EndsWith is called on it.
            If value.EndsWith("\") = False Then
                value = value & "\"
            End If

            ' The translator receives the same normalized path, so the session and the translator
            ' always point at one folder.
            meuTradutor.CaminhoApp = value
            meuCaminhoApp = value
        End Set
    End Property

#End Region

#Region "Métodos config"
    Public Sub FazerLogout()
        ' Only writes a Logout entry whose text is the translated word for system in upper case,
        ' followed by ": " and NomeSistema. DadosUsuario and the other session state are left
        ' unchanged.
        GeraLog(Me, Galnelia.Folha.modPUBLICO.TiposLogs.Logout, TraduzPalavra("SISTEMA").ToUpper & ": " & Me.meuNomeSistema)
    End Sub
    Public Function LerConfig(ConfigNome As String) As String
        ' Each call obtains its own connection object from Cria_Database, so LerConfig can be
        ' called freely from any other method of this class.
        Dim DB As IDBConnection = Cria_Database(Me)
        Dim retorno As String = [String].Empty
        ' When AntiSQLIn returns True for the name, the query is skipped and an empty string is
        ' returned. A refused name therefore looks the same to callers as a missing setting.
        If DB.AntiSQLIn(ConfigNome) Then
            Return String.Empty
        End If
        ' The match ignores case: the parameter is upper-cased and compared with ucase(nome). For
        ' example, "tdr_config" and "TDR_Config" read the same row.
        DB.PreparaSelectComando("SELECT valor FROM configs WHERE ucase(nome) = @nome", TiposComando.Texto)
        DB.Insere_Parametro("@nome", ConfigNome.ToUpper(), TiposCampos.Texto)
        Dim dtConfig As DataTable = DB.RetornaSelectComando

        ' An empty string is returned for no row and for a NULL value alike. Only the first row is
        ' read when several stored names differ only in case.
        If Not dtConfig.Rows.Count = 0 AndAlso Not IsDBNull(dtConfig.Rows(0)(0)) Then
            retorno = CStr(dtConfig.Rows(0)(0))
        End If
        dtConfig.Dispose()
        Return retorno
    End Function


    ''' <summary>
    ''' Writes a setting as an upsert. If a row whose upper-cased name matches exists, it is
    ''' updated; otherwise a new row is inserted with the name in its original case. Either way the
    ''' change is then logged as AlteraTabelaConfig with the setting name. When AntiSQLIn returns
    ''' True for the name or the value, nothing is written and nothing is logged.
    ''' </summary>
    Public Sub SalvarConfig(ConfigNome As String, ConfigValor As String)
        Dim DB As IDBConnection = Cria_Database(Me)
        If DB.AntiSQLIn(ConfigNome) OrElse DB.AntiSQLIn(ConfigValor) Then
            Exit Sub
        End If
        ' The existence check builds a literal instead of a parameter, doubling single quotes
        ' first. For example, the name d'x becomes 'D''X' in the statement.
        If DB.TemRegistros("SELECT valor FROM configs WHERE ucase(nome) = '" & ConfigNome.ToUpper.Replace("'", "''") & "'") Then
            DB.Inicia_Update("configs")
            ' The update matches on ucase(nome), so every row whose name differs only in case
            ' receives the new value.
            DB.Insere_Where("ucase(nome)", ConfigNome.ToUpper, TiposCampos.Texto)
        Else
            DB.Inicia_Insert("configs")
            DB.Insere_Campo("nome", ConfigNome, TiposCampos.Texto)
        End If
        ' valor is added after either Inicia_Update or Inicia_Insert, so one Atualiza call writes
        ' the value on both paths.
        DB.Insere_Campo("valor", ConfigValor, TiposCampos.Texto)
        DB.Atualiza()

        GeraLog(Me, Galnelia.Folha.modPUBLICO.TiposLogs.AlteraTabelaConfig, ConfigNome)
    End Sub

#End Region

#Region "Registro do sistema"
    Public Function EhSistemaRegistrado() As Boolean
        ' Returns only the cached flag and never touches the database. Call TestaRegistroSistema
        ' first, or this stays False.
        Return mSistemaRegistrado
    End Function
    Public Function TestaRegistroSistema() As Boolean
        ' Runs in a fixed order. First, at most once every seven days, it asks ServicosOnline
        ' whether registro_sistema should be emptied for the first company's cnpj. Next it asks
        ' RegistroSistema for pending registrations. If any are pending, it marks the session
        ' unregistered and updates the text access counter in registro_sistema_config. The result
        ' is cached in mSistemaRegistrado and returned.
        Dim dt As New DataTable
        Dim mPendenteRegistro As Boolean
        Dim mLimiteRegistro As Integer
        Dim mAcessos As Integer
        Dim DB As IDBConnection = Cria_Database(Me)

        ' Valida se tabela existe para realizar consulta (multi-banco)
        DB.TemRegistros("select nome from configs", 1)

        ' The service is built here but used only when the weekly check below decides to run.
        Dim svc As New ServicosOnline(Me)
        Dim strCNPJ As String
        Dim MesDesregistro As String

        strCNPJ = ""

        MesDesregistro = LerConfig("TDR_Config")

        ' Corrige config no formato errado
        Try
            ' Six digits in ddMMyy form become dd/MM/yy. A string shorter than six characters,
            ' including the empty one, throws and is kept unchanged by the empty Catch.
            MesDesregistro = MesDesregistro.Substring(0, 2) & "/" & MesDesregistro.Substring(2, 2) & "/" & MesDesregistro.Substring(4, 2)
        Catch ex As Exception
            ' Já está no formato correto
        End Try

        Dim faz_desregistro As Boolean

        ' The check runs when the value is empty, when it is not a date, or when it is a date
        ' seven or more days old. Only a date less than seven days old skips it. IsDate and CDate
        ' follow the current culture.
        If String.IsNullOrEmpty(MesDesregistro) Then
            ' Nunca executou antes, executar
            faz_desregistro = True
        ElseIf IsDate(MesDesregistro) Then
            If Now.Date.Subtract(CDate(MesDesregistro)).TotalDays >= 7 Then
                ' Está desatualizado, executar
                faz_desregistro = True
            End If
        Else
            faz_desregistro = True
        End If

        If faz_desregistro Then

            ' Only the first company by id is used. With no companies, nothing is sent or deleted,
            ' but the date below is still saved.
            Dim tabCNPJ As DataTable = DB.RetornaTabela("select cnpj from empresas order by id", 1)
            ' Obtém cnpj da empresa
            If tabCNPJ.Rows.Count <> 0 Then

                ' A NULL cnpj leaves strCNPJ empty, and the empty string is still passed to
                ' VerificaTabelaDesregistro.
                If Not IsDBNull(tabCNPJ.Rows(0)(0)) Then
                    strCNPJ = tabCNPJ.Rows(0)(0).ToString
                End If

                'Se devemos testar registro
                If svc.VerificaTabelaDesregistro(strCNPJ) Then
                    ' This runs only when the service answers True. No Insere_Where is added
                    ' between Inicia_Delete and Atualiza.
                    DB.Inicia_Delete("registro_sistema")
                    DB.Atualiza()
                End If
            End If

            tabCNPJ.Dispose()

            ' The date is saved whether or not the service asked for a delete, so the next check
            ' waits another seven days either way.
            SalvarConfig("TDR_Config", Now.ToString("ddMMyy"))
        End If

        Dim regSistema As New RegistroSistema(Me)

        ' A True result sets the pending flag at once. Otherwise any rows left in dt mark the
        ' system pending, unless PermiteRodarEmRede clears the flag again.
        If regSistema.RetornaRegistrosPendentes(dt) Then
            mPendenteRegistro = True
        Else
            ' Existem pendentes de registro, sem contar data já fazilitft
            If dt.Rows.Count <> 0 Then
                mPendenteRegistro = True

                'Verifica se o cliente possui permissao para rodar em rede
                If regSistema.PermiteRodarEmRede Then
                    mPendenteRegistro = False
                End If
            End If
        End If

        ' Verifica sistema web
        If Me.meuRodandoWeb AndAlso
           Not DB.TemRegistros("SELECT tipo_web FROM registro_sistema_config where tipo_web = " & DB.BooleanSQL(True)) Then
            ' In web mode, a missing registro_sistema_config row with tipo_web true forces the
            ' pending state, even when the registration checks above passed.
            mPendenteRegistro = True
        End If

        If mPendenteRegistro Then

            ' From here until the end of the branch, the method only adjusts the access counter;
            ' the result is already False.
            mSistemaRegistrado = False

            dt = DB.RetornaTabela("select acessos from registro_sistema_config")
            If dt.Rows.Count <> 0 Then
                If Not IsDBNull(dt.Rows(0)(0)) Then
                    ' Cliente sem licenca de acesso
                    If CStr(dt.Rows(0)(0)).EndsWith(" ") Then
                        Try
                            ' CInt accepts the trailing space. If parsing still fails, the empty
                            ' Catch leaves mLimiteRegistro at 0.
                            mLimiteRegistro = CInt(dt.Rows(0)(0))
                        Catch ex As Exception

                        End Try
                    Else
                        ' Cliente com licenca de acesso, preencher apenas com caracteres
                        mLimiteRegistro = 99
                    End If
                End If
            End If

            ' Não possui configuração, controlar quantidades de acessos por nós
            If dt.Rows.Count = 0 Then
                ' With no config row, one row is created with acessos NULL and quantidade_pessoas
                ' 0. mLimiteRegistro stays 0, so the counter below starts from the new row.
                DB.Inicia_Insert("registro_sistema_config")
                DB.Insere_Campo("acessos", DBNull.Value, TiposCampos.Texto)
                DB.Insere_Campo("quantidade_pessoas", 0, TiposCampos.Inteiro)
                DB.Atualiza()
            End If

            dt.Dispose()

            Dim xPermitido As String
            Dim xPermitidoAscii As Integer
            ' Only the character code of the first character of xPERMITIDO is used. An empty
            ' setting leaves xPermitidoAscii at 0.
            xPermitido = LerConfig("xPERMITIDO")
            If xPermitido <> String.Empty Then
                xPermitidoAscii = Asc(xPermitido)
            End If

            ' Maior que 40 acessos, nao incrementar mais
            If mLimiteRegistro <= 40 OrElse xPermitidoAscii = 80 Then
                ' Atualiza contador
                mLimiteRegistro += 1
                ' The counter grows while it is 40 or less, and always grows when xPermitidoAscii
                ' is 80. For example, a stored "40 " becomes "41 ", and on later runs 41 fails the
                ' test, so the value stays "41 ". A fresh row at 0 becomes "1 ", and a value
                ' without the trailing space (limit 99) is not rewritten.
                DB.Inicia_Update("registro_sistema_config")
                DB.Insere_Campo("acessos", mLimiteRegistro.ToString & " ", TiposCampos.Texto)
                DB.Atualiza()
            End If
        Else
            ' Reached only when nothing is pending and the web check passed. The access counter is
            ' left untouched.
            mSistemaRegistrado = True
        End If

        Return mSistemaRegistrado
    End Function

#End Region

#Region "Métodos secundários"
    ''' <summary>
    ''' Returns an empty string on success and a translated message otherwise. The work is chosen by
    ''' TipoBancoDeDados; a type not listed does nothing and returns empty. Any exception not caught
    ''' inside a branch is recorded with GravaErro and turned into the generic backup error message.
    ''' </summary>
    Public Function ExecutaBackup(Caminho As String) As String
        Dim msg As String = ""
        Dim Pasta As String = ""
        Try
            ' A path without a separator (backslash, or slash on Linux) gives -1 and leaves Pasta
            ' as Substring(0, 0), which is empty. A path that starts with one gives 0 and leaves
            ' Pasta empty too. Both are rejected below as a missing folder.
            Dim pos As Integer = Caminho.LastIndexOfAny({"\"c, "/"c})
            If Not pos = 0 Then
                ' When a separator is found after the first character, Pasta keeps it at the end.
                ' For example, "D:\bk\db.bak" gives "D:\bk\".
                Pasta = Caminho.Substring(0, pos + 1)
            End If
            ' Or evaluates both sides. An empty Pasta fails either way, because Directory.Exists
            ' returns False for an empty string.
            If Not IO.Directory.Exists(Pasta) Or Pasta.Length = 0 Then
                msg = TraduzPalavra("Diretório informado para o arquivo de backup não existe")
                Return msg
            End If
            Dim ConfigBanco As ConexaoBancoDeDados.stuCONFIG_BANCO
            Dim arq As New ConexaoBancoDeDados(Me)
            ' The branches below read different fields of this file: NomeBanco, Usuario, Senha,
            ' NomeServidor and CaminhoNBackup.
            ConfigBanco = arq.CarregaArquivo(CaminhoApp & "\conexao_db.ini")

            If Me.TipoBancoDeDados = TiposBancoDeDados.SQLServer Then
                Using cn As New SqlConnection(Me.ConexaoBancoDeDados)
                    cn.Open()
                    ' Both the database name and the target path are passed as parameters. WITH
                    ' INIT overwrites earlier backup sets in an existing file, and the 600-second
                    ' timeout allows long backups.
                    Using cmd As New SqlCommand("BACKUP DATABASE @banco TO DISK = @caminho WITH INIT", cn)
                        cmd.Parameters.AddWithValue("@banco", ConfigBanco.NomeBanco)
                        cmd.Parameters.AddWithValue("@caminho", Caminho)
                        cmd.CommandTimeout = 600
                        cmd.ExecuteNonQuery()
                    End Using
                    cn.Close()
                End Using

            ElseIf Me.TipoBancoDeDados = TiposBancoDeDados.NativeOracle10 Or
                Me.TipoBancoDeDados = TiposBancoDeDados.OracleMS Then
                Using proc As New Process()
                    ' Runs exp with user/password@server and the target file inside single quotes,
                    ' then waits for it to exit. The exit code of exp is not read, so msg stays
                    ' empty whatever the tool reports.
                    proc.StartInfo = New ProcessStartInfo("exp", ConfigBanco.Usuario & "/" & ConfigBanco.Senha & "@" & ConfigBanco.NomeServidor _
                                                          & " file='" & Caminho & "'")
                    proc.Start()
                    proc.WaitForExit()
                    proc.Close()
                End Using

            ElseIf Me.TipoBancoDeDados = TiposBancoDeDados.FirebirdServer Then
                ' Local da app, na pasta do sistema
                If String.IsNullOrEmpty(ConfigBanco.CaminhoNBackup) Then
                    ' When no nbackup path is configured, nbackup.exe (nbackup on Linux) is looked
                    ' for in the folder returned by RetornaCaminhoFB.
                    ConfigBanco.CaminhoNBackup = RetornaCaminhoFB() & If(IO.File.Exists(RetornaCaminhoFB() & "nbackup.exe"), "nbackup.exe", "nbackup")
                End If

                ' If the path, whether configured or derived from RetornaCaminhoFB, does not
                ' exist, no lock is taken and only the not-found message is returned.
                If IO.File.Exists(ConfigBanco.CaminhoNBackup) Then
                    Dim proc As New Process()

                    Dim cols As String
                    ' The same user and password prefix is used for both the lock call and the
                    ' unlock call below.
                    cols = "-u " & ConfigBanco.Usuario & " -p " & ConfigBanco.Senha & " "

                    ' WaitForExit makes sure the lock has finished before the file copy starts.
                    proc.StartInfo = New ProcessStartInfo(ConfigBanco.CaminhoNBackup, cols & "-l " & ConfigBanco.NomeBanco)
                    proc.Start()
                    proc.WaitForExit()

                    ' nbackup -L freezes the Firebird main file so it can be copied as it is. A
                    ' failed copy is only recorded, so the -N unlock below always runs. Keep the
                    ' copy between the lock and the unlock.
                    Try
                        FileCopy(ConfigBanco.NomeBanco, Caminho)
                    Catch ex As Exception
                        GravaErro(Me, ex)
                        msg = TraduzPalavra("Houve um erro inesperado durante a geração do arquivo de backup")
                    End Try

                    ' The proc object from the lock call is reused for the unlock call with new
                    ' StartInfo, and it is disposed only after both calls have finished.
                    proc.StartInfo = New ProcessStartInfo(ConfigBanco.CaminhoNBackup, cols & "-N " & ConfigBanco.NomeBanco)
                    proc.Start()
                    proc.WaitForExit()
                    proc.Dispose()
                Else
                    ' The message always names nbackup.exe, even when the configured path points
                    ' to another file.
                    msg = TraduzPalavra("Arquivo não encontrado") & " - nbackup.exe"
                End If

            ElseIf Me.TipoBancoDeDados = TiposBancoDeDados.SQLServerCE Then
                ' Arquivo já existe
                If IO.File.Exists(Caminho) Then
                    ' This branch refuses to overwrite an existing file, unlike the SQL Server
                    ' branch, whose WITH INIT overwrites.
                    msg = TraduzPalavra("Já existe um arquivo com este nome nesta pasta")
                    Return msg
                End If

                ' The database is compacted before the copy, so the backup is taken from the
                ' compacted file.
                clsSQLCE.CompactaBancoDados(ConexaoBancoDeDados)

                ' Copia banco para destino
                If IO.File.Exists(CaminhoApp & ConfigBanco.NomeServidor) Then
                    ' In this branch the source is CaminhoApp followed by NomeServidor, so
                    ' NomeServidor holds the database file name inside the app folder. If that
                    ' file is missing, nothing is copied and msg stays empty.
                    IO.File.Copy(CaminhoApp & ConfigBanco.NomeServidor, Caminho)
                End If
            End If
        Catch ex As Exception
            GravaErro(Me, ex)
            msg = TraduzPalavra("Houve um erro inesperado durante a geração do arquivo de backup")
        End Try
        Return msg
    End Function

    Public Sub IniciaEspeciais()
        ' Each flag is set when Config_Especial contains its name in any case. An empty or
        ' missing setting leaves it False.
        ESPECIAL_MILLENIUM_PHD = LerConfig("Config_Especial").ToUpper.Contains("MILLENIUM_PHD")
        ' Contains is a substring test, so one setting that includes both names sets both shared
        ' flags at once.
        ESPECIAL_WELLELIX_PHD = LerConfig("Config_Especial").ToUpper.Contains("WELLELIX_PHD")

    End Sub

    Public Function RetornaArquivoIdiomaStimulsoft() As String
        ' Returns the report localization file for the current language. Any language not listed
        ' returns an empty string.
        Select Case Me.Idioma
            Case Idiomas.Portugues
                Return "Stimulsoft.Localization.xml"
            Case Idiomas.Ingles
                Return "en.xml"
            Case Idiomas.Espanhol
                Return "es.xml"
            Case Else
                Return String.Empty
        End Select
    End Function

    Public Function RetornaNomeCampo(ConfigNomeCampo As String, Optional Provisorio As String = "Nº Provisório") As String
        ' The configured label wins when it is set. Otherwise only CONFIG_Nome_Pessoas_NFolha has
        ' a translated default, and every other name returns an empty string.
        Dim NomeCampo As String = LerConfig(ConfigNomeCampo)
        If String.IsNullOrEmpty(NomeCampo) Then

            Select Case ConfigNomeCampo
                Case "CONFIG_Nome_Pessoas_NFolha"
                    NomeCampo = Me.TraduzPalavra("Nº Folha")
            End Select

        End If
        Return NomeCampo
    End Function

    ''' <summary>
    ''' These four names are settings whose value "True" marks a seeding step as done. The checks
    ''' use case-sensitive Equals, so only the exact text "True" counts.
    ''' </summary>
    Const CONFIG_JA_INCLUIU_EVENTOS As String = "JaIncluiuPadroes"
    Const CONFIG_JA_INCLUIU_TRIB_FUNCIONARIOS As String = "JaIncluiuTribFuncionarios"
    Const CONFIG_JA_INCLUIU_TRIB_EMPRESAS As String = "JaIncluiuTribEmpresas"
    Const CONFIG_JA_INCLUIU_TRIB_FUNC_X_EVENTOS As String = "JaIncluiuTribFuncXEvento"
    ''' <summary>
    ''' Insere logs padrão, cargo padrão, tributações padrões, etc, de acordo com cada idioma
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub InsereValoresIniciais()
        ' Usuário administrador, iniciar sem registro (ID=1) Admin não deve poder ter a senha trocada, senão perde 
        ' o que o cliente tiver alterado, ainda ou não ter acesso ao sistema caso troque a senha
        Me.DadosUsuario = New Usuarios.stuUSUARIOS With {.ID = 1}

        ' The connection is created after DadosUsuario is set, and the same DB object is passed to
        ' every InsereLogAcoes call below.
        Dim DB As IDBConnection = Cria_Database(Me)


        ' The check matches id 2 or any name that upper-cases to ADMINISTRADOR, so an existing
        ' admin in any case prevents a second insert. The new row records creation user 1, the ID
        ' placed into DadosUsuario above.
        If Not DB.TemRegistros("select id from usuarios where id = 2 or ucase(nome) = 'ADMINISTRADOR'") Then
            DB.Inicia_Insert("usuarios")
            DB.Insere_Campo("nome", "Administrador", TiposCampos.Texto)
            DB.Insere_Campo("administrador", True, TiposCampos.Booleano)
            DB.Insere_Campo("criacao_usu_id", 1, TiposCampos.Inteiro)
            DB.Insere_Campo("criacao_data", Now, TiposCampos.DataHora)
            DB.Atualiza()
        End If

        'Garantir que pelo menos 1 foto do tipo principal exista
        If Not DB.TemRegistros("select id from fotos_cadastro where id = 1") Then
            ' Runs only while id 1 is absent. The translated description is stored in the language
            ' that is active at that moment.
            DB.Inicia_Insert("fotos_cadastro")
            DB.Insere_Campo("descricao", TraduzPalavra("Foto principal"), TiposCampos.Texto)
            DB.Insere_Campo("ordem", 1, TiposCampos.Inteiro)
            DB.Atualiza()
        End If

        ' These fragments are translated once and then combined. For example, log 4 is Adiciona +
        ' " " + novo + " " + usuário, each in the current language.
        Dim _Adicionado As String = TraduzPalavra("Adiciona")
        Dim _novo As String = TraduzPalavra("novo")
        Dim _nova As String = TraduzPalavra("nova")
        Dim _Alterado As String = TraduzPalavra("Edita dados de")
        Dim _Excluido As String = TraduzPalavra("Exclui")


        ' logs_acoes is read once into memory, and each RowFilter checks one id there. Missing ids
        ' are filled in; existing rows keep their old text, even after a language change.
        Dim dvLogs As DataView = DB.RetornaTabela("select * from logs_acoes").DefaultView

        ' The ids are fixed numbers from 1 to 89, inserted explicitly through InsereLogAcoes, so a
        ' given action always has the same id in every database.
        dvLogs.RowFilter = "id = 1"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 1, TraduzPalavra("Inicia sessão do sistema"))
        dvLogs.RowFilter = "id = 2"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 2, TraduzPalavra("Finaliza sessão do sistema"))
        dvLogs.RowFilter = "id = 3"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 3, TraduzPalavra("Altera tabela configurações"))
        dvLogs.RowFilter = "id = 4"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 4, _Adicionado & " " & _novo & " " & TraduzPalavra("usuário"))
        dvLogs.RowFilter = "id = 5"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 5, _Alterado & " " & TraduzPalavra("usuário"))
        dvLogs.RowFilter = "id = 6"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 6, _Excluido & " " & TraduzPalavra("usuário"))
        dvLogs.RowFilter = "id = 7"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 7, _Adicionado & " " & _nova & " " & TraduzPalavra("função"))
        dvLogs.RowFilter = "id = 8"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 8, _Alterado & " " & TraduzPalavra("função"))
        dvLogs.RowFilter = "id = 9"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 9, _Excluido & " " & TraduzPalavra("função"))
        dvLogs.RowFilter = "id = 10"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 10, _Adicionado & " " & _nova & " " & TraduzPalavra("empresa"))
        dvLogs.RowFilter = "id = 11"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 11, _Alterado & " " & TraduzPalavra("empresa"))
        dvLogs.RowFilter = "id = 12"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 12, _Excluido & " " & TraduzPalavra("empresa"))
        dvLogs.RowFilter = "id = 13"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 13, _Adicionado & " " & _novo & " " & TraduzPalavra("funcionário"))
        dvLogs.RowFilter = "id = 14"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 14, _Alterado & " " & TraduzPalavra("funcionário"))
        dvLogs.RowFilter = "id = 15"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 15, _Excluido & " " & TraduzPalavra("funcionário"))
        dvLogs.RowFilter = "id = 16"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 16, _Adicionado & " " & _nova & " " & TraduzPalavra("estrutura"))
        dvLogs.RowFilter = "id = 17"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 17, _Alterado & " " & TraduzPalavra("estrutura"))
        dvLogs.RowFilter = "id = 18"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 18, _Excluido & " " & TraduzPalavra("estrutura"))
        dvLogs.RowFilter = "id = 19"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 19, _Adicionado & " " & _novo & " " & TraduzPalavra("departamento"))
        dvLogs.RowFilter = "id = 20"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 20, _Alterado & " " & TraduzPalavra("departamento"))
        dvLogs.RowFilter = "id = 21"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 21, _Excluido & " " & TraduzPalavra("departamento"))
        dvLogs.RowFilter = "id = 22"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 22, _Adicionado & " " & _novo & " " & TraduzPalavra("feriado"))
        dvLogs.RowFilter = "id = 23"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 23, _Alterado & " " & TraduzPalavra("feriado"))
        dvLogs.RowFilter = "id = 24"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 24, _Excluido & " " & TraduzPalavra("feriado"))
        dvLogs.RowFilter = "id = 25"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 25, _Adicionado & " " & _novo & " " & TraduzPalavra("tipo de foto"))
        dvLogs.RowFilter = "id = 26"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 26, _Alterado & " " & TraduzPalavra("tipo de foto"))
        dvLogs.RowFilter = "id = 27"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 27, _Excluido & " " & TraduzPalavra("tipo de foto"))
        dvLogs.RowFilter = "id = 28"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 28, _Adicionado & " " & _nova & " " & TraduzPalavra("pergunta adicional"))
        dvLogs.RowFilter = "id = 29"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 29, _Alterado & " " & TraduzPalavra("pergunta adicional"))
        dvLogs.RowFilter = "id = 30"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 30, _Excluido & " " & TraduzPalavra("pergunta adicional"))
        dvLogs.RowFilter = "id = 31"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 31, _Adicionado & " " & _nova & " " & TraduzPalavra("resposta"))
        dvLogs.RowFilter = "id = 32"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 32, _Alterado & " " & TraduzPalavra("resposta"))
        dvLogs.RowFilter = "id = 33"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 33, _Excluido & " " & TraduzPalavra("resposta"))
        dvLogs.RowFilter = "id = 34"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 34, TraduzPalavra("Altera configurações de registro"))
        dvLogs.RowFilter = "id = 35"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 35, TraduzPalavra("Registra produto"))
        dvLogs.RowFilter = "id = 36"
        ' Ids 36 to 50 repeat add, edit and delete for filters 1 to 5. The number is appended
        ' untranslated after the translated word.
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 36, _Adicionado & " " & _novo & " " & TraduzPalavra("filtro") & " 1")
        dvLogs.RowFilter = "id = 37"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 37, _Alterado & " " & TraduzPalavra("filtro") & " 1")
        dvLogs.RowFilter = "id = 38"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 38, _Excluido & " " & TraduzPalavra("filtro") & " 1")
        dvLogs.RowFilter = "id = 39"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 39, _Adicionado & " " & _novo & " " & TraduzPalavra("filtro") & " 2")
        dvLogs.RowFilter = "id = 40"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 40, _Alterado & " " & TraduzPalavra("filtro") & " 2")
        dvLogs.RowFilter = "id = 41"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 41, _Excluido & " " & TraduzPalavra("filtro") & " 2")
        dvLogs.RowFilter = "id = 42"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 42, _Adicionado & " " & _novo & " " & TraduzPalavra("filtro") & " 3")
        dvLogs.RowFilter = "id = 43"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 43, _Alterado & " " & TraduzPalavra("filtro") & " 3")
        dvLogs.RowFilter = "id = 44"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 44, _Excluido & " " & TraduzPalavra("filtro") & " 3")
        dvLogs.RowFilter = "id = 45"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 45, _Adicionado & " " & _novo & " " & TraduzPalavra("filtro") & " 4")
        dvLogs.RowFilter = "id = 46"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 46, _Alterado & " " & TraduzPalavra("filtro") & " 4")
        dvLogs.RowFilter = "id = 47"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 47, _Excluido & " " & TraduzPalavra("filtro") & " 4")
        dvLogs.RowFilter = "id = 48"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 48, _Adicionado & " " & _novo & " " & TraduzPalavra("filtro") & " 5")
        dvLogs.RowFilter = "id = 49"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 49, _Alterado & " " & TraduzPalavra("filtro") & " 5")
        dvLogs.RowFilter = "id = 50"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 50, _Excluido & " " & TraduzPalavra("filtro") & " 5")
        dvLogs.RowFilter = "id = 51"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 51, _Adicionado & " " & _novo & " " & TraduzPalavra("banco"))
        dvLogs.RowFilter = "id = 52"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 52, _Alterado & " " & TraduzPalavra("banco"))
        dvLogs.RowFilter = "id = 53"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 53, _Excluido & " " & TraduzPalavra("banco"))
        dvLogs.RowFilter = "id = 54"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 54, _Alterado & " " & TraduzPalavra("Restrições aos Cadastros"))
        dvLogs.RowFilter = "id = 55"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 55, _Alterado & " " & TraduzPalavra("Restrições aos Menus"))
        dvLogs.RowFilter = "id = 56"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 56, _Adicionado & " " & _nova & " " & TraduzPalavra("Tributação") & " " & TraduzPalavra("Empresa"))
        dvLogs.RowFilter = "id = 57"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 57, _Alterado & " " & TraduzPalavra("Tributação") & " " & TraduzPalavra("Empresa"))
        dvLogs.RowFilter = "id = 58"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 58, _Excluido & " " & TraduzPalavra("Tributação") & " " & TraduzPalavra("Empresa"))
        dvLogs.RowFilter = "id = 59"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 59, _Adicionado & " " & _novo & " " & TraduzPalavra("evento"))
        dvLogs.RowFilter = "id = 60"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 60, _Alterado & " " & TraduzPalavra("evento"))
        dvLogs.RowFilter = "id = 61"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 61, _Excluido & " " & TraduzPalavra("evento"))
        dvLogs.RowFilter = "id = 62"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 62, _Adicionado & " " & _nova & " " & TraduzPalavra("folha"))
        dvLogs.RowFilter = "id = 63"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 63, _Alterado & " " & TraduzPalavra("folha"))
        dvLogs.RowFilter = "id = 64"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 64, _Excluido & " " & TraduzPalavra("folha"))
        dvLogs.RowFilter = "id = 65"
        ' Ids 65 to 67 join two translated terms with a slash.
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 65, _Adicionado & " " & _nova & " " & TraduzPalavra("item da folha") & "/" & TraduzPalavra("Lançamento Futuro"))
        dvLogs.RowFilter = "id = 66"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 66, _Alterado & " " & TraduzPalavra("item da folha") & "/" & TraduzPalavra("Lançamento Futuro"))
        dvLogs.RowFilter = "id = 67"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 67, _Excluido & " " & TraduzPalavra("item da folha") & "/" & TraduzPalavra("Lançamento Futuro"))
        dvLogs.RowFilter = "id = 68"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 68, _Adicionado & " " & _nova & " " & TraduzPalavra("Tributação") & " " & TraduzPalavra("Funcionário"))
        dvLogs.RowFilter = "id = 69"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 69, _Alterado & " " & TraduzPalavra("Tributação") & " " & TraduzPalavra("Funcionário"))
        dvLogs.RowFilter = "id = 70"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 70, _Excluido & " " & TraduzPalavra("Tributação") & " " & TraduzPalavra("Funcionário"))
        dvLogs.RowFilter = "id = 71"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 71, _Adicionado & " " & _nova & " " & TraduzPalavra("Layout de Holerite"))
        dvLogs.RowFilter = "id = 72"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 72, _Alterado & " " & TraduzPalavra("Layout de Holerite"))
        dvLogs.RowFilter = "id = 73"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 73, _Excluido & " " & TraduzPalavra("Layout de Holerite"))
        dvLogs.RowFilter = "id = 74"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 74, _Alterado & " " & TraduzPalavra("Plano de Saúde"))
        dvLogs.RowFilter = "id = 75"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 75, _Adicionado & " " & _nova & " " & TraduzPalavra("conta corrente"))
        dvLogs.RowFilter = "id = 76"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 76, _Alterado & " " & TraduzPalavra("conta corrente"))
        dvLogs.RowFilter = "id = 77"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 77, _Excluido & " " & TraduzPalavra("conta corrente"))
        dvLogs.RowFilter = "id = 78"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 78, _Adicionado & " " & _novo & " " & TraduzPalavra("exame médico"))
        dvLogs.RowFilter = "id = 79"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 79, _Alterado & " " & TraduzPalavra("exame médico"))
        dvLogs.RowFilter = "id = 80"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 80, _Excluido & " " & TraduzPalavra("exame médico"))
        dvLogs.RowFilter = "id = 81"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 81, _Adicionado & " " & _nova & " " & TraduzPalavra("aquisição de férias"))
        dvLogs.RowFilter = "id = 82"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 82, _Alterado & " " & TraduzPalavra("aquisição de férias"))
        dvLogs.RowFilter = "id = 83"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 83, _Excluido & " " & TraduzPalavra("aquisição de férias"))
        dvLogs.RowFilter = "id = 84"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 84, _Adicionado & " " & _novo & " " & TraduzPalavra("gozo de férias"))
        dvLogs.RowFilter = "id = 85"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 85, _Alterado & " " & TraduzPalavra("gozo de férias"))
        dvLogs.RowFilter = "id = 86"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 86, _Excluido & " " & TraduzPalavra("gozo de férias"))
        dvLogs.RowFilter = "id = 87"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 87, _Adicionado & " " & _novo & " " & TraduzPalavra("Layout de Pagamento"))
        dvLogs.RowFilter = "id = 88"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 88, _Alterado & " " & TraduzPalavra("Layout de Pagamento"))
        dvLogs.RowFilter = "id = 89"
        If dvLogs.Count = 0 Then InsereLogAcoes(DB, 89, _Excluido & " " & TraduzPalavra("Layout de Pagamento"))

        ' Only the local reference is cleared; the view is not disposed.
        dvLogs = Nothing

        ' Eventos Padrões
        If Not Me.LerConfig(CONFIG_JA_INCLUIU_EVENTOS).Equals("True") Then

            ' Each seeding step saves its flag only after the step returns. If the step throws,
            ' the flag is not saved and the step runs again on the next call.
            Me.InsereEventosPadroes()
            Me.SalvarConfig(CONFIG_JA_INCLUIU_EVENTOS, "True")

        End If


        ' Tributações de empresas Padrões
        If Not Me.LerConfig(CONFIG_JA_INCLUIU_TRIB_EMPRESAS).Equals("True") Then

            Me.InsereTributacoesEmpresasPadroes()
            Me.SalvarConfig(CONFIG_JA_INCLUIU_TRIB_EMPRESAS, "True")

        End If

        ' Tributações de funcionários Padrões
        If Not Me.LerConfig(CONFIG_JA_INCLUIU_TRIB_FUNCIONARIOS).Equals("True") Then

            Me.InsereTributacoesFuncionariosPadroes()
            Me.SalvarConfig(CONFIG_JA_INCLUIU_TRIB_FUNCIONARIOS, "True")

        End If

        ' Relação tributação funcionário e evento
        If Not Me.LerConfig(CONFIG_JA_INCLUIU_TRIB_FUNC_X_EVENTOS).Equals("True") Then

            Me.InsereTributacoesFuncionariosxEventos()
            Me.SalvarConfig(CONFIG_JA_INCLUIU_TRIB_FUNC_X_EVENTOS, "True")

        End If

    End Sub


    ''' <summary>
    ''' Incluir tributações de empresa padrões
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InsereTributacoesEmpresasPadroes()
        ' Creates the two default company tax regimes, each with FGTS and INSS items. The items
        ' are written only when IncluiTributacao returns OK.
        Dim tribcontroller As New Tributacoes(Me)
        Dim oTributacao As New Tributacoes.stuTRIBUTACAO

        Dim tribItensController As New TributacoesItens(Me)
        Dim oTributacaoItens As New TributacoesItens.stuTRIBUTACAO_ITENS

        ' SIMPLES NACIONAL  
        oTributacao.Descricao = TraduzPalavra("Simples Nacional")
        ' The id for the items is looked up afterwards by the translated description, so the
        ' description must match what was just stored.
        If tribcontroller.IncluiTributacao(oTributacao) = Tributacoes.ResultadoGravacaoTributacao.OK Then
            oTributacaoItens.Aliquota = 8
            oTributacaoItens.Base = 100
            oTributacaoItens.Nome = "FGTS"
            oTributacaoItens.TributacaoID = tribcontroller.RetornaID(TraduzPalavra("Simples Nacional"))
            tribItensController.IncluiItemTributacao(oTributacaoItens)

            ' The item struct is reused. TributacaoID keeps the value set above, and only the
            ' rate, base and name change.
            oTributacaoItens.Aliquota = 11
            oTributacaoItens.Base = 100
            oTributacaoItens.Nome = "INSS"
            tribItensController.IncluiItemTributacao(oTributacaoItens)
        End If

        ' LUCRO PRESUMIDO/REAL
        oTributacao.Descricao = TraduzPalavra("Lucro Presumido/Real")
        ' oTributacao is reused with only Descricao changed. Any other field set on it carries
        ' over to the second regime.
        If tribcontroller.IncluiTributacao(oTributacao) = Tributacoes.ResultadoGravacaoTributacao.OK Then
            oTributacaoItens.Aliquota = 8
            oTributacaoItens.Base = 100
            oTributacaoItens.Nome = "FGTS"
            ' The items are tied to the second regime, with INSS at 20 instead of 11.
            oTributacaoItens.TributacaoID = tribcontroller.RetornaID(TraduzPalavra("Lucro Presumido/Real"))
            tribItensController.IncluiItemTributacao(oTributacaoItens)

            oTributacaoItens.Aliquota = 20
            oTributacaoItens.Base = 100
            oTributacaoItens.Nome = "INSS"
            tribItensController.IncluiItemTributacao(oTributacaoItens)
        End If

    End Sub

    ''' <summary>
    ''' Insere um log padrão do sistema
    ''' </summary>
    ''' <param name="ID">Identificação do log (id da tabela logs_acoes)</param>
    ''' <param name="Descricao">Texto de representação do log</param>
    ''' <remarks></remarks>
    Private Sub InsereLogAcoes(xDB As IDBConnection, ByVal ID As Integer, ByVal Descricao As String)

        ' The id is written explicitly rather than generated, so the caller owns id uniqueness.
        ' The caller's open DB object is used instead of a new one.
        xDB.Inicia_Insert("logs_acoes")
        xDB.Insere_Campo("id", ID, TiposCampos.Inteiro)
        xDB.Insere_Campo("descricao", Descricao, TiposCampos.Texto)
        xDB.Atualiza()


    End Sub


    ''' <summary>
    ''' Inclui os eventos padrões para todos os sistemas
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InsereEventosPadroes()
        ' Adds six default events. A fresh struct is built for each one, so no field value leaks
        ' from one event to the next. Numero is left as Nothing on all of them.
        Dim cntEvento As New Eventos(Me)
        Dim cntTributacoes As New TributacoesFuncionarios(Me)
        Dim oEvento As New Eventos.stEvento

        oEvento = New Eventos.stEvento
        oEvento.Numero = Nothing
        oEvento.NomeReduzido = TraduzPalavra("Normais")
        oEvento.Descricao = TraduzPalavra("Horas Normais")
        oEvento.Tipo = TipoEvento.Credito
        oEvento.Agrupar = False
        oEvento.IncluirAuto = True
        oEvento.ColunaP4 = TraduzPalavra("Normais")
        oEvento.ImportMultiplicador = Nothing
        oEvento.ImportUsoMensalista = Eventos.TipoUsoMensalista.SalarioBase
        oEvento.TipoValor = Eventos.TipoValor.Horas
        oEvento.IgnorarCustoMensal = False

        ' The first three events (Normais, Faltas, Extras) are hour-based, included automatically,
        ' and given a ColunaP4 label.
        cntEvento.IncluirEvento(oEvento)


        oEvento = New Eventos.stEvento
        oEvento.Numero = Nothing
        oEvento.NomeReduzido = TraduzPalavra("Faltas")
        oEvento.Descricao = TraduzPalavra("Horas Falta")
        oEvento.Tipo = TipoEvento.Debito
        oEvento.Agrupar = False
        oEvento.IncluirAuto = True
        oEvento.ColunaP4 = TraduzPalavra("Faltas")
        oEvento.ImportMultiplicador = Nothing
        oEvento.ImportUsoMensalista = Eventos.TipoUsoMensalista.ProporcionalHoraTrabalho
        oEvento.TipoValor = Eventos.TipoValor.Horas
        oEvento.IgnorarCustoMensal = False

        cntEvento.IncluirEvento(oEvento)

        oEvento = New Eventos.stEvento
        oEvento.Numero = Nothing
        oEvento.NomeReduzido = TraduzPalavra("Extras")
        ' Only this description passes True for PrimeiraLetraMaiuscula to TraduzPalavra.
        oEvento.Descricao = TraduzPalavra("Horas Extras", True)
        oEvento.Tipo = TipoEvento.Credito
        oEvento.Agrupar = False
        oEvento.IncluirAuto = True
        oEvento.ColunaP4 = TraduzPalavra("Extras")
        oEvento.ImportMultiplicador = Nothing
        oEvento.ImportUsoMensalista = Eventos.TipoUsoMensalista.ProporcionalHoraTrabalho
        oEvento.TipoValor = Eventos.TipoValor.Horas
        oEvento.IgnorarCustoMensal = False

        cntEvento.IncluirEvento(oEvento)

        oEvento = New Eventos.stEvento
        oEvento.Numero = Nothing
        oEvento.NomeReduzido = TraduzPalavra("Comiss.")
        oEvento.Descricao = TraduzPalavra("Comissões")
        ' Comissões is a numeric credit with IncluirAuto False and no ColunaP4.
        oEvento.Tipo = TipoEvento.Credito
        oEvento.Agrupar = False
        oEvento.IncluirAuto = False
        oEvento.ColunaP4 = Nothing
        oEvento.ImportMultiplicador = Nothing
        oEvento.ImportUsoMensalista = Eventos.TipoUsoMensalista.ProporcionalHoraTrabalho
        oEvento.TipoValor = Eventos.TipoValor.Numerico
        oEvento.IgnorarCustoMensal = False

        cntEvento.IncluirEvento(oEvento)

        oEvento = New Eventos.stEvento
        oEvento.Numero = Nothing
        oEvento.NomeReduzido = TraduzPalavra("V. Trans.")
        oEvento.Descricao = TraduzPalavra("Vale Transporte")
        ' The two benefit events use the Beneficio type and no ColunaP4.
        ' InsereTributacoesFuncionariosxEventos gives them no employee taxes.
        oEvento.Tipo = TipoEvento.Beneficio
        oEvento.Agrupar = False
        oEvento.IncluirAuto = False
        oEvento.ColunaP4 = Nothing
        oEvento.ImportMultiplicador = Nothing
        oEvento.ImportUsoMensalista = Eventos.TipoUsoMensalista.ProporcionalHoraTrabalho
        oEvento.TipoValor = Eventos.TipoValor.Numerico
        oEvento.IgnorarCustoMensal = False

        cntEvento.IncluirEvento(oEvento)

        oEvento = New Eventos.stEvento
        oEvento.Numero = Nothing
        oEvento.NomeReduzido = TraduzPalavra("P. Saúde")
        oEvento.Descricao = TraduzPalavra("Plano de Saúde")
        oEvento.Tipo = TipoEvento.Beneficio
        oEvento.Agrupar = False
        oEvento.IncluirAuto = False
        oEvento.ColunaP4 = Nothing
        oEvento.ImportMultiplicador = Nothing
        oEvento.ImportUsoMensalista = Eventos.TipoUsoMensalista.ProporcionalHoraTrabalho
        oEvento.TipoValor = Eventos.TipoValor.Numerico
        oEvento.IgnorarCustoMensal = False

        cntEvento.IncluirEvento(oEvento)

    End Sub

    ''' <summary>
    ''' Inclui tributações de Funcionarios x Eventos
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InsereTributacoesFuncionariosxEventos()
        Dim cntEventos As New Eventos(Me)
        ' Looks up the ids of taxes and events by translated name, so these lookups must use the
        ' same text that InsereTributacoesFuncionariosPadroes and InsereEventosPadroes stored.
        Dim cntTribFuncs As New TributacoesFuncionarios(Me)

        ' Função cnt para retornar informações
        Dim idINSS As Integer = cntTribFuncs.RetornaId(TraduzPalavra("INSS"))
        Dim idIR As Integer = cntTribFuncs.RetornaId(TraduzPalavra("Imposto de Renda"))

        ' 1o Evento, Normais
        Dim idHoraNormais As Integer = cntEventos.RetornaID(TraduzPalavra("Horas Normais"))
        Dim idHoraFaltas As Integer = cntEventos.RetornaID(TraduzPalavra("Horas Falta"))
        Dim idHoraExtras As Integer = cntEventos.RetornaID(TraduzPalavra("Horas Extras"))
        Dim idComissoes As Integer = cntEventos.RetornaID(TraduzPalavra("Comissões"))

        ' Evento 1o, Normais
        cntEventos.ExcluirTributosFuncionarios(idHoraNormais)
        cntEventos.IncluirTributoFuncionario(idHoraNormais, idINSS)
        cntEventos.IncluirTributoFuncionario(idHoraNormais, idIR)

        ' Evento 2o, Faltas
        cntEventos.ExcluirTributosFuncionarios(idHoraFaltas)
        cntEventos.IncluirTributoFuncionario(idHoraFaltas, idINSS)
        cntEventos.IncluirTributoFuncionario(idHoraFaltas, idIR)

        ' Evento 3o, Extras
        cntEventos.ExcluirTributosFuncionarios(idHoraExtras)
        cntEventos.IncluirTributoFuncionario(idHoraExtras, idINSS)
        cntEventos.IncluirTributoFuncionario(idHoraExtras, idIR)

        ' Evento 4o, Comissões
        cntEventos.ExcluirTributosFuncionarios(idComissoes)
        cntEventos.IncluirTributoFuncionario(idComissoes, idINSS)
        cntEventos.IncluirTributoFuncionario(idComissoes, idIR)

    End Sub


    ''' <summary>
    ''' Inclui tributações de funcionaios/inss/ir padrões para todos os sistemas
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InsereTributacoesFuncionariosPadroes()
        ' Creates INSS and then Imposto de Renda, each with its bands. The INSS id must exist
        ' first, because IR lists it as a deduction.
        Dim cntTributacoes As New TributacoesFuncionarios(Me)
        Dim cntFaixas As New TributacoesFuncionariosFaixas(Me)
        Dim oTributacaoFunc As New TributacoesFuncionarios.stTributacoesFuncionarios
        Dim oFaixas As New TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas

        ' INSS
        oTributacaoFunc = New TributacoesFuncionarios.stTributacoesFuncionarios

        oTributacaoFunc.Nome = TraduzPalavra("INSS")
        oTributacaoFunc.Piso = Nothing
        ' INSS gets a ceiling of 406.09 and no floor, dependent discount or deduction list.
        oTributacaoFunc.Teto = 406.09D
        oTributacaoFunc.DescontoDependentes = Nothing

        oTributacaoFunc.TributacoesDescontos = Nothing

        ' Cadastra INSS
        If cntTributacoes.IncluirTributacaoFuncionario(oTributacaoFunc) = TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.OK Then

            oFaixas = New TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas
            ' The bands are linked by looking up the id by translated name after the insert. The
            ' band struct is reused, and each band changes only BaseAcimaDe, Aliquota and
            ' Desconto.
            oFaixas.TributacaoId = cntTributacoes.RetornaId(TraduzPalavra("INSS"))

            ' Cadastra faixas de INSS
            oFaixas.BaseAcimaDe = 0
            oFaixas.Aliquota = 8
            oFaixas.Desconto = Nothing
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

            ' INSS bands: 8 percent from 0, 9 percent above 1107.53, and 11 percent above 1845.88.
            oFaixas.BaseAcimaDe = 1107.53D
            oFaixas.Aliquota = 9
            oFaixas.Desconto = Nothing
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

            oFaixas.BaseAcimaDe = 1845.88D
            oFaixas.Aliquota = 11
            oFaixas.Desconto = Nothing
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

        End If

        ' IR
        oTributacaoFunc = New TributacoesFuncionarios.stTributacoesFuncionarios

        oTributacaoFunc.Nome = TraduzPalavra("Imposto de Renda")
        oTributacaoFunc.Piso = Nothing
        oTributacaoFunc.Teto = Nothing
        ' IR carries a 157.47 discount per dependent and no floor or ceiling.
        oTributacaoFunc.DescontoDependentes = 157.47D

        ' The array holds the INSS id read at this moment. If INSS was not stored, it holds
        ' whatever RetornaId returns for a missing name.
        oTributacaoFunc.TributacoesDescontos = {cntTributacoes.RetornaId(TraduzPalavra("INSS"))}

        ' Cadastra IR
        If cntTributacoes.IncluirTributacaoFuncionario(oTributacaoFunc) = TributacoesFuncionarios.ResultadoGravacaoTributacaoFuncionario.OK Then

            oFaixas = New TributacoesFuncionariosFaixas.stTributacoesFuncionariosFaixas
            oFaixas.TributacaoId = cntTributacoes.RetornaId(TraduzPalavra("Imposto de Renda"))

            ' Cadastra faixas de IR
            oFaixas.BaseAcimaDe = 0
            oFaixas.Aliquota = 0
            oFaixas.Desconto = Nothing
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

            ' The IR bands above 0 each carry both a rate and a fixed Desconto value. The zero
            ' band has a rate of 0 and no discount.
            oFaixas.BaseAcimaDe = 1499.16D
            oFaixas.Aliquota = 7.5D
            oFaixas.Desconto = 112.43D
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

            oFaixas.BaseAcimaDe = 2246.76D
            oFaixas.Aliquota = 15
            oFaixas.Desconto = 280.94D
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

            oFaixas.BaseAcimaDe = 3743.19D
            oFaixas.Aliquota = 27.5D
            oFaixas.Desconto = 692.78D
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

            ' The rows are stored in the order they are written here, and this band follows the
            ' 3743.19 band.
            oFaixas.BaseAcimaDe = 2995.71D
            oFaixas.Aliquota = 22.5D
            oFaixas.Desconto = 505.62D
            cntFaixas.IncluirTribucacaoFuncionarioFaixa(oFaixas)

        End If


    End Sub

    Public Sub AbreAjudaEspecifica(tela As TipoTelaAjuda)
        ' Maps a screen to a help page. For a known page, it writes a small redirect file once and
        ' then opens it with the shell. Every error is swallowed by the empty Catch.
        Dim Ajuda As String = ""

        Try

            Select Case tela

                Case TipoTelaAjuda.ConfigEspeciais
                    Ajuda = "configuraesespeciais.html"
                Case TipoTelaAjuda.CopiaDeSeguranca
                    Ajuda = "cpiadesegurana.html"
                Case TipoTelaAjuda.Usuarios
                    Ajuda = "cadastro.html"
                Case TipoTelaAjuda.LogsDeInformacoes
                    Ajuda = "logdeinformaes.html"
                Case TipoTelaAjuda.MensagensUsuarios
                    Ajuda = "mensagens.html"
                Case TipoTelaAjuda.RestricaoMenus
                    Ajuda = "restriesaosmenus.html"
                Case TipoTelaAjuda.RestricaoCadastros
                    Ajuda = "restrioaoscadastros.html"
                Case TipoTelaAjuda.AtualizacoesAutomaticas
                    Ajuda = "atualizaesautomticas.html"
                Case TipoTelaAjuda.Empresas
                    Ajuda = "empresa.html"
                Case TipoTelaAjuda.Departamentos
                    Ajuda = "departamento.html"
                Case TipoTelaAjuda.Feriados
                    Ajuda = "feriados.html"
                Case TipoTelaAjuda.Funcoes
                    Ajuda = "funes.html"
                Case TipoTelaAjuda.Bancos
                    Ajuda = "bancos.html"
                Case TipoTelaAjuda.BackupRemoto
                    Ajuda = "backupremoto.html"
                Case TipoTelaAjuda.TiposDeFotos
                    Ajuda = "tiposdefotosdecadastro.html"
                Case TipoTelaAjuda.Estruturas
                    Ajuda = "estruturas.html"
                Case TipoTelaAjuda.PerguntasAdicionais
                    Ajuda = "perguntasadicionais.html"
                Case TipoTelaAjuda.Funcionarios
                    Ajuda = "funcionrios.html"
                Case TipoTelaAjuda.HistoricoFuncionarios
                    Ajuda = "historicofuncionrios.html"
                Case TipoTelaAjuda.Tributacoes
                    Ajuda = "tributaesempresas0.html"
                Case TipoTelaAjuda.LancamentosFuturos
                    Ajuda = "lanamentosfuturos.html"
                Case TipoTelaAjuda.Eventos
                    Ajuda = "eventos.html"
                Case TipoTelaAjuda.FolhaPagamento
                    Ajuda = "folhasdepagamento.html"
                Case TipoTelaAjuda.RelatorioCustoFolha
                    Ajuda = "customensal.html"
                Case TipoTelaAjuda.RelatorioEventosFolha
                    Ajuda = "relaodeeventosporfolha.html"
                Case TipoTelaAjuda.LayoutHolerite
                    Ajuda = "layoutdeholerites.html"
                Case TipoTelaAjuda.RelatorioFuncionarios
                    Ajuda = "funcionrios0.html"
                Case TipoTelaAjuda.PlanoSaude
                    Ajuda = "planosdesaude.html"
                Case TipoTelaAjuda.RelatoriosPersonalizados
                    Ajuda = "relatorios_personalizados_cadastro.html"
                Case TipoTelaAjuda.RelatoriosPersonalizadosImpressao
                    Ajuda = "relatorios_personalizados_geracao.html"
                Case TipoTelaAjuda.ExamesMedicos
                    ' ExamesMedicos shares the help page of Funcionarios.
                    Ajuda = "funcionrios.html"
                Case TipoTelaAjuda.ImportacaoFuncionarios
                    Ajuda = "importarfuncionrios.html"
                Case TipoTelaAjuda.LayoutsPagamentos
                    Ajuda = "layoutsdeexportao.html"
                Case TipoTelaAjuda.ContasCorrentes
                    Ajuda = "contascorrentes.html"
            End Select

            ' A screen without a mapping leaves Ajuda empty, and the method returns without
            ' opening anything.
            If Ajuda = String.Empty Then
                Exit Sub
            End If

            Dim caminho As String = CaminhoApp
            ' The CaminhoApp setter already guarantees the trailing backslash. An unset CaminhoApp
            ' makes EndsWith throw, and the empty Catch hides that.
            If caminho.EndsWith("\") = False Then
                caminho += "\"
            End If

            ' The stub is named lkjs_ plus the page name inside the help subfolder. For example,
            ' Bancos becomes help\lkjs_bancos.html.
            caminho += "help\" & "lkjs_" & Ajuda

            If IO.File.Exists(caminho) = False Then
                ' The stub holds only a script that sends the browser to index.html with the page
                ' name as the query, so the help index decides what to show.
                Dim arq As New IO.StreamWriter(caminho)
                arq.WriteLine("<script type=""text/javascript"">")
                arq.WriteLine("window.location = ""index.html?" & Ajuda & """")
                arq.WriteLine("</script>")
                arq.Close()
                arq.Dispose()

                ' After writing the stub, the method waits 100 ms before opening it.
                System.Threading.Thread.Sleep(100)
            End If

            ' The path is wrapped in double quotes so that a folder with spaces is passed as one
            ' argument to the shell.
            Process.Start("""" & caminho & """")
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Métodos de Tradução"
    Public Function TraduzPalavra(xPALAVRA As String, Optional PrimeiraLetraMaiuscula As Boolean = False, Optional xCASE As Boolean = False) As String
        ' Passes both flags to the translator unchanged; this method does no case handling of its
        ' own.
        Return meuTradutor.TraduzPalavra(xPALAVRA, PrimeiraLetraMaiuscula, xCASE)
    End Function

    Public Sub TraduzTela(ByRef Form As System.Windows.Forms.Form, Optional ByRef ToolTip As System.Windows.Forms.ToolTip = Nothing, Optional PrimeiraLetraMaiuscula As Boolean = False, Optional xCASE As Boolean = False)
        ' The form and the tooltip are passed ByRef to the translator.
        meuTradutor.TraduzTela(Form, ToolTip, PrimeiraLetraMaiuscula, xCASE)
    End Sub
    Public Sub TraduzGrid(dgv As System.Windows.Forms.DataGridView, Optional PrimeiraLetraMaiuscula As Boolean = False)
        meuTradutor.TraduzGrid(dgv, PrimeiraLetraMaiuscula)
    End Sub

    Public Sub LerArquivoIdioma()
        ' The texts are written in Portuguese, so the language file and the DBA message
        ' translations are loaded only for the other languages.
        If Me.Idioma = Idiomas.Portugues Then
            Exit Sub
        End If
        ' Loads the language file for the current Idioma through the translator, which already
        ' holds the normalized CaminhoApp.
        meuTradutor.LerArquivoIdioma()

        ' Traduções Especiais
        TEXTODBA_Falha_ao_conectar_com_o_banco_de_dados = TraduzPalavra(TEXTODBA_Falha_ao_conectar_com_o_banco_de_dados)
        ' These shared DBA texts are replaced in place by their translations, so afterwards they
        ' hold the translated text rather than the Portuguese original.
        TEXTODBA_Banco_de_dados_ja_existente = TraduzPalavra(TEXTODBA_Banco_de_dados_ja_existente)

        TEXTODBA_linhas_afetadas = TraduzPalavra(TEXTODBA_linhas_afetadas)
        TEXTODBA_Comando_executado_com_exito = TraduzPalavra(TEXTODBA_Comando_executado_com_exito)
        TEXTODBA_Cancelado_pelo_usuario = TraduzPalavra(TEXTODBA_Cancelado_pelo_usuario)

        TEXTODBA_Falha_ao_inicializar_banco_de_dados = TraduzPalavra(TEXTODBA_Falha_ao_inicializar_banco_de_dados)
        TEXTODBA_Faltaram_comandos = TraduzPalavra(TEXTODBA_Faltaram_comandos)

    End Sub

#End Region

#Region "Propagandas Galnelia"

    ' tabela com as propagandas exibidas em cada tela
    Public dtPropagandas As New DataTable("ListaPropagandas")

    ' adicionar colunas à tabela
    Sub New()
        ' The field initializer has already created the table by the time this body runs. The
        ' constructor only defines the six columns and adds no rows.
        Dim cls As DataColumnCollection = dtPropagandas.Columns

        cls.Add("id", GetType(Integer))
        cls.Add("tela", GetType(Integer))
        cls.Add("texto", GetType(String))
        ' cor_rgb holds the color as one Integer value, and imagem and link are plain strings.
        cls.Add("cor_rgb", GetType(Integer))
        cls.Add("imagem", GetType(String))
        cls.Add("link", GetType(String))
    End Sub

#End Region


End Class
