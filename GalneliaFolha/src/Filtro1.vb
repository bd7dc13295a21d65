Option Strict On

Imports Galnelia.DBA

''' <summary>
''' Follows the same flow as Feriados, but the record is keyed by a unique description instead of a
''' date; every public method gets its connection from Cria_Database with the stored session.
''' </summary>
Public Class Filtro1

    'Nunca crie nada em nada vb fora de um namespace

#Region "Estruturas e Enumerados Públicos"

    ''' <summary>
    ''' The description acts as the natural key: the write methods keep it unique after trimming.
    ''' </summary>
    Public Structure stuFILTRO1
        Dim ID As Integer
        Dim Descricao As String
    End Structure

    Public Enum ResultadoGravacaoFiltro1 As Byte
        OK
        DescricaoVazia
        DescricaoJaExistente
        DescricaoCaracsInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' RegistrosEmFuncionarios is returned while any employee still references the record.
    ''' </summary>
    Public Enum ResultadoExclusaoFiltro1 As Byte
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

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub

#End Region

#Region "Metodos Publicos"

    Public Function IncluirFiltro1(ByVal DadosFiltro1 As stuFILTRO1) As ResultadoGravacaoFiltro1

        Try

            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
                (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro1, RestricoesCadastros.TiposAcao.Incluir) Then

                Return ResultadoGravacaoFiltro1.OK
            End If

            Dim xDB = Cria_Database(minhaSESSAO)

            ' Checa_Dados takes the structure ByRef and trims Descricao, so from here on this
            ' method's copy holds the trimmed text: "  Norte " is checked, searched and inserted
            ' as "Norte"; the caller's structure, passed ByVal, keeps its spaces.
            Dim VerificaDados = Checa_Dados(DadosFiltro1, xDB)
            If VerificaDados <> ResultadoGravacaoFiltro1.OK Then Return VerificaDados

            'Verifica se já existe, não vou usar a função ainda com cache de código, porquê
            'como já fiz os métodos de select muito antes de fazer este cadastro não vou ter
            'preguiça de listar um por um, assim quando criar a chamada neles me lembro de
            'checar se altero

            If xDB.TemRegistros("SELECT ID FROM filtro1 WHERE descricao = '" & DadosFiltro1.Descricao & "'", 0) Then
                ' By this point AntiSQLIn has already returned False for the description in
                ' Checa_Dados, before it is concatenated into the query above.
                Return ResultadoGravacaoFiltro1.DescricaoJaExistente
            End If

            'Inicio
            xDB.Inicia_Insert("filtro1")

            'Insiro os campos
            xDB.Insere_Campo("descricao", DadosFiltro1.Descricao, Galnelia.DBA.TiposCampos.Texto)

            'Atualizo e descarrego
            xDB.Atualiza()

            ' The ID is read back by the trimmed description, which the duplicate check made
            ' unique.
            Dim Filtro1ID As Integer = RetornaID(DadosFiltro1.Descricao)

            GeraLog(minhaSESSAO, TiposLogs.InclusaoFiltro1, "ID " & CStr(Filtro1ID))

            Return ResultadoGravacaoFiltro1.OK

        Catch

            Throw

        End Try

    End Function

    Public Function AlterarFiltro1(ByVal Filtro1ID As Integer, ByVal DadosFiltro1 As stuFILTRO1) As ResultadoGravacaoFiltro1

        Try

            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
                (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro1, RestricoesCadastros.TiposAcao.Alterar) Then

                Return ResultadoGravacaoFiltro1.OK
            End If

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            Dim VerificaDados = Checa_Dados(DadosFiltro1, xDB)
            If VerificaDados <> ResultadoGravacaoFiltro1.OK Then Return VerificaDados

            If Not xDB.TemRegistros("SELECT ID FROM filtro1 WHERE ID = " & Filtro1ID, 0) Then
                Return ResultadoGravacaoFiltro1.RegistroNaoEncontrado
            End If

            'Verifica se já alguem que não seja o que está sendo alterado usando o mesmo nome
            If xDB.TemRegistros("SELECT ID FROM filtro1 WHERE ID <> " & Filtro1ID & " AND descricao = '" & DadosFiltro1.Descricao & "'", 0) Then
                ' Excluding the record's own ID lets ID 2 be saved again as "Norte", while another
                ' record already named "Norte" makes it return here.
                Return ResultadoGravacaoFiltro1.DescricaoJaExistente
            End If

            'Inicio
            xDB.Inicia_Update("filtro1")

            'Insiro os campos
            xDB.Insere_Campo("descricao", DadosFiltro1.Descricao, Galnelia.DBA.TiposCampos.Texto)

            'Insiro o Where
            xDB.Insere_Where("id", Filtro1ID, Galnelia.DBA.TiposCampos.Inteiro, "=")

            'Atualizo e descarrego
            xDB.Atualiza()

            GeraLog(minhaSESSAO, TiposLogs.AlteracaoFiltro1, "ID " & CStr(Filtro1ID))

            Return ResultadoGravacaoFiltro1.OK

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Unlike the other write methods, the user ID is checked before the Try block and before the
    ''' restriction check.
    ''' </summary>
    Public Function ExcluirFiltro1(ByVal Filtro1ID As Integer) As ResultadoExclusaoFiltro1

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoFiltro1.UsuarioNaoEncontrado
        End If

        Try

            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro _
                (minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Filtro1, RestricoesCadastros.TiposAcao.Excluir) Then

                Return ResultadoExclusaoFiltro1.OK
            End If

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            ' Deletion is refused while any Funcionarios row has filtro1_id equal to this ID, so
            ' this method does not remove a record that employees still use.
            If xDB.TemRegistros("select id from Funcionarios where filtro1_id = " & Filtro1ID, 0) Then Return ResultadoExclusaoFiltro1.RegistrosEmFuncionarios

            xDB.Inicia_Delete("filtro1")
            xDB.Insere_Where("id", Filtro1ID, Galnelia.DBA.TiposCampos.Inteiro, "=")

            ' A zero count from Atualiza means no row had this ID.
            If xDB.Atualiza() = 0 Then Return ResultadoExclusaoFiltro1.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, TiposLogs.ExclusaoFiltro1, "ID " & CStr(Filtro1ID))

            Return ResultadoExclusaoFiltro1.OK

        Catch

            Throw

        End Try

    End Function

