Option Strict On

Imports Galnelia.DBA

''' <summary>
''' Keeps the filtro5 records, each an id plus a descricao. Lookups go through Selecionar, and every
''' write first passes the session's restriction check.
''' </summary>
Public Class Filtro5

    'Nunca crie nada em nada vb fora de um namespace

#Region "Estruturas e Enumerados Públicos"

    Public Structure stuFILTRO5
        Dim ID As Integer
        Dim Descricao As String
    End Structure

    Public Enum ResultadoGravacaoFiltro5 As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoFiltro5 As Byte
        OK
        RegistrosEmFuncionarios
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region "Variaveis"

    ''' <summary>
    ''' Session shared by every method. It supplies the database connection, the user ID that the
    ''' checks test, and the context for GeraLog.
    ''' </summary>
    Private minhaSESSAO As Sessao

#End Region

#Region "Construtores"

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

#End Region

#Region "Metodos Publicos"

    ''' <summary>
    ''' Steps run in this order: restriction check, Checa_Dados, duplicate test, insert, then a log
    ''' entry.
    ''' </summary>
    Public Function IncluirFiltro5(ByVal DadosFiltro5 As stuFILTRO5) As ResultadoGravacaoFiltro5

        ' When the restriction check returns True, the call ends with OK and nothing is written or
        ' logged.
        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
            (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro5, RestricoesCadastros.TiposAcao.Incluir) Then

            Return ResultadoGravacaoFiltro5.OK
        End If

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        ' Checa_Dados takes the structure ByRef, so the trimmed descricao replaces this method's
        ' copy. For example, " Vendas " becomes "Vendas" before the duplicate test and the insert.
        Dim VerificaDados = Checa_Dados(DadosFiltro5, xDB)
        If VerificaDados <> ResultadoGravacaoFiltro5.OK Then Return VerificaDados

        If RetornaID(DadosFiltro5.Descricao) <> 0 Then Return ResultadoGravacaoFiltro5.DescricaoJaExistente

        xDB.Inicia_Insert("filtro5")
        xDB.Insere_Campo("descricao", DadosFiltro5.Descricao, TiposCampos.Texto)
        xDB.Atualiza()

        ' The insert returns no key, so the new id is read back by its descricao for the log text.
        GeraLog(minhaSESSAO, TiposLogs.InclusaoFiltro5, "ID " & CStr(RetornaID(DadosFiltro5.Descricao)))

        Return ResultadoGravacaoFiltro5.OK

    End Function

    ''' <summary>
    ''' The row to change is the one keyed by Filtro5ID. The ID inside DadosFiltro5 is never read.
    ''' </summary>
    Public Function AlterarFiltro5(ByVal Filtro5ID As Integer, ByVal DadosFiltro5 As stuFILTRO5) As ResultadoGravacaoFiltro5

        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
            (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro5, RestricoesCadastros.TiposAcao.Alterar) Then

            Return ResultadoGravacaoFiltro5.OK
        End If

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        Dim VerificaDados = Checa_Dados(DadosFiltro5, xDB)
        If VerificaDados <> ResultadoGravacaoFiltro5.OK Then Return VerificaDados

        ' An id with no row makes RetornaDescricao return "", which is reported as
        ' RegistroNaoEncontrado.
        If RetornaDescricao(Filtro5ID) = "" Then Return ResultadoGravacaoFiltro5.RegistroNaoEncontrado

        'Outro registro, que não o alterado, já usa a mesma descrição?
        Dim OutroID As Integer = RetornaID(DadosFiltro5.Descricao)
        ' Renaming record 4 to the descricao it already has makes RetornaID return 4, so the
        ' update goes ahead. The same descricao on record 7 gives DescricaoJaExistente.
        If OutroID <> 0 AndAlso OutroID <> Filtro5ID Then Return ResultadoGravacaoFiltro5.DescricaoJaExistente

        xDB.Inicia_Update("filtro5")
        xDB.Insere_Campo("descricao", DadosFiltro5.Descricao, TiposCampos.Texto)
        xDB.Insere_Where("id", Filtro5ID, TiposCampos.Inteiro, "=")
        xDB.Atualiza()

        GeraLog(minhaSESSAO, TiposLogs.AlteracaoFiltro5, "ID " & CStr(Filtro5ID))

        Return ResultadoGravacaoFiltro5.OK

    End Function

    ''' <summary>
    ''' The user check comes first here. Inclusion and alteration test the user inside Checa_Dados,
    ''' after the restriction check.
    ''' </summary>
    Public Function ExcluirFiltro5(ByVal Filtro5ID As Integer) As ResultadoExclusaoFiltro5

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoFiltro5.UsuarioNaoEncontrado
        End If

        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
            (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro5, RestricoesCadastros.TiposAcao.Excluir) Then

            Return ResultadoExclusaoFiltro5.OK
        End If

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        ' Deletion is refused while any employee row references this id.
        xDB.PreparaSelectComando("select id from funcionarios where filtro5_id = @id", 1)
        xDB.Insere_Parametro("@id", Filtro5ID, TiposCampos.Inteiro)
        If xDB.RetornaSelectComando().Rows.Count <> 0 Then Return ResultadoExclusaoFiltro5.RegistrosEmFuncionarios

        xDB.Inicia_Delete("filtro5")
        xDB.Insere_Where("id", Filtro5ID, TiposCampos.Inteiro, "=")

        ' Atualiza returns the affected-row count. A count of 0 means no row had this id, so
        ' nothing is logged.
        If xDB.Atualiza() = 0 Then Return ResultadoExclusaoFiltro5.RegistroNaoEncontrado

        GeraLog(minhaSESSAO, TiposLogs.ExclusaoFiltro5, "ID " & CStr(Filtro5ID))

        Return ResultadoExclusaoFiltro5.OK

    End Function

#Region "Localizar"

    ''' <summary>
    ''' An unknown descricao gives ID 0, and the id lookup then searches for id 0.
    ''' </summary>
    Public Function LocalizarFiltro5(ByVal Descricao As String, ByRef DadosFiltro5 As stuFILTRO5) As Boolean
        Return LocalizarFiltro5(RetornaID(Descricao), DadosFiltro5)
    End Function

    ''' <summary>
    ''' Id do registro com esta descrição, 0 quando não existe.
    ''' </summary>
    Public Function RetornaID(ByVal Descricao As String) As Integer

        ' Only the first row is read, and it comes from an exact match on descricao.
        Using xDT As DataTable = Selecionar("descricao = @valor", Descricao, TiposCampos.Texto)
            If xDT.Rows.Count = 0 Then Return 0
            Return CInt(xDT.Rows(0).Item("id"))
        End Using

    End Function

    Public Function RetornaDescricao(ByVal Filtro5ID As Integer) As String

        Using xDT As DataTable = Selecionar("id = @valor", Filtro5ID, TiposCampos.Inteiro)
            If xDT.Rows.Count = 0 Then Return ""
            Return CStr(xDT.Rows(0).Item("descricao"))
        End Using

    End Function

    ''' <summary>
    ''' When no row is found, DadosFiltro5 is returned as it came in.
    ''' </summary>
    Public Function LocalizarFiltro5(ByVal Filtro5ID As Integer, ByRef DadosFiltro5 As stuFILTRO5) As Boolean

        Using xDT As DataTable = Selecionar("id = @valor", Filtro5ID, TiposCampos.Inteiro)
            If xDT.Rows.Count = 0 Then Return False
            DadosFiltro5.ID = CInt(xDT.Rows(0).Item("id"))
            DadosFiltro5.Descricao = CStr(xDT.Rows(0).Item("descricao"))
            Return True
        End Using

    End Function

