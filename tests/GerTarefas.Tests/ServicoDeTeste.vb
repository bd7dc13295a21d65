Imports System.IO
Imports System.Threading
Imports Galnelia.Folha

''' <summary>
''' O serviço GerTarefas iniciado e parado pelo seu próprio OnStart/OnStop, como o mono-service faz,
''' sobre um banco novo cujo conexao_db.ini (com o nbackup desta máquina) fica na pasta do serviço.
''' </summary>
Public Class ServicoDeTeste
    Inherits Galnelia.MiniFolhaNetGerTarefas.GerTarefas

    Public ReadOnly Sessao As Sessao
    Public ReadOnly Pasta As String = New ApplicationServices.ApplicationBase().Info.DirectoryPath & "/"

    Public Sub New()
        Sessao = Galnelia.Testes.BancoDeTeste.NovaSessao()
        Dim cb As New ConexaoBancoDeDados(Sessao)
        Dim cfg = cb.CarregaArquivo(Sessao.CaminhoApp & "conexao_db.ini")
        cfg.CaminhoNBackup = "/usr/bin/nbackup"
        cb.SalvaArquivo(cfg, Pasta & "conexao_db.ini")
        File.Delete(Pasta & "Log-Tarefas.txt")
        ' A empresa 1, cujo CNPJ é o do contrato nos dados do substituto dos serviços online
        Dim r = New Empresas(Sessao).IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Empresa Teste", .CNPJ = "11.222.333/0001-81", .TributacaoID = 1})
        If r <> Empresas.ResultadoGravacaoEmpresa.OK Then Throw New InvalidOperationException(r.ToString)
    End Sub

    ''' <summary>A hora "HH:mm" de agora, que não vira antes da primeira volta do agendador.</summary>
    Public Shared Function Agora() As String
        If Now.Second > 30 Then Thread.Sleep((62 - Now.Second) * 1000)
        Return Now.ToString("HH:mm")
    End Function

    Public Sub Agendar(tipo As AgendaTarefas.TipoTarefa, momento As AgendaTarefas.TipoMomento, data As Date, hora As String,
                       Optional obs As String = "", Optional ultima As Date = Nothing, Optional remoto As Boolean = False)
        Call New AgendaTarefas(Sessao).IncluirAgenda(New AgendaTarefas.stuAGENDA With {.TipoTarefa = tipo, .TipoMomento = momento,
            .Data = data, .Hora = hora, .Obs = obs, .UltimaExecucao = ultima, .BackupRemoto = remoto})
    End Sub

    ''' <summary>Inicia, espera a condição (até 60 s) e para; devolve a condição.</summary>
    Public Function Rodar(condicao As Func(Of Boolean)) As Boolean
        OnStart(New String() {})
        Try
            For i = 1 To 120
                If condicao() Then Return True
                Thread.Sleep(500)
            Next
            Return False
        Finally
            OnStop()
        End Try
    End Function

    Public Function Tabela(sql As String) As DataTable
        Return New Consultas(Sessao).RetornaTabela(sql)
    End Function

    Public Function LogTarefas() As String
        Dim arq = Pasta & "Log-Tarefas.txt"
        Return If(File.Exists(arq), File.ReadAllText(arq), "")
    End Function

    Public Shared Function NovaPasta() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "svc_" & Guid.NewGuid.ToString("N"))).FullName
    End Function
End Class
