' Keeps the employee-import layout in the importacao_func_layout table, where each row ties one
' CampoImportacao field to a position and a size. The constructor opens the database connection
' and builds the list of renameable fields; both are shared by every later call. Each write starts
' a statement with Inicia_Insert, Inicia_Update or Inicia_Delete, adds filters and values, then
' runs it with Atualiza and reads the affected-row count. Reading returns the rows ordered by
' posicao, each with a display name from RetornarNomeCampo; RetornarListaCampos builds the same
' kind of names for every enum value.
Imports System.ComponentModel


Public Class ImportacaoFuncionariosLayout
    Private _bancoDeDados As DBA.IDBConnection
    Private _sessao As Sessao
    Private _camposRenomeaveis As List(Of CampoImportacao)

    ''' <summary>
    ''' The numeric value of each member is what gets saved in the campo column. Adding or
    ''' reordering members shifts those numbers and changes the meaning of rows already saved.
    ''' Members with no Description take their label from the session, through _camposRenomeaveis.
    ''' </summary>
    Public Enum CampoImportacao As Byte
        NumeroFolha
        <Description("Nº PIS/PASEP")> NumeroPis
        <Description("Nome")> Nome
        <Description("C.T.P.S.")> Ctps
        <Description("CNPJ da Empresa")> Empresa
        <Description("Código da Estrutura")> Estrutura
        <Description("Função")> Funcao
        <Description("Departamento")> Departamento
        <Description("Admissão")> Admissao
        <Description("Demissão")> Demissao
        <Description("Tipo Contrato")> TipoContrato
        <Description("Salário")> Salario
        <Description("Carga")> Carga
        <Description("Observações")> Observacoes
        <Description("Endereço")> Endereco
        <Description("Bairro")> Bairro
        <Description("Cidade")> Cidade
        <Description("Estado")> UF
        <Description("CEP")> CEP
        <Description("Telefone")> Telefone
        <Description("Celular")> Celular
        <Description("E-mail")> Email
        <Description("RG")> RG
        <Description("RG Expedição")> RGExpedicao
        <Description("RG SSP")> RGSSP
        <Description("CPF")> CPF
        <Description("Pai")> Pai
        <Description("Mãe")> Mae
        <Description("Ramal")> Ramal
        <Description("Nascimento")> Nascimento
        <Description("Sexo")> Sexo
        <Description("Nacionalidade")> Nacionalidade
        <Description("Naturalidade")> Naturalidade
        Filtro1
        Filtro2
        Filtro3
        Filtro4
        Filtro5
        <Description("Foto")> Foto
    End Enum

    Public Enum ResultadoGravacaoItemLayout
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum


    Public Enum ResultadoExclusaoItemLayout
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Sub New(sessao As Sessao)

        _sessao = sessao
        _bancoDeDados = Cria_Database(_sessao)

        ' Must run before any name lookup, because RetornarNomeCampo reads _camposRenomeaveis.
        MontarListaCamposRenomeaveis()

    End Sub

    Public Function IncluirLayout(dadosLayout As DadosImportacaoLayout) As ResultadoGravacaoItemLayout

        Return IncluirAlterarLayout(dadosLayout)

    End Function

    Public Function AlterarLayout(dadosLayout As DadosImportacaoLayout) As ResultadoGravacaoItemLayout

        Return IncluirAlterarLayout(dadosLayout)

    End Function

    Public Function ExcluirLayout(itemLayoutId As Integer) As ResultadoExclusaoItemLayout

        ' A user ID of 0 counts as no logged-in user, so the method returns before touching the
        ' database.
        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoItemLayout.UsuarioNaoEncontrado
        End If

        _bancoDeDados.Inicia_Delete("importacao_func_layout")

        If itemLayoutId <> 0 Then

            _bancoDeDados.Insere_Where("id", itemLayoutId, DBA.TiposCampos.Inteiro, "=")

        End If

        ' An affected-row count of 0 means no row had that id.
        If _bancoDeDados.Atualiza = 0 Then

            Return ResultadoExclusaoItemLayout.RegistroNaoEncontrado

        End If

        Return ResultadoExclusaoItemLayout.OK

    End Function

    Public Function RetornarListaLayoutExportacao() As List(Of DadosImportacaoLayout)

        Dim retorno As New List(Of DadosImportacaoLayout)
        Dim tabela As New DataTable
        Dim dadosLayout As New DadosImportacaoLayout

        Dim comando As String = "select id, posicao, campo, tamanho from importacao_func_layout order by posicao"

        ' Ordering by posicao makes the returned list follow the layout order.
        Using dadosLayoutDt As DataTable = _bancoDeDados.RetornaTabela(comando, 0)

            For Each linha As DataRow In dadosLayoutDt.Rows

                ' Each row needs a new instance. Reusing one object would fill the list with
                ' references to the last row's data.
                dadosLayout = New DadosImportacaoLayout
                CarregarDados(linha, dadosLayout)

                retorno.Add(dadosLayout)

            Next

        End Using

        Return retorno

    End Function

    Public Function RetornarListaCampos() As DataTable

        Dim tabela As New DataTable
        Dim nomeCampo As String = ""

        tabela.Columns.Add("tipo_campo", GetType(CampoImportacao))
        tabela.Columns.Add("descricao", GetType(String))


        ' Fields whose name comes back empty are left out of the table.
        For Each campo As CampoImportacao In [Enum].GetValues(GetType(CampoImportacao))

            nomeCampo = RetornarNomeCampo(campo)

            If nomeCampo <> String.Empty Then
                tabela.Rows.Add(campo, nomeCampo)
            End If
        Next

        Return tabela

    End Function

    Private Function IncluirAlterarLayout(dadosLayout As DadosImportacaoLayout) As ResultadoGravacaoItemLayout

        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoItemLayout.UsuarioNaoEncontrado
        End If


        ' For an Integer, comparing with Nothing means comparing with 0. So LayoutId 0 inserts a
        ' new row, and any other id updates the row with that id.
        If dadosLayout.LayoutId <> Nothing Then

            _bancoDeDados.Inicia_Update("importacao_func_layout")
            _bancoDeDados.Insere_Where("id", dadosLayout.LayoutId, DBA.TiposCampos.Inteiro, "=")

        Else

            _bancoDeDados.Inicia_Insert("importacao_func_layout")

        End If

        ' The enum is stored by its number, so Nome is saved as 2.
        _bancoDeDados.Insere_Campo("campo", CByte(dadosLayout.Campo), DBA.TiposCampos.Inteiro)
        _bancoDeDados.Insere_Campo("posicao", dadosLayout.Posicao, DBA.TiposCampos.Inteiro)
        _bancoDeDados.Insere_Campo("tamanho", dadosLayout.Tamanho, DBA.TiposCampos.Inteiro)

        ' An update whose id matches no row affects 0 rows and is reported as
        ' RegistroNaoEncontrado.
        If _bancoDeDados.Atualiza = 0 Then

            Return ResultadoGravacaoItemLayout.RegistroNaoEncontrado

        End If

        Return ResultadoGravacaoItemLayout.OK

    End Function

    Private Sub MontarListaCamposRenomeaveis()

        ' These are the members with no Description attribute; their labels come from session
        ' settings.
        _camposRenomeaveis = New List(Of CampoImportacao)

        _camposRenomeaveis.Add(CampoImportacao.NumeroFolha)
        'Renomeavel para filtros
        _camposRenomeaveis.Add(CampoImportacao.Filtro1)
        _camposRenomeaveis.Add(CampoImportacao.Filtro2)
        _camposRenomeaveis.Add(CampoImportacao.Filtro3)
        _camposRenomeaveis.Add(CampoImportacao.Filtro4)
        _camposRenomeaveis.Add(CampoImportacao.Filtro5)

    End Sub

    Private Function RetornarDescricaoCampoRenomeavel(tipoCampo As CampoImportacao) As String

        Select Case tipoCampo

            Case CampoImportacao.NumeroFolha
                ' Each key is read through the session with "Nº Provisório" as the fallback text.
                Return _sessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório")
            Case CampoImportacao.Filtro1
                Return _sessao.RetornaNomeCampo("Nome_Filtro1", "Nº Provisório")
            Case CampoImportacao.Filtro2
                Return _sessao.RetornaNomeCampo("Nome_Filtro2", "Nº Provisório")
            Case CampoImportacao.Filtro3
                Return _sessao.RetornaNomeCampo("Nome_Filtro3", "Nº Provisório")
            Case CampoImportacao.Filtro4
                Return _sessao.RetornaNomeCampo("Nome_Filtro4", "Nº Provisório")
            Case CampoImportacao.Filtro5
                Return _sessao.RetornaNomeCampo("Nome_Filtro5", "Nº Provisório")

        End Select

        ' Reached only for fields outside the Select, which RetornarNomeCampo never sends here.
        Return String.Empty

    End Function

    Private Function RetornarNomeCampo(tipoCampo As CampoImportacao) As String

        If _camposRenomeaveis.Contains(tipoCampo) Then

            Return RetornarDescricaoCampoRenomeavel(tipoCampo)

        End If

        ' The text from RetornaDescricaoValorEnum goes through the session's TraduzPalavra, so the
        ' label follows the session's language.
        Return _sessao.TraduzPalavra(RetornaDescricaoValorEnum(tipoCampo), False, False)

    End Function

    Private Sub CarregarDados(linha As DataRow, item As DadosImportacaoLayout)

        item.LayoutId = linha("id")
        item.Campo = linha("campo")
        item.Tamanho = linha("tamanho")
        item.Posicao = linha("posicao")

        ' The name is resolved after Campo is set, because it depends on it.
        item.NomeCampo = RetornarNomeCampo(item.Campo)

    End Sub

End Class

''' <summary>
''' Holds one layout row in memory: the field, where it starts, how long it is and its display name.
''' A LayoutId of 0 means it has not been saved, so saving it inserts a new row.
''' </summary>
Public Class DadosImportacaoLayout

    Public Property LayoutId As Integer

    Public Property Campo As ImportacaoFuncionariosLayout.CampoImportacao

    Public Property Posicao As Integer

    Public Property Tamanho As Integer

    Public Property NomeCampo As String

End Class
