Imports Galnelia.Folha
Imports System.ServiceProcess
Imports System.Threading

Public Class GerTarefas
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Shared by both worker threads and the download/upload event handlers; OnStart builds it and
    ''' OnStop sets it to Nothing after both threads have been joined.
    ''' </summary>
    Private DLLSessao As Sessao
    Private thrGER_TAREFA As Thread
    Private thrINTEGRACAO_EXTERNA As Thread
    ''' <summary>
    ''' Stop flag raised by OnStop; each worker loop checks it before doing work and once per second
    ''' while waiting, so a stop request is noticed within about a second unless a task is running.
    ''' </summary>
    Private fechando As Boolean
    ''' <summary>
    ''' Declared WithEvents so that the completion events of the asynchronous backup upload and
    ''' update download reach the handlers at the end of this class.
    ''' </summary>
    Private WithEvents objDOWNLOAD As New Download
    ''' <summary>
    ''' ID of the task that was started most recently; the completion handlers use it to record the
    ''' outcome against that task, because they receive only the result code.
    ''' </summary>
    Private _tarefaAgendadaID As Integer
    ''' <summary>
    ''' Lock shared by GravaErro and GravaLog so that the two threads and the event handlers never
    ''' append to a log file at the same time.
    ''' </summary>
    Private ReadOnly travaLog As New Object

    ''' <summary>
    ''' The fields below are written by the task thread when an update or remote backup starts. The
    ''' completion handlers read them later to send the remote usage log and to save the downloaded
    ''' version.
    ''' </summary>
    Private servico_online As ServicosOnline
    Private servico_id_download As Integer
    Private inicio_download As DateTime
    Private versao_download As String
    Private caminho_download As String

    Private servico_id_upload As Integer
    Private inicio_upload As DateTime

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If (Not (components) Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' As NOTE: If this service is SESSIONLESS, and runs ONLY ONCE per day then
        '          there is only ONE service in ServicesToRun(). This line only refers
        '          to a sessionless service because it runs in the System Account.
        '          In addition, you should add YOUR OWN CODE here to check to determine
        '          whether the run-once-a-day code has ran yet today, and if not then
        '          call the Start() Sub from this class.
        '
        '          This code MAY NOT BE PUT in the "New" constructor, or other
        '          Sub/Functions in this service

        ' Otherwise, for normal services, 1 or MANY can be placed in this array.
        ' As Multiple "separate" processes are allowed. One per service entry.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New GerTarefas()}

        ' Run blocks the process until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

#End Region

    ''' <summary>
    ''' Calls the external integration check about every ten seconds until shutdown; the wait is ten
    ''' one-second sleeps so OnStop's Join does not block for the full interval.
    ''' </summary>
    Private Sub TestaIntegracaoExterna()
        ' One integration object is created with the shared session and reused for every pass of
        ' the loop.
        Dim integracao As New IntegracaoExterna(DLLSessao)
        Do While True
            Try
                If fechando Then Exit Do
                integracao.TestaIntegracaoExterna()
                For i As Integer = 1 To 10
                    Thread.Sleep(1000)
                    If fechando Then Exit Sub
                Next
            Catch ex As Exception
                ' Errors are logged and the loop goes on, so a single failed check does not end
                ' the thread.
                GravaErro(ex)
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Startup order matters: the session must be built and the language file read before anything
    ''' calls TraduzPalavra, and the database settings must be loaded before the connection test,
    ''' the user lookup and the worker threads.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ' No codigo abaixo, aonde dizia:
            '   HKEY_CURRENT_USER\Control Panel\International
            ' agora diz:
            '   HKEY_USERS\.DEFAULT\Control Panel\International
            Dim registro_ingles As String = My.Computer.Registry.GetValue("HKEY_USERS\.DEFAULT\Control Panel\International", "sShortDate", Nothing).ToString
            ' Any lowercase m in the default profile's short-date pattern becomes M, e.g.
            ' "dd/mm/yyyy" becomes "dd/MM/yyyy"; the registry is written only when a change is
            ' needed. If the value is missing, GetValue returns Nothing and ToString throws, which
            ' lands in the Catch and stops the service.
            If registro_ingles.IndexOf("m"c) <> -1 Then
                registro_ingles = registro_ingles.Replace("m"c, "M"c)
                My.Computer.Registry.SetValue("HKEY_USERS\.DEFAULT\Control Panel\International", "sShortDate", registro_ingles)
            End If

            DLLSessao = New Sessao

            'Adiciona um backslash se não tiver para evitar erros
            DLLSessao.CaminhoApp = My.Application.Info.DirectoryPath & "\"

            'Carrega dados do idioma
            DLLSessao.LerArquivoIdioma()

            'Inseri Valores Iniciais
            DLLSessao.NomeSistema = "Comunicação online"

            ' Without the connection file the service stops right away; no thread has been started
            ' yet, so OnStop has nothing to join.
            If Not System.IO.File.Exists(DLLSessao.CaminhoApp & "conexao_db.ini") Then
                Me.Stop()
                Exit Sub
            End If

            Dim db As New ConexaoBancoDeDados(DLLSessao)
            Dim con As ConexaoBancoDeDados.stuCONFIG_BANCO = db.CarregaArquivo(DLLSessao.CaminhoApp & "conexao_db.ini")
            DLLSessao.TipoBancoDeDados = con.TipoBancoDados
            DLLSessao.ConexaoBancoDeDados = db.RetornaStringConexao(con)

            ' Throws after repeated failures, which the Catch below turns into a logged error and
            ' a stop.
            TestaConexaoBanco()

            Dim oUsuario As New Galnelia.Folha.Usuarios(DLLSessao)
            Dim stUsuario As New Galnelia.Folha.Usuarios.stuUSUARIOS
            ' The session always runs as the user with ID 1; OnStop logs out only when the loaded
            ' user has a nonzero ID.
            oUsuario.LocalizarUsuario(1, stUsuario)
            DLLSessao.DadosUsuario = stUsuario

            DLLSessao.InsereValoresIniciais()
            oUsuario.RegistraLogin(stUsuario.ID)

            ' Created before the task thread starts, because both the thread and the completion
            ' handlers use it.
            servico_online = New ServicosOnline(DLLSessao)

            thrGER_TAREFA = New Thread(AddressOf GerenciadorTarefas)
            thrGER_TAREFA.Start()

            thrINTEGRACAO_EXTERNA = New Thread(AddressOf TestaIntegracaoExterna)
            thrINTEGRACAO_EXTERNA.Start()
        Catch ex As Exception
            ' GravaErro works even when the session was never created, so failures early in
            ' startup are still written to the log.
            GravaErro(ex)
            Me.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' Raising the flag first lets both loops exit; Join then waits for each thread, which may
    ''' include a task that is still running. The session is released only after both threads have
    ''' ended, so neither thread uses it after that.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            fechando = True
            If thrGER_TAREFA IsNot Nothing Then
                thrGER_TAREFA.Join()
            End If
            thrGER_TAREFA = Nothing

            If thrINTEGRACAO_EXTERNA IsNot Nothing Then
                thrINTEGRACAO_EXTERNA.Join()
            End If
            thrINTEGRACAO_EXTERNA = Nothing

            If Not IsNothing(DLLSessao) Then
                Dim usuario As Galnelia.Folha.Usuarios.stuUSUARIOS = DLLSessao.DadosUsuario
                ' Skipped when no user was loaded, e.g. when startup failed before the user
                ' lookup.
                If usuario.ID <> 0 Then DLLSessao.FazerLogout()

                DLLSessao = Nothing
            End If
            GC.Collect()
        Catch ex As Exception
            GravaErro(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one error block (separator, time, message, inner exception or a blank line, source,
    ''' stack trace) and appends it to the error log in the application folder.
    ''' </summary>
    Private Sub GravaErro(ByVal ex As Exception)
        Dim texto As New System.Text.StringBuilder
        texto.Append("-"c, 30)
        texto.AppendLine()
        texto.AppendLine((Now).ToString)
        texto.AppendLine(ex.Message)
        If IsNothing(ex.InnerException) Then
            texto.AppendLine("")
        Else
            texto.AppendLine(ex.InnerException.ToString)
        End If
        texto.AppendLine(ex.Source)
        texto.AppendLine(ex.StackTrace)

        ' A local copy is taken so that OnStop setting the field to Nothing between the null check
        ' and the TraduzPalavra call cannot cause an exception. Before the session exists, the
        ' file name falls back to the untranslated "Erros".
        Dim sessao As Sessao = DLLSessao
        SyncLock travaLog
            Dim stWriter As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\Log-" & If(sessao Is Nothing, "Erros", sessao.TraduzPalavra("Erros")) & ".txt", True)
            stWriter.WriteLine(texto)
            stWriter.Close()
            stWriter.Dispose()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Needs a live session, because the file name is translated; it is called only from the task
    ''' thread and the completion handlers, which run after OnStart has built the session.
    ''' </summary>
    Private Sub GravaLog(ByVal texto As String)
        SyncLock travaLog
            Dim stWriter As New System.IO.StreamWriter(My.Application.Info.DirectoryPath & "\Log-" & DLLSessao.TraduzPalavra("Tarefas") & ".txt", True)
            stWriter.Write((Now).ToString())
            stWriter.Write(" - ")
            stWriter.WriteLine(texto)
            stWriter.Close()
            stWriter.Dispose()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Treats the first config read that succeeds as proof that the database can be reached; the
    ''' value read is not used. There are up to ten attempts five seconds apart, so it waits at most
    ''' 45 seconds before it rethrows the last exception.
    ''' </summary>
    Private Sub TestaConexaoBanco()
        Dim erro As String
        Dim max_tentativas As Integer = 10
        For i As Integer = 1 To max_tentativas
            Try
                erro = DLLSessao.LerConfig("Config_Especial")
                Exit Sub
            Catch ex As Exception
                ' On the last attempt the original exception is rethrown unchanged, so OnStart
                ' logs the real cause.
                If i = max_tentativas Then Throw
                Thread.Sleep(5000)
            End Try
        Next
    End Sub

    ' Grava o log de erro, e tambem deve obter as tarefas criadas para o dia, e gerar os arquivos...
    Private Sub GerenciadorTarefas()
        ' Polls every 30 seconds for tasks scheduled for today and runs those due in the current
        ' minute. A backup with remote copy or an automatic update only starts an asynchronous
        ' transfer here; the matching objDOWNLOAD handler records the final result.
        Dim sb As New System.Text.StringBuilder
        Dim tabela As DataTable
        Dim c As Integer
        Dim texto_erro As String

        Dim consultas As New Consultas(DLLSessao)
        Dim agenda_tarefas As New AgendaTarefas(DLLSessao)
        Dim stAVISO As New AgendaTarefas.stuAVISOTAREFA
        ' Stays True for tasks that finish in this pass. It is set to False when an upload or
        ' download has been started, so the last-run record is left to the completion handler.
        Dim executadaCorretamente As Boolean = True

        Do While True
            Try
                If fechando Then Exit Do

                '-----------------------------------------------------------------------------------------------
                ' Antes de buscar as tarefas do dia, e necessario verificar se houve alteracao nas tarefas
                ' agendadas nesse momento, afinal podemos incluir uma tarefa no dia, pressionar F5 e ele ja 
                ' devera ter processado.
                '-----------------------------------------------------------------------------------------------
                tabela = agenda_tarefas.RetornaTarefasAgendadas(Now.Date)

                For c = 0 To tabela.Rows.Count - 1
                    Dim executar As Boolean = False
                    ' All three kinds compare the "hora" column with the current time as text, so
                    ' it must hold exactly HH:mm, e.g. "08:05"; "8:05" never matches. Weekly tasks
                    ' also need the weekday of "data", and monthly tasks its day of month, so a
                    ' monthly task dated the 31st matches only in months that have a 31st.
                    Select Case CType(tabela.Rows(c).Item("tipo_momento"), Integer)
                        Case AgendaTarefas.TipoMomento.Diaria
                            executar = Now.ToString("HH:mm") = CType(tabela.Rows(c).Item("hora"), String)
                        Case AgendaTarefas.TipoMomento.Semanal
                            If Now.DayOfWeek = CType(tabela.Rows(c).Item("data"), Date).DayOfWeek Then
                                executar = Now.ToString("HH:mm") = CType(tabela.Rows(c).Item("hora"), String)
                            End If
                        Case AgendaTarefas.TipoMomento.Mensal
                            If Now.Day = CType(tabela.Rows(c).Item("data"), Date).Day Then
                                executar = Now.ToString("HH:mm") = CType(tabela.Rows(c).Item("hora"), String)
                            End If
                    End Select

                    ' Because the loop polls every 30 seconds, a task's minute can match twice;
                    ' comparing the last-run date with today keeps it from running again on a day
                    ' it already ran. A task that has never run (DBNull) relies on the time match
                    ' alone.
                    If Not IsDBNull(tabela.Rows(c).Item("ultima_execucao")) Then
                        executar = executar And CType(tabela.Rows(c).Item("ultima_execucao"), DateTime).ToString("dd/MM/yyyy") <> Now.ToString("dd/MM/yyyy")
                    End If

                    If executar Then
                        stAVISO.ID = CType(tabela.Rows(c).Item("ID"), Integer)
                        stAVISO.ResultadoExecucao = "OK" ' Se não tiver possibilidade de verificação, mostra essa mensagem no aviso...
                        executadaCorretamente = True
                        ' Stored so the completion handlers can later report on this task.
                        _tarefaAgendadaID = stAVISO.ID
                        stAVISO.UltimaAtualizacao = Now
                        GravaLog(DLLSessao.TraduzPalavra("Iniciando tarefa"))

                        ' The "obs" column is passed to ExecutaBackup, and texto_erro is later
                        ' used as the local file for the remote upload. An empty result string
                        ' means the local backup succeeded.
                        If CType(tabela.Rows(c).Item("tipo_tarefa"), Integer) = AgendaTarefas.TipoTarefa.Backup Then
                            'BACKUP
                            If tabela.Rows(c).Item("obs") IsNot DBNull.Value Then
                                texto_erro = tabela.Rows(c).Item("obs").ToString
                            Else
                                texto_erro = ""
                            End If
                            Dim erro As String = DLLSessao.ExecutaBackup(texto_erro)
                            If erro.Length = 0 Then
                                GravaLog(DLLSessao.TraduzPalavra("Backup gerado com êxito"))
                            Else
                                stAVISO.ResultadoExecucao = DLLSessao.TraduzPalavra("Erro ao gerar backup") & ": " & erro
                                GravaLog(stAVISO.ResultadoExecucao)
                            End If

                            ' The remote copy needs all three: a successful local backup, the
                            ' config value exactly "True", and the row's backup_remoto flag. A
                            ' DBNull in backup_remoto makes CBool throw, which ends this pass in
                            ' the outer Catch.
                            If erro.Length = 0 AndAlso DLLSessao.LerConfig("HabilitaBacRemoto") = "True" AndAlso CBool(tabela.Rows(c).Item("backup_remoto")) Then
                                GravaLog(DLLSessao.TraduzPalavra("Inicia backup remoto"))

                                Dim cnpj_codigo As String = String.Empty
                                Dim limite_mb_contrato As Integer = 0
                                Dim host_contrato As String = String.Empty
                                Dim usuario_contrato As String = String.Empty
                                Dim senha_contrato As String = String.Empty

                                ' The CNPJ comes from the company with ID 1 and stays empty if
                                ' there is none; the remote check decides what an empty value
                                ' means.
                                Using dt As DataTable = consultas.RetornaTabela("select cnpj from empresas where id = 1")
                                    If dt.Rows.Count > 0 Then
                                        cnpj_codigo = dt.Rows(0).Item("cnpj").ToString
                                    End If
                                End Using

                                ' Every non-OK result puts a translated message into erro. On OK,
                                ' the service ID, limit, host and credential variables passed here
                                ' are used to start the upload.
                                Select Case servico_online.VerificaBackupRemoto(cnpj_codigo, servico_id_upload, limite_mb_contrato, host_contrato, usuario_contrato, senha_contrato)
                                    Case ServicosOnline.ResultadoVerificacaoBackupRemoto.ErroAutenticacao
                                        erro = DLLSessao.TraduzPalavra("Houve uma falha na autenticação com o servidor.")
                                    Case ServicosOnline.ResultadoVerificacaoBackupRemoto.EmpresaNaoEncontrada
                                        erro = DLLSessao.TraduzPalavra("O sistema não conseguiu localizar o contrato do serviço para a empresa.") & " " & DLLSessao.TraduzPalavra("Entre em contato com seu revendedor para maiores informações.")
                                    Case ServicosOnline.ResultadoVerificacaoBackupRemoto.ErroRede
                                        erro = DLLSessao.TraduzPalavra("Não foi possível consultar o estado do serviço. Verifique sua conexão com a internet.")
                                    Case ServicosOnline.ResultadoVerificacaoBackupRemoto.FaltaConfigFTP
                                        erro = DLLSessao.TraduzPalavra("Não foi possível localizar as configurações do servidor FTP.")
                                    Case ServicosOnline.ResultadoVerificacaoBackupRemoto.ValidadeExcedida
                                        erro = DLLSessao.TraduzPalavra("A validade do contrato do serviço para a empresa foi excedida.") & " " & DLLSessao.TraduzPalavra("Entre em contato com seu revendedor para maiores informações.")
                                    Case ServicosOnline.ResultadoVerificacaoBackupRemoto.OK
                                        executadaCorretamente = False
                                        inicio_upload = Now

                                        ' The file name of the local backup is appended to the
                                        ' contract host, e.g. "C:\bk\copia.bak" adds "copia.bak".
                                        ' A path with no backslash, or with one only at index 0,
                                        ' leaves the host unchanged.
                                        Dim pos As Integer = texto_erro.LastIndexOf("\"c)
                                        If pos > 0 Then
                                            host_contrato &= texto_erro.Substring(pos + 1)
                                        End If

                                        Dim acao_limite_esgotado_upload As Download.TipoAcaoLmiteEsgotado
                                        ' A config value of "1" selects deleting old remote files
                                        ' when space runs out, or overwriting an existing remote
                                        ' file; any other value cancels the upload in either case.
                                        If DLLSessao.LerConfig("BacRemotoSemEspaco") = "1" Then
                                            acao_limite_esgotado_upload = Download.TipoAcaoLmiteEsgotado.Apagar
                                        Else
                                            acao_limite_esgotado_upload = Download.TipoAcaoLmiteEsgotado.Cancelar
                                        End If

                                        Dim acao_arquivo_existe_upload As Download.TipoAcaoArquivoExiste
                                        If DLLSessao.LerConfig("BacRemotoArquivoExiste") = "1" Then
                                            acao_arquivo_existe_upload = Download.TipoAcaoArquivoExiste.Sobrescrever
                                        Else
                                            acao_arquivo_existe_upload = Download.TipoAcaoArquivoExiste.Cancelar
                                        End If

                                        objDOWNLOAD.InformaCredenciais = New System.Net.NetworkCredential(usuario_contrato, senha_contrato)
                                        ' Returns before the transfer ends; the result arrives
                                        ' through objDOWNLOAD_TerminouTodoUpload, which uses
                                        ' inicio_upload and servico_id_upload from this pass.
                                        objDOWNLOAD.IniciaUpload(host_contrato, texto_erro, limite_mb_contrato, acao_limite_esgotado_upload, acao_arquivo_existe_upload)
                                End Select

                                'Uso a mesma variavel de erro
                                If erro.Length > 0 Then
                                    stAVISO.ResultadoExecucao = DLLSessao.TraduzPalavra("Backup remoto com erro") & ": " & erro
                                    GravaLog(stAVISO.ResultadoExecucao)
                                End If
                            End If
                            ' erro is reused by the remote step, so both a local failure and any
                            ' remote-check failure set the BackupErro flag.
                            If erro.Length > 0 Then DLLSessao.SalvarConfig("BackupErro", "True")

                        ElseIf CType(tabela.Rows(c).Item("tipo_tarefa"), Integer) = AgendaTarefas.TipoTarefa.AtualizacaoAutomatica Then
                            ' ATUALIZAÇÃO AUTOMÁTICA
                            If DLLSessao.LerConfig("HabilitaAtAuto") = "True" Then
                                GravaLog(DLLSessao.TraduzPalavra("Inicia atualização automática"))

                                Dim cnpj_cliente As String = String.Empty
                                Dim erro_download As String = String.Empty
                                Dim ver_download As String = String.Empty

                                ' The installed program's major, minor and build parts are sent to
                                ' the online service before the update check, which then compares
                                ' them with the latest version.
                                Dim info_miniFolha As FileVersionInfo = FileVersionInfo.GetVersionInfo(My.Application.Info.DirectoryPath & "\MiniFolhaNet.exe")

                                ' The CNPJ comes from the first company in ID order, or stays
                                ' empty when there are no companies.
                                Using dt As DataTable = consultas.RetornaTabela("select cnpj from empresas order by id", 1)
                                    If dt.Rows.Count > 0 Then
                                        cnpj_cliente = dt.Rows(0).Item("cnpj").ToString
                                    End If
                                End Using

                                servico_online.InformaVersao(info_miniFolha.ProductMajorPart.ToString, info_miniFolha.ProductMinorPart.ToString, info_miniFolha.ProductBuildPart.ToString)

                                ' On Ok, versao_download and ver_download are used to build the
                                ' local file name and start the download. SemAtualizacaoDisponivel
                                ' is logged as a message but needs no download.
                                Select Case servico_online.VerificaAtualizacaoAutomatica(cnpj_cliente, servico_id_download, versao_download, ver_download)
                                    Case ServicosOnline.ResultadoVerificacaoAtualizacaoAutomatica.ErroAutenticacao
                                        erro_download = DLLSessao.TraduzPalavra("Houve uma falha na autenticação com o servidor.")
                                    Case ServicosOnline.ResultadoVerificacaoAtualizacaoAutomatica.ErroRede
                                        erro_download = DLLSessao.TraduzPalavra("Não foi possível consultar o estado do serviço. Verifique sua conexão com a internet.")
                                    Case ServicosOnline.ResultadoVerificacaoAtualizacaoAutomatica.EmpresaNaoEncontrada
                                        erro_download = DLLSessao.TraduzPalavra("O sistema não conseguiu localizar o contrato do serviço para a empresa.") & " " & DLLSessao.TraduzPalavra("Entre em contato com seu revendedor para maiores informações.")
                                    Case ServicosOnline.ResultadoVerificacaoAtualizacaoAutomatica.ValidadeExcedida
                                        erro_download = DLLSessao.TraduzPalavra("A validade do contrato do serviço para a empresa foi excedida.") & " " & DLLSessao.TraduzPalavra("Entre em contato com seu revendedor para maiores informações.")
                                    Case ServicosOnline.ResultadoVerificacaoAtualizacaoAutomatica.SemAtualizacaoDisponivel
                                        erro_download = DLLSessao.TraduzPalavra("Você já possui a última versão do sistema.")
                                    Case ServicosOnline.ResultadoVerificacaoAtualizacaoAutomatica.Ok
                                        ' The version text becomes part of the file name, so a
                                        ' value with characters that are not allowed in file names
                                        ' is rejected here rather than passed to the file system.
                                        If versao_download IsNot Nothing AndAlso versao_download.IndexOfAny(IO.Path.GetInvalidFileNameChars()) <> -1 Then
                                            erro_download = DLLSessao.TraduzPalavra("Atualização automática - Erro ao executar")
                                        Else
                                            executadaCorretamente = False
                                            erro_download = ""
                                            inicio_download = Now

                                            caminho_download = My.Application.Info.DirectoryPath & "\Atualizacoes\"
                                            If Not IO.Directory.Exists(caminho_download) Then
                                                IO.Directory.CreateDirectory(caminho_download)
                                            End If

                                            ' For a version "2.1.0" this gives
                                            ' "...\Atualizacoes\at-MiniFolhaNet_2.1.0.exe"; the
                                            ' handler saves this path as UltCaminhoVersaoBaixada
                                            ' when the download succeeds.
                                            caminho_download &= "at-MiniFolhaNet_" & versao_download & ".exe"

                                            ' Runs asynchronously;
                                            ' objDOWNLOAD_TerminouTodoDownload logs the outcome
                                            ' and records the last run of this task.
                                            objDOWNLOAD.IniciaDownload(ver_download, caminho_download)
                                        End If
                                End Select

                                If Not String.IsNullOrEmpty(erro_download) Then
                                    stAVISO.ResultadoExecucao = DLLSessao.TraduzPalavra("Retorno") & ": " & erro_download
                                    GravaLog(stAVISO.ResultadoExecucao)
                                End If

                                GravaLog(DLLSessao.TraduzPalavra("Fim atualização automática."))
                            End If
                        ElseIf CType(tabela.Rows(c).Item("tipo_tarefa"), Integer) = AgendaTarefas.TipoTarefa.ImportarPessoas Then
                            ' Importar Pessoas
                            Dim importacao As New ImportacaoFuncionarios(DLLSessao)
                            Dim funcao As New Funcionarios(DLLSessao)
                            Dim funcionario As New Funcionarios.stuFuncionario
                            Dim resposta As RespostaImportacaoFuncionario

                            texto_erro = ""
                            ' Imports from the file named in the ImpPesArquivo setting. A response
                            ' not listed below leaves texto_erro empty, so the log line ends right
                            ' after the colon.
                            resposta = importacao.ImportarArquivo(DLLSessao.LerConfig("ImpPesArquivo"))
                            Select Case resposta.Resposta
                                Case ImportacaoFuncionarios.TipoResposta.OK
                                    texto_erro = DLLSessao.TraduzPalavra("Importação concluída com êxito")
                                Case ImportacaoFuncionarios.TipoResposta.ArquivoNaoEncontrado
                                    texto_erro = DLLSessao.TraduzPalavra("Arquivo de importação não encontrado.")
                                Case ImportacaoFuncionarios.TipoResposta.ErroAoAbrirArquivo
                                    texto_erro = DLLSessao.TraduzPalavra("Erro ao abrir arquivo de importação. Verifique se o usuário tem permissão de leitura  ou se o arquivo está sendo usado por outro usuário")
                                Case ImportacaoFuncionarios.TipoResposta.ImportacaoCancelada
                                    texto_erro = DLLSessao.TraduzPalavra("Importação foi cancelada")
                            End Select

                            GravaLog(DLLSessao.TraduzPalavra("Importar pessoas") & ": " & texto_erro)
                        End If

                        ' The automatic update is skipped here because its completion handler
                        ' writes its own end-of-task line.
                        If Not CType(tabela.Rows(c).Item("tipo_tarefa"), Integer) = AgendaTarefas.TipoTarefa.AtualizacaoAutomatica Then
                            GravaLog(DLLSessao.TraduzPalavra("Fim da tarefa"))
                        End If
                    End If

                    ' Agendando a data da próxima execução da tarefa
                    If executadaCorretamente Then agenda_tarefas.AtualizaUltimaExecucao(stAVISO)
                Next
                ' Freed only when the pass completes; an exception goes to the Catch and leaves
                ' the table for the next pass to replace.
                tabela.Dispose()
            Catch ex As Exception
                ' Records the failure as the task's result and writes a log entry, using the
                ' stAVISO values from the last task started. The inner Catch ignores any failure
                ' there, such as a broken session or database, so GravaErro below still runs.
                Try
                    stAVISO.ResultadoExecucao = DLLSessao.TraduzPalavra("Houve um erro inesperado") & ": " & ex.Message
                    agenda_tarefas.AtualizaUltimaExecucao(stAVISO)
                    GravaLog(DLLSessao.TraduzPalavra("Houve um erro inesperado"))
                    GravaLog("Fim da tarefa")
                Catch
                End Try
                GravaErro(ex)
            End Try

            ' Thirty one-second sleeps give the 30-second polling interval and let OnStop end the
            ' thread within about a second.
            For i As Integer = 1 To 30
                Thread.Sleep(1000)
                If fechando Then Exit Sub
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Completes an automatic update task: logs the download result, sends it to the remote usage
    ''' log with the start time and service ID saved when the download began, and records the last
    ''' run of the task in _tarefaAgendadaID.
    ''' </summary>
    Private Sub objDOWNLOAD_TerminouTodoDownload(ByVal e As Galnelia.Folha.Download.RespostaDownloadArquivo) Handles objDOWNLOAD.TerminouTodoDownload
        Dim agenda_tarefas As New AgendaTarefas(DLLSessao)
        Dim stAVISO As New AgendaTarefas.stuAVISOTAREFA
        Dim texto_log As String = String.Empty

        stAVISO.Lido = False
        stAVISO.ResultadoExecucao = "OK"
        stAVISO.ID = _tarefaAgendadaID
        stAVISO.UltimaAtualizacao = Now

        Select Case e
            Case Download.RespostaDownloadArquivo.ArquivoInvalido
                texto_log = DLLSessao.TraduzPalavra("Atualização automática - Falha ao conectar servidor")
            Case Download.RespostaDownloadArquivo.Cancelado
                texto_log = DLLSessao.TraduzPalavra("Atualização automática - Cancelada pelo usuário")
            Case Download.RespostaDownloadArquivo.FalhaTerminouTodos
                texto_log = DLLSessao.TraduzPalavra("Atualização automática - Erro ao executar")
                GravaErro(objDOWNLOAD.UltimoErro)
            Case Download.RespostaDownloadArquivo.Ok
                texto_log = DLLSessao.TraduzPalavra("Atualização automática - OK")
                ' The version and local path saved by the task thread when it started the download
                ' are stored as settings only on success.
                DLLSessao.SalvarConfig("UltVersaoBaixada", versao_download)
                DLLSessao.SalvarConfig("UltCaminhoVersaoBaixada", caminho_download)
            Case Download.RespostaDownloadArquivo.ArquivoAtualizado
                texto_log = DLLSessao.TraduzPalavra("Atualização automática - Atualização já baixada")
        End Select

        ' An unhandled result code leaves texto_log empty, so nothing is logged locally or
        ' remotely.
        If Not String.IsNullOrEmpty(texto_log) Then
            GravaLog(texto_log)

            ' If the remote log fails, texto_log is replaced by that failure message. A successful
            ' download then shows the remote-log error as its result instead of "OK".
            Select Case servico_online.SalvarLog(servico_id_download, inicio_download, Now, texto_log, ServicosOnline.TipoServicoOnline.AtualizacaoAutomatica)
                Case ServicosOnline.ResultadoSalvarLogRemoto.ErroAutenticacao
                    texto_log = DLLSessao.TraduzPalavra("Não foi possível salvar o log remoto da utilização do serviço devido à um erro na autenticação com o servidor.")
                    GravaErro(New Exception(texto_log))
                Case ServicosOnline.ResultadoSalvarLogRemoto.ErroRede
                    texto_log = DLLSessao.TraduzPalavra("Não foi possível conectar ao servidor para salvar o log remoto da utilização do serviço. Verifique sua conexão com a internet.")
                    GravaErro(New Exception(texto_log))
            End Select
        End If

        ' The result stays "OK" only when texto_log is still the translated success text. An empty
        ' texto_log from an unhandled code also differs from it, so the result becomes an empty
        ' string.
        If Not texto_log = DLLSessao.TraduzPalavra("Atualização automática - OK") Then
            stAVISO.ResultadoExecucao = texto_log
        End If

        agenda_tarefas.AtualizaUltimaExecucao(stAVISO)
        GravaLog(DLLSessao.TraduzPalavra("Fim da tarefa (Atualização automática)"))
    End Sub

    ''' <summary>
    ''' Completes a remote backup task with the same steps as the download handler. Any result other
    ''' than Ok also sets the BackupErro setting and shows the message as the task result.
    ''' </summary>
    Private Sub objDOWNLOAD_TerminouTodoUpload(ByVal e As Galnelia.Folha.Download.RespostaUploadArquivo) Handles objDOWNLOAD.TerminouTodoUpload
        Dim texto_log As String = String.Empty
        Dim executarHTML As Boolean = True

        Dim agenda_tarefas As New AgendaTarefas(DLLSessao)
        Dim stAVISO As New AgendaTarefas.stuAVISOTAREFA
        stAVISO.Lido = False
        stAVISO.ResultadoExecucao = "OK"
        stAVISO.ID = _tarefaAgendadaID
        stAVISO.UltimaAtualizacao = Now


        Select Case e
            Case Download.RespostaUploadArquivo.Ok
                texto_log = DLLSessao.TraduzPalavra("Backup Remoto - OK")
                executarHTML = False
            Case Download.RespostaUploadArquivo.Cancelado
                texto_log = DLLSessao.TraduzPalavra("Backup Remoto - Cancelado pelo usuário")
            Case Download.RespostaUploadArquivo.ArquivoInvalido
                texto_log = DLLSessao.TraduzPalavra("Backup Remoto - Arquivo Local Inválido")
            Case Download.RespostaUploadArquivo.LimiteEsgotado
                texto_log = DLLSessao.TraduzPalavra("Backup Remoto - Limite Esgotado")
            Case Download.RespostaUploadArquivo.FalhaApagarArquivos
                texto_log = DLLSessao.TraduzPalavra("Backup Remoto - Falha Apagar Arquivos Antigos")
            Case Download.RespostaUploadArquivo.FalhaConectarFTP
                texto_log = DLLSessao.TraduzPalavra("Backup Remoto - Falha Conectar Servidor")
            Case Download.RespostaUploadArquivo.FalhaTerminouTodos
                texto_log = DLLSessao.TraduzPalavra("Backup Remoto - Erro ao executar")
                GravaErro(objDOWNLOAD.UltimoErro)
        End Select

        ' Written even when texto_log is empty because the result code matched no case.
        GravaLog(texto_log)

        Select Case servico_online.SalvarLog(servico_id_upload, inicio_upload, Now, texto_log, ServicosOnline.TipoServicoOnline.BackupRemoto)
            Case ServicosOnline.ResultadoSalvarLogRemoto.ErroAutenticacao
                texto_log = DLLSessao.TraduzPalavra("Não foi possível salvar o log remoto da utilização do serviço devido à um erro na autenticação com o servidor.")
                GravaErro(New Exception(texto_log))
            Case ServicosOnline.ResultadoSalvarLogRemoto.ErroRede
                texto_log = DLLSessao.TraduzPalavra("Não foi possível conectar ao servidor para salvar o log remoto da utilização do serviço. Verifique sua conexão com a internet.")
                GravaErro(New Exception(texto_log))
        End Select

        ' executarHTML is False only for Ok, so a remote-log failure after a successful upload
        ' changes texto_log but leaves the result as "OK".
        If executarHTML Then
            DLLSessao.SalvarConfig("BackupErro", "True")
            stAVISO.ResultadoExecucao = texto_log
        End If

        agenda_tarefas.AtualizaUltimaExecucao(stAVISO)
    End Sub
End Class
