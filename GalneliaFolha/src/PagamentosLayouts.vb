Imports Galnelia.DBA
Imports System.IO

Public Class PagamentosLayouts
    '''<summary>
    ''' Definição da interface de dados
    ''' </summary>
    Private _bancoDeDados As IDBConnection

    '''<summary>
    ''' Guarda a consulta sql
    ''' </summary>
    Private _consultaSql As Text.StringBuilder

    '''<summary>
    ''' Uso da classe consultas
    ''' </summary>
    Private _consultas As Consultas

    '''<summary>
    ''' Informações da sessão
    ''' </summary>
    Private _sessao As Sessao

    '''<summary>
    ''' Evento que é disparado para informar o progresso em atividades, como a criação da exportação
    ''' </summary>
    Public Event Progresso(ByVal Total As Integer, ByVal Passo As Integer)

    '''<summary>
    ''' Guarda a resposta da geração da da exportação pagamento
    ''' </summary>
    Private resultado As RespostaGeracaoExportacaoPagamento

    ''' <summary>
    ''' Guarda se o usuário cancelou a geração da folha de pagamento
    ''' </summary>
    Private cancelou As Boolean = False

    ''' <summary>
    ''' Guarda o contador geral usado em todos os campos do arquivo de exportação
    ''' </summary>
    Private contadorGeral As Integer = 0

    '''<summary>
    ''' Inicia uma nova instância
    ''' </summary>
    Public Sub New(ByVal sessao As Sessao)
        _sessao = sessao
        _bancoDeDados = Cria_Database(_sessao)
        _consultas = New Consultas(_sessao)
        _consultaSql = New Text.StringBuilder()
    End Sub

#Region "Enumeradores"

    '''<summary>
    ''' Guarda as possibilidade de resultados da geração da exportação pagamento
    ''' </summary>
    Public Enum RespostaGeracaoExportacaoPagamento As Integer
        '''<summary>
        ''' Gerado com sucesso
        ''' </summary>
        OK = 0

        '''<summary>
        ''' Layout não encontrado
        ''' </summary>
        LayoutNaoExiste = 1

        '''<summary>
        ''' Não foi possível salvar o arquivo no local selecionado
        ''' </summary>
        FalhaSalvarArquivo = 2

        '''<summary>
        ''' Usuário cancelou a ação
        ''' </summary>
        CanceladoPeloUsuario = 3

    End Enum

    '''<summary>
    ''' Guarda as seções de um layout
    ''' </summary>
    Public Enum SecaoLayout As Byte
        '''<summary>
        ''' Seção Cabeçalho
        ''' </summary>
        Cabecalho = 0

        '''<summary>
        ''' Seção Detalhe
        ''' </summary>
        Detalhe = 1

        '''<summary>
        ''' Seção Rodapé
        ''' </summary>
        Rodape = 2

    End Enum

    '''<summary>
    ''' Lista de todos os campos possíveis na criação de um layout
    ''' </summary>
    Public Enum CampoLayout As Byte
        ''' <summary>
        ''' These numbers are stored in the comando column, so existing members must keep their
        ''' values. New ones go at the end. The Description text is what ImportarArquivoLayout
        ''' matches against when reading a layout file.
        ''' </summary>
        <System.ComponentModel.Description("Geral - Contador")> GeralContador = 0
        <System.ComponentModel.Description("Geral - Espaços")> GeralEspacos
        <System.ComponentModel.Description("Geral - Data e Hora")> GeralDataHora
        <System.ComponentModel.Description("Geral - Quebra Linha")> GeralQuebraLinha
        <System.ComponentModel.Description("Geral - Texto Fixo")> GeralTextoFixo
        <System.ComponentModel.Description("Banco - Nome do Banco")> BancoNome
        <System.ComponentModel.Description("Banco - Número do Banco")> BancoNumero
        <System.ComponentModel.Description("Conta Corrente - Número do Convênio")> ContaCorrenteNumeroConvenio
        <System.ComponentModel.Description("Conta Corrente - Agência")> ContaCorrenteAgencia
        <System.ComponentModel.Description("Conta Corrente - Agência Dígito")> ContaCorrenteAgenciaDigito
        <System.ComponentModel.Description("Conta Corrente - Número Conta")> ContaCorrenteNumeroConta
        <System.ComponentModel.Description("Conta Corrente - Número Conta Dígito")> ContaCorrenteNumeroContaDigito
        <System.ComponentModel.Description("Conta Corrente - Mensagem")> ContaCorrenteMensagem
        <System.ComponentModel.Description("Funcionário - Nome")> FuncionarioNome
        <System.ComponentModel.Description("Funcionário - CPF")> FuncionarioCpf
        <System.ComponentModel.Description("Funcionário - RG")> FuncionarioRg
        <System.ComponentModel.Description("Funcionário - Nome do Banco")> FuncionarioNomeBanco
        <System.ComponentModel.Description("Funcionário - Número do Banco")> FuncionarioNumeroBanco
        <System.ComponentModel.Description("Funcionário - Agência")> FuncionarioAgencia
        <System.ComponentModel.Description("Funcionário - Agência Dígito")> FuncionarioAgenciaDigito
        <System.ComponentModel.Description("Funcionário - Número Conta")> FuncionarioNumeroConta
        <System.ComponentModel.Description("Funcionário - Número Conta Dígito")> FuncionarioNumeroContaDigito
        <System.ComponentModel.Description("Folha de Pagamento - Descrição")> FolhaPagamentoDescricao
        <System.ComponentModel.Description("Folha de Pagamento - Data de Pagamento")> FolhaPagamentoDataPagamento
        <System.ComponentModel.Description("Folha de Pagamento - Saldo à receber Funcionário Inteiro")> FolhaPagamentoSaldoReceberInteiro
        <System.ComponentModel.Description("Folha de Pagamento - Saldo à receber Funcionário Decimal")> FolhaPagamentoSaldoReceberDecimal
        <System.ComponentModel.Description("Folha de Pagamento - Soma Saldos Inteiro")> FolhaPagamentoSomaSaldosInteiro
        <System.ComponentModel.Description("Folha de Pagamento - Soma Saldos Decimal")> FolhaPagamentoSomaSaldosDecimal
        <System.ComponentModel.Description("Empresa - Nome")> EmpresaNome
        <System.ComponentModel.Description("Empresa - CNPJ")> EmpresaCnpj

    End Enum

    '''<summary>
    ''' Lista de tipos de dados que o campo pode ter. Servirá de auxílio na criação do layout
    ''' </summary>
    Public Enum TipoDadoCampo As Byte
        Texto
        Numero
        Data
    End Enum

    '''<summary>
    ''' Lista de resultados que podem ser obtidos após o processo de criação do layout
    ''' </summary>
    Public Enum ResultadoGravacaoLayout As Byte
        OK
        NomeVazio
        NomeCaracteresInvalidos
        ValorVazio
        ValorCaracteresInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
        HouveErroInesperado
    End Enum


    '''<summary>
    ''' Lista de resultados que podem ser obtidos após o processo de exclusão do layout
    ''' </summary>
    Public Enum ResultadoExclusaoLayout As Byte
        OK
        RegistrosEmContasCorrentes
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum
#End Region

#Region "Classes"

    Public Class DadosPagamentoLayout
        Public Property LayoutId As Integer
        Public Property Nome As String
        Public Property Campo As CampoLayout
        Public Property Valor As String
        Public Property Ordem As Integer
        Public Property Secao As SecaoLayout
        Public Property TextosEmMaiusculo As Boolean
        Public Property NomeCampo As String
    End Class

#End Region

#Region "Métodos Públicos"

    '''<summary>
    ''' Método que realiza a validação para incluir um layout. Retornará os resultados dessa validação
    ''' </summary>
    Public Function IncluirLayout(dadosLayout As DadosPagamentoLayout) As ResultadoGravacaoLayout
        Return IncluirAlterarLayout(dadosLayout)
    End Function

    '''<summary>
    ''' Método que realiza a alteração para alterar um layout. Retornará os resultados dessa validação
    ''' </summary>
    Public Function AlterarLayout(dadosLayout As DadosPagamentoLayout) As ResultadoGravacaoLayout
        Return IncluirAlterarLayout(dadosLayout)
    End Function

    '''<summary>
    ''' Exclui o layout
    ''' </summary>
    ''' <param name="descricao">Descrição do layout</param>
    Public Function ExcluirLayout(ByVal descricao As String) As ResultadoExclusaoLayout
        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoLayout.UsuarioNaoEncontrado
        End If

        ' A layout is a set of rows sharing one name. Deletion is refused while any company
        ' account still refers to that name, and otherwise removes every field of the layout.
        If _bancoDeDados.TemRegistros("select id from contas_correntes where layout_pagamentos = '" & Replace(descricao, "'", "''") & "'", 0) Then
            Return ResultadoExclusaoLayout.RegistrosEmContasCorrentes
        End If

        _bancoDeDados.Inicia_Delete("pagamentos_layouts")
        _bancoDeDados.Insere_Where("nome", descricao, TiposCampos.Texto, "=")
        Dim retornoExcluir = _bancoDeDados.Atualiza

        ' Zero deleted rows means no layout had this name.
        If retornoExcluir = 0 Then
            Return ResultadoExclusaoLayout.RegistroNaoEncontrado
        End If

        GeraLog(_sessao, 89, "ID: " & descricao)

        Return ResultadoExclusaoLayout.OK
    End Function

    '''<summary>
    ''' Exclui o item do layout
    ''' </summary>
    ''' <param name="layoutId"> Id do layout </param>
    Public Function ExcluirItemLayout(ByVal layoutId As Integer) As ResultadoExclusaoLayout
        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoLayout.UsuarioNaoEncontrado
        End If

        If _bancoDeDados.TemRegistros("select id from contas_correntes where layout_pagamentos = '" & layoutId & "'", 0) Then
            Return ResultadoExclusaoLayout.RegistrosEmContasCorrentes
        End If

        _bancoDeDados.Inicia_Delete("pagamentos_layouts")
        _bancoDeDados.Insere_Where("id", layoutId, TiposCampos.Inteiro, "=")
        Dim retornoExcluir = _bancoDeDados.Atualiza

        If retornoExcluir = 0 Then
            Return ResultadoExclusaoLayout.RegistroNaoEncontrado
        End If

        GeraLog(_sessao, 89, "ID: " & layoutId)

        Return ResultadoExclusaoLayout.OK
    End Function

    '''<summary>
    ''' Altera o campo "textos_maiusculo"    
    ''' </summary>
    Public Sub AlterarTextosMaiusculo(ByVal layoutNome As String, ByVal textoMaiusculo As Boolean)
        ' The uppercase flag is stored on every field row but treated as a layout-wide setting, so
        ' all rows with the name are updated together. RetornarDescricaoLayout lists one entry per
        ' distinct name and flag pair, so mixed flags would show a name twice.
        _bancoDeDados.Inicia_Update("pagamentos_layouts")
        _bancoDeDados.Insere_Campo("textos_maiusculo", textoMaiusculo, TiposCampos.Booleano)
        _bancoDeDados.Insere_Where("nome", layoutNome, TiposCampos.Texto, "=")
        _bancoDeDados.Atualiza()
    End Sub

    '''<summary>
    ''' Altera o campo "layout_pagamentos" na tabela contas_correntes
    '''</summary>
    Public Sub AlterarDescricaoLayout(ByVal nomeLayoutAtual As String, ByVal nomeLayoutAnterior As String)
        ' Alterando somente os registros que possuem o nome do layout anterior
        _bancoDeDados.Inicia_Update("contas_correntes")
        _bancoDeDados.Insere_Campo("layout_pagamentos", nomeLayoutAtual, TiposCampos.Texto)
        _bancoDeDados.Insere_Where("layout_pagamentos", nomeLayoutAnterior, TiposCampos.Texto, "=")
        _bancoDeDados.Atualiza()

        ' Alterando somente os registros que possuem o nome do layout anterior
        _bancoDeDados.Inicia_Update("pagamentos_layouts")
        _bancoDeDados.Insere_Campo("nome", nomeLayoutAtual, TiposCampos.Texto)
        _bancoDeDados.Insere_Where("nome", nomeLayoutAnterior, TiposCampos.Texto, "=")
        _bancoDeDados.Atualiza()
    End Sub

    '''<summary>
    ''' Retorna todos os dados de um layout para serem exibidos
    ''' </summary>
    Public Sub LocalizarLayout(layoutId As Integer, ByRef Dados As DadosPagamentoLayout)
        _consultaSql.Clear()
        _consultaSql.Append("select * from pagamentos_layouts ")
        _consultaSql.Append("where id = ")
        _consultaSql.Append(layoutId)

        ' Dados is filled only when the id exists. Otherwise it is left as passed.
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(_consultaSql.ToString, 0)
            If tabela.Rows.Count > 0 Then
                CarregarDados(tabela.Rows(0), Dados)
            End If
        End Using
    End Sub

    '''<summary>
    ''' Faz o refazimento da ordem dos campos do layout
    ''' </summary>
    Public Function RefazerOrdemLayout(nome As String) As Integer
        ' Returns the next free position, one past the highest ordem. Example: existing orders 0
        ' to 4 give 5.
        _consultaSql.Clear()
        _consultaSql.Append("select ordem from pagamentos_layouts ")
        _consultaSql.Append("where nome = '")
        _consultaSql.Append(Replace(nome, "'", "''"))
        _consultaSql.Append("' order by ordem desc")

        Using tabela As DataTable = _bancoDeDados.RetornaTabela(_consultaSql.ToString, 0)
            If tabela.Rows.Count > 0 Then
                Return CInt(tabela.Rows(0)("ordem")) + 1
            End If
        End Using

        ' Nothing as Integer is 0, so an empty or unknown layout starts at position 0.
        Return Nothing
    End Function

    '''<summary>
    ''' Monta o exemplo do layout, população uma lista de texto e cores para que seja mostrado um texto colorido
    ''' </summary>
    ''' <param name="descricaoLayout"> Descrição do layout </param>
    ''' <param name="secao"> Seção desejada do exemplo </param>
    ''' <param name="Texto"> Lista de texto para exibição </param>
    ''' <param name="Cores"> Lista de cores para exibição </param>
    Public Sub ExemploLayout(ByVal descricaoLayout As String, ByVal secao As SecaoLayout, ByRef texto As List(Of String), ByRef cores As List(Of Color))
        _consultaSql.Clear()
        _consultaSql.Append("select comando, valor from pagamentos_layouts ")
        _consultaSql.Append("where nome = '")
        _consultaSql.Append(Replace(descricaoLayout, "'", "''"))
        _consultaSql.Append("' and secao = ")
        _consultaSql.Append(secao)
        _consultaSql.Append(" order by ordem")

        Dim colunaExemploTexto As String

        ' Builds a preview in which each field becomes a run of a placeholder letter or a literal.
        ' Texto and cores grow in step, one entry per field, and both lists must already exist.
        ' For fields whose value is a width number, the run length is that number, and a
        ' non-numeric value gives an empty run. Other fields use the length of the value. Date
        ' fields show the format string itself.
        Using tabela As DataTable = _bancoDeDados.RetornaTabela(_consultaSql.ToString, 0)
            For Each linha As DataRow In tabela.Rows

                colunaExemploTexto = linha("valor").ToString
                Dim quantidade As Integer = 0

                Select Case CType(linha("comando"), CampoLayout)

                    Case CampoLayout.GeralContador
                        texto.Add(StrDup(colunaExemploTexto.Length, "c"))
                        cores.Add(Color.Green)
                    Case CampoLayout.GeralEspacos
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, " "))
                        cores.Add(Color.Black)
                    Case CampoLayout.GeralTextoFixo
                        texto.Add(colunaExemploTexto)
                        cores.Add(Color.Black)
                    Case CampoLayout.GeralQuebraLinha
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, Environment.NewLine))
                        cores.Add(Color.Black)
                    Case CampoLayout.GeralDataHora
                        texto.Add(colunaExemploTexto)
                        cores.Add(Color.Green)
                    Case CampoLayout.BancoNome
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "a"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.BancoNumero
                        texto.Add(StrDup(colunaExemploTexto.Length, "b"))
                        cores.Add(Color.Red)
                    Case CampoLayout.EmpresaNome
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "c"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.EmpresaCnpj
                        texto.Add(StrDup(colunaExemploTexto.Length, "d"))
                        cores.Add(Color.Red)
                    Case CampoLayout.ContaCorrenteNumeroConvenio
                        texto.Add(StrDup(colunaExemploTexto.Length, "e"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.ContaCorrenteAgencia
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "f"))
                        cores.Add(Color.Red)
                    Case CampoLayout.ContaCorrenteAgenciaDigito
                        texto.Add(StrDup(colunaExemploTexto.Length, "g"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.ContaCorrenteNumeroConta
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "h"))
                        cores.Add(Color.Orange)
                    Case CampoLayout.ContaCorrenteNumeroContaDigito
                        texto.Add(StrDup(colunaExemploTexto.Length, "i"))
                        cores.Add(Color.Brown)
                    Case CampoLayout.ContaCorrenteMensagem
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "j"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.FuncionarioNome
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "l"))
                        cores.Add(Color.Green)
                    Case CampoLayout.FuncionarioCpf
                        texto.Add(StrDup(colunaExemploTexto.Length, "m"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.FuncionarioRg
                        texto.Add(StrDup(colunaExemploTexto.Length, "n"))
                        cores.Add(Color.Purple)
                    Case CampoLayout.FuncionarioNomeBanco
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "o"))
                        cores.Add(Color.Red)
                    Case CampoLayout.FuncionarioNumeroBanco
                        texto.Add(StrDup(colunaExemploTexto.Length, "p"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.FuncionarioAgencia
                        texto.Add(StrDup(colunaExemploTexto.Length, "q"))
                        cores.Add(Color.Red)
                    Case CampoLayout.FuncionarioAgenciaDigito
                        texto.Add(StrDup(colunaExemploTexto.Length, "r"))
                        cores.Add(Color.Black)
                    Case CampoLayout.FuncionarioNumeroConta
                        texto.Add(StrDup(colunaExemploTexto.Length, "s"))
                        cores.Add(Color.Black)
                    Case CampoLayout.FuncionarioNumeroContaDigito
                        texto.Add(StrDup(colunaExemploTexto.Length, "t"))
                        cores.Add(Color.Green)
                    Case CampoLayout.FolhaPagamentoDescricao
                        Int32.TryParse(colunaExemploTexto, quantidade)
                        texto.Add(StrDup(quantidade, "u"))
                        cores.Add(Color.Green)
                    Case CampoLayout.FolhaPagamentoDataPagamento
                        texto.Add(colunaExemploTexto)
                        cores.Add(Color.BlueViolet)
                    Case CampoLayout.FolhaPagamentoSaldoReceberInteiro
                        texto.Add(StrDup(colunaExemploTexto.Length, "x"))
                        cores.Add(Color.DarkBlue)
                    Case CampoLayout.FolhaPagamentoSaldoReceberDecimal
                        texto.Add(StrDup(colunaExemploTexto.Length, "z"))
                        cores.Add(Color.Blue)
                    Case CampoLayout.FolhaPagamentoSomaSaldosInteiro
                        texto.Add(StrDup(colunaExemploTexto.Length, "w"))
                        cores.Add(Color.Green)
                    Case CampoLayout.FolhaPagamentoSomaSaldosDecimal
                        texto.Add(StrDup(colunaExemploTexto.Length, "n"))
                        cores.Add(Color.Maroon)
                End Select

            Next
        End Using

    End Sub

    '''<summary>
    ''' Retorna qual o tipo de dado que o campo será passado e que será utilizado na inclusão/alteração do layout
    ''' </summary>
    ''' <param name="campo"> Campo a ser verificado o tipo de dado</param>
    ''' <returns> Enumerador <see cref="TipoDadoCampo"/> da RetornarTipoDadoCampo </returns>
    Public Function RetornarTipoDadoCampo(ByVal campo As CampoLayout) As TipoDadoCampo

        Select Case campo

            Case CampoLayout.GeralContador
                Return TipoDadoCampo.Numero
            Case CampoLayout.GeralDataHora
                Return TipoDadoCampo.Data
            Case CampoLayout.GeralEspacos
                Return TipoDadoCampo.Texto
            Case CampoLayout.GeralQuebraLinha
                Return TipoDadoCampo.Texto
            Case CampoLayout.ContaCorrenteAgencia
                Return TipoDadoCampo.Numero
            Case CampoLayout.ContaCorrenteAgenciaDigito
                Return TipoDadoCampo.Texto
            Case CampoLayout.ContaCorrenteMensagem
                Return TipoDadoCampo.Texto
            Case CampoLayout.ContaCorrenteNumeroConta
                Return TipoDadoCampo.Numero
            Case CampoLayout.ContaCorrenteNumeroContaDigito
                Return TipoDadoCampo.Texto
            Case CampoLayout.ContaCorrenteNumeroConvenio
                Return TipoDadoCampo.Numero
            Case CampoLayout.GeralTextoFixo
                Return TipoDadoCampo.Texto
            Case CampoLayout.BancoNome
                Return TipoDadoCampo.Texto
            Case CampoLayout.BancoNumero
                Return TipoDadoCampo.Numero
            Case CampoLayout.EmpresaNome
                Return TipoDadoCampo.Texto
            Case CampoLayout.EmpresaCnpj
                Return TipoDadoCampo.Texto
            Case CampoLayout.FuncionarioNome
                Return TipoDadoCampo.Texto
            Case CampoLayout.FuncionarioCpf
                Return TipoDadoCampo.Numero
            Case CampoLayout.FuncionarioRg
                Return TipoDadoCampo.Numero
            Case CampoLayout.FuncionarioNomeBanco
                Return TipoDadoCampo.Texto
            Case CampoLayout.FuncionarioNumeroBanco
                Return TipoDadoCampo.Numero
            Case CampoLayout.FuncionarioAgencia
                Return TipoDadoCampo.Numero
            Case CampoLayout.FuncionarioAgenciaDigito
                Return TipoDadoCampo.Texto
            Case CampoLayout.FuncionarioNumeroConta
                Return TipoDadoCampo.Numero
            Case CampoLayout.FuncionarioNumeroContaDigito
                Return TipoDadoCampo.Texto
            Case CampoLayout.FolhaPagamentoDescricao
                Return TipoDadoCampo.Texto
            Case CampoLayout.FolhaPagamentoDataPagamento
                Return TipoDadoCampo.Data
            Case CampoLayout.FolhaPagamentoSaldoReceberInteiro
                Return TipoDadoCampo.Numero
            Case CampoLayout.FolhaPagamentoSaldoReceberDecimal
                Return TipoDadoCampo.Numero
            Case CampoLayout.FolhaPagamentoSomaSaldosInteiro
                Return TipoDadoCampo.Numero
            Case CampoLayout.FolhaPagamentoSomaSaldosDecimal
                Return TipoDadoCampo.Numero
            Case Else
                Return TipoDadoCampo.Texto
        End Select
    End Function

    '''<summary>
    ''' Retorna o ID do layout pela sua descrição
    ''' </summary>
    ''' <param name="descricao"> Descrição do layout </param>
    Public Function RetornarIdLayoutExportacao(ByVal descricao As String) As Integer
        _consultaSql.Clear()
        _consultaSql.Append("select id from pagamentos_layouts ")
        _consultaSql.Append("where nome = '")
        _consultaSql.Append(Replace(descricao, "'", "''"))
        _consultaSql.Append("'")

        ' Each field of a layout is its own row, so this returns the id of one of the rows with
        ' that name. An unknown name gives 0.
        Dim retorno As DataTable = _consultas.RetornaTabela(_consultaSql.ToString, 1, False)

        If retorno.Rows.Count > 0 Then
            Return CInt(retorno.Rows(0)("id"))
        Else
            Return Nothing
        End If
    End Function

    '''<summary>
    ''' Retorna os dados de um layout
    ''' </summary>
    ''' <param name="layoutDescricao"> Descrição do layout </param>
    ''' <param name="secao"> Seção do layout </param>
    ''' <return> <see cref="Enumerable"/> com a classe da DadosPagamentoLayout que possui os dados do layout </return>
    Public Function RetornarDadosLayout(layoutDescricao As String, secao As SecaoLayout) As IEnumerable(Of DadosPagamentoLayout)
        _consultaSql.Clear()
        _consultaSql.Append("select id, nome, comando, valor, ordem, secao, textos_maiusculo ")
        _consultaSql.Append("from pagamentos_layouts ")
        _consultaSql.Append("where nome = '")
        _consultaSql.Append(Replace(layoutDescricao, "'", "''"))
        _consultaSql.Append("' and secao = ")
        _consultaSql.Append(secao)
        _consultaSql.Append(" order by ordem")

        Dim tabelaDadosLayout As DataTable = _consultas.RetornaTabela(_consultaSql.ToString, 0, False)
        Dim retorno As New List(Of DadosPagamentoLayout)
        Dim dados As DadosPagamentoLayout

        For Each linha As DataRow In tabelaDadosLayout.Rows
            dados = New DadosPagamentoLayout
            CarregarDados(linha, dados)
            retorno.Add(dados)
        Next

        Return retorno
    End Function

    '''<summary>
    ''' Retorna toda a descrição dos layouts de exportação
    ''' </summary>
    Public Function RetornarDescricaoLayout() As DataTable

        Dim consulta As String = "select distinct nome, textos_maiusculo from pagamentos_layouts order by nome"

        Dim resultado As DataTable = _consultas.RetornaTabela(consulta, 0, False)

        Return resultado

    End Function

    '''<summary>
    ''' Importa um layout já existente de um sistema
    ''' </summary>
    ''' <param name="caminhoArquivoTexto">Caminho onde está o arquivo de texto importado</param>
    ''' <param name="nomeLayout">Referência para passar o nome do layout para a tela</param>
    ''' <param name="textoMaiusculo">Referência para passar se o texto será em maiúsculo para a tela</param>
    Public Function ImportarArquivoLayout(ByVal caminhoArquivoTexto As String,
                                          ByRef nomeLayout As String,
                                          ByRef textoMaiusculo As Boolean) As ResultadoGravacaoLayout

        Try
            Dim dadosArquivo As New DadosPagamentoLayout

            ' Expected file format: the first line is the layout name and the second is True or
            ' False for uppercase. Each later line is a section digit (0, 1 or 2) followed by
            ' "Field description=value". The description must match a Description attribute in
            ' CampoLayout.
            Using leitorDoArquivoDeTexto As New StreamReader(caminhoArquivoTexto, ENCODING_WINDOWS_1252, True)

                nomeLayout = leitorDoArquivoDeTexto.ReadLine()
                ' The result is not checked. If deletion is refused, for example because an
                ' account uses this name, the imported rows are added alongside the existing ones.
                ExcluirLayout(nomeLayout)
                Boolean.TryParse(leitorDoArquivoDeTexto.ReadLine(), dadosArquivo.TextosEmMaiusculo)

                Dim colunas As String()
                Dim secao As SecaoLayout
                Dim linha As String
                Dim ordem As Integer

                ' Order starts at 0 and advances only for saved lines. The first line that fails
                ' validation stops the import, and the lines before it remain saved.
                While Not leitorDoArquivoDeTexto.EndOfStream

                    linha = leitorDoArquivoDeTexto.ReadLine()

                    If String.IsNullOrWhiteSpace(linha) = False Then

                        ' A first character that is not a digit throws here and is reported as
                        ' HouveErroInesperado.
                        secao = CType(CByte(linha.Substring(0, 1)), SecaoLayout)

                        ' The same object is reused for every line. LayoutId stays 0, so
                        ' IncluirLayout always inserts.
                        dadosArquivo.Nome = nomeLayout
                        dadosArquivo.Secao = secao
                        dadosArquivo.Ordem = ordem
                        textoMaiusculo = dadosArquivo.TextosEmMaiusculo

                        'Série de manipulaçãoes necessárias para quebrar o valor da coluna em 2 partes
                        linha = linha.Substring(1)
                        ' Only the text between the first and second "=" is kept as the value, so
                        ' a value containing "=" is cut. A line with no "=" throws and is reported
                        ' as HouveErroInesperado.
                        colunas = linha.Split("="c)
                        dadosArquivo.Valor = colunas(1).Trim()

                        'Verifica a descrição do campo que está no arquivo de texto
                        dadosArquivo.Campo = RetornarValorEnumDescricao(Of CampoLayout)(colunas(0).Trim())

                        Dim resultadoConsistencia = ConsistirDados(dadosArquivo)

                        If resultadoConsistencia = ResultadoGravacaoLayout.OK Then
                            IncluirLayout(dadosArquivo)
                            ordem = ordem + 1
                            Continue While
                        End If

                        Return resultadoConsistencia

                    End If

                End While

            End Using
        Catch ex As Exception

            GravaErro(_sessao, ex)

            Return ResultadoGravacaoLayout.HouveErroInesperado
        End Try

        Return ResultadoGravacaoLayout.OK
    End Function

    '''<summary>
    ''' Retorna um DataTable com as descrições do campos
    ''' </summary>
    Public Function RetornarListaCampos() As DataTable
        Dim dt As New DataTable

        dt.Columns.Add("id", GetType(Byte))
        dt.Columns.Add("descricao", GetType(String))

        ' The id column is Byte to match the enum's underlying type. The description shown is the
        ' translated Description attribute.
        For Each i As CampoLayout In System.Enum.GetValues(GetType(CampoLayout))
            Dim descricao = _sessao.TraduzPalavra(RetornaDescricaoValorEnum(i), False, False)
            dt.Rows.Add(i, descricao)
        Next

        Return dt
    End Function

    '''<summary>
    ''' Método que fará a criação do arquivo de exportação da folha de pagamento passada
    ''' Arquivo gerado do tipo texto com o mesmo layout cadastrado
    ''' </summary>
    ''' <param name="FolhaID">Id da folha a ser exportada</param>
    ''' <param name="ContaEmpresaId">Id da conta da empresa das transações</param>
    ''' <param name="Caminho">Caminho que deve ser criado o arquivo conta com o nome do arquivo</param>
    ''' <returns>Retorna Ok caso seja gerado o arquivo, outros erros de acordo com a possibilidade</returns>
    Public Function ExportarPagamentos(ByVal FolhaID As Integer, ByVal ContaEmpresaId As Integer, ByVal Caminho As String) As RespostaGeracaoExportacaoPagamento
        'Guarda o arquivo de exportação do pagamento
        Dim arquivoExportacaoPagamento As New Text.StringBuilder
        Dim tabela As DataTable

        cancelou = False
        contadorGeral = 0
        resultado = RespostaGeracaoExportacaoPagamento.OK

        ' The layout is linked to the company account by name, not by id. A missing account
        ' returns LayoutNaoExiste. An account with an unknown layout name finds no fields and
        ' produces only empty detail lines.
        tabela = _bancoDeDados.RetornaTabela("select layout_pagamentos from contas_correntes where id = " & ContaEmpresaId, 0)

        If tabela.Rows.Count = 0 Then
            'Caso não ache o layout passado
            Return RespostaGeracaoExportacaoPagamento.LayoutNaoExiste
        End If

        Dim nomeLayout As String = tabela.Rows(0)(0).ToString

        'Estamos fazendo umaverificação prévia da existência dos dados que serão inseridos no arquivo de exportação
        Dim dadosExportacao As DataTable = RetornaDadosExportacao(FolhaID, ContaEmpresaId)

        'Criamos o CABEÇALHO do arquivo
        resultado = MontarArquivoExportacao(nomeLayout, dadosExportacao, SecaoLayout.Cabecalho, arquivoExportacaoPagamento)

        'Dando a possibilidade para o usuário obter possíveis erros ou cancelar a geração
        If resultado <> RespostaGeracaoExportacaoPagamento.OK Then
            Return resultado
        End If

        'Criamos o DETALHE do arquivo
        resultado = MontarArquivoExportacao(nomeLayout, dadosExportacao, SecaoLayout.Detalhe, arquivoExportacaoPagamento)

        If resultado <> RespostaGeracaoExportacaoPagamento.OK Then
            Return resultado
        End If

        'Criamos o RODAPÉ do arquivo
        resultado = MontarArquivoExportacao(nomeLayout, dadosExportacao, SecaoLayout.Rodape, arquivoExportacaoPagamento)

        If resultado <> RespostaGeracaoExportacaoPagamento.OK Then
            Return resultado
        End If

        Try
            ' False overwrites any existing file. Encoding.Default is the machine's ANSI code
            ' page, not UTF-8.
            Using streamWriter As New StreamWriter(Caminho, False, Text.Encoding.Default)
                streamWriter.Write(arquivoExportacaoPagamento.ToString)
            End Using
        Catch ex As Exception
            GravaErro(_sessao, ex)
            Return RespostaGeracaoExportacaoPagamento.FalhaSalvarArquivo
        End Try

        Return RespostaGeracaoExportacaoPagamento.OK
    End Function

    '''<summary>
    ''' Método que cancela a geração do pagamento
    ''' </summary>
    Public Sub CancelaGeracao()
        cancelou = True
    End Sub

#End Region

#Region "Métodos Privados"

    '''<summary>
    ''' Faz a real inclusão ou alteração do layout
    ''' </summary>
    Private Function IncluirAlterarLayout(dadosLayout As DadosPagamentoLayout) As ResultadoGravacaoLayout
        Dim resultado = ConsistirDados(dadosLayout)

        If resultado <> ResultadoGravacaoLayout.OK Then
            Return resultado
        End If

        ' A LayoutId of Nothing is 0 for Integer, so 0 means insert and any other id updates that
        ' single field row.
        If dadosLayout.LayoutId = Nothing Then
            _bancoDeDados.Inicia_Insert("pagamentos_layouts")
        Else
            _bancoDeDados.Inicia_Update("pagamentos_layouts")
            _bancoDeDados.Insere_Where("id", dadosLayout.LayoutId, TiposCampos.Inteiro, "=")
        End If

        _bancoDeDados.Insere_Campo("nome", dadosLayout.Nome, TiposCampos.Texto)
        _bancoDeDados.Insere_Campo("comando", CByte(dadosLayout.Campo), TiposCampos.Inteiro)
        _bancoDeDados.Insere_Campo("valor", dadosLayout.Valor, TiposCampos.Texto)
        _bancoDeDados.Insere_Campo("ordem", dadosLayout.Ordem, TiposCampos.Inteiro)
        _bancoDeDados.Insere_Campo("secao", CByte(dadosLayout.Secao), TiposCampos.Inteiro)
        _bancoDeDados.Insere_Campo("textos_maiusculo", dadosLayout.TextosEmMaiusculo, TiposCampos.Booleano)

        Dim retornoAtualizacao As Integer
        retornoAtualizacao = _bancoDeDados.Atualiza

        ' Atualiza returns the number of affected rows. An update with an id that no longer exists
        ' comes back as 0.
        If retornoAtualizacao = 0 Then
            Return ResultadoGravacaoLayout.RegistroNaoEncontrado
        End If

        ' After an insert the new id is read back for the log entry. After an update the given id
        ' is logged.
        If dadosLayout.LayoutId = Nothing Then
            GeraLog(_sessao, 87, "ID: " + _bancoDeDados.RetornaUltimoID("pagamentos_layouts", "").ToString)
        Else
            GeraLog(_sessao, 88, "ID: " & dadosLayout.LayoutId)
        End If

        Return resultado
    End Function

    '''<summary>
    ''' Carrega todos os dados da coluna para um DadosPagamentoLayout
    ''' </summary>
    ''' <param name="linha"> A linha a  ser carregada </param>
    ''' <param name="Dados"> Classe DadosPagamentoLayout a ser carregada </param>
    Private Sub CarregarDados(linha As DataRow, ByRef Dados As DadosPagamentoLayout)
        ' Dados must already be an instance. The row must include every column read here, so
        ' queries feeding this method select at least these columns.
        Dados.LayoutId = CInt(linha("id"))
        Dados.Nome = linha("nome").ToString
        Dados.Valor = linha("valor").ToString
        Dados.Ordem = CInt(linha("ordem"))
        Dados.Campo = CType(linha("comando"), CampoLayout)
        Dados.Secao = CType(linha("secao"), SecaoLayout)
        Dados.TextosEmMaiusculo = CBool(linha("textos_maiusculo"))
        Dados.NomeCampo = RetornaDescricaoValorEnum(Dados.Campo)
    End Sub

    '''<summary>
    ''' Método que realiza as consistências para a inclusão ou alteração do layout
    ''' </summary>
    Private Function ConsistirDados(ByVal dadosLayout As DadosPagamentoLayout) As ResultadoGravacaoLayout
        ' Checks stop at the first failure, so only one problem is reported per call.
        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoLayout.UsuarioNaoEncontrado
        End If

        If String.IsNullOrEmpty(dadosLayout.Nome) Then
            Return ResultadoGravacaoLayout.NomeVazio
        End If

        If String.IsNullOrEmpty(dadosLayout.Valor) Then
            Return ResultadoGravacaoLayout.ValorVazio
        End If

        If _bancoDeDados.AntiSQLIn(dadosLayout.Nome) Then
            Return ResultadoGravacaoLayout.NomeCaracteresInvalidos
        End If

        If String.IsNullOrEmpty(dadosLayout.Valor) Then
            Return ResultadoGravacaoLayout.ValorVazio
        End If

        If _bancoDeDados.AntiSQLIn(dadosLayout.Valor) Then
            Return ResultadoGravacaoLayout.ValorCaracteresInvalidos
        End If

        Return ResultadoGravacaoLayout.OK
    End Function

    '''<summary>
    ''' Retorna um DataTable com os dados para a exportação pagamento com os dados já formatado para o layout
    ''' </summary>
    ''' <param name="FolhaID"> ID da folha de pagamento a ser exportada </param>
    ''' <param name="ContaEmpresaId"> Id da conta empresa das transações  </param>
    ''' <returns> Retorna um DataTable com TODA a informação necessária no arquivo de exportação pagamento </returns>
    Private Function RetornaDadosExportacao(ByVal FolhaID As Integer, ByVal ContaEmpresaID As Integer) As DataTable

        Dim consulta As New Text.StringBuilder

        '#### ALTERAR AQUI CASO ACRESCENTE ALGUM COMANDO #####
        '#### ISSO É FEITO PARA QUE NÃO SOBREPONHAM CAMPOS JÁ EXISTENTES #####
        consulta.Append("select distinct fu.id, b.descricao banco_nome, b.numero banco_numero, cc.agencia, cc.agencia_digito, cc.mensagem, cc.n_conta_corrente, cc.conta_corrente_digito, ")
        consulta.Append("cc.numero_convenio, e.nome empresa_nome, e.cnpj, fu.agencia funcionario_agencia, fu.agencia_digito funcionario_agencia_digito, fu.cpf, fu.nome funcionario_nome, ")
        consulta.Append("fu.n_conta_corrente func_n_conta_corrente, bf.descricao funcionario_banco_nome, bf.numero funcionario_banco_numero,  ")
        consulta.Append("fu.conta_corrente_digito func_conta_corrente_dig, fu.rg ")
        consulta.Append("from funcionarios fu ")
        consulta.Append("inner join contas_correntes cc on fu.conta_empresa_id = cc.id ")
        consulta.Append("inner join empresas e on fu.empresa_id = e.id ")
        consulta.Append("left join bancos b on cc.banco_id = b.id ")
        consulta.Append("left join bancos bf on fu.banco_id = bf.id ")
        ' These are left joins, but the filter on f.id keeps only employees with items in this
        ' folha. Distinct collapses the repeats caused by several items per employee.
        consulta.Append("left join folha_itens fi on fi.funcionario_id = fu.id ")
        consulta.Append("left join folha f on f.id = fi.folha_id ")
        consulta.Append("where cc.id = ")
        consulta.Append(ContaEmpresaID.ToString)
        consulta.Append(" and f.id = ")
        consulta.Append(FolhaID.ToString)

        Dim dataTableDadosExportacao As DataTable = _bancoDeDados.RetornaTabela(consulta.ToString, 0)

        PreencherDadosFolhaExportacao(FolhaID, dataTableDadosExportacao)

        'Deixando o CPF REALMENTE editável por ser necessário para o Itaú
        dataTableDadosExportacao.Columns("cpf").ReadOnly = False

        Return dataTableDadosExportacao
    End Function

    '''<summary>
    ''' Preenche os dados da folha para a criação da exportação
    ''' PEGA OS DADOS DA TABELA FOLHA
    ''' </summary>
    ''' <param name="FolhaID">Id da folha a ser exportada</param>
    ''' <param name="dataTableDadosExportacao">DataTable que contém as informações necessárias da exportação</param>
    Private Sub PreencherDadosFolhaExportacao(ByVal FolhaID As Integer, ByVal dataTableDadosExportacao As DataTable)
        Dim itensPagamento As New FolhaItens(_sessao)
        Dim saldoReceber As Double
        Dim somaSaldosEmpresa As Double
        Dim dataPagamento As DateTime

        'Pegando as informações necessárias da folha
        Dim dadosFolha As DataTable = _consultas.RetornaTabela("SELECT descricao, data_pagamento FROM folha where id = " & FolhaID, 0, False)
        ' The folha is read with Rows(0) and no row check, so the folha must exist.
        Dim folhaDescricao As String = dadosFolha.Rows(0)("descricao").ToString

        If dadosFolha.Rows(0)("data_pagamento") IsNot DBNull.Value Then
            dataPagamento = CDate(dadosFolha.Rows(0)("data_pagamento"))
        End If

        'Criando as colunas à mais que serão utilizadas
        dataTableDadosExportacao.Columns.Add("data_pagamento", GetType(Date))
        dataTableDadosExportacao.Columns.Add("descricao_folha", GetType(String))
        dataTableDadosExportacao.Columns.Add("saldo_funcionario", GetType(Double))
        dataTableDadosExportacao.Columns.Add("saldo_empresa", GetType(Double))

        For Each linha As DataRow In dataTableDadosExportacao.Rows
            'Só setamos caso tenha uma data setada
            If dataPagamento <> Nothing Then
                linha("data_pagamento") = dataPagamento
            End If

            linha("descricao_folha") = folhaDescricao

            'Setamos o saldo individual do funcionário
            saldoReceber = itensPagamento.RetornarSaldoTotalFuncionario(FolhaID, CInt(linha("ID")))
            linha("saldo_funcionario") = saldoReceber

            'Somamos em todos os saldos em uma variável para dar para o saldo da emrpesa posteriormente
            somaSaldosEmpresa = somaSaldosEmpresa + saldoReceber
        Next

        'Neste looping, atribuimos o valor total da soma de todos os saldos a receber
        For Each linha As DataRow In dataTableDadosExportacao.Rows
            linha("saldo_empresa") = somaSaldosEmpresa
        Next
    End Sub

    '''<summary>
    ''' Geração de uma linha do layout para ser criado o arquivo
    ''' </summary>
    ''' <param name="nomeLayout">Nome do layout</param>
    ''' <param name="dadosExportacao">DataTable com os dados da exportação</param>
    ''' <param name="secao">Secao da exportação</param>
    ''' <param name="arquivoExportacaoPagamento">StringBuilder com o arquivo a ser exportador (será preenchido neste método)</param>
    Private Function MontarArquivoExportacao(ByVal nomeLayout As String,
                                             ByVal dadosExportacao As DataTable,
                                             ByVal secao As SecaoLayout,
                                             ByRef arquivoExportacaoPagamento As Text.StringBuilder) As RespostaGeracaoExportacaoPagamento

        Dim dataTableDadosLayout As DataTable
        dataTableDadosLayout = _bancoDeDados.RetornaTabela("select * from pagamentos_layouts WHERE nome = '" & Replace(nomeLayout, "'", "''") & "' and secao = " & CByte(secao) & " order by ordem", 0)
        Dim qtdeLinhasFeitas As Integer

        ' Only the detail section loops over employees. Header and footer are built once from the
        ' first data row, which carries the company total in saldo_empresa.
        If secao = SecaoLayout.Detalhe Then

            For Each linha As DataRow In dadosExportacao.Rows

                'Deixando o CPF Somente_Numeros
                If linha("cpf") IsNot DBNull.Value Then
                    linha("cpf") = Somente_Numeros(linha("cpf"))
                End If

                'Caso o usuário tenha cancelado essa geração. Passa a função de CancelaGeracao
                If cancelou Then
                    Return RespostaGeracaoExportacaoPagamento.CanceladoPeloUsuario
                End If

                'Cria uma linha da exportação
                arquivoExportacaoPagamento.AppendLine(CriarLinhaExportacao(dataTableDadosLayout, linha))

                qtdeLinhasFeitas += 1

                ' Raises the event with the total number of employees and how many detail lines
                ' are done so far.
                RaiseEvent Progresso(dadosExportacao.Rows.Count, qtdeLinhasFeitas)
            Next

        Else
            'Se não estiver no ÚNICO DETALHE, verifica somente se existe um cabeçalho ou rodapé separado
            If dadosExportacao.Rows.Count > 0 AndAlso dataTableDadosLayout.Rows.Count > 0 Then
                'Cria a exportação para o cabeçalho/rodapé
                arquivoExportacaoPagamento.AppendLine(CriarLinhaExportacao(dataTableDadosLayout, dadosExportacao.Rows(0)))
            End If
        End If

        Return RespostaGeracaoExportacaoPagamento.OK
    End Function

    '''<summary>
    ''' Criação de uma linha da exportação de um arquivo
    ''' </summary>
    ''' <param name="dadosLayout">DataTable com os dados do layout criado</param>
    ''' <param name="linhaExportacao">DataRrow com a linha a ser criada</param>
    Private Function CriarLinhaExportacao(ByVal dadosLayout As DataTable, ByVal linhaExportacao As DataRow) As String
        Dim novaLinha As New Text.StringBuilder

        'Setando o contador geral que gerencia todos os campos do arquivo de exportação do tipo contador
        contadorGeral += 1

        'Monta o detalhe da exportação
        For indice = 0 To dadosLayout.Rows.Count - 1

            'Este campo não pode fazer parte da função Retornar Valor Comando pois precisa da variável global contadorGeral pois no método 
            'FormatarDadoNumerico esse numero é repetido no contador da linha ex: tem 20 linhas de exportação, o campo contador iria exportar 1-1,
            '2-2 sendo que deveria ser 1-2
            If CType(dadosLayout.Rows(indice)("comando"), CampoLayout) = CampoLayout.GeralContador Then
                Dim contadorGeralTable As New DataTable
                contadorGeralTable.Columns.Add("contador", GetType(Integer))
                contadorGeralTable.Rows.Add(contadorGeral)
                novaLinha.Append(RetornarValorComando(dadosLayout.Rows(indice)("valor").ToString, CampoLayout.GeralContador, False, contadorGeralTable.Rows(0)))
            Else
                novaLinha.Append(RetornarValorComando(dadosLayout.Rows(indice)("valor").ToString, CType(dadosLayout.Rows(indice)("comando"), CampoLayout), CBool(dadosLayout.Rows(indice)("textos_maiusculo")), linhaExportacao))
            End If

            'Para que haja a quebra de linha na exportação
            If resultado <> RespostaGeracaoExportacaoPagamento.OK Then
                Return String.Empty
            End If
        Next

        Return novaLinha.ToString
    End Function

    '''<summary>
    ''' Monta o valor da célula e monta a linha de exportação
    ''' </summary>
    ''' <param name="Valor">Valor no caso do layout</param>
    ''' <param name="Comando">Comando dentro da exportação</param>
    ''' <param name="Maiusculo">Se o texto será maiúsculo</param>
    ''' <param name="dadosExportacao">Linha com os dados a serem formatados</param>
    Private Function RetornarValorComando(ByVal Valor As String, ByVal Comando As CampoLayout, ByVal Maiusculo As Boolean, dadosExportacao As DataRow) As String
        Dim Retorno As String = ""
        Dim Qtde As Integer = 0
        Dim coluna As String

        ' Spaces and line breaks use Valor as a count. Each line break also advances contadorGeral
        ' so later counters stay aligned with physical lines.
        If Comando = CampoLayout.GeralQuebraLinha Or Comando = CampoLayout.GeralEspacos Then
            Dim quantidade As Integer
            If Integer.TryParse(Valor, quantidade) Then
                Qtde = CInt(Valor)
                For i = 1 To Qtde
                    If Comando = CampoLayout.GeralQuebraLinha Then
                        Retorno = Retorno & Environment.NewLine
                        contadorGeral += 1
                    Else
                        Retorno = Retorno & " "
                    End If
                Next
            End If
            Return Retorno

        ElseIf Comando = CampoLayout.GeralTextoFixo Then
            If Maiusculo Then
                Return Valor.ToUpper()
            Else
                Return Valor
            End If
        End If

        coluna = RetornarColuna(Comando)

        ' An empty or blank Valor gives the field no width, so it is left out of the line.
        Qtde = Valor.Trim.Length
        If Qtde = 0 Then
            Return Retorno
        End If

        Retorno = FormataDadosBanco(Valor, Comando, Qtde, coluna, dadosExportacao)

        ' Uppercasing runs after padding, so it never changes the field width.
        If Maiusculo Then
            Retorno = Retorno.ToUpper
        End If

        Return Retorno
    End Function

    '''<summary>
    ''' Faz o retorno da coluna baseado no comando que está no DataTable
    ''' </summary>
    ''' <param name="comando"> Comando da DataTable </param>
    ''' <returns> Retorno referente à coluna que será usada </returns>
    Private Function RetornarColuna(comando As CampoLayout) As String
        ' Fields with no data column return an empty string. GeralContador maps to the column of
        ' the one-column table built in CriarLinhaExportacao.
        Dim resultado As String = ""
        Select Case comando
            Case CampoLayout.BancoNome
                resultado = "banco_nome"
            Case CampoLayout.BancoNumero
                resultado = "banco_numero"
            Case CampoLayout.ContaCorrenteAgencia
                resultado = "agencia"
            Case CampoLayout.ContaCorrenteAgenciaDigito
                resultado = "agencia_digito"
            Case CampoLayout.ContaCorrenteMensagem
                resultado = "mensagem"
            Case CampoLayout.ContaCorrenteNumeroConta
                resultado = "n_conta_corrente"
            Case CampoLayout.ContaCorrenteNumeroContaDigito
                resultado = "conta_corrente_digito"
            Case CampoLayout.ContaCorrenteNumeroConvenio
                resultado = "numero_convenio"
            Case CampoLayout.EmpresaCnpj
                resultado = "cnpj"
            Case CampoLayout.EmpresaNome
                resultado = "empresa_nome"
            Case CampoLayout.FolhaPagamentoDataPagamento
                resultado = "data_pagamento"
            Case CampoLayout.FolhaPagamentoDescricao
                resultado = "descricao_folha"
            Case CampoLayout.FolhaPagamentoSaldoReceberDecimal
                resultado = "saldo_funcionario"
            Case CampoLayout.FolhaPagamentoSaldoReceberInteiro
                resultado = "saldo_funcionario"
            Case CampoLayout.FolhaPagamentoSomaSaldosDecimal
                resultado = "saldo_empresa"
            Case CampoLayout.FolhaPagamentoSomaSaldosInteiro
                resultado = "saldo_empresa"
            Case CampoLayout.FuncionarioAgencia
                resultado = "funcionario_agencia"
            Case CampoLayout.FuncionarioAgenciaDigito
                resultado = "funcionario_agencia_digito"
            Case CampoLayout.FuncionarioCpf
                resultado = "cpf"
            Case CampoLayout.FuncionarioNome
                resultado = "funcionario_nome"
            Case CampoLayout.FuncionarioNomeBanco
                resultado = "funcionario_banco_nome"
            Case CampoLayout.FuncionarioNumeroBanco
                resultado = "funcionario_banco_numero"
            Case CampoLayout.FuncionarioNumeroConta
                resultado = "func_n_conta_corrente"
            Case CampoLayout.FuncionarioNumeroContaDigito
                resultado = "func_conta_corrente_dig"
            Case CampoLayout.FuncionarioRg
                resultado = "rg"
            Case CampoLayout.GeralContador
                resultado = "contador"
        End Select

        Return resultado
    End Function

    '''<summary>
    ''' Realiza a formatação dos dados
    ''' </summary>
    ''' <param name="Valor"> Valor a ser formatado </param>
    ''' <param name="Comando"> Comando passado </param>
    ''' <param name="quantidade"> Quantidade de caracteres </param>
    ''' <param name="coluna"> Coluna de onde o dado deve ser retornado </param>
    ''' <param name="dadosExportacao"> Linha com os dados de exportação </param>
    Private Function FormataDadosBanco(ByVal Valor As String,
                                       ByVal Comando As CampoLayout,
                                       ByVal quantidade As Integer,
                                       ByVal coluna As String,
                                       ByVal dadosExportacao As DataRow) As String

        'Campos que são alfanuméricos
        If PreencherListaCampoTextos.Contains(Comando) Then
            Dim qtde As Integer

            If Integer.TryParse(Valor, qtde) = False Then
                Return ""
            End If

            Dim retorno As String = ""

            retorno = retorno & dadosExportacao(coluna).ToString.PadRight(CInt(Valor), " "c)

            If retorno.Length > CInt(Valor) Then
                retorno = retorno.Substring(0, CInt(Valor))
            End If

            Return retorno
        End If

        'Campos que são do tipo Data
        If Comando = CampoLayout.FolhaPagamentoDataPagamento Or Comando = CampoLayout.GeralDataHora Then

            ' Valor is a .NET date format string. Both "a" and "A" are turned into "y", so every
            ' letter a in the mask, literal or not, becomes a year specifier. The result is cut to
            ' the mask's length. Example: "ddMMaaaa" becomes "ddMMyyyy" and gives 8 characters.
            Valor = Valor.Replace("a", "y")
            Valor = Valor.Replace("A", "y")

            Dim data As Date

            If Comando = CampoLayout.GeralDataHora Then
                data = New Date(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second, Now.Millisecond)
            ElseIf dadosExportacao(coluna) IsNot DBNull.Value Then
                data = CDate(dadosExportacao(coluna))
            End If

            Dim resultado As String = data.ToString(Valor)

            Return resultado.Substring(0, Valor.Length)
        End If

        Dim stringRetorno As String

        ' Only the one-column table built for GeralContador takes this branch. Every other field
        ' reads from the full export row.
        If dadosExportacao.Table.Columns.Count = 1 Then
            stringRetorno = TiraZerosEsquerda(dadosExportacao(coluna).ToString)
        Else
            stringRetorno = dadosExportacao(coluna).ToString
        End If

        'Campo que tem que formatar pois é um decimal
        Dim valoInteiroSoma As Integer

        ' The Inteiro and Decimal variants read the same column. They differ only in the flag
        ' passed to RetornaInteiroDecimal.
        If Comando = CampoLayout.FolhaPagamentoSaldoReceberDecimal Or Comando = CampoLayout.FolhaPagamentoSomaSaldosDecimal Then
            valoInteiroSoma = RetornaInteiroDecimal(CDbl(stringRetorno), False)
            stringRetorno = valoInteiroSoma.ToString
        ElseIf Comando = CampoLayout.FolhaPagamentoSaldoReceberInteiro Or Comando = CampoLayout.FolhaPagamentoSomaSaldosInteiro Then
            valoInteiroSoma = RetornaInteiroDecimal(CDbl(stringRetorno), True)
            stringRetorno = valoInteiroSoma.ToString
        End If

        ' For numeric fields the width is the length of Valor, and its first letter picks the
        ' padding. "d" pads with spaces on the left, "e" pads with spaces on the right, and
        ' anything else pads with zeros on the left. Example: "ddddd" with 42 gives "   42", and
        ' "00000" gives "00042".
        If Valor.ToLower.StartsWith("d") Then
            stringRetorno = stringRetorno.PadLeft(quantidade, " "c)
        ElseIf Valor.ToLower.StartsWith("e") Then
            stringRetorno = stringRetorno.PadRight(quantidade, " "c)
        Else
            stringRetorno = stringRetorno.PadLeft(quantidade, "0"c)
        End If

        ' Overlong numbers keep their rightmost characters. Example: "123456" in a width of 4
        ' becomes "3456".
        If stringRetorno.Length > quantidade Then
            stringRetorno = stringRetorno.Substring(stringRetorno.Length - quantidade)
        End If

        Return stringRetorno
    End Function

    '''<summary>
    ''' Retorna uma lista com os códigos do campo para os campos que são texto
    ''' </summary>
    ''' <returns></returns>
    Private Function PreencherListaCampoTextos() As List(Of CampoLayout)
        ' These fields take their width from Valor as a number and are padded on the right with
        ' spaces. All other data fields use the length of Valor as the width.
        Dim camposTextosFuncionario As New List(Of CampoLayout)
        camposTextosFuncionario.Add(CampoLayout.BancoNome)
        camposTextosFuncionario.Add(CampoLayout.EmpresaCnpj)
        camposTextosFuncionario.Add(CampoLayout.EmpresaNome)
        camposTextosFuncionario.Add(CampoLayout.FolhaPagamentoDescricao)
        camposTextosFuncionario.Add(CampoLayout.FuncionarioNome)
        camposTextosFuncionario.Add(CampoLayout.FuncionarioNomeBanco)
        camposTextosFuncionario.Add(CampoLayout.ContaCorrenteAgenciaDigito)
        camposTextosFuncionario.Add(CampoLayout.ContaCorrenteNumeroContaDigito)
        camposTextosFuncionario.Add(CampoLayout.ContaCorrenteMensagem)
        camposTextosFuncionario.Add(CampoLayout.FuncionarioNumeroContaDigito)
        camposTextosFuncionario.Add(CampoLayout.FuncionarioAgenciaDigito)

        Return camposTextosFuncionario
    End Function


#End Region

End Class
