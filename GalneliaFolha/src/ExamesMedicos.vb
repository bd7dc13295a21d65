' Stores and reads employees' medical exam records in the exames_medicos table, through an
' IDBConnection that the constructor builds from the session. Including and altering both go
' through one private routine. That routine checks the session user and the free-text fields, then
' builds an insert or an update depending on whether the record has an Id. Lookups build SQL text
' and either fill a DadosExamesMedicos from the first row or report whether a matching exam
' exists. Reads and deletes log errors and return a default, while a failed save is logged and
' then rethrown.
Imports Galnelia.DBA

Public Class ExamesMedicos

    ''' <summary>
    ''' Outcome of a save: OK when the record was written, otherwise the first check in ChecarDados
    ''' that failed.
    ''' </summary>
    Public Enum ResultadoGravacaoExame As Byte
        OK = 0
        UsuarioNaoEncontrado = 1
        LocalCaracteresInvalidos = 2
        ObservacaoCaracteresInvalidos = 3
    End Enum

    ''' <summary>
    ''' The numeric values are what the tipo column stores, and RetornarExamesMedicos maps 0 to 3
    ''' back to the same names inside its SQL, so the enum and that CASE must stay in step.
    ''' </summary>
    Public Enum TipoExame As Byte
        Periodico = 0
        Admissional = 1
        Demissional = 2
        Outros = 3
    End Enum

    ''' <summary>
    ''' Stored as a byte in the resultado column and compared by value in the existence check.
    ''' </summary>
    Public Enum ResultadoExameMedico As Byte
        ARealizar = 0
        Apto = 1
        Inapto = 2
        NaoCompareceu = 3
    End Enum


#Region "Ponto.net"

    ''' <summary>
    ''' Carrier for one exam row; an Id of 0 marks a record not yet saved and sends a save down the
    ''' insert path.
    ''' </summary>
    Public Class DadosExamesMedicos

        Public Property Id As Integer
        Public Property Data As Date
        ''' <summary>
        ''' Kept as text, and the existence check matches it as a quoted string.
        ''' </summary>
        Public Property Hora As String
        Public Property TipoExame As TipoExame
        Public Property Local As String
        Public Property Observacao As String
        Public Property FuncionarioId As Integer
        Public Property ResultadoExameMedico As ResultadoExameMedico
        ''' <summary>
        ''' Filled only by CarregarDados from the creation and alteration audit columns; saving
        ''' ignores it, because those columns are set from the session user and the clock.
        ''' </summary>
        Public ControleRegistroUsuario As ControleDeRegistro

    End Class

    Private _sessao As Sessao
    ''' <summary>
    ''' One connection per instance, shared by every method; each save or delete starts with an
    ''' Inicia_ call, adds fields and filters, and ends with Atualiza on this same connection.
    ''' </summary>
    Private _bancoDados As IDBConnection

    Public Sub New(ByVal sessao As Sessao)
        Me._bancoDados = modPUBLICO.Cria_Database(sessao)
        Me._sessao = sessao
    End Sub

    ''' <summary>
    ''' Same routine as AlterarExameMedico, so whether a row is inserted or updated depends only on
    ''' dadosExames.Id, not on which of the two is called.
    ''' </summary>
    Public Function IncluirExameMedico(ByVal dadosExames As DadosExamesMedicos) As ResultadoGravacaoExame
        Return IncluirAlterarExameMedico(dadosExames)
    End Function


    Public Function AlterarExameMedico(ByVal dadosExames As DadosExamesMedicos) As ResultadoGravacaoExame
        Return IncluirAlterarExameMedico(dadosExames)
    End Function

    ''' <summary>
    ''' With exameId left at 0, every exam of the employee is deleted; otherwise only that exam, and
    ''' only if it belongs to funcionarioId.
    ''' </summary>
    Public Sub ExcluirExames(ByVal funcionarioId As Integer, Optional ByVal exameId As Integer = 0)
        ExcluirExamesMedicos(funcionarioId, exameId)
    End Sub

    ''' <summary>
    ''' Returns id, data, hora, the type as a label and local for one employee, sorted by data then
    ''' hora; on error it logs and returns Nothing, so callers must check for that.
    ''' </summary>
    Public Function RetornarExamesMedicos(ByVal funcionarioId As Integer) As DataTable
        Try
            Dim query = New Text.StringBuilder()
            With query
                .Append("SELECT id, data, hora, ")
                .Append("CASE tipo ")
                .Append("WHEN 0 THEN 'Periódico' ")
                .Append("WHEN 1 THEN 'Admissional' ")
                .Append("WHEN 2 THEN 'Demissional' ")
                .Append("WHEN 3 THEN 'Outros' END AS tipo, local ")
                .Append("FROM exames_medicos WHERE funcionario_id = ")
                .Append(funcionarioId)
                .Append(" ORDER BY data, hora")
            End With
            Return Me._bancoDados.RetornaTabela(query.ToString(), 0)
        Catch ex As Exception
            modPUBLICO.GravaErro(_sessao, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' No matching row gives an empty DadosExamesMedicos with Id 0, while an error gives Nothing,
    ''' so the caller can tell not found from failed.
    ''' </summary>
    Public Function LocalizarExameMedico(ByVal exameId As Integer) As DadosExamesMedicos
        Try
            Dim dadosExames = New DadosExamesMedicos()
            Dim query As String = "SELECT * FROM exames_medicos WHERE id = " & exameId
            Using table As DataTable = Me._bancoDados.RetornaTabela(query, 0)
                If table.Rows.Count <> 0 Then dadosExames = Me.CarregarDados(table)
            End Using
            Return dadosExames
        Catch ex As Exception
            modPUBLICO.GravaErro(_sessao, ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' True when the employee already has an exam with the same data, hora, tipo and resultado; Id,
    ''' local and observacao are not compared, and errors are logged and read as False.
    ''' </summary>
    Public Function LocalizarExameMedico(ByVal dadosExames As DadosExamesMedicos) As Boolean
        Try
            Dim query = New Text.StringBuilder()
            With query
                .Append("SELECT id FROM exames_medicos ")
                .Append("WHERE data = ")
                .Append(Me._bancoDados.DataSQL(dadosExames.Data))
                .Append(" AND hora = '")
                ' Doubling single quotes keeps a quote inside hora within the SQL string literal.
                .Append(Replace(dadosExames.Hora, "'", "''"))
                .Append("' AND tipo = ")
                .Append(CByte(dadosExames.TipoExame))
                .Append(" AND resultado = ")
                .Append(CByte(dadosExames.ResultadoExameMedico))
                .Append(" AND funcionario_id = ")
                .Append(dadosExames.FuncionarioId)
            End With
            Return Me._bancoDados.TemRegistros(query.ToString(), 0)
        Catch ex As Exception
            modPUBLICO.GravaErro(_sessao, ex)
            Return False
        End Try
    End Function

    Private Function IncluirAlterarExameMedico(ByVal dadosExame As DadosExamesMedicos) As ResultadoGravacaoExame
        Dim resultado As ResultadoGravacaoExame = ChecarDados(dadosExame)

        ' A failed check returns its code before the database is touched.
        If resultado <> ResultadoGravacaoExame.OK Then Return resultado

        Try
            ' On the update path only the alteracao audit columns are set, so the creation user
            ' and date stay as first written.
            If dadosExame.Id <> 0 Then
                Me._bancoDados.Inicia_Update("exames_medicos")
                Me._bancoDados.Insere_Where("id", dadosExame.Id, TiposCampos.Inteiro, "=")
                Me._bancoDados.Insere_Campo("alteracao_usu_id", Me._sessao.DadosUsuario.ID, TiposCampos.Inteiro)
                Me._bancoDados.Insere_Campo("alteracao_data", Date.Now, TiposCampos.Data)
            Else
                Me._bancoDados.Inicia_Insert("exames_medicos")
                Me._bancoDados.Insere_Campo("criacao_usu_id", Me._sessao.DadosUsuario.ID, TiposCampos.Inteiro)
                Me._bancoDados.Insere_Campo("criacao_data", Date.Now, TiposCampos.Data)
            End If

            ' These fields are added after the branch, onto whichever statement was started above.
            Me._bancoDados.Insere_Campo("data", dadosExame.Data, TiposCampos.Data)
            Me._bancoDados.Insere_Campo("hora", dadosExame.Hora, TiposCampos.Texto)
            Me._bancoDados.Insere_Campo("tipo", CByte(dadosExame.TipoExame), TiposCampos.Inteiro)
            Me._bancoDados.Insere_Campo("local", dadosExame.Local, TiposCampos.Texto)
            Me._bancoDados.Insere_Campo("observacao", dadosExame.Observacao, TiposCampos.Texto)
            Me._bancoDados.Insere_Campo("resultado", CByte(dadosExame.ResultadoExameMedico), TiposCampos.Inteiro)
            Me._bancoDados.Insere_Campo("funcionario_id", dadosExame.FuncionarioId, TiposCampos.Inteiro)

            Me._bancoDados.Atualiza()

            'Grava o log
            If dadosExame.Id = 0 Then
                ' The new id is read only after Atualiza, since the row must exist before
                ' RetornaUltimoID can report it.
                modPUBLICO.GeraLog(Me._sessao, 78, "ID = " & Me._bancoDados.RetornaUltimoID("exames_medicos", ""))
            Else
                modPUBLICO.GeraLog(Me._sessao, 79, "ID = " & dadosExame.Id)
            End If
        Catch ex As Exception
            ' Unlike the read and delete methods, a failed save is logged and then rethrown to the
            ' caller.
            GravaErro(Me._sessao, ex)
            Throw
        End Try

        Return ResultadoGravacaoExame.OK
    End Function

    ''' <summary>
    ''' The id filter and the employee filter go into one delete, so with an id given, the row must
    ''' match both.
    ''' </summary>
    Private Sub ExcluirExamesMedicos(ByVal funcionarioId As Integer, ByVal exameId As Integer)
        Try
            Me._bancoDados.Inicia_Delete("exames_medicos")
            If exameId <> 0 Then
                Me._bancoDados.Insere_Where("id", exameId, TiposCampos.Inteiro, "=")
                'Grava o log
                modPUBLICO.GeraLog(Me._sessao, 80, "ID = " & exameId)
            End If

            ' Always added, so a delete never reaches another employee's exams.
            Me._bancoDados.Insere_Where("funcionario_id", funcionarioId, TiposCampos.Inteiro, "=")
            Me._bancoDados.Atualiza()
        Catch ex As Exception
            ' Delete errors are logged and swallowed; the caller gets no signal.
            modPUBLICO.GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure: no logged-in user, then invalid
    ''' characters in Local, then in Observacao.
    ''' </summary>
    Private Function ChecarDados(ByRef dadosExames As DadosExamesMedicos) As ResultadoGravacaoExame
        'Checa se o usuário pode gravar
        If Me._sessao.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoExame.UsuarioNaoEncontrado
        End If

        'Antisql In
        If Me._bancoDados.AntiSQLIn(dadosExames.Local) Then
            Return ResultadoGravacaoExame.LocalCaracteresInvalidos
        End If

        If Me._bancoDados.AntiSQLIn(dadosExames.Observacao) Then
            Return ResultadoGravacaoExame.ObservacaoCaracteresInvalidos
        End If

        Return ResultadoGravacaoExame.OK
    End Function

    ''' <summary>
    ''' Reads only the first row. local, observacao and the audit columns may be NULL and are then
    ''' skipped, leaving Nothing or the default value, while the other columns are read without a
    ''' NULL check.
    ''' </summary>
    Private Function CarregarDados(ByRef dataTableExames As DataTable) As DadosExamesMedicos
        Dim dadosExames = New DadosExamesMedicos()
        With dataTableExames
            dadosExames.Id = .Rows(0)("id")
            dadosExames.Data = .Rows(0)("data")
            dadosExames.Hora = .Rows(0)("hora")
            dadosExames.TipoExame = .Rows(0)("tipo")
            If (.Rows(0)("local") IsNot DBNull.Value) Then dadosExames.Local = .Rows(0)("local")
            If (.Rows(0)("observacao") IsNot DBNull.Value) Then dadosExames.Observacao = .Rows(0)("observacao")
            dadosExames.ResultadoExameMedico = .Rows(0)("resultado")
            dadosExames.FuncionarioId = .Rows(0)("funcionario_id")
            If (.Rows(0)("criacao_usu_id") IsNot DBNull.Value) Then dadosExames.ControleRegistroUsuario.CriacaoIDUsuario = .Rows(0)("criacao_usu_id")
            If (.Rows(0)("criacao_data") IsNot DBNull.Value) Then dadosExames.ControleRegistroUsuario.CriacaoData = .Rows(0)("criacao_data")
            If (.Rows(0)("alteracao_usu_id") IsNot DBNull.Value) Then dadosExames.ControleRegistroUsuario.AlteracaoIDUsuario = .Rows(0)("alteracao_usu_id")
            If (.Rows(0)("alteracao_data") IsNot DBNull.Value) Then dadosExames.ControleRegistroUsuario.AlteracaoData = .Rows(0)("alteracao_data")
        End With
        Return dadosExames
    End Function

#End Region

End Class
