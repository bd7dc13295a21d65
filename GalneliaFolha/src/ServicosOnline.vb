Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Drawing
Imports Galnelia.DBA

Public Class ServicosOnline

    ''' <summary>
    ''' Service kind, written as an integer to the tipo column of servicos_logs by SalvarLog.
    ''' </summary>
    Public Enum TipoServicoOnline
        AtualizacaoAutomatica = 0
        BackupRemoto = 1
    End Enum

    ''' <summary>
    ''' Outcomes of VerificaAtualizacaoAutomatica. EmpresaNaoEncontrada and ValidadeExcedida come
    ''' from server status "2" and "1", and ErroRede also covers any status the code does not
    ''' recognise.
    ''' </summary>
    Public Enum ResultadoVerificacaoAtualizacaoAutomatica
        OK = 0
        EmpresaNaoEncontrada = 1
        ValidadeExcedida = 2
        SemAtualizacaoDisponivel = 3
        ErroRede = 4
        ErroAutenticacao = 5
    End Enum

    Public Enum ResultadoVerificacaoBackupRemoto
        OK = 0
        EmpresaNaoEncontrada = 1
        ValidadeExcedida = 2
        FaltaConfigFTP = 3
        ErroRede = 4
        ErroAutenticacao = 5
    End Enum

    Public Enum ResultadoSalvarLogRemoto
        OK = 0
        ErroRede = 1
        ErroAutenticacao = 2
    End Enum

    Public Enum TipoTelaPropaganda
        TelaPrincipal = 0
        TelaPessoas = 1
        TelaLancamentosFuturos = 6
        TelaFolhaPagamento = 7
    End Enum

    Private Const URL_SITE_GALNELIA As String = "http://www.servicos-online.example/ws_so/"
    ''' <summary>
    ''' Format of the per-call key: hour, day, second, minute, two-digit year and month, twelve
    ''' digits in all. The server must send the same key back in the encoded form that
    ''' DescodificaSenha reverses, and because the key includes seconds, each call gets its own.
    ''' </summary>
    Private Const FORMATO_CHAVE As String = "HHddssmmyyMM"

    Private DLLSessao As Sessao
    ''' <summary>
    ''' The three version fields stay 0 until InformaVersao sets them, and VerificaVersaoAtual
    ''' compares against them.
    ''' </summary>
    Private versao_major As Integer 'versao principal
    Private versao_minor As Integer 'versao secundaria
    Private versao_revision As Integer 'revisoes

    Sub New(ByVal xSESSAO As Sessao)
        DLLSessao = xSESSAO
    End Sub


    ''' <summary>
    ''' Unpacks a colour stored as one integer, with red in the lowest byte, green in the next and
    ''' blue in the third: 255 gives pure red, 65280 pure green and 16711680 pure blue. Anything
    ''' above the third byte is dropped by Mod 256. The value is expected to be non-negative,
    ''' because a negative remainder cannot be stored in a Byte.
    ''' </summary>
    Public Shared Function RetornaCorPropaganda(ByVal cor_propaganda As Integer) As Color

        Dim blue, green, red As Byte
        blue = (cor_propaganda \ 65536) Mod 256
        green = (cor_propaganda \ 256) Mod 256
        red = cor_propaganda Mod 256

        Return Color.FromArgb(red, green, blue)

    End Function

    ''' <summary>
    ''' Refreshes the session's advertisement table from the web service, using the cnpj of the
    ''' company with the lowest id. If there is no company or its cnpj is null, the table is left
    ''' untouched.
    ''' </summary>
    Public Sub VerificaPropaganda()
        Dim cn As New Consultas(DLLSessao)
        Dim dtEmpresas As DataTable
        Dim propaganda As String

        dtEmpresas = cn.RetornaTabela("select cnpj from empresas order by id", 1, False)

        If dtEmpresas.Rows.Count Then
            If Not IsDBNull(dtEmpresas.Rows(0)(0)) Then
                Dim CNPJ_EMPRESA As String = Somente_Numeros(dtEmpresas.Rows(0)(0))

                Try
                    Dim wc As New WebClient
                    propaganda = wc.DownloadString("http://www.servicos-online.example/ws_so/VerificaPropaganda.aspx?CodigoSistema=" & RetornarCodigoSistema() & "&EmpresaCNPJ=" & CNPJ_EMPRESA)
                Catch ex As Exception
                    propaganda = ""
                End Try

                ' Cleared before parsing, so a network failure or a "(SemPropaganda)" reply leaves
                ' the table empty instead of keeping old ads.
                DLLSessao.dtPropagandas.Rows.Clear()

                If propaganda <> "" Then
                    If Not propaganda.StartsWith("(SemPropaganda)", StringComparison.CurrentCultureIgnoreCase) Then

                        Try
                            ' Records in the reply are separated by "{" and each holds six fields
                            ' separated by "}"; the first, second and fourth are numbers. A record
                            ' that fails to parse ends the loop through the empty Catch, but
                            ' records added before it stay in the table.
                            Dim vpro As String() = propaganda.Split(New Char() {"{"c})
                            Dim onepro As String()

                            For I As Integer = 0 To vpro.Length - 1
                                onepro = vpro(I).Split("}")
                                DLLSessao.dtPropagandas.Rows.Add(CInt(onepro(0)), CInt(onepro(1)), onepro(2), CInt(onepro(3)), onepro(4), onepro(5))
                            Next
                        Catch ex As Exception
                        End Try

                    End If
                End If

            End If
        End If

        dtEmpresas = Nothing

    End Sub

    ''' <summary>
    ''' Records a click without blocking the caller: the work runs on a new thread, and any failure
    ''' there is swallowed.
    ''' </summary>
    Public Sub SalvaClickPropaganda(ByVal IDPropaganda As Integer)
        Dim thrSalvaClickPropaganda As New Thread(AddressOf Me.ThreadSalvaClickPropaganda)
        thrSalvaClickPropaganda.Start(IDPropaganda)
    End Sub

    ''' <summary>
    ''' A part that is not a valid integer is stored as 0 by TryParse.
    ''' </summary>
    Public Sub InformaVersao(ByVal major As String, ByVal minor As String, ByVal revision As String)
        'recebe informações da versao dos caches P1 e P2 para verificar se necessita atualização automática

        Integer.TryParse(major, Me.versao_major)
        Integer.TryParse(minor, Me.versao_minor)
        Integer.TryParse(revision, Me.versao_revision)

    End Sub

    ''' <summary>
    ''' The reply is split on "|": part 0 is the encoded key and part 1 the status, and on status
    ''' "0" parts 2 to 4 are the service id, version and download URL. The ByRef outputs are written
    ''' only when the result is OK.
    ''' </summary>
    Public Function VerificaAtualizacaoAutomatica(ByVal EmpresaCNPJ As String, ByRef ServicoID As Integer, ByRef VersaoAtualizacao As String, ByRef UrlAtualizacao As String) As ResultadoVerificacaoAtualizacaoAutomatica

        Dim ExisteVersaoNova As Boolean = False
        Dim resultado_ws As String = ""
        Dim chave As String = Now.ToString(FORMATO_CHAVE)

        Try
            Dim wc As New WebClient
            resultado_ws = wc.DownloadString("http://www.servicos-online.example/ws_so/VerificaAtualizacaoAutomatica.aspx?Chave=" & chave & "&CodigoSistema=" & RetornarCodigoSistema() & "&EmpresaCNPJ=" & EmpresaCNPJ)
        Catch ex As Exception
            resultado_ws = ""
        End Try

        If resultado_ws = "" Then
            Return ResultadoVerificacaoAtualizacaoAutomatica.ErroRede

        End If

        Dim partes As String() = resultado_ws.Split("|")

        ' The key must decode to exactly what was sent. Any other reply, including one meant for
        ' an earlier call, gives ErroAutenticacao.
        If (DescodificaSenha(partes(0)) <> chave) Then
            Return ResultadoVerificacaoAtualizacaoAutomatica.ErroAutenticacao

        End If

        ' Status "0" yields OK only when the offered version is newer than the one set through
        ' InformaVersao; an empty version means there is no update.
        If partes(1) = "0" Then
            If partes(3) <> "" Then
                ExisteVersaoNova = VerificaVersaoAtual(partes(3))
            End If

            If ExisteVersaoNova Then
                ServicoID = partes(2)
                VersaoAtualizacao = partes(3)
                UrlAtualizacao = partes(4)
                Return ResultadoVerificacaoAtualizacaoAutomatica.OK

            Else
                Return ResultadoVerificacaoAtualizacaoAutomatica.SemAtualizacaoDisponivel

            End If
        ElseIf partes(1) = "1" Then
            Return ResultadoVerificacaoAtualizacaoAutomatica.ValidadeExcedida

        ElseIf partes(1) = "2" Then
            Return ResultadoVerificacaoAtualizacaoAutomatica.EmpresaNaoEncontrada
        End If

        Return ResultadoVerificacaoAtualizacaoAutomatica.ErroRede

    End Function

    ''' <summary>
    ''' Compares major, then minor, then revision against the stored version. With 2.0.9 stored,
    ''' "2.1.0" returns True on the minor part, while "2.0.9" (equal) and "1.9.9" return False.
    ''' Anything other than three dot-separated parts returns False, and a part that is not a number
    ''' counts as 0.
    ''' </summary>
    Public Function VerificaVersaoAtual(ByVal Versao As String) As Boolean
        'faz a verificação se possui a versao, se o valor recebido é maior que a atual
        Dim version(2) As Integer
        Dim ver As String() = Versao.Split(".")


        If ver.Length <> 3 Then
            Return False

        End If

        For i As Integer = 0 To 2
            Integer.TryParse(ver(i), version(i))
        Next

        If version(0) > Me.versao_major Then
            Return True
        ElseIf version(0) = Me.versao_major Then
            If version(1) > Me.versao_minor Then
                Return True
            ElseIf version(1) = Me.versao_minor Then
                If version(2) > Me.versao_revision Then
                    Return True
                End If
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Reports a service run to the web service, then writes a local servicos_logs row whatever the
    ''' remote result, so the local log also holds runs whose remote report failed. The service id
    ''' goes only to the web service, not into the local row.
    ''' </summary>
    Public Function SalvarLog(ByVal ServicoID As Long, ByVal inicio As Date, ByVal Fim As Date, ByVal obs As String, ByVal tipo As TipoServicoOnline) As ResultadoSalvarLogRemoto

        Dim resultado As ResultadoSalvarLogRemoto
        Dim wc As New WebClient
        Dim resultado_ws As String
        Dim chave As String = Now.ToString(FORMATO_CHAVE)

        Try
            ' Dates are sent as ddMMyyyyHHmmss, and obs is URL-escaped, with a Nothing obs sent as
            ' empty.
            resultado_ws = wc.DownloadString("http://www.servicos-online.example/ws_so/GravaServicoLog.aspx?Chave=" & chave & "&ServicoID=" & ServicoID & "&Inicio=" & inicio.ToString("ddMMyyyyHHmmss") & "&Fim=" & Fim.ToString("ddMMyyyyHHmmss") & "&Obs=" & Uri.EscapeDataString(If(obs, "")))
        Catch ex As Exception
            resultado_ws = ""

        End Try

        If resultado_ws = "" Then
            resultado = ResultadoSalvarLogRemoto.ErroRede

        ElseIf (DescodificaSenha(resultado_ws) <> chave) Then
            resultado = ResultadoSalvarLogRemoto.ErroAutenticacao

        Else
            resultado = ResultadoSalvarLogRemoto.OK
        End If

        Dim bd As IDBConnection = Cria_Database(DLLSessao)
        bd.Inicia_Insert("servicos_logs")
        bd.Insere_Campo("tipo", CInt(tipo), TiposCampos.Inteiro)
        bd.Insere_Campo("inicio", inicio, TiposCampos.Data)
        bd.Insere_Campo("fim", Fim, TiposCampos.Data)
        bd.Insere_Campo("obs", obs, TiposCampos.Texto)
        bd.Atualiza()

        Return resultado

    End Function

    ''' <summary>
    ''' Returns True only when all three hold: the config value is exactly "True", the last
    ''' downloaded version is newer than the current one, and its file exists. When the feature is
    ''' enabled, CaminhoAtualizacao is set from config even if the result is False.
    ''' </summary>
    Public Function VerificaInstalarAtualizacao(ByRef CaminhoAtualizacao As String) As Boolean
        'verifica caso seja necessario instalar uma atualização
        If DLLSessao.LerConfig("HabilitaAtAuto") = "True" Then
            Dim ver As String = DLLSessao.LerConfig("UltVersaoBaixada")
            CaminhoAtualizacao = DLLSessao.LerConfig("UltCaminhoVersaoBaixada")

            ' And, not AndAlso, so the file check runs even when the version is not newer.
            If VerificaVersaoAtual(ver) And IO.File.Exists(CaminhoAtualizacao) Then
                Return True
            End If

        End If

        Return False

    End Function

    ''' <summary>
    ''' Uses the same key and status handling as VerificaAtualizacaoAutomatica. On status "0", parts
    ''' 2 to 7 are the service id, size in megabytes, FTP address, user, encoded password and
    ''' company folder name.
    ''' </summary>
    Public Function VerificaBackupRemoto(ByVal EmpresaCNPJ As String, ByRef ServicoID As Integer, ByRef QtdMBytes As Integer, _
                                         ByRef EnderecoFTP As String, ByRef UsuarioFTP As String, ByRef SenhaFTP As String) As ResultadoVerificacaoBackupRemoto

        Dim resultado_ws As String = ""
        Dim chave As String = Now.ToString(FORMATO_CHAVE)

        Try
            Dim wc As New WebClient
            resultado_ws = wc.DownloadString("http://www.servicos-online.example/ws_so/VerificaBackupRemoto.aspx?Chave=" & chave & "&CodigoSistema=" & RetornarCodigoSistema() & "&EmpresaCNPJ=" & EmpresaCNPJ)
        Catch ex As Exception
            resultado_ws = ""
        End Try

        If resultado_ws = "" Then
            Return ResultadoVerificacaoBackupRemoto.ErroRede

        End If

        Dim partes As String() = resultado_ws.Split("|")

        If (DescodificaSenha(partes(0)) <> chave) Then
            Return ResultadoVerificacaoBackupRemoto.ErroAutenticacao

        End If

        If partes(1) = "0" Then

            ' An empty size field means FTP is not configured for the company, and the outputs are
            ' left unchanged.
            If String.IsNullOrEmpty(partes(3)) Then
                Return ResultadoVerificacaoBackupRemoto.FaltaConfigFTP
            End If

            ServicoID = partes(2)
            QtdMBytes = partes(3)
            EnderecoFTP = partes(4)
            UsuarioFTP = partes(5)
            SenhaFTP = DescodificaSenha(partes(6))
            Dim nome_pasta_empresa As String = partes(7)

            If Not EnderecoFTP.EndsWith("/") And Not EnderecoFTP.EndsWith("\") Then
                EnderecoFTP &= "/"
            End If
            EnderecoFTP &= nome_pasta_empresa

            If Not EnderecoFTP.EndsWith("/") And Not EnderecoFTP.EndsWith("\") Then
                EnderecoFTP &= "/"
            End If

            Return ResultadoVerificacaoBackupRemoto.OK
        ElseIf partes(1) = "1" Then
            Return ResultadoVerificacaoBackupRemoto.ValidadeExcedida

        ElseIf partes(1) = "2" Then
            Return ResultadoVerificacaoBackupRemoto.EmpresaNaoEncontrada
        End If

        Return ResultadoVerificacaoBackupRemoto.ErroRede

    End Function

    ''' <summary>
    ''' Returns True only when the reply starts with "1". A network error leaves the reply empty, so
    ''' the answer is then False, and no key is exchanged in this call.
    ''' </summary>
    Public Function VerificaTabelaDesregistro(ByVal EmpresaCNPJ As String) As Boolean
        'Faz a verificação se existe um desregistro do tipo informado e responde no web service
        Dim resultado As String = ""

        Try
            Dim wc As New WebClient
            resultado = wc.DownloadString("http://www.servicos-online.example/ws_so/VerificaDesregistro.aspx?CodigoSistema=" & RetornarCodigoSistema() & "&EmpresaCNPJ=" & EmpresaCNPJ)
        Catch ex As Exception
        End Try

        Return resultado.StartsWith("1")

    End Function

    ''' <summary>
    ''' Reads the text in groups of three digits, each holding a character code plus 43, so "108"
    ''' gives 65, which is "A". One or two leftover trailing characters are ignored, and an empty
    ''' text decodes to an empty string.
    ''' </summary>
    Private Function DescodificaSenha(ByVal xTEXTO As String) As String

        Dim senhacod As String = ""
        Dim xcar As Integer

        Dim resultado As New StringBuilder

        Do While xTEXTO.Length >= 3

            senhacod = xTEXTO.Substring(0, 3)
            xTEXTO = xTEXTO.Substring(3)
            xcar = senhacod
            xcar = xcar - 43
            resultado.Append(Chr(xcar))

        Loop

        Return resultado.ToString()

    End Function

    ''' <summary>
    ''' Runs on the thread started by SalvaClickPropaganda, receiving the id as Object. It picks the
    ''' company cnpj the same way VerificaPropaganda does, and the reply is ignored.
    ''' </summary>
    Private Sub ThreadSalvaClickPropaganda(ByVal IDPropaganda As Object)
        'Registra que o usuário clicou na propaganda

        Dim cn As New Consultas(DLLSessao)
        Dim dtEmpresas As DataTable

        dtEmpresas = cn.RetornaTabela("select cnpj from empresas order by id", 1, False)

        If dtEmpresas.Rows.Count Then
            If Not IsDBNull(dtEmpresas.Rows(0)(0)) Then
                Dim CNPJ_EMPRESA As String = Somente_Numeros(dtEmpresas.Rows(0)(0))

                Try
                    Dim wc As New WebClient
                    wc.DownloadString("http://www.servicos-online.example/ws_so/GravaPropagandaClick.aspx?PropagandaID=" & CStr(IDPropaganda) & "&EmpresaCNPJ=" & CNPJ_EMPRESA)
                Catch ex As Exception
                End Try

            End If
        End If

    End Sub

End Class
