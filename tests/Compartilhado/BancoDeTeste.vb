Imports System.IO
Imports Galnelia.Folha

Namespace Global.Galnelia.Testes

    ''' <summary>
    ''' Banco Firebird novo em /tmp, criado pelos scripts do configurador, e uma Sessao iniciada
    ''' como o serviço faz (GerTarefas.OnStart).
    ''' </summary>
    Public Module BancoDeTeste

        ' conexao_db.ini is shared by the test classes of a project, which xunit runs in parallel.
        Private ReadOnly trava As New Object

        Public Function NovaSessao() As Sessao
            Dim s As New Sessao
            s.CaminhoApp = AppDomain.CurrentDomain.BaseDirectory
            s.LerArquivoIdioma()

            Dim cb As New ConexaoBancoDeDados(s)
            Dim cfg As New ConexaoBancoDeDados.stuCONFIG_BANCO With {
                .TipoBancoDados = TiposBancoDeDados.FirebirdServer, .NomeServidor = "localhost",
                .Usuario = "SYSDBA", .Senha = "masterkey",
                .NomeBanco = Path.Combine(Path.GetTempPath(), "galnelia_" & Guid.NewGuid().ToString("N") & ".fdb")}
            SyncLock trava
                cb.SalvaArquivo(cfg, s.CaminhoApp & "conexao_db.ini")
                cfg = cb.CarregaArquivo(s.CaminhoApp & "conexao_db.ini")
            End SyncLock
            s.TipoBancoDeDados = cfg.TipoBancoDados
            s.ConexaoBancoDeDados = cb.RetornaStringConexao(cfg)

            ExecutaScript(s, "1 - criacao FIREBIRD.sql", cfg.NomeBanco)
            ExecutaScript(s, "2 - atualiza FIREBIRD.sql", cfg.NomeBanco)

            Dim u As New Usuarios(s), st As New Usuarios.stuUSUARIOS
            u.LocalizarUsuario(1, st)
            s.DadosUsuario = st
            s.InsereValoresIniciais()
            u.RegistraLogin(st.ID)
            Return s
        End Function

        ''' <summary>
        ''' Roda um script de scripts\Firebird como o frmEXEC_SCRIPT; um comando com erro faz falhar.
        ''' </summary>
        Public Sub ExecutaScript(s As Sessao, arquivo As String, nomeBanco As String)
            Dim erros As New List(Of String)
            Dim c As New Consultas(s, False)
            AddHandler c.Mensagem, Sub(comando, descricao, erro) If erro Then erros.Add(comando & ": " & descricao)
            c.ExecutaScripts(File.ReadAllText(s.CaminhoApp & "scripts\Firebird\" & arquivo), nomeBanco)
            If erros.Count > 0 Then Throw New InvalidOperationException(String.Join(vbLf, erros))
        End Sub

    End Module

End Namespace
