' Stores and reads the brackets of a taxation in tributacoes_func_faixa. Each bracket holds a
' lower base limit, a rate and an optional discount. Brackets are added one at a time, removed all
' together for a taxation, and returned sorted by their base limit. The delete on
' TributacoesFuncionarios also removes these rows.
Imports Galnelia.DBA
Imports System.Text

Public Class TributacoesFuncionariosFaixas

    Private minhaSessao As Sessao

    Public Structure stTributacoesFuncionariosFaixas
        Public TributacaoId As Integer
        Public BaseAcimaDe As Decimal
        Public Aliquota As Decimal
        Public Desconto As Decimal?
    End Structure

    Public Sub New(DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Inserts one row per call. Nothing here checks for duplicate bases or for a missing taxation
    ''' id.
    ''' </summary>
    Public Sub IncluirTribucacaoFuncionarioFaixa(dados As stTributacoesFuncionariosFaixas)

        Dim banco As IDBConnection = Cria_Database(minhaSessao)

        banco.Inicia_Insert("tributacoes_func_faixa")
        banco.Insere_Campo("tributacao_func_id", dados.TributacaoId, TiposCampos.Inteiro)
        banco.Insere_Campo("base_acima_de", dados.BaseAcimaDe, TiposCampos.Decimal)
        banco.Insere_Campo("aliquota", dados.Aliquota, TiposCampos.Decimal)
        ' A Nothing Desconto is passed on as is, and LoadData reads a null column back as Nothing.
        banco.Insere_Campo("desconto", dados.Desconto, TiposCampos.Decimal)
        banco.Atualiza()

    End Sub

    ''' <summary>
    ''' Deletes every bracket of the given taxation. A taxation with no brackets is simply left
    ''' unchanged.
    ''' </summary>
    Public Sub ExcluirTributacaoFuncionarioFaixas(tributacaoFuncionarioId As Integer)

        Dim banco As IDBConnection = Cria_Database(minhaSessao)

        banco.Inicia_Delete("tributacoes_func_faixa")
        banco.Insere_Where("tributacao_func_id", tributacaoFuncionarioId, TiposCampos.Inteiro)
        banco.Atualiza()

    End Sub

    Public Function RetornaFaixasTributacaoFuncionario(tributacaoFuncionarioId As Integer, decrescente As Boolean) As stTributacoesFuncionariosFaixas()

        Dim banco As IDBConnection = Cria_Database(minhaSessao)
        Dim sql As New StringBuilder
        Dim lista As New List(Of stTributacoesFuncionariosFaixas)
        Dim tosend As stTributacoesFuncionariosFaixas

        sql.Append("select * from tributacoes_func_faixa ")
        sql.Append("where tributacao_func_id = @tributacao_func_id ")
        sql.Append("order by base_acima_de")

        ' Setting decrescente reverses the order: bases 0, 1000 and 2000 come back as 2000, 1000,
        ' 0.
        If decrescente Then
            sql.Append(" desc")
        End If

        banco.PreparaSelectComando(sql.ToString)
        ' The id goes in as a command parameter instead of being placed into the SQL text.
        banco.Insere_Parametro("@tributacao_func_id", tributacaoFuncionarioId, TiposCampos.Inteiro)

        Using tabela As DataTable = banco.RetornaSelectComando()
            For Each dr As DataRow In tabela.Rows
                tosend = New stTributacoesFuncionariosFaixas
                LoadData(dr, tosend)
                lista.Add(tosend)
            Next
        End Using

        Return lista.ToArray
    End Function

    ''' <summary>
    ''' Base and rate are converted directly, while a null desconto becomes Nothing.
    ''' </summary>
    Private Sub LoadData(linha As DataRow, ByRef dados As stTributacoesFuncionariosFaixas)

        dados.TributacaoId = CInt(linha.Item("tributacao_func_id"))
        dados.BaseAcimaDe = CDec(linha.Item("base_acima_de"))
        dados.Aliquota = CDec(linha.Item("aliquota"))
        If linha.Item("desconto") IsNot DBNull.Value Then
            dados.Desconto = CDec(linha.Item("desconto"))
        Else
            dados.Desconto = Nothing
        End If

    End Sub

End Class