#End Region

#End Region

#Region "Metodos Privados"

    Private Function Selecionar(ByVal Condicao As String, ByVal Valor As Object, ByVal Tipo As TiposCampos) As DataTable

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.PreparaSelectComando("select id, descricao from filtro5 where " & Condicao, 0)
        xDB.Insere_Parametro("@valor", Valor, Tipo)

        Return xDB.RetornaSelectComando()

    End Function

    ''' <summary>
    ''' Checks run in this order: trim, empty, characters, user. The first failure is returned.
    ''' </summary>
    Private Function Checa_Dados _
        (ByRef DadosFiltro5 As stuFILTRO5, ByRef xDB As IDBConnection) As ResultadoGravacaoFiltro5

        ' The value is trimmed before the empty test, so a descricao of only spaces gives
        ' DescricaoVazia.
        If Not String.IsNullOrEmpty(DadosFiltro5.Descricao) Then DadosFiltro5.Descricao = DadosFiltro5.Descricao.Trim

        If String.IsNullOrEmpty(DadosFiltro5.Descricao) Then
            Return ResultadoGravacaoFiltro5.DescricaoVazia
        ElseIf xDB.AntiSQLIn(DadosFiltro5.Descricao) Then
            Return ResultadoGravacaoFiltro5.DescricaoCaracsInvalidos
        ElseIf minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoFiltro5.UsuarioNaoEncontrado
        Else
            Return ResultadoGravacaoFiltro5.OK
        End If

    End Function

#End Region

End Class
