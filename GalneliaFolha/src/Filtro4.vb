Option Strict On

Imports Galnelia.DBA

''' <summary>
''' Maintains the filtro4 table (id and descricao), which funcionarios refers to through filtro4_id.
''' Every method opens its own connection from the stored session.
''' </summary>
Public Class Filtro4

    'Nunca crie nada em nada vb fora de um namespace

#Region "Estruturas e Enumerados Públicos"

    Public Structure stuFILTRO4
        Dim ID As Integer
        Dim Descricao As String
    End Structure

    Public Enum ResultadoGravacaoFiltro4 As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoFiltro4 As Byte
        OK
        RegistrosEmFuncionarios
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region "Variaveis"

    Private minhaSESSAO As Sessao

#End Region

#Region "Construtores"

    ''' <summary>
    ''' Only keeps the session reference for later calls.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

#End Region

#Region "Metodos Publicos"

    Public Function IncluirFiltro4(ByVal DadosFiltro4 As stuFILTRO4) As ResultadoGravacaoFiltro4

        ' When VerificaRestricaoCadastro returns True, the method returns OK and nothing is
        ' written or logged.
        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
            (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro4, RestricoesCadastros.TiposAcao.Incluir) Then

            Return ResultadoGravacaoFiltro4.OK
        End If

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        ' Checa_Dados takes the structure ByRef and trims Descricao, so the duplicate check and
        ' the insert below use the trimmed text.
        Dim VerificaDados = Checa_Dados(DadosFiltro4, xDB)
        If VerificaDados <> ResultadoGravacaoFiltro4.OK Then Return VerificaDados

        If RetornaID(DadosFiltro4.Descricao) <> 0 Then Return ResultadoGravacaoFiltro4.DescricaoJaExistente

        xDB.Inicia_Insert("filtro4")
        xDB.Insere_Campo("descricao", DadosFiltro4.Descricao, TiposCampos.Texto)
        xDB.Atualiza()

        ' The new id is found by looking up the description again, since Atualiza does not return
        ' it.
        GeraLog(minhaSESSAO, TiposLogs.InclusaoFiltro4, "ID " & CStr(RetornaID(DadosFiltro4.Descricao)))

        Return ResultadoGravacaoFiltro4.OK

    End Function

    Public Function AlterarFiltro4(ByVal Filtro4ID As Integer, ByVal DadosFiltro4 As stuFILTRO4) As ResultadoGravacaoFiltro4

        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
            (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro4, RestricoesCadastros.TiposAcao.Alterar) Then

            Return ResultadoGravacaoFiltro4.OK
        End If

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        Dim VerificaDados = Checa_Dados(DadosFiltro4, xDB)
        If VerificaDados <> ResultadoGravacaoFiltro4.OK Then Return VerificaDados

        ' A missing record is detected by RetornaDescricao returning an empty string.
        If RetornaDescricao(Filtro4ID) = "" Then Return ResultadoGravacaoFiltro4.RegistroNaoEncontrado

        'Outro registro, que não o alterado, já usa a mesma descrição?
        Dim OutroID As Integer = RetornaID(DadosFiltro4.Descricao)
        ' Keeping a record's own description is allowed. Renaming record 3 to its current text
        ' gives OutroID = 3, which passes.
        If OutroID <> 0 AndAlso OutroID <> Filtro4ID Then Return ResultadoGravacaoFiltro4.DescricaoJaExistente

        xDB.Inicia_Update("filtro4")
        xDB.Insere_Campo("descricao", DadosFiltro4.Descricao, TiposCampos.Texto)
        xDB.Insere_Where("id", Filtro4ID, TiposCampos.Inteiro, "=")
        xDB.Atualiza()

        GeraLog(minhaSESSAO, TiposLogs.AlteracaoFiltro4, "ID " & CStr(Filtro4ID))

        Return ResultadoGravacaoFiltro4.OK

    End Function

    Public Function ExcluirFiltro4(ByVal Filtro4ID As Integer) As ResultadoExclusaoFiltro4

        ' Deletion does not go through Checa_Dados, so the user is checked here.
        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoFiltro4.UsuarioNaoEncontrado
        End If

        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
            (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro4, RestricoesCadastros.TiposAcao.Excluir) Then

            Return ResultadoExclusaoFiltro4.OK
        End If

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.PreparaSelectComando("select id from funcionarios where filtro4_id = @id", 1)
        xDB.Insere_Parametro("@id", Filtro4ID, TiposCampos.Inteiro)
        ' Deletion is refused while any employee still refers to this record.
        If xDB.RetornaSelectComando().Rows.Count <> 0 Then Return ResultadoExclusaoFiltro4.RegistrosEmFuncionarios

        xDB.Inicia_Delete("filtro4")
        xDB.Insere_Where("id", Filtro4ID, TiposCampos.Inteiro, "=")

        ' Atualiza returns the number of rows affected; 0 means no row had this id.
        If xDB.Atualiza() = 0 Then Return ResultadoExclusaoFiltro4.RegistroNaoEncontrado

        GeraLog(minhaSESSAO, TiposLogs.ExclusaoFiltro4, "ID " & CStr(Filtro4ID))

        Return ResultadoExclusaoFiltro4.OK

    End Function