#Region "Localizar"

    ''' <summary>
    ''' A description flagged by AntiSQLIn returns False, just like one that is not found; the input
    ''' is not trimmed, so " Norte" does not match a stored "Norte".
    ''' </summary>
    Public Function LocalizarFiltro1(ByVal Descricao As String, ByRef DadosFiltro1 As stuFILTRO1) As Boolean

        Try

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim xDT As DataTable

            If xDB.AntiSQLIn(Descricao) Then Return False

            xDT = xDB.RetornaTabela("SELECT * FROM filtro1 WHERE descricao = '" & Descricao & "'", 0)

            If xDT.Rows.Count <> 0 Then
                LoadData(xDT, DadosFiltro1)
                xDT.Dispose()
                xDT = Nothing
                Return True
            Else
                Return False
            End If

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 both when AntiSQLIn flags the description and when no row matches; IncluirFiltro1
    ''' relies on the trimmed text it passes in.
    ''' </summary>
    Public Function RetornaID(ByVal Descricao As String) As Integer

        Try

            Dim xDT As DataTable
            Dim Filtro1ID As Integer = 0

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            If xDB.AntiSQLIn(Descricao) Then Return 0

            xDT = xDB.RetornaTabela("SELECT ID FROM filtro1 WHERE descricao = '" & Descricao & "'", 0)

            If (xDT.Rows.Count <> 0) Then Filtro1ID = CInt(xDT.Rows(0).Item(0))

            xDT.Dispose()
            xDT = Nothing

            Return Filtro1ID

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string when no row has this ID.
    ''' </summary>
    Public Function RetornaDescricao(ByVal Filtro1ID As Integer) As String

        Try

            Dim xDT As DataTable
            Dim Descricao As String = ""

            xDT = Cria_Database(minhaSESSAO).RetornaTabela("SELECT Descricao FROM filtro1 WHERE id = " & CStr(Filtro1ID), 0)

            If (xDT.Rows.Count <> 0) Then Descricao = CStr(xDT.Rows(0).Item(0))

            xDT.Dispose()
            xDT = Nothing

            Return Descricao

        Catch

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Same fill-only-on-True contract as the description overload, keyed by ID.
    ''' </summary>
    Public Function LocalizarFiltro1(ByVal Filtro1ID As Integer, ByRef DadosFiltro1 As stuFILTRO1) As Boolean

        Try

            Dim xDT As DataTable = Cria_Database(minhaSESSAO).RetornaTabela("SELECT * FROM filtro1 WHERE ID = " & Filtro1ID, 0)

            If xDT.Rows.Count <> 0 Then
                LoadData(xDT, DadosFiltro1)
                xDT.Dispose()
                xDT = Nothing
                Return True
            Else
                Return False
            End If

        Catch

            Throw

        End Try

    End Function

#End Region

#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Reads id and descricao of the first row into the ByRef structure.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFILTRO1)

        With xDT
            Data.ID = CInt(.Rows(0).Item("id"))
            Data.Descricao = CStr(.Rows(0).Item("descricao"))
        End With

    End Sub

    ''' <summary>
    ''' The ByRef on DadosFiltro1 is what carries the trim back to the caller's copy; the first
    ''' failing check wins, so "   " trims to "" and returns DescricaoVazia before AntiSQLIn is
    ''' called.
    ''' </summary>
    Private Function Checa_Dados _
        (ByRef DadosFiltro1 As stuFILTRO1, ByRef xDB As IDBConnection) As ResultadoGravacaoFiltro1

        ' The null guard keeps Trim from being called on Nothing; a Nothing description falls
        ' through to DescricaoVazia below.
        If Not String.IsNullOrEmpty(DadosFiltro1.Descricao) Then DadosFiltro1.Descricao = DadosFiltro1.Descricao.Trim

        If String.IsNullOrEmpty(DadosFiltro1.Descricao) Then
            Return ResultadoGravacaoFiltro1.DescricaoVazia
        ElseIf xDB.AntiSQLIn(DadosFiltro1.Descricao) Then
            Return ResultadoGravacaoFiltro1.DescricaoCaracsInvalidos
        ElseIf minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoFiltro1.UsuarioNaoEncontrado
        Else
            Return ResultadoGravacaoFiltro1.OK
        End If

    End Function

#End Region

End Class
