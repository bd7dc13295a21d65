Imports System.ComponentModel
Imports Galnelia.DBA

''' <summary>
''' Tarefas agendadas (tabela agenda_tarefas), executadas pelo serviço de gerenciamento de tarefas.
''' </summary>
Public Class AgendaTarefas

    ''' <summary>
    ''' Stored as numbers in tipo_tarefa through CInt in IncluirAgenda, so existing values must keep
    ''' their numbers. The Description attributes hold the display texts.
    ''' </summary>
    Public Enum TipoTarefa As Byte
        <Description("Importar pessoas")> ImportarPessoas = 0
        <Description("Cópia de segurança")> Backup = 1
        <Description("Atualização automática")> AtualizacaoAutomatica = 4
    End Enum

    Public Enum TipoMomento As Byte
        <Description("Diariamente")> Diaria = 0
        <Description("Semanalmente")> Semanal = 1
        <Description("Mensalmente")> Mensal = 2
    End Enum

    ''' <summary>
    ''' Each field is written to a column of the same meaning by IncluirAgenda. Hora is kept as
    ''' text, not as part of Data.
    ''' </summary>
    Public Structure stuAGENDA
        Dim TipoTarefa As AgendaTarefas.TipoTarefa
        Dim TipoMomento As AgendaTarefas.TipoMomento
        Dim Data As Date
        Dim Hora As String
        Dim Obs As String
        Dim UltimaExecucao As Date
        Dim Lido As Boolean
        Dim Resultado As String
        Dim BackupRemoto As Boolean
    End Structure

    ''' <summary>
    ''' The result of one run of the task with this ID, written back by AtualizaUltimaExecucao.
    ''' </summary>
    Public Structure stuAVISOTAREFA
        Dim ID As Integer
        Dim ResultadoExecucao As String
        Dim UltimaAtualizacao As DateTime
        Dim Lido As Boolean
    End Structure

    Private _sessao As Sessao

    Public Sub New(sessao As Sessao)
        _sessao = sessao
    End Sub

    ''' <summary>
    ''' Tarefas que já começaram até o dia (data vazia ou anterior); quem chama confere momento,
    ''' hora e última execução.
    ''' </summary>
    Public Function RetornaTarefasAgendadas(dia As Date) As DataTable
        ' Each method opens its own connection from the session. The class keeps no state besides
        ' _sessao.
        Dim db As IDBConnection = Cria_Database(_sessao)
        db.PreparaSelectComando("select id, tipo_tarefa, tipo_momento, data, hora, obs, ultima_execucao, backup_remoto " &
                                "from agenda_tarefas where data is null or data <= @dia", 0)
        ' dia.Date drops the time of day, so tasks are compared against midnight of that day.
        db.Insere_Parametro("@dia", dia.Date, TiposCampos.Data)
        Return db.RetornaSelectComando()
    End Function

    ''' <summary>
    ''' Grava o resultado da execução com a hora do aviso (UltimaAtualizacao, não a hora atual).
    ''' </summary>
    Public Sub AtualizaUltimaExecucao(aviso As stuAVISOTAREFA)
        Dim db As IDBConnection = Cria_Database(_sessao)
        db.Inicia_Update("agenda_tarefas")
        db.Insere_Campo("ultima_execucao", aviso.UltimaAtualizacao, TiposCampos.DataHora)
        db.Insere_Campo("resultado_execucao", aviso.ResultadoExecucao, TiposCampos.Texto)
        db.Insere_Campo("lido", aviso.Lido, TiposCampos.Booleano)
        ' The WHERE on id limits the update to the task the notice belongs to.
        db.Insere_Where("id", aviso.ID, TiposCampos.Inteiro, "=")
        db.Atualiza()
    End Sub

    Public Sub IncluirAgenda(dados As stuAGENDA)
        Dim db As IDBConnection = Cria_Database(_sessao)
        db.Inicia_Insert("agenda_tarefas")
        ' Both enums are stored as their Integer values.
        db.Insere_Campo("tipo_tarefa", CInt(dados.TipoTarefa), TiposCampos.Inteiro)
        db.Insere_Campo("tipo_momento", CInt(dados.TipoMomento), TiposCampos.Inteiro)
        db.Insere_Campo("data", dados.Data, TiposCampos.Data)
        db.Insere_Campo("hora", dados.Hora, TiposCampos.Texto)
        db.Insere_Campo("obs", dados.Obs, TiposCampos.Texto)
        db.Insere_Campo("ultima_execucao", dados.UltimaExecucao, TiposCampos.DataHora)
        db.Insere_Campo("lido", dados.Lido, TiposCampos.Booleano)
        db.Insere_Campo("resultado_execucao", dados.Resultado, TiposCampos.Texto)
        db.Insere_Campo("backup_remoto", dados.BackupRemoto, TiposCampos.Booleano)
        db.Atualiza()
    End Sub

End Class
