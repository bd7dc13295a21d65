Imports System.Text.RegularExpressions
Imports Galnelia.DBA

''' <summary>
''' Relatórios personalizados (tabelas rel_personalizados e rel_personalizados_parametros): o
''' arquivo do relatório, o comando SQL que o alimenta e o tipo de cada parâmetro do comando.
''' </summary>
Public Class RelatoriosPersonalizados

    Public Class DadosRelatorioPersonalizado
        Public Property Id As Integer
        Public Property Nome As String
        Public Property ArquivoMrt As Byte()
        Public Property DadosSql As DadosSql
    End Class

    Public Class DadosSql

        Private _sessao As Sessao
        Friend ComandoSql As String
        Friend TiposParametros As New Dictionary(Of String, TiposCampos)

        Public Sub New(sessao As Sessao)
            _sessao = sessao
        End Sub

        ''' <summary>
        ''' Guarda o comando depois de executá-lo no banco com os parâmetros (@nome) vazios.
        ''' Retorna "" quando o comando é válido, senão o texto do erro.
        ''' </summary>
        Public Function InformarComandoSql(sql As String) As String
            If Not Regex.IsMatch(sql, "^\s*select\b", RegexOptions.IgnoreCase) Then
                Return _sessao.TraduzPalavra("O comando SQL deve ser uma consulta (select).")
            End If
            Try
                Dim db As IDBConnection = Cria_Database(_sessao)
                db.PreparaSelectComando(sql, 1)
                For Each parametro As Match In Regex.Matches(sql, "@\w+")
                    db.Insere_Parametro(parametro.Value, DBNull.Value, TiposCampos.Texto)
                Next
                db.RetornaSelectComando().Dispose()
            Catch ex As Exception
                Return ex.Message
            End Try
            ComandoSql = sql
            Return ""
        End Function

        Public Sub DefinirTipoParametro(nome As String, tipo As TiposCampos)
            TiposParametros(nome) = tipo
        End Sub

    End Class

    Private _sessao As Sessao

    Public Sub New(sessao As Sessao)
        _sessao = sessao
    End Sub

    ''' <summary>
    ''' Id do relatório com este nome, 0 quando não existe.
    ''' </summary>
    Public Function RetornarId(nome As String) As Integer
        Dim db As IDBConnection = Cria_Database(_sessao)
        db.PreparaSelectComando("select id from rel_personalizados where nome = @nome", 0)
        db.Insere_Parametro("@nome", nome, TiposCampos.Texto)
        Using tabela As DataTable = db.RetornaSelectComando()
            If tabela.Rows.Count = 0 Then Return 0
            Return CInt(tabela.Rows(0).Item("id"))
        End Using
    End Function

    ''' <summary>
    ''' Inclui (Id 0) ou altera o relatório e regrava seus parâmetros.
    ''' </summary>
    Public Sub Salvar(dados As DadosRelatorioPersonalizado)
        Dim db As IDBConnection = Cria_Database(_sessao)
        If dados.Id = 0 Then
            db.Inicia_Insert("rel_personalizados")
        Else
            db.Inicia_Update("rel_personalizados")
        End If
        db.Insere_Campo("nome", dados.Nome, TiposCampos.Texto)
        db.Insere_Campo("arquivo_mrt", dados.ArquivoMrt, TiposCampos.Texto)
        db.Insere_Campo("sql", dados.DadosSql.ComandoSql, TiposCampos.Texto)
        If dados.Id <> 0 Then db.Insere_Where("id", dados.Id, TiposCampos.Inteiro, "=")
        db.Atualiza()
        If dados.Id = 0 Then dados.Id = RetornarId(dados.Nome)

        db.Inicia_Delete("rel_personalizados_parametros")
        db.Insere_Where("rel_personalizado_id", dados.Id, TiposCampos.Inteiro, "=")
        db.Atualiza()
        For Each parametro In dados.DadosSql.TiposParametros
            db.Inicia_Insert("rel_personalizados_parametros")
            db.Insere_Campo("rel_personalizado_id", dados.Id, TiposCampos.Inteiro)
            db.Insere_Campo("nome", parametro.Key, TiposCampos.Texto)
            db.Insere_Campo("tipo", CInt(parametro.Value), TiposCampos.Inteiro)
            db.Atualiza()
        Next
    End Sub

End Class
