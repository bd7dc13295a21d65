' Imports employee records from a fixed-width text file into the database, using a layout table
' that gives each field's code, 1-based start position and width. ImportarArquivo first calls
' ConsistirArquivoTexto, which checks the path and layout and opens the shared reader _arquivo. It
' then counts the lines, rewinds the stream, and slices every non-blank line by the layout rows
' into CarregarEstruturaFuncionarios. That method fills an employee structure and turns names and
' codes into IDs, finding or creating companies, departments, functions and filters as it goes.
' Each record is inserted or updated through Funcionarios, and refused lines are collected with a
' translated reason; the Processo event reports progress and CancelarImportacao stops the loop at
' the next line.
Imports System.IO
Imports Galnelia.DBA
Imports System.Text
Imports System.Data.OleDb
Imports System.Environment

Public Class ImportacaoFuncionarios

    ''' <summary>
    ''' Overall outcome of an import. Lines refused by Funcionarios do not change it; they only fill
    ''' the rejected-lines table returned with OK.
    ''' </summary>
    Public Enum TipoResposta As Integer
        OK = 0
        ArquivoNaoEncontrado = 1
        ErroAoAbrirArquivo = 2
        ErroInesperado = 3
        ImportacaoCancelada = 4
        LayoutNaoConfigurado = 5
    End Enum

    ''' <summary>
    ''' Does the insert, update, lookup and photo work for employees; created once per instance with
    ''' the same session.
    ''' </summary>
    Private _funcionarios As Funcionarios
    Private _consultas As Consultas
    Private _bancoDeDados As IDBConnection
    ''' <summary>
    ''' Opened only by ConsistirArquivoTexto and then read and closed by ImportarArquivo, so the
    ''' validation call must come before any read.
    ''' </summary>
    Private _arquivo As StreamReader
    Private _sessao As Sessao
    ''' <summary>
    ''' Set whenever a line carries the layout's Foto field; after a record is saved, the loop loads
    ''' the image from this path if the file exists.
    ''' </summary>
    Private _caminhoFoto As String
    ''' <summary>
    ''' Raised by CancelarImportacao and checked at the top of each loop pass; reset to False once
    ''' the cancel is carried out, so the next import starts normally.
    ''' </summary>
    Private _cancelar As Boolean
    ''' <summary>
    ''' Translated words for the two contract types, refreshed at the start of each import and
    ''' compared with the TipoContrato field in CarregarEstruturaFuncionarios.
    ''' </summary>
    Private _espanholHorista As String
    Private _espanholMensalista As String

    ''' <summary>
    ''' Raised once per physical line with the running line number and the total from the counting
    ''' pass; on cancel it is raised with 0 of 1.
    ''' </summary>
    Public Event Processo(ByVal passo As Integer, ByVal total As Integer, ByVal mensagem As String)

    ''' <summary>
    ''' The connection and helper objects all share the given session, which also supplies every
    ''' translated text used here.
    ''' </summary>
    Sub New(sessao As Sessao)
        _sessao = sessao
        _bancoDeDados = Cria_Database(_sessao)
        _funcionarios = New Funcionarios(_sessao)
        _consultas = New Consultas(_sessao)
    End Sub

    ''' <summary>
    ''' Returns a result whose Resposta holds a TipoResposta; FuncionariosRejeitados is set only
    ''' when the whole file was processed, so early returns leave it unset.
    ''' </summary>
    Public Function ImportarArquivo(arquivoTexto As String) As RespostaImportacaoFuncionario

        Dim resposta As New RespostaImportacaoFuncionario
        Dim validacaoArquivo As TipoResposta
        Dim qtdeTotalLinhas As Integer
        Dim dadosFuncionario As Funcionarios.stuFuncionario
        Dim campoProcurado As Byte
        Dim resultadoGravacaoFuncionario As Funcionarios.ResultadoGravacaoFuncionario
        Dim textoGravacaoFuncionario As String
        Dim texto As New StringBuilder
        Dim dadosLayout As DataTable
        Dim tempo As Integer
        Dim informacao As String

        ' Read before any line is parsed, because the TipoContrato case compares field values
        ' against these two words.
        _espanholHorista = _sessao.TraduzPalavra("horista", False, False)
        _espanholMensalista = _sessao.TraduzPalavra("mensalista", False, False)

        ' One row per line that Funcionarios refused: the 1-based line number, the raw line text
        ' and the translated reason.
        Dim linhasNaoImportadas As New DataTable
        linhasNaoImportadas.Columns.Add("nro_linha")
        linhasNaoImportadas.Columns.Add("linha")
        linhasNaoImportadas.Columns.Add("motivo")
        ' Loaded before validation runs. Rows are ordered by campo, so within a line the fields
        ' are applied in ascending campo order.
        dadosLayout = RetornarTabelaLayout()

        ' Besides checking, this opens _arquivo; any result other than OK means nothing is open
        ' and nothing is read.
        validacaoArquivo = ConsistirArquivoTexto(arquivoTexto)

        If validacaoArquivo <> TipoResposta.OK Then
            resposta.Resposta = validacaoArquivo
            Return resposta
        Else

            'Pega o nro total de linhas do texto
            While Not _arquivo.EndOfStream
                _arquivo.ReadLine()
                qtdeTotalLinhas = qtdeTotalLinhas + 1
            End While
            ' Rewinds the underlying stream after the counting pass, so the import loop starts
            ' again from the first line.
            _arquivo.BaseStream.Seek(0, SeekOrigin.Begin)

            Try
                Do Until _arquivo.EndOfStream()

                    ' Counts every physical line, blank ones included, so it serves both as the
                    ' progress step and as the line number stored for rejected lines; the third
                    ' line of the file is recorded as 3.
                    tempo = tempo + 1
                    ' Raised before the cancel check, so a handler that calls CancelarImportacao
                    ' stops the import before the current line is read.
                    RaiseEvent Processo(tempo, qtdeTotalLinhas, _sessao.TraduzPalavra("Lendo", False, False) & " " &
                                                              _sessao.TraduzPalavra("arquivo", False, False).ToLower)

                    ' Lines saved before the cancel stay in the database; only the remaining lines
                    ' are skipped, and no rejected-lines table is returned.
                    If _cancelar Then
                        RaiseEvent Processo(0, 1, _sessao.TraduzPalavra("Cancelado", False, False))
                        resposta.Resposta = TipoResposta.ImportacaoCancelada
                        _cancelar = False
                        _arquivo.Close()
                        Return resposta
                    End If

                    informacao = _arquivo.ReadLine()

                    ' Blank or whitespace-only lines are skipped without touching the database,
                    ' but they still advance tempo.
                    If Not String.IsNullOrWhiteSpace(informacao) Then

                        ' A fresh structure per line, so values from the previous employee cannot
                        ' leak into this one.
                        dadosFuncionario = New Funcionarios.stuFuncionario()
                        For Each linha As DataRow In dadosLayout.Rows
                            ' posicao is 1-based in the layout table, so it is shifted by one for
                            ' Substring.
                            Dim start As Integer = linha("posicao") - 1
                            Dim length As Integer = linha("tamanho")
                            Dim valor As String

                            ' Short lines are tolerated. With posicao 5 and tamanho 10 (start 4):
                            ' a 20-character line gives Substring(4, 10); a 9-character line cuts
                            ' length to 5 and gives Substring(4, 5); a line of 4 characters or
                            ' fewer gives an empty value.
                            If informacao.Length >= start + length Then
                                valor = informacao.Substring(start, length).Trim
                            Else
                                If informacao.Length <= start Then
                                    valor = String.Empty
                                Else
                                    length = informacao.Length - start
                                    valor = informacao.Substring(start, length).Trim
                                End If
                            End If

                            ' The layout's campo column is converted to Byte and matched against
                            ' the ImportacaoFuncionariosLayout.CampoImportacao cases.
                            campoProcurado = linha("campo")
                            CarregarEstruturaFuncionarios(campoProcurado, valor, dadosFuncionario)
                        Next

                        'Verifica alguns dados
                        If dadosFuncionario.EmpresaID = 0 Then
                            ' Covers both a layout without an Empresa field and a lookup that
                            ' returned 0; an empty CNPJ yields the lowest company ID, or a
                            ' placeholder company that is created when none exists.
                            dadosFuncionario.EmpresaID = RetornarIdEmpresa("")
                        End If
                        If dadosFuncionario.DepartamentoID = 0 Then
                            ' An empty name resolves to the translated "(Desconhecida)"
                            ' department, which is created on first use.
                            dadosFuncionario.DepartamentoID = RetornarIdDepartamento("")
                        End If
                        If dadosFuncionario.FuncaoID = 0 Then
                            dadosFuncionario.FuncaoID = RetornarIdFuncao("")
                        End If
                        If dadosFuncionario.EstruturaID = 0 Then
                            ' A zero structure ID, which RetornarIDEstrutura returns both for code
                            ' 0 and for a code it cannot find, is replaced with Integer.MinValue
                            ' before the record is saved.
                            dadosFuncionario.EstruturaID = Integer.MinValue
                        End If

                        'Grava
                        If dadosFuncionario.ID = 0 Then
                            ' ID is still 0 only when neither the NFolha nor the RG lookup in
                            ' CarregarEstruturaFuncionarios matched a stored employee; otherwise
                            ' the matched record is updated.
                            resultadoGravacaoFuncionario = _funcionarios.IncluirFuncionario(dadosFuncionario)
                        Else
                            resultadoGravacaoFuncionario = _funcionarios.AlterarFuncionario(dadosFuncionario.ID, dadosFuncionario)
                        End If

                        ' An empty text means the result was not one of the mapped failures, so
                        ' the line counts as saved and goes on to the photo step.
                        textoGravacaoFuncionario = RetornarTextoGravacaoFuncionario(resultadoGravacaoFuncionario)
                        If textoGravacaoFuncionario <> String.Empty Then
                            linhasNaoImportadas.Rows.Add(tempo, informacao, textoGravacaoFuncionario)
                        Else
                            If dadosFuncionario.ID = 0 Then
                                ' After an insert the structure has no ID yet, so it is looked up
                                ' by NFolha with leading zeros removed before a photo can be
                                ' attached.
                                dadosFuncionario.ID = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.NFolha, TiraZerosEsquerda(dadosFuncionario.NFolha))
                            End If
                            If File.Exists(_caminhoFoto) Then
                                ' The Using block disposes the image after saving, which releases
                                ' the file loaded by Image.FromFile.
                                Using foto As Image = Image.FromFile(_caminhoFoto)
                                    _funcionarios.SalvaFoto(dadosFuncionario.ID, 1, foto)
                                End Using
                            End If
                        End If

                    End If

                Loop
            Catch ex As Exception
                ' Any exception ends the whole import as ErroInesperado. Records saved earlier
                ' stay saved, and the rejected lines collected so far are not returned.
                GravaErro(_sessao, ex)
                _arquivo.Close()
                resposta.Resposta = TipoResposta.ErroInesperado
                Return resposta
            End Try

            _arquivo.Close()
            _arquivo.Dispose()

            resposta.Resposta = TipoResposta.OK
            resposta.FuncionariosRejeitados = linhasNaoImportadas
            Return resposta
        End If

    End Function

    ''' <summary>
    ''' Only sets a flag, so it takes effect at the start of the next line; it can be called from a
    ''' Processo handler while ImportarArquivo is running.
    ''' </summary>
    Public Sub CancelarImportacao()
        _cancelar = True
    End Sub

    ''' <summary>
    ''' Reads every configured field with its code, 1-based position and width; an empty result is
    ''' ruled out earlier by ConsistirArquivoTexto.
    ''' </summary>
    Private Function RetornarTabelaLayout() As DataTable

        Dim tabela As New DataTable
        Dim sql As StringBuilder

        sql = New StringBuilder()
        sql.Append("SELECT campo, posicao, tamanho ")
        sql.Append("FROM importacao_func_layout ")
        sql.Append("ORDER BY campo")
        tabela = _consultas.RetornaTabela(sql.ToString, 0, False)

        Return tabela

    End Function

    ''' <summary>
    ''' Checks run in order: empty path, file missing, no layout rows, then opening the reader. Only
    ''' when the result is OK is _arquivo left open for the caller.
    ''' </summary>
    Private Function ConsistirArquivoTexto(ByVal caminho As String) As TipoResposta

        If caminho = String.Empty Then
            Return TipoResposta.ArquivoNaoEncontrado
        End If

        If Not File.Exists(caminho) Then
            Return TipoResposta.ArquivoNaoEncontrado
        End If

        ' The layout check comes before the file is opened, so a missing layout never leaves a
        ' reader open.
        If Not _bancoDeDados.TemRegistros("select id from importacao_func_layout", 1) Then
            Return TipoResposta.LayoutNaoConfigurado
        End If

        Try
            ' The text is read with the Windows-1252 encoding constant; a failure to open is
            ' logged and reported as ErroAoAbrirArquivo instead of throwing.
            _arquivo = New StreamReader(caminho, ENCODING_WINDOWS_1252)
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return TipoResposta.ErroAoAbrirArquivo
        End Try

        Return TipoResposta.OK

    End Function

    ''' <summary>
    ''' Turns a Funcionarios save result into a translated rejection reason. Any value not listed,
    ''' the success result included, gives an empty string, which the caller treats as saved.
    ''' </summary>
    Private Function RetornarTextoGravacaoFuncionario(ByVal resultadoGravacaoFuncionario As Funcionarios.ResultadoGravacaoFuncionario) As String

        ' Most messages follow the pattern "O campo" + lower-cased field name + problem, each
        ' piece translated on its own; a few cases return a single translated sentence instead.
        Select Case resultadoGravacaoFuncionario
            Case Funcionarios.ResultadoGravacaoFuncionario.BairroCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("bairro", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.CelularCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("celular", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.CepCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("cep", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.CidadeCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("cidade", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.DepartamentoIDVazia
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("departamento", False, False).ToLower & " " & _sessao.TraduzPalavra("está vazio", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.CPFCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("cpf", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.EmailCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("email", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.TelefoneCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("telefone", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.EmpresaIDVazia
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("empresa", False, False).ToLower & " " & _sessao.TraduzPalavra("está vazio", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.EnderecoCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("endereço", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.EstruturaIDVazio
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("estrutura", False, False).ToLower & " " & _sessao.TraduzPalavra("está vazio", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NaturalidadeCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("naturalidade", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NFolhaCaracsInvalidos
                ' The NFolha label comes from the configured field name, with "Nº Provisório" as
                ' its default, and is not lower-cased like the other field names.
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório") & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NFolhaJaExistente
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório") & " " & _sessao.TraduzPalavra("já está cadastrado para outra pessoa", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NFolhaVazio
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório") & " " & _sessao.TraduzPalavra("está vazio", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NomeCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("nome", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NomeMaeCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("nome da mãe", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NomePaiCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("nome do pai", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NomeVazio
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("nome", False, False).ToLower & " " & _sessao.TraduzPalavra("está vazio", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.OBSCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("obs", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.PaisCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("país", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.RamalCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("ramal", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.RegistroNaoEncontrado
                Return _sessao.TraduzPalavra("Registro não encontrado", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.RGCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("RG", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.RGJaExistente
                Return _sessao.TraduzPalavra("Já existe uma pessoa cadastrada com este", False, False) & " " & _sessao.TraduzPalavra("RG", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.RGSSPCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("SSP", False, False).ToLower & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.UFCaracsInvalidos
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("UF", False, False) & " " & _sessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.AdmissaoVazio
                Return _sessao.TraduzPalavra("O campo", False, False) & " " & _sessao.TraduzPalavra("admissão", False, False).ToLower & " " & _sessao.TraduzPalavra("está vazio", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.AdmissaoInvalido
                Return _sessao.TraduzPalavra("Data de admissão inválida", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.DemissaoInvalido
                Return _sessao.TraduzPalavra("Data de demissão inválida", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NascimentoInvalido
                Return _sessao.TraduzPalavra("Data de nascimento inválida", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.RgExpedicaoInvalido
                Return _sessao.TraduzPalavra("Data de expedição do Rg inválida", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.UsuarioNaoEncontrado
                Return _sessao.TraduzPalavra("Usuário não encontrado", False, False)
        End Select

        Return String.Empty

    End Function

    ''' <summary>
    ''' Puts one sliced value into the structure according to the layout field code. The structure
    ''' is passed ByRef so that the assignments, and any record loaded by the lookups, reach the
    ''' caller's variable.
    ''' </summary>
    Private Sub CarregarEstruturaFuncionarios(ByVal linha As Byte, ByVal valor As String, ByRef dadosFuncionario As Funcionarios.stuFuncionario)

        Select Case linha
            Case ImportacaoFuncionariosLayout.CampoImportacao.NumeroFolha
                'Numero Folha
                dadosFuncionario.NFolha = valor
                ' Finding an existing employee by NFolha loads the stored record into the
                ' structure; fields applied after this in campo order then overwrite it, so the
                ' save becomes an update.
                dadosFuncionario.ID = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.NFolha, dadosFuncionario.NFolha)
                If dadosFuncionario.ID > 0 Then
                    _funcionarios.LocalizarFuncionario(dadosFuncionario.ID, dadosFuncionario)
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.RG
                'RG
                dadosFuncionario.RG = valor
                ' RG is used to find an existing employee only when the NFolha lookup has not
                ' already set an ID.
                If dadosFuncionario.ID = 0 Then
                    dadosFuncionario.ID = _funcionarios.RetornaID(Funcionarios.CamposPesquisa.RG, dadosFuncionario.RG)
                    If dadosFuncionario.ID > 0 Then
                        _funcionarios.LocalizarFuncionario(dadosFuncionario.ID, dadosFuncionario)
                    End If
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.CPF
                'CPF 
                dadosFuncionario.CPF = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Nome
                'Nome
                dadosFuncionario.Nome = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Empresa
                'Empresa
                dadosFuncionario.EmpresaID = RetornarIdEmpresa(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Departamento
                'Departamento 
                dadosFuncionario.DepartamentoID = RetornarIdDepartamento(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Funcao
                'Função
                dadosFuncionario.FuncaoID = RetornarIdFuncao(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Admissao
                'Admissão 
                If IsDate(valor) AndAlso TestaPeriodoSmallDate(valor) Then
                    dadosFuncionario.Admissao = valor
                Else
                    dadosFuncionario.Admissao = Date.MaxValue
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.Demissao
                'Demissão 
                If IsDate(valor) AndAlso TestaPeriodoSmallDate(valor) Then
                    dadosFuncionario.Demissao = valor
                Else
                    dadosFuncionario.Demissao = Date.MaxValue
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.Ctps
                'CTPS 
                dadosFuncionario.CTPS = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Observacoes
                'Observações 
                dadosFuncionario.Obs = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Estrutura
                'Estrutura
                dadosFuncionario.EstruturaID = RetornarIDEstrutura(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Email
                'Email 
                dadosFuncionario.EMail = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.RGExpedicao
                'RG expedição 
                If IsDate(valor) AndAlso TestaPeriodoSmallDate(valor) Then
                    dadosFuncionario.RGExped = valor
                Else
                    dadosFuncionario.RGExped = Date.MaxValue
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.RGSSP
                'RG SSP 
                dadosFuncionario.RGSSP = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.TipoContrato
                'Tipo contrato
                valor = valor.ToLower.Trim
                Select Case valor
                    Case _espanholHorista
                        dadosFuncionario.TipoContrato = TipoContrato.Horista
                    Case _espanholMensalista
                        dadosFuncionario.TipoContrato = TipoContrato.Mensalista
                End Select

            Case ImportacaoFuncionariosLayout.CampoImportacao.Salario
                ' TryParse writes straight into Salario. A parsed value then goes through
                ' AcertaSeparador, and text that does not parse gives 0.
                If Double.TryParse(valor, dadosFuncionario.Salario) Then
                    dadosFuncionario.Salario = AcertaSeparador(dadosFuncionario.Salario)
                Else
                    dadosFuncionario.Salario = 0
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.Carga
                'Carga horária
                If Not Double.TryParse(valor, dadosFuncionario.CargaHoraria) Then
                    dadosFuncionario.CargaHoraria = 0
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.Endereco
                'Endereço
                dadosFuncionario.Endereco = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Bairro
                'Bairro
                dadosFuncionario.Bairro = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.CEP
                'CEP 
                dadosFuncionario.Cep = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Cidade
                'Cidade
                dadosFuncionario.Cidade = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Sexo
                'Sexo
                Boolean.TryParse(valor, dadosFuncionario.SexoMasculino)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Naturalidade
                'Naturalidade 
                dadosFuncionario.Naturalidade = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Nascimento
                'Nascimento
                If IsDate(valor) AndAlso TestaPeriodoSmallDate(valor) Then
                    dadosFuncionario.Nascimento = valor
                Else
                    dadosFuncionario.Nascimento = Date.MaxValue
                End If

            Case ImportacaoFuncionariosLayout.CampoImportacao.Nacionalidade
                'País (nacionalidade)
                dadosFuncionario.Pais = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Pai
                'Pai
                dadosFuncionario.NomePai = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Mae
                'Mãe
                dadosFuncionario.NomeMae = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.UF
                'UF
                dadosFuncionario.UF = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.NumeroPis
                'Número PIS
                dadosFuncionario.NPis = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Ramal
                'Ramal
                dadosFuncionario.Ramal = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Telefone
                'Telefone
                dadosFuncionario.Telefone = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Celular
                'Celular
                dadosFuncionario.Celular = valor

            Case ImportacaoFuncionariosLayout.CampoImportacao.Filtro1
                'Filtro 1
                dadosFuncionario.Filtro1ID = RetornarIDFiltro1(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Filtro2
                'Filtro 2
                dadosFuncionario.Filtro2ID = RetornarIDFiltro2(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Filtro3
                'Filtro 3
                dadosFuncionario.Filtro3ID = RetornarIDFiltro3(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Filtro4
                'Filtro 4
                dadosFuncionario.Filtro4ID = RetornarIDFiltro4(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Filtro5
                'Filtro 5
                dadosFuncionario.Filtro5ID = RetornarIDFiltro5(valor)

            Case ImportacaoFuncionariosLayout.CampoImportacao.Foto
                ' Only the path is kept here; the image is loaded in ImportarArquivo once the
                ' record has been saved.
                _caminhoFoto = valor

        End Select

    End Sub

    ''' <summary>
    ''' Resolves a company ID from a CNPJ and creates the company when none is found. An empty CNPJ
    ''' returns the company with the lowest ID, or creates a placeholder with a translated name and
    ''' CNPJ "1" when the table is empty.
    ''' </summary>
    Private Function RetornarIdEmpresa(ByVal empresaCnpj As String) As Integer

        Dim empresas As New Empresas(_sessao, False)
        Dim empresa As New Empresas.stuEMPRESA
        Dim resultado As Integer

        If empresaCnpj = String.Empty Then
            Using tabela As DataTable = _bancoDeDados.RetornaTabela("select id from empresas order by id", 1)
                If tabela.Rows.Count > 0 Then Return tabela.Rows(0)("id")
                empresa.Nome = "<" & _sessao.TraduzPalavra("Nome", False, False) & " " & _sessao.TraduzPalavra("da", False, False) & " " & _sessao.TraduzPalavra("empresa", False, False).ToLower & ">"
                empresa.CNPJ = "1"
                ' Empresas refuses a company without a valid tributação; same one as an unknown CNPJ below.
                empresa.TributacaoID = 1
                empresas.IncluirEmpresa(empresa)
                ' Queried again by lowest ID because the placeholder is the only company at this
                ' point; resultado stays 0 if the insert added nothing.
                Using tabela2 As DataTable = _bancoDeDados.RetornaTabela("select id from empresas order by id", 1)
                    If tabela2.Rows.Count > 0 Then resultado = tabela2.Rows(0)("id")
                End Using
            End Using
            Return resultado
        End If

        ' Single quotes are doubled so the value stays inside the quoted literal: a CNPJ of 12'3
        ' is sent as '12''3'.
        Using tabela As DataTable = _bancoDeDados.RetornaTabela("select id from empresas where cnpj = '" & Replace(empresaCnpj, "'", "''") & "'", 0)
            If tabela.Rows.Count > 0 Then Return tabela.Rows(0)("id")
            ' A new company gets the CNPJ text as its name as well, which is why its ID is then
            ' fetched by name.
            empresa.Nome = empresaCnpj
            empresa.CNPJ = empresaCnpj
            empresa.TributacaoID = 1
            empresas.IncluirEmpresa(empresa)
            resultado = empresas.RetornaID(empresa.Nome)
        End Using

        Return resultado

    End Function

    ''' <summary>
    ''' Finds a department by exact description and creates it when missing; an empty name maps to
    ''' the translated "(Desconhecida)" department, which is looked up with a parameterized query
    ''' and created on first use.
    ''' </summary>
    Private Function RetornarIdDepartamento(ByVal nomeDepartamento As String) As Integer

        Dim resultado As Integer
        Dim departamento As New Departamentos(_sessao)
        Dim departamentoStru As New Departamentos.stuDepartamento
        Dim sql As String

        If nomeDepartamento = String.Empty Then
            _bancoDeDados.PreparaSelectComando("select id from departamentos where descricao = @descricao", 0)
            _bancoDeDados.Insere_Parametro("@descricao", "(" & _sessao.TraduzPalavra("Desconhecida", False, False) & ")", TiposCampos.Texto)
            Using tabela As DataTable = _bancoDeDados.RetornaSelectComando()
                If tabela.Rows.Count > 0 Then
                    resultado = tabela.Rows(0)("id")
                    Return resultado
                End If
                departamentoStru.Descricao = "(" & _sessao.TraduzPalavra("Desconhecida", False, False) & ")"
                departamento.IncluirDepartamento(departamentoStru)
                ' The new ID is fetched by the same translated description that was just inserted.
                resultado = departamento.RetornaID("(" & _sessao.TraduzPalavra("Desconhecida", False, False) & ")")
                Return resultado
            End Using
        End If

        sql = "select id from departamentos where descricao = '" & Replace(nomeDepartamento, "'", "''") & "'"
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(sql, 0)
            If tabela.Rows.Count > 0 Then
                resultado = tabela.Rows(0)("id")
                Return resultado
            Else
                departamentoStru.Descricao = nomeDepartamento
                departamento.IncluirDepartamento(departamentoStru)
                ' After the insert the ID is looked up by description, so it depends on
                ' IncluirDepartamento storing the name unchanged.
                resultado = departamento.RetornaID(nomeDepartamento)
            End If
        End Using

        Return resultado

    End Function

    ''' <summary>
    ''' Same find-or-create rule as departments, applied to functions, with the translated
    ''' "(Desconhecida)" function used for an empty name.
    ''' </summary>
    Private Function RetornarIdFuncao(ByVal nomeFuncao As String) As Integer

        Dim resultado As Integer
        Dim sql As String
        Dim funcao As New Funcoes(_sessao)
        Dim funcaoStru As New Funcoes.stuFuncao

        If nomeFuncao = String.Empty Then
            _bancoDeDados.PreparaSelectComando("select id from funcoes where descricao = @descricao", 0)
            _bancoDeDados.Insere_Parametro("@descricao", "(" & _sessao.TraduzPalavra("Desconhecida", False, False) & ")", TiposCampos.Texto)
            Using tabela As DataTable = _bancoDeDados.RetornaSelectComando()
                If tabela.Rows.Count > 0 Then
                    resultado = tabela.Rows(0)("id")
                    Return resultado
                Else
                    funcaoStru.Descricao = "(" & _sessao.TraduzPalavra("Desconhecida", False, False) & ")"
                    funcao.IncluirFuncao(funcaoStru)
                    resultado = funcao.RetornaID("(" & _sessao.TraduzPalavra("Desconhecida", False, False) & ")")
                    Return resultado
                End If
            End Using
        End If

        sql = "select id from funcoes where descricao = '" & Replace(nomeFuncao, "'", "''") & "'"
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(sql, 0)
            If tabela.Rows.Count > 0 Then
                resultado = tabela.Rows(0)("id")
                Return resultado
            End If
            funcaoStru.Descricao = nomeFuncao
            funcao.IncluirFuncao(funcaoStru)
            ' The ID of the function just created is fetched by its description.
            resultado = funcao.RetornaID(nomeFuncao)
        End Using

        Return resultado

    End Function

    ''' <summary>
    ''' Only looks structures up by code and never creates one; it returns 0 both for a code that
    ''' parses to 0 and for a code that is not found.
    ''' </summary>
    Private Function RetornarIDEstrutura(ByVal estruturaCodigo As String) As Integer

        Dim sql As String
        Dim estruturaID As Integer

        Dim codEstrutura As Integer
        ' Only an integer equal to 0 short-circuits; "007" parses to 7, so it is still searched as
        ' the text '007', and non-numeric codes are searched as given.
        If Integer.TryParse(estruturaCodigo, codEstrutura) Then
            If codEstrutura = 0 Then
                Return codEstrutura
            End If
        End If

        sql = "select id from estruturas where codigo = '" & Replace(estruturaCodigo, "'", "''") & "'"
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(sql, 0)
            If tabela.Rows.Count > 0 Then
                estruturaID = tabela.Rows(0)("id")
                Return estruturaID
            End If
        End Using

        Return estruturaID

    End Function

    ''' <summary>
    ''' Find-or-create by exact description. An empty name has no special case, so it is looked up
    ''' and, if absent, created like any other value.
    ''' </summary>
    Private Function RetornarIDFiltro1(ByVal Filtro1Nome As String) As Integer

        Dim Filtro1ID As Integer
        Dim Filtro1 As New Filtro1(_sessao)
        Dim Filtro1Stru As New Filtro1.stuFILTRO1
        Dim sql As String

        sql = "select id from filtro1 where descricao = '" & Replace(Filtro1Nome, "'", "''") & "'"
        ' Filtro1 and Filtro5 query through _consultas, while Filtro2 to Filtro4 use _bancoDeDados
        ' directly.
        Using tabela As DataTable = _consultas.RetornaTabela(sql, 0, False)
            If tabela.Rows.Count > 0 Then
                Filtro1ID = tabela.Rows(0)("id")
                Return Filtro1ID
            End If
            Filtro1Stru.Descricao = Filtro1Nome
            Filtro1.IncluirFiltro1(Filtro1Stru)
            Filtro1ID = Filtro1.RetornaID(Filtro1Nome)
            Return Filtro1ID
        End Using

    End Function

    ''' <summary>
    ''' Same find-or-create rule as Filtro1, applied to the filtro2 table.
    ''' </summary>
    Private Function RetornarIDFiltro2(ByVal Filtro2Nome As String) As Integer

        Dim Filtro2ID As Integer
        Dim Filtro2 As New Filtro2(_sessao)
        Dim Filtro2Stru As New Filtro2.stuFILTRO2
        Dim sql As String

        sql = "select id from filtro2 where descricao = '" & Replace(Filtro2Nome, "'", "''") & "'"
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(sql, 0)
            If tabela.Rows.Count > 0 Then
                Filtro2ID = tabela.Rows(0)("id")
                Return Filtro2ID
            End If
            Filtro2Stru.Descricao = Filtro2Nome
            Filtro2.IncluirFiltro2(Filtro2Stru)
            Filtro2ID = Filtro2.RetornaID(Filtro2Nome)
            Return Filtro2ID
        End Using

    End Function

    ''' <summary>
    ''' Same find-or-create rule as Filtro1, applied to the filtro3 table.
    ''' </summary>
    Private Function RetornarIDFiltro3(ByVal Filtro3Nome As String) As Integer

        Dim Filtro3ID As Integer
        Dim Filtro3 As New Filtro3(_sessao)
        Dim Filtro3Stru As New Filtro3.stuFILTRO3
        Dim sql As String

        sql = "select id from filtro3 where descricao = '" & Replace(Filtro3Nome, "'", "''") & "'"
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(sql, 0)
            If tabela.Rows.Count > 0 Then
                Filtro3ID = tabela.Rows(0)("id")
                Return Filtro3ID
            End If
            Filtro3Stru.Descricao = Filtro3Nome
            Filtro3.IncluirFiltro3(Filtro3Stru)
            Filtro3ID = Filtro3.RetornaID(Filtro3Nome)
            Return Filtro3ID
        End Using

    End Function

    ''' <summary>
    ''' Same find-or-create rule as Filtro1, applied to the filtro4 table.
    ''' </summary>
    Private Function RetornarIDFiltro4(ByVal Filtro4Nome As String) As Integer

        Dim Filtro4ID As Integer
        Dim Filtro4 As New Filtro4(_sessao)
        Dim Filtro4Stru As New Filtro4.stuFILTRO4
        Dim sql As String

        sql = "select id from filtro4 where descricao = '" & Replace(Filtro4Nome, "'", "''") & "'"
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(sql, 0)
            If tabela.Rows.Count > 0 Then
                Filtro4ID = tabela.Rows(0)("id")
                Return Filtro4ID
            End If
            Filtro4Stru.Descricao = Filtro4Nome
            Filtro4.IncluirFiltro4(Filtro4Stru)
            Filtro4ID = Filtro4.RetornaID(Filtro4Nome)
            Return Filtro4ID
        End Using

    End Function

    ''' <summary>
    ''' Same find-or-create rule as Filtro1, applied to the filtro5 table and queried through
    ''' _consultas.
    ''' </summary>
    Private Function RetornarIDFiltro5(filtro5Nome As String) As Integer

        Dim filtro5Id As Integer
        Dim filtro5 As New Filtro5(_sessao)
        Dim filtro5Stru As New Filtro5.stuFILTRO5
        Dim sql As String

        sql = "select id from filtro5 where descricao = '" & Replace(filtro5Nome, "'", "''") & "'"
        Using tabela As DataTable = _consultas.RetornaTabela(sql, 0, False)
            If tabela.Rows.Count > 0 Then
                filtro5Id = tabela.Rows(0)("id")
                Return filtro5Id
            End If
            filtro5Stru.Descricao = filtro5Nome
            filtro5.IncluirFiltro5(filtro5Stru)
            filtro5Id = filtro5.RetornaID(filtro5Nome)
            Return filtro5Id
        End Using

    End Function

End Class
