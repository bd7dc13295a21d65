' Maintains the bancos table: inserting, altering, deleting, loading a bank by id and finding an
' id by description. Each write first asks RestricoesCadastros about the user's permission for the
' bank screen and action. The next steps run in order: ChecaDados validation, a case-insensitive
' check that the description is unique, and then the write. Writes are built through the
' IDBConnection builder (Inicia_Insert/Update/Delete, Insere_Campo, Insere_Where, Atualiza), and
' each successful write is logged.
Option Explicit On

Imports System.Data
Imports Galnelia.DBA

Public Class Bancos

    Public Enum ResultadoExclusaoBanco As Integer
        OK = 0
        RegistrosEmContasCorrentes = 1
        RegistrosEmCheques = 2
        RegistroNaoEncontrado = 3
        UsuarioNaoEncontrado = 4
    End Enum

    Public Enum ResultadoGravacaoBanco As Integer
        OK = 0
        DescricaoVazia = 1
        DescricaoJaExiste = 2
        DescricaoCaracteresInvalidos = 3
        NumeroCaracteresInvalidos = 4
        RegistroNaoEncontrado = 5
        UsuarioNaoEncontrado = 6
    End Enum

    ''' <summary>
    ''' A value type. Callers receive copies, and LocalizarBanco fills one through ByRef.
    ''' </summary>
    Public Structure stuBANCO
        Public ID As Integer
        Public Descricao As String
        Public Numero As String
    End Structure

    Dim minhaSESSAO As Sessao

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

    Public Function IncluirBanco(ByVal Dados As stuBANCO) As ResultadoGravacaoBanco

        Dim usu As New RestricoesCadastros(minhaSESSAO)
        Dim xRest As Boolean
        xRest = usu.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Bancos, RestricoesCadastros.TiposAcao.Incluir)
        ' When the restriction check returns True, the method reports OK without writing anything.
        If xRest = True Then
            Return ResultadoGravacaoBanco.OK
        End If

        Dim db As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
        Dim Res As ResultadoGravacaoBanco

        ' Dados is a ByVal copy passed ByRef to ChecaDados, so the trimmed and truncated
        ' description is the one checked for uniqueness and inserted, while the caller's own value
        ' is unchanged.
        Res = ChecaDados(Dados, db)

        If Res <> ResultadoGravacaoBanco.OK Then
            Return Res
        End If

        'Checando Unigueness da descrição
        If db.TemRegistros("select id from bancos where ucase(descricao) = '" & Replace(Dados.Descricao.ToUpper, "'", "''") & "'", 0) = True Then
            Return ResultadoGravacaoBanco.DescricaoJaExiste
        End If

        ' gravar

        db.Inicia_Insert("bancos")
        db.Insere_Campo("descricao", Dados.Descricao, TiposCampos.Texto)
        db.Insere_Campo("numero", Dados.Numero, TiposCampos.Texto)

        ' Atualiza returns the number of affected rows, and 0 is reported as
        ' RegistroNaoEncontrado.
        If db.Atualiza() > 0 Then
            ' The new ID is found by an extra query on the exact description just inserted.
            GeraLog(minhaSESSAO, TiposLogs.InclusaoBanco, "ID " & RetornaID(Dados.Descricao).ToString)
            Return ResultadoGravacaoBanco.OK
        Else
            Return ResultadoGravacaoBanco.RegistroNaoEncontrado
        End If

    End Function

    Public Function AlterarBanco(ByVal xID As Integer, ByVal Dados As stuBANCO) As Bancos.ResultadoGravacaoBanco

        Dim usu As New RestricoesCadastros(minhaSESSAO)
        Dim xRest As Boolean
        xRest = usu.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Bancos, RestricoesCadastros.TiposAcao.Alterar)
        If xRest = True Then
            Return ResultadoGravacaoBanco.OK
        End If

        Dim db As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
        Dim Res As ResultadoGravacaoBanco

        Res = ChecaDados(Dados, db)
        If Res <> ResultadoGravacaoBanco.OK Then
            Return Res
        End If

        'Checando Unigueness da descrição
        If db.TemRegistros("select id from bancos where ucase(descricao) = '" & Replace(Dados.Descricao.ToUpper, "'", "''") & "' and id <> " & xID.ToString, 0) = True Then
            Return ResultadoGravacaoBanco.DescricaoJaExiste
        End If

        ' gravar

        db.Inicia_Update("bancos")
        db.Insere_Campo("descricao", Dados.Descricao, TiposCampos.Texto)
        db.Insere_Campo("numero", Dados.Numero, TiposCampos.Texto)
        db.Insere_Where("id", xID, TiposCampos.Inteiro, "=")

        If db.Atualiza() > 0 Then
            GeraLog(minhaSESSAO, TiposLogs.AlteracaoBanco, "ID " & xID.ToString)
            Return ResultadoGravacaoBanco.OK
        Else
            Return ResultadoGravacaoBanco.RegistroNaoEncontrado
        End If

    End Function

    Public Function ExcluirBanco(ByVal xID As Integer) As ResultadoExclusaoBanco

        Dim usu As New RestricoesCadastros(minhaSESSAO)
        Dim xRest As Boolean
        xRest = usu.VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Bancos, RestricoesCadastros.TiposAcao.Excluir)
        If xRest = True Then
            Return ResultadoExclusaoBanco.OK
        End If

        Dim db As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

        ' The user check runs only after the restriction check, and before any query.
        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoBanco.UsuarioNaoEncontrado
        End If

        ' Any current-account row pointing at this bank blocks the delete. The id is passed as a
        ' parameter instead of being concatenated into the text.
        db.PreparaSelectComando("select id from contas_correntes where banco_id = @id", 1)
        db.Insere_Parametro("@id", xID, TiposCampos.Inteiro)
        If db.RetornaSelectComando().Rows.Count <> 0 Then Return ResultadoExclusaoBanco.RegistrosEmContasCorrentes

        db.Inicia_Delete("bancos")
        db.Insere_Where("id", xID, TiposCampos.Inteiro, "=")

        If db.Atualiza() > 0 Then
            GeraLog(minhaSESSAO, TiposLogs.ExclusaoBanco, "ID " & xID.ToString)
            Return ResultadoExclusaoBanco.OK
        End If

        Return ResultadoExclusaoBanco.RegistroNaoEncontrado

    End Function

    ''' <summary>
    ''' Returns False and leaves Dados untouched when no row has this id.
    ''' </summary>
    Public Function LocalizarBanco(ByVal xID As Integer, ByRef Dados As stuBANCO) As Boolean

        Dim db As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)

        Using dt As DataTable = db.RetornaTabela("select * from bancos where id = " & xID.ToString, 0)
            If dt.Rows.Count = 0 Then Return False

            LoadData(dt.Rows(0), Dados)
        End Using

        Return True

    End Function

    Public Function RetornaID(ByVal Descricao As String) As Integer

        Dim db As Galnelia.DBA.IDBConnection = Cria_Database(minhaSESSAO)
        Dim dt As DataTable
        ' Returns 0 when AntiSQLIn flags the text and when no row matches. Unlike the uniqueness
        ' checks, the comparison does not uppercase either side.
        If db.AntiSQLIn(Descricao) Then Return 0

        dt = db.RetornaTabela("select id from bancos where descricao = '" & Replace(Descricao, "'", "''") & "'", 0)
        If dt.Rows.Count > 0 Then
            RetornaID = dt.Rows(0).Item("id")
        Else
            RetornaID = 0
        End If
        dt.Dispose()

    End Function

    Private Sub LoadData(ByVal dr As DataRow, ByRef Data As stuBANCO)

        Data.ID = dr("id")
        Data.Descricao = dr("descricao").ToString
        ' When numero is null, Data.Numero keeps whatever value it already had.
        If Not dr("numero") Is DBNull.Value Then Data.Numero = dr("numero").ToString

    End Sub

    ''' <summary>
    ''' The order matters. Trimming comes before the empty check, so a description of only spaces
    ''' gives DescricaoVazia. Truncation comes after every check, so a valid 60-character
    ''' description is cut to its first 50 characters.
    ''' </summary>
    Private Function ChecaDados(ByRef Dados As stuBANCO, ByVal xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoBanco

        If Not Dados.Descricao Is Nothing Then Dados.Descricao = Dados.Descricao.Trim
        'Checkando descrição

        If String.IsNullOrEmpty(Dados.Descricao) Then
            Return ResultadoGravacaoBanco.DescricaoVazia
        End If

        If xDB.AntiSQLIn(Dados.Descricao) Then
            Return ResultadoGravacaoBanco.DescricaoCaracteresInvalidos
        End If

        If xDB.AntiSQLIn(Dados.Numero) Then
            Return ResultadoGravacaoBanco.NumeroCaracteresInvalidos
        End If

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoBanco.UsuarioNaoEncontrado
        End If

        If Dados.Descricao.Length > 50 Then
            Dados.Descricao = Dados.Descricao.Substring(0, 50)
        End If

        Return ResultadoGravacaoBanco.OK

    End Function

End Class