#Region "Localizar"

    Public Function LocalizarFiltro4(ByVal Descricao As String, ByRef DadosFiltro4 As stuFILTRO4) As Boolean
        ' A missing description turns into id 0 through RetornaID, and the lookup by id then
        ' decides the result.
        Return LocalizarFiltro4(RetornaID(Descricao), DadosFiltro4)
    End Function

    ''' <summary>
    ''' Id do registro com esta descrição, 0 quando não existe.
    ''' </summary>
    Public Function RetornaID(ByVal Descricao As String) As Integer

        Using xDT As DataTable = Selecionar("descricao = @valor", Descricao, TiposCampos.Texto)
            If xDT.Rows.Count = 0 Then Return 0
            ' If several rows share the description, the first one returned is used.
            Return CInt(xDT.Rows(0).Item("id"))
        End Using

    End Function

    Public Function RetornaDescricao(ByVal Filtro4ID As Integer) As String

        Using xDT As DataTable = Selecionar("id = @valor", Filtro4ID, TiposCampos.Inteiro)
            If xDT.Rows.Count = 0 Then Return ""
            Return CStr(xDT.Rows(0).Item("descricao"))
        End Using

    End Function

    Public Function LocalizarFiltro4(ByVal Filtro4ID As Integer, ByRef DadosFiltro4 As stuFILTRO4) As Boolean

        Using xDT As DataTable = Selecionar("id = @valor", Filtro4ID, TiposCampos.Inteiro)
            If xDT.Rows.Count = 0 Then Return False
            DadosFiltro4.ID = CInt(xDT.Rows(0).Item("id"))
            DadosFiltro4.Descricao = CStr(xDT.Rows(0).Item("descricao"))
            Return True
        End Using

    End Function

#End Region

#End Region

#Region "Metodos Privados"

    Private Function Selecionar(ByVal Condicao As String, ByVal Valor As Object, ByVal Tipo As TiposCampos) As DataTable

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        ' Condicao is joined into the SQL text, so callers pass only fixed text. The value always
        ' goes as the @valor parameter.
        xDB.PreparaSelectComando("select id, descricao from filtro4 where " & Condicao, 0)
        xDB.Insere_Parametro("@valor", Valor, Tipo)

        Return xDB.RetornaSelectComando()

    End Function

    Private Function Checa_Dados _
        (ByRef DadosFiltro4 As stuFILTRO4, ByRef xDB As IDBConnection) As ResultadoGravacaoFiltro4

        ' Nothing and "" skip Trim. A text of only spaces trims to "" and then falls into
        ' DescricaoVazia.
        If Not String.IsNullOrEmpty(DadosFiltro4.Descricao) Then DadosFiltro4.Descricao = DadosFiltro4.Descricao.Trim

        If String.IsNullOrEmpty(DadosFiltro4.Descricao) Then
            Return ResultadoGravacaoFiltro4.DescricaoVazia
        ElseIf xDB.AntiSQLIn(DadosFiltro4.Descricao) Then
            Return ResultadoGravacaoFiltro4.DescricaoCaracsInvalidos
        ElseIf minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoFiltro4.UsuarioNaoEncontrado
        Else
            Return ResultadoGravacaoFiltro4.OK
        End If

    End Function

#End Region

End Class
