' Manages the items of a tax profile in tributacao_itens, each holding a name, base and rate
' linked to its parent by tributacao_id. Inclusion and alteration share
' IncluirAlteraItemTributacao, which validates through Checa_Dados; the duplicate-name check runs
' only when inserting and is scoped to the same parent. Deletion comes in two forms: all items of
' one parent, or a single item by its own ID. Every method opens its own connection through
' Cria_Database with the session kept from the constructor, and no restriction check or log entry
' is made here.
Imports Galnelia.DBA
Imports Galnelia.Traducao

Public Class TributacoesItens

    Private minhaSessao As Sessao

    Sub New(ByVal DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub

    ''' <summary>
    ''' These enums use the default Integer base type, unlike the Byte-backed ones in Tributacoes.
    ''' </summary>
    Public Enum ResultadoExclusaoTributacaoItens
        OK = 0
        RegistroNaoEncontrado = 1
        UsuarioNaoEncontrado = 2
    End Enum

    Public Enum ResultadoGravacaoTributacaoItens
        OK = 0
        NomeVazio = 1
        NomeCaracsInvalidos = 2
        ItemJaExistente = 3
        RegistroNaoEncontrado = 4
        UsuarioNaoEncontrado = 5
    End Enum

    ''' <summary>
    ''' TributacaoID holds the parent tributacao.id; Base and Aliquota are written as Decimal fields
    ''' and read back through CDbl.
    ''' </summary>
    Public Structure stuTRIBUTACAO_ITENS
        Dim ID As Integer
        Dim TributacaoID As Integer
        Dim Nome As String
        Dim Base As Double
        Dim Aliquota As Double
    End Structure

    ''' <summary>
    ''' xID must be greater than 0 to update; any other value falls to the insert path.
    ''' </summary>
    Public Function AlteraItemTributacao(ByVal Dados As stuTRIBUTACAO_ITENS, ByVal xID As Integer) As TributacoesItens.ResultadoGravacaoTributacaoItens
        Return IncluirAlteraItemTributacao(Dados, xID)
    End Function

    Public Function IncluiItemTributacao(ByVal Dados As stuTRIBUTACAO_ITENS) As TributacoesItens.ResultadoGravacaoTributacaoItens
        Return IncluirAlteraItemTributacao(Dados)
    End Function

    Public Function LocalizarItemTributacao(ByVal ItemID As Integer, ByRef Dados As stuTRIBUTACAO_ITENS) As Boolean
        Try
            Dim DtRes As DataTable

            DtRes = Cria_Database(minhaSessao).RetornaTabela("SELECT * FROM tributacao_itens WHERE ID = " & ItemID, 0)

            'Atualiza variaveis de retorno.
            If DtRes.Rows.Count <> 0 Then
                LoadData(DtRes, Dados)
                DtRes.Dispose()
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' xID is a parent tributacao ID, not an item ID. Every item of that parent is removed, and a
    ''' parent with no items yields RegistroNaoEncontrado. For example, a parent with 3 items gets 3
    ''' back from Atualiza and returns OK.
    ''' </summary>
    Public Function ExcluiItensTributacao(ByVal xID As Integer) As TributacoesItens.ResultadoExclusaoTributacaoItens
        Try
            'Checagem do cadastro no servidor.
            Dim DBX As IDBConnection = Cria_Database(minhaSessao)

            If minhaSessao.DadosUsuario.ID = 0 Then
                Return TributacoesItens.ResultadoExclusaoTributacaoItens.UsuarioNaoEncontrado
            End If

            'Exclui registros de tributacao_itens do banco de dados.
            DBX.Inicia_Delete("tributacao_itens")
            DBX.Insere_Where("tributacao_id", xID, TiposCampos.Inteiro, "=")

            If DBX.Atualiza() <> 0 Then
                Return TributacoesItens.ResultadoExclusaoTributacaoItens.OK
            Else
                Return TributacoesItens.ResultadoExclusaoTributacaoItens.RegistroNaoEncontrado
            End If

        Catch Ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Removes one item by its own ID; an ID with no row gives an affected count of 0 and
    ''' RegistroNaoEncontrado.
    ''' </summary>
    Public Function ExcluirItemTributacao(ByVal ItemTributacaoID As Integer) As TributacoesItens.ResultadoExclusaoTributacaoItens
        Try
            'Checagem do cadastro no servidor.
            Dim DBX As IDBConnection = Cria_Database(minhaSessao)

            If minhaSessao.DadosUsuario.ID = 0 Then
                Return TributacoesItens.ResultadoExclusaoTributacaoItens.UsuarioNaoEncontrado
            End If

            'Exclui registro de tributacao_itens do banco de dados.
            DBX.Inicia_Delete("tributacao_itens")
            DBX.Insere_Where("id", ItemTributacaoID, TiposCampos.Inteiro, "=")

            If DBX.Atualiza() <> 0 Then
                Return TributacoesItens.ResultadoExclusaoTributacaoItens.OK
            Else
                Return TributacoesItens.ResultadoExclusaoTributacaoItens.RegistroNaoEncontrado
            End If

        Catch Ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' When validation fails, its code is returned with no write. Otherwise both paths write all
    ''' four fields, so an update also rewrites tributacao_id and can move an item to another
    ''' parent.
    ''' </summary>
    Private Function IncluirAlteraItemTributacao(ByVal DadosTributacao As stuTRIBUTACAO_ITENS, Optional ByVal ID As Integer = Integer.MinValue) As TributacoesItens.ResultadoGravacaoTributacaoItens
        Dim RetornoChecagem As ResultadoGravacaoTributacaoItens
        Dim DBX As IDBConnection

        Try
            DBX = Cria_Database(minhaSessao)

            RetornoChecagem = Checa_Dados(DadosTributacao, DBX)
            If RetornoChecagem = ResultadoGravacaoTributacaoItens.OK Then
                If ID > 0 Then
                    'Altera dados de Tributacao no banco de dados.                
                    DBX.Inicia_Update("tributacao_itens")
                    DBX.Insere_Where("id", ID, TiposCampos.Inteiro, "=")
                Else
                    ' Trimmed, case-insensitive match within the same parent only. For example, an
                    ' existing "IRRF" under parent 7 blocks " irrf " for parent 7 but not for
                    ' parent 8.
                    If DBX.TemRegistros("select id from tributacao_itens where tributacao_id = " & DadosTributacao.TributacaoID & " and ucase(nome) = '" & DadosTributacao.Nome.Trim().ToUpper() & "'", 0) Then
                        Return TributacoesItens.ResultadoGravacaoTributacaoItens.ItemJaExistente
                    End If

                    'Insere registro de no banco de dados.
                    DBX.Inicia_Insert("tributacao_itens")
                End If

                DBX.Insere_Campo("tributacao_id", DadosTributacao.TributacaoID, TiposCampos.Inteiro)
                ' The name is stored trimmed, matching the trimmed form used in the duplicate
                ' comparison.
                DBX.Insere_Campo("nome", DadosTributacao.Nome.Trim(), TiposCampos.Texto)
                DBX.Insere_Campo("base", DadosTributacao.Base, TiposCampos.Decimal)
                DBX.Insere_Campo("aliquota", DadosTributacao.Aliquota, TiposCampos.Decimal)
                DBX.Atualiza()

                RetornoChecagem = TributacoesItens.ResultadoGravacaoTributacaoItens.OK
            End If
            Return RetornoChecagem

        Catch Ex As Exception
            Throw
        End Try
    End Function

    'Checagem dos dados.
    Private Function Checa_Dados(ByVal dados As stuTRIBUTACAO_ITENS, ByVal xDB As IDBConnection) As ResultadoGravacaoTributacaoItens

        ' dados is ByVal, so nothing is trimmed back into the caller's copy, and the caller trims
        ' again when storing. The user check here rejects any ID of 0 or below.
        If String.IsNullOrEmpty(dados.Nome.Trim()) Then                                     'Nome vazio.
            Return TributacoesItens.ResultadoGravacaoTributacaoItens.NomeVazio
        ElseIf xDB.AntiSQLIn(dados.Nome) Then
            Return TributacoesItens.ResultadoGravacaoTributacaoItens.NomeCaracsInvalidos
        ElseIf minhaSessao.DadosUsuario.ID <= 0 Then
            Return TributacoesItens.ResultadoGravacaoTributacaoItens.UsuarioNaoEncontrado
        Else
            Return TributacoesItens.ResultadoGravacaoTributacaoItens.OK
        End If

    End Function

    ''' <summary>
    ''' Takes the first row only and overwrites all five fields; callers call it only after
    ''' confirming the table has rows.
    ''' </summary>
    Private Sub LoadData(ByVal dt As DataTable, ByRef Dados As stuTRIBUTACAO_ITENS)
        'Carrega a estrutura com os dados da tabela.

        With dt.Rows(0)
            Dados.Nome = .Item("nome").ToString()
            Dados.ID = CInt(.Item("id"))
            Dados.TributacaoID = CInt(.Item("tributacao_id"))
            Dados.Base = CDbl(.Item("base"))
            Dados.Aliquota = CDbl(.Item("aliquota"))
        End With
    End Sub

End Class
