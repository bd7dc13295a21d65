' Collects usage counters and company registration data from the local database and posts them as
' form-encoded fields to a remote web service, optionally followed by a satisfaction-survey post.
' Each public entry point rebuilds the company snapshot in _dadosEmpresa from fresh queries, then
' EnviarDados posts it. A survey held in _dadosPesquisa is posted only after the company post
' reports success. A post counts as successful only when the HTTP status is a success code and the
' response body parses as the integer 0. Every request blocks on its task result, so callers wait
' for the whole exchange.
Imports System.Net.Http

Public Class EnviarDadosSoftware
    ''' <summary>
    ''' Each member's numeric value is sent as the "tipo" field, so the receiver can tell which kind
    ''' of record a post carries.
    ''' </summary>
    Enum TipoDados
        Empresa = 0
        Pesquisa = 2
    End Enum

    Private _sessao As Sessao
    ''' <summary>
    ''' Created once in the constructor and reused by every query this instance runs.
    ''' </summary>
    Private _bancoDeDados As Galnelia.DBA.IDBConnection
    ''' <summary>
    ''' Kept for the life of the instance; each rebuild overwrites only what the queries return, so
    ''' values from an earlier call can remain when a column is null or the company row is absent.
    ''' </summary>
    Private _dadosEmpresa As DadosEmpresa
    ''' <summary>
    ''' Survey waiting to be posted; Nothing when none is pending, and reset to Nothing after each
    ''' attempt that follows a successful company post.
    ''' </summary>
    Private _dadosPesquisa As DadosPesquisaSatisfacao
    Private _versaoSistema As String

    Public Sub New(sessao As Sessao, versaoSistema As String)
        _sessao = sessao
        _bancoDeDados = Cria_Database(_sessao)
        _dadosEmpresa = New DadosEmpresa
        _versaoSistema = versaoSistema
    End Sub

    Public Sub EnviarDadosRegistro()
        ' Only the company record is posted here, unless a survey built on this same instance
        ' is still unsent because its company post failed.
        MontarDadosPadroes()

        EnviarDados()
    End Sub

    ''' <summary>
    ''' The company record is rebuilt and posted first; the survey goes out only if that post
    ''' succeeds.
    ''' </summary>
    Public Sub EnviarDadosPesquisa(dadosPesquisaSatisfacao As DadosPesquisaSatisfacao)
        MontarDadosPadroes()
        MontarDadosPesquisaSatisfacao(dadosPesquisaSatisfacao)

        EnviarDados()
    End Sub

    Private Sub MontarDadosPadroes()
        MontarDadosEmpresa()
    End Sub

    ''' <summary>
    ''' Gathers the access counter, employee and payroll row counts, the database server version and
    ''' the company row with id 1 into _dadosEmpresa.
    ''' </summary>
    Private Sub MontarDadosEmpresa()
        Dim Versao As String = ""
        Dim TabelaSQL As New DataTable
        TabelaSQL = _bancoDeDados.RetornaTabela("SELECT acessos FROM registro_sistema_config", 0)
        ' Reads the first row, so registro_sistema_config must contain at least one row.
        Dim QtdeAcessos As Integer = TabelaSQL.Rows(0)("acessos")

        TabelaSQL = New DataTable
        TabelaSQL = _bancoDeDados.RetornaTabela("SELECT COUNT(*) as c FROM funcionarios", 0)
        ' COUNT(*) always yields exactly one row, so Rows(0) is present even for an empty table.
        Dim Quantidade As Long = TabelaSQL.Rows(0)("c")

        TabelaSQL = New DataTable
        TabelaSQL = _bancoDeDados.RetornaTabela("SELECT COUNT(*) as c FROM folha", 0)
        Dim Batidas As Integer = TabelaSQL.Rows(0)("c")

        TabelaSQL = New DataTable
        ' Only SQL Server reports a version string; every other database type sends an empty
        ' versao_banco_dados.
        If _sessao.TipoBancoDeDados = TiposBancoDeDados.SQLServer Then

            TabelaSQL = _bancoDeDados.RetornaTabela("SELECT @@version AS versao", 0)
            Versao = TabelaSQL.Rows(0)("versao").ToString()

            ' Line breaks become spaces so the multi-line server banner fits into a single form
            ' value.
            Versao = Versao.Replace(ControlChars.Cr, " ")
            Versao = Versao.Replace(ControlChars.Lf, " ")

            ' Keeps the text before the first hyphen, for example "Server 2019 (RTM) - 15.0"
            ' becomes "Server 2019 (RTM) "; without a hyphen the first 50 characters are kept.
            Dim PosicaoHifem As Integer = Versao.IndexOf("-")
            If PosicaoHifem = -1 Then
                Versao = Versao.Substring(0, 50)
            Else
                Versao = Versao.Substring(0, PosicaoHifem)
            End If
        Else
            Versao = ""
        End If

        ' The registration uses the row with id 1, while the survey takes its document from the
        ' row with the lowest id.
        TabelaSQL = _bancoDeDados.RetornaTabela("select cnpj, nome, inscricao, responsavel, endereco, bairro, cidade, cep, uf, telefone, fax from empresas where id = 1", 0)

        ' With no company row, no field is assigned, and the post still goes out with whatever
        ' _dadosEmpresa already held.
        If TabelaSQL.Rows.Count <> 0 Then
            _dadosEmpresa.Software = RetornarCodigoSistema()
            _dadosEmpresa.VersaoAtual = _versaoSistema
            _dadosEmpresa.QuantidadeAcessos = QtdeAcessos
            _dadosEmpresa.QuantidadeFuncionarios = Quantidade
            _dadosEmpresa.QuantidadeBatidas = Batidas
            ' The database type enum is narrowed to a byte and sent as its number in
            ' tipo_banco_dados.
            _dadosEmpresa.TipoBanco = CByte(_sessao.TipoBancoDeDados)
            _dadosEmpresa.VersaoBanco = Versao
            _dadosEmpresa.Principal = 1
            _dadosEmpresa.Pais = RetornaPais()
            _dadosEmpresa.Cnpj = TabelaSQL.Rows(0)("cnpj").ToString()
            _dadosEmpresa.Nome = TabelaSQL.Rows(0)("nome").ToString()
            _dadosEmpresa.Inscricao = TabelaSQL.Rows(0)("inscricao").ToString()

            ' Nullable columns are copied only when they hold a value, so a null leaves the
            ' property unchanged.
            If IsDBNull(TabelaSQL.Rows(0)("responsavel")) = False Then
                _dadosEmpresa.ResponsavelNome = TabelaSQL.Rows(0)("responsavel").ToString()
            End If

            If IsDBNull(TabelaSQL.Rows(0)("endereco")) = False Then
                _dadosEmpresa.Endereco = TabelaSQL.Rows(0)("endereco").ToString()
            End If

            If IsDBNull(TabelaSQL.Rows(0)("bairro")) = False Then
                _dadosEmpresa.Bairro = TabelaSQL.Rows(0)("bairro").ToString()
            End If

            If IsDBNull(TabelaSQL.Rows(0)("cidade")) = False Then
                _dadosEmpresa.Cidade = TabelaSQL.Rows(0)("cidade").ToString()
            End If

            If IsDBNull(TabelaSQL.Rows(0)("cep")) = False Then
                _dadosEmpresa.Cep = TabelaSQL.Rows(0)("cep").ToString()
            End If

            If IsDBNull(TabelaSQL.Rows(0)("uf")) = False Then
                _dadosEmpresa.Estado = TabelaSQL.Rows(0)("uf").ToString()
            End If

            If IsDBNull(TabelaSQL.Rows(0)("telefone")) = False Then
                _dadosEmpresa.Telefone = TabelaSQL.Rows(0)("telefone").ToString()
            End If

            If IsDBNull(TabelaSQL.Rows(0)("fax")) = False Then
                _dadosEmpresa.Fax = TabelaSQL.Rows(0)("fax").ToString()
            End If
        End If
    End Sub

    ''' <summary>
    ''' When RetornarDocumentoPaisEmpresaPrincipal returns Nothing, the survey is cleared and
    ''' skipped.
    ''' </summary>
    Public Sub MontarDadosPesquisaSatisfacao(respostaPesquisa As DadosPesquisaSatisfacao)
        Dim documentoEmpresa = RetornarDocumentoPaisEmpresaPrincipal()
        ' Clearing before the check discards any survey still pending from an earlier failed send.
        _dadosPesquisa = Nothing

        If documentoEmpresa IsNot Nothing Then
            _dadosPesquisa = New DadosPesquisaSatisfacao()
            _dadosPesquisa.Software = RetornarCodigoSistema()
            _dadosPesquisa.PaisEmpresaPrincipal = documentoEmpresa.Pais
            _dadosPesquisa.DocumentoEmpresaPrincipal = documentoEmpresa.Documento
            _dadosPesquisa.SatisfacaoSoftware = respostaPesquisa.SatisfacaoSoftware
            _dadosPesquisa.Observacoes = respostaPesquisa.Observacoes
            _dadosPesquisa.Nome = respostaPesquisa.Nome
            _dadosPesquisa.Email = respostaPesquisa.Email
        End If
    End Sub

    Private Sub EnviarDados()
        Dim enviouEmpresa = EnviarDadosEmpresa()

        ' The survey is posted only when the company post returned True. Its own result is
        ' ignored, and the pending survey is dropped either way.
        If enviouEmpresa AndAlso _dadosPesquisa IsNot Nothing Then
            EnviarDadosPesquisaSatisfacao()
            _dadosPesquisa = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the company form fields in a fixed order and returns whether the service accepted
    ''' them.
    ''' </summary>
    Private Function EnviarDadosEmpresa() As Boolean
        Dim valores As New List(Of KeyValuePair(Of String, String))

        ' The enum converts to its numeric text, so the field is sent as "0".
        valores.Add(New KeyValuePair(Of String, String)("tipo", TipoDados.Empresa))
        valores.Add(New KeyValuePair(Of String, String)("software", _dadosEmpresa.Software))
        valores.Add(New KeyValuePair(Of String, String)("quantidade_acessos", _dadosEmpresa.QuantidadeAcessos.ToString()))
        valores.Add(New KeyValuePair(Of String, String)("versao_atual", _dadosEmpresa.VersaoAtual))
        valores.Add(New KeyValuePair(Of String, String)("quantidade_funcionarios", _dadosEmpresa.QuantidadeFuncionarios.ToString()))
        valores.Add(New KeyValuePair(Of String, String)("tipo_banco_dados", _dadosEmpresa.TipoBanco.ToString()))
        valores.Add(New KeyValuePair(Of String, String)("versao_banco_dados", _dadosEmpresa.VersaoBanco))
        valores.Add(New KeyValuePair(Of String, String)("quantidade_batidas", _dadosEmpresa.QuantidadeBatidas.ToString()))
        valores.Add(New KeyValuePair(Of String, String)("eh_principal", _dadosEmpresa.Principal.ToString()))
        valores.Add(New KeyValuePair(Of String, String)("pais_empresa", _dadosEmpresa.Pais))
        valores.Add(New KeyValuePair(Of String, String)("documento", _dadosEmpresa.Cnpj))
        valores.Add(New KeyValuePair(Of String, String)("nome", _dadosEmpresa.Nome))
        valores.Add(New KeyValuePair(Of String, String)("inscricao", _dadosEmpresa.Inscricao))
        valores.Add(New KeyValuePair(Of String, String)("responsavel_nome", _dadosEmpresa.ResponsavelNome))
        valores.Add(New KeyValuePair(Of String, String)("responsavel_cargo", _dadosEmpresa.ResponsavelCargo))
        valores.Add(New KeyValuePair(Of String, String)("endereco", _dadosEmpresa.Endereco))
        valores.Add(New KeyValuePair(Of String, String)("bairro", _dadosEmpresa.Bairro))
        valores.Add(New KeyValuePair(Of String, String)("cidade", _dadosEmpresa.Cidade))
        valores.Add(New KeyValuePair(Of String, String)("cep", _dadosEmpresa.Cep))
        valores.Add(New KeyValuePair(Of String, String)("estado", _dadosEmpresa.Estado))
        valores.Add(New KeyValuePair(Of String, String)("telefone", _dadosEmpresa.Telefone))
        valores.Add(New KeyValuePair(Of String, String)("fax", _dadosEmpresa.Fax))

        Return EnviarRequisicao(valores)
    End Function

    ''' <summary>
    ''' Builds the survey form fields; satisfacao_software is sent as the decimal text of its byte
    ''' value.
    ''' </summary>
    Private Function EnviarDadosPesquisaSatisfacao() As Boolean
        Dim valores As New List(Of KeyValuePair(Of String, String))

        valores.Add(New KeyValuePair(Of String, String)("tipo", TipoDados.Pesquisa))
        valores.Add(New KeyValuePair(Of String, String)("software", _dadosPesquisa.Software))
        valores.Add(New KeyValuePair(Of String, String)("pais_empresa_principal", _dadosPesquisa.PaisEmpresaPrincipal))
        valores.Add(New KeyValuePair(Of String, String)("documento_empresa_principal", _dadosPesquisa.DocumentoEmpresaPrincipal))
        valores.Add(New KeyValuePair(Of String, String)("satisfacao_software", _dadosPesquisa.SatisfacaoSoftware.ToString()))
        valores.Add(New KeyValuePair(Of String, String)("observacoes", _dadosPesquisa.Observacoes))
        valores.Add(New KeyValuePair(Of String, String)("nome", _dadosPesquisa.Nome))
        valores.Add(New KeyValuePair(Of String, String)("email", _dadosPesquisa.Email))

        Return EnviarRequisicao(valores)
    End Function

    ''' <summary>
    ''' A new HttpClient is created and disposed for each post. Network failures surface as
    ''' exceptions from .Result rather than as a False return.
    ''' </summary>
    Private Function EnviarRequisicao(valores As List(Of KeyValuePair(Of String, String))) As Boolean
        Using cliente As New HttpClient()
            Dim conteudo As New FormUrlEncodedContent(valores)

            Dim resposta = cliente.PostAsync("https://www.fornecedor.example/ws_so/GravaDC.aspx?encoding=utf8", conteudo).Result

            If resposta.IsSuccessStatusCode Then
                Dim body As String = resposta.Content.ReadAsStringAsync().Result
                Dim intResposta As Integer = 0

                ' Only a body that parses as 0 means acceptance; for example, "0" returns True,
                ' while "1" or "OK" returns False. TryParse tolerates surrounding whitespace such
                ' as a trailing line break.
                If Integer.TryParse(body, intResposta) Then
                    If intResposta = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Treats the company with the lowest id as the principal one and returns its cnpj with the
    ''' country from RetornaPais, or Nothing when that row cannot be read.
    ''' </summary>
    Private Function RetornarDocumentoPaisEmpresaPrincipal() As DocumentoEmpresa
        Dim retorno As New DocumentoEmpresa
        Dim tabela As New DataTable

        tabela = _bancoDeDados.RetornaTabela("select min(id) as id from empresas", 0)

        Dim empresaPrincipalId As String = tabela.Rows(0)("id").ToString()

        _bancoDeDados.PreparaSelectComando("select cnpj from empresas where id = @id", 0)
        _bancoDeDados.Insere_Parametro("@id", empresaPrincipalId, Galnelia.DBA.TiposCampos.Inteiro)
        tabela = _bancoDeDados.RetornaSelectComando()

        If tabela.Rows.Count > 0 Then
            retorno.Documento = tabela.Rows(0)("cnpj").ToString()
            retorno.Pais = RetornaPais()

            Return retorno
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Snapshot of the company fields sent in the company post.
    ''' </summary>
    Private Class DadosEmpresa
        Public Property Software As String
        Public Property VersaoAtual As String
        Public Property QuantidadeAcessos As Integer
        Public Property QuantidadeFuncionarios As Long
        Public Property QuantidadeBatidas As Long
        Public Property TipoBanco As Integer
        Public Property VersaoBanco As String
        Public Property Principal As Byte
        Public Property Pais As String
        Public Property Cnpj As String
        Public Property Nome As String
        Public Property Inscricao As String
        Public Property ResponsavelNome As String
        Public Property ResponsavelCargo As String
        Public Property Endereco As String
        Public Property Bairro As String
        Public Property Cidade As String
        Public Property Cep As String
        Public Property Estado As String
        Public Property Telefone As String
        Public Property Fax As String
    End Class

    ''' <summary>
    ''' Callers fill the public answer fields; the Friend fields identifying software and company
    ''' are set by MontarDadosPesquisaSatisfacao.
    ''' </summary>
    Public Class DadosPesquisaSatisfacao
        Friend Property Software As String
        Friend Property PaisEmpresaPrincipal As String
        Friend Property DocumentoEmpresaPrincipal As String
        Public Property SatisfacaoSoftware As Byte
        Public Property Observacoes As String
        Public Property Nome As String
        Public Property Email As String
    End Class

    ''' <summary>
    ''' Country and document pair of the principal company, used to tag the survey.
    ''' </summary>
    Private Class DocumentoEmpresa
        Public Property Pais As String
        Public Property Documento As String
    End Class
End Class
