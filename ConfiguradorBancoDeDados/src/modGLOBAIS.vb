Imports System.Configuration

''' <summary>
''' Variáveis e funções globais do configurador. Não se chama modPUBLICO para que
''' modPUBLICO.Cria_Database continue chegando ao Galnelia.Folha.
''' </summary>
Public Module modGLOBAIS

    Public Sessao As Galnelia.Folha.Sessao
    ''' <summary>Pasta do programa, terminada em "\".</summary>
    Public caminhoApp As String

    ''' <summary>Inicia a sessão global; roda antes de qualquer tela.</summary>
    Public Sub IniciaSessao()
        Sessao = New Galnelia.Folha.Sessao
        Sessao.CaminhoApp = Application.StartupPath & "\"
        caminhoApp = Sessao.CaminhoApp
        Sessao.LerArquivoIdioma()
    End Sub

    Public Function NomeBancoPadrao() As String
        If EhSistemaPersonalizado() Then Return "SistemaDeMiniFolha"
        Return "Galnelia" & Sessao.TraduzPalavra("MiniFolhaNet")
    End Function

    ''' <summary>Versão personalizada (sem a marca), ligada pela chave SistemaPersonalizado do .config.</summary>
    Public Function EhSistemaPersonalizado() As Boolean
        Return String.Equals(ConfigurationManager.AppSettings("SistemaPersonalizado"), "True", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Botão de procurar o arquivo do banco (Firebird ou CE, pelo tipo escolhido) das telas de configuração.</summary>
    Public Sub ProcuraArquivoBanco(ByVal cboTIPO_DB As ComboBox, ByVal txtNOME_BANCO As TextBox)
        Dim frm As New OpenFileDialog
        If cboTIPO_DB.SelectedIndex = 3 Then
            frm.Filter = Sessao.TraduzPalavra("Banco de dados SQL Server CE") & "|*.sdf|" & Sessao.TraduzPalavra("Todos os arquivos") & "|*.*"
        Else
            frm.Filter = Sessao.TraduzPalavra("Banco de dados Firebird") & "|*.fdb|" & Sessao.TraduzPalavra("Todos os arquivos") & "|*.*"
        End If
        ' A path to a file that does not exist yet is allowed, so a new database file can be
        ' named.
        frm.CheckFileExists = False
        If frm.ShowDialog = Windows.Forms.DialogResult.OK Then txtNOME_BANCO.Text = frm.FileName
    End Sub

    Public Sub CentralizaObjeto(ByVal obj As Control, ByVal container As Control)
        obj.Location = New Point((container.ClientSize.Width - obj.Width) \ 2, (container.ClientSize.Height - obj.Height) \ 2)
    End Sub

End Module

Public Delegate Sub CallFunction()
