' Stores one answer text per employee and question in funcionarios_respostas, keyed by the pair
' funcionario_id and pergunta_id. Insert and update both validate through Checa_Dados with the
' connection they go on to use. Then they test whether the pair exists: insert refuses an existing
' pair and update requires one. After writing, each adds a session log entry; deletion logs the
' same way. LocalizarResposta fills a caller's stuRESPOSTA through LoadData from the first
' matching row. Every public method's Catch rethrows unchanged, so database errors reach the
' caller as thrown.
Option Explicit On
Option Strict On
Imports Galnelia.DBA
Imports Galnelia.Folha.modPUBLICO

Public Class FuncionariosRespostas
#Region "TIPOS"
    Public Enum ResultadoGravacaoResposta As Byte
        OK
        RespostaJaExiste
        RespostaVazia
        RespostaCaracsInvalidos
        FuncionarioIDVazia
        PerguntaIDVazia
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    Public Enum ResultadoExclusaoResposta As Byte
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region "DECLARACOES"
    Private minhaSESSAO As Sessao

    ''' <summary>
    ''' One answer; the two ids together identify its row.
    ''' </summary>
    Public Structure stuRESPOSTA
        Public FuncionarioID As Integer
        Public PerguntaID As Integer
        Public Resposta As String
    End Structure

#End Region

#Region "CONSTRUTOR"
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub
#End Region

#Region "METODOS PUBLICOS"
    ''' <summary>
    ''' Runs validation, then the duplicate check, then the insert, then logging. OK is returned
    ''' once the insert runs, because Atualiza's affected count is not examined here.
    ''' </summary>
    Public Function IncluirResposta(DadosResposta As stuRESPOSTA) As ResultadoGravacaoResposta
        Try
            Dim DB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim ResGrav As ResultadoGravacaoResposta

            ResGrav = Checa_Dados(DadosResposta, DB)

            If ResGrav <> ResultadoGravacaoResposta.OK Then Return ResGrav

            ' An existing pair, for example employee 5 already answering question 2, yields
            ' RespostaJaExiste and nothing is written.
            If DB.TemRegistros("SELECT funcionario_id FROM funcionarios_respostas WHERE funcionario_id = " & DadosResposta.FuncionarioID & " AND pergunta_id = " & DadosResposta.PerguntaID, 0) Then Return ResultadoGravacaoResposta.RespostaJaExiste

            DB.Inicia_Insert("funcionarios_respostas")
            DB.Insere_Campo("funcionario_id", DadosResposta.FuncionarioID, TiposCampos.Inteiro)
            DB.Insere_Campo("pergunta_id", DadosResposta.PerguntaID, TiposCampos.Inteiro)
            DB.Insere_Campo("resposta", DadosResposta.Resposta, TiposCampos.Texto)
            DB.Atualiza()

            ResGrav = ResultadoGravacaoResposta.OK
            ' The log text carries both ids, for example "PesID 5 - PergID 2".
            GeraLog(minhaSESSAO, 31, "PesID " & DadosResposta.FuncionarioID & " - PergID " & DadosResposta.PerguntaID)

            Return ResGrav
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The row is chosen by the two parameters, not by the ids inside DadosResposta; those only
    ''' need to be non-zero to pass Checa_Dados, and only the resposta column changes.
    ''' </summary>
    Public Function AlterarResposta(FuncionarioID As Integer, PerguntaID As Integer, DadosResposta As stuRESPOSTA) As ResultadoGravacaoResposta
        Try
            Dim DB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim ResGrav As ResultadoGravacaoResposta

            ResGrav = Checa_Dados(DadosResposta, DB)

            If ResGrav <> ResultadoGravacaoResposta.OK Then Return ResGrav

            ' A missing pair turns the result into RegistroNaoEncontrado, which skips both the
            ' update and the log below.
            If Not DB.TemRegistros("SELECT funcionario_id FROM funcionarios_respostas WHERE funcionario_id = " & FuncionarioID & " AND pergunta_id = " & PerguntaID, 0) Then ResGrav = ResultadoGravacaoResposta.RegistroNaoEncontrado

            If ResGrav = ResultadoGravacaoResposta.OK Then
                DB.Inicia_Update("funcionarios_respostas")
                DB.Insere_Campo("resposta", DadosResposta.Resposta, TiposCampos.Texto)
                DB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
                DB.Insere_Where("pergunta_id", PerguntaID, TiposCampos.Inteiro, "=")
                DB.Atualiza()
                GeraLog(minhaSESSAO, 32, "PesID " & FuncionarioID & " - PergID " & PerguntaID)

                ResGrav = ResultadoGravacaoResposta.OK
            End If

            Return ResGrav
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Checks only the user, not Checa_Dados. Success depends on Atualiza's affected count: zero
    ''' means no such pair existed, and the log entry is written only after a row was really
    ''' deleted.
    ''' </summary>
    Public Function ExcluirResposta(FuncionarioID As Integer, PerguntaID As Integer) As ResultadoExclusaoResposta
        Try
            Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

            ' Only a user ID of exactly 0 is rejected.
            If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoExclusaoResposta.UsuarioNaoEncontrado

            DB.Inicia_Delete("funcionarios_respostas")
            DB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
            DB.Insere_Where("pergunta_id", PerguntaID, TiposCampos.Inteiro, "=")

            If DB.Atualiza = 0 Then Return ResultadoExclusaoResposta.RegistroNaoEncontrado
            GeraLog(minhaSESSAO, 33, "PesID " & FuncionarioID & " - PergID " & PerguntaID)

            Return ResultadoExclusaoResposta.OK
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' With no matching row this returns False and leaves DadosResposta untouched; otherwise the
    ''' ByRef structure is overwritten from the first row.
    ''' </summary>
    Public Function LocalizarResposta(FuncionarioID As Integer, PerguntaID As Integer, ByRef DadosResposta As stuRESPOSTA) As Boolean
        Try
            Dim DB As IDBConnection = Cria_Database(minhaSESSAO)
            Dim DT As DataTable
            Dim Retorno As Boolean

            DT = DB.RetornaTabela("SELECT * FROM funcionarios_respostas WHERE funcionario_id = " & FuncionarioID & " AND pergunta_id = " & PerguntaID, 0)

            If DT.Rows.Count = 0 Then
                Retorno = False
            Else
                LoadData(DT, DadosResposta)
                Retorno = True
                DT.Dispose()
            End If

            Return Retorno
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "METODOS PRIVADOS"
    ''' <summary>
    ''' Reads only row 0, so the caller must make sure the table has at least one row.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuRESPOSTA)
        With xDT
            Data.FuncionarioID = CInt(.Rows(0)("funcionario_id"))
            Data.PerguntaID = CInt(.Rows(0)("pergunta_id"))
            Data.Resposta = CStr(.Rows(0)("resposta"))
        End With
    End Sub

    ''' <summary>
    ''' The first failing rule wins, in this order: empty or whitespace answer, the AntiSQLIn flag,
    ''' zero question id, zero employee id, zero user id. So an empty answer with PerguntaID 0
    ''' reports RespostaVazia. Negative ids pass, since only 0 is rejected.
    ''' </summary>
    Private Function Checa_Dados(DadosResposta As stuRESPOSTA, ByRef xDB As IDBConnection) As ResultadoGravacaoResposta
        If String.IsNullOrEmpty(DadosResposta.Resposta) OrElse DadosResposta.Resposta.Trim.Equals("") Then Return ResultadoGravacaoResposta.RespostaVazia
        If xDB.AntiSQLIn(DadosResposta.Resposta) Then Return ResultadoGravacaoResposta.RespostaCaracsInvalidos

        If DadosResposta.PerguntaID = 0 Then Return ResultadoGravacaoResposta.PerguntaIDVazia
        If DadosResposta.FuncionarioID = 0 Then Return ResultadoGravacaoResposta.FuncionarioIDVazia
        ' The user check comes last, so a request from user ID 0 with bad data reports the data
        ' error instead.
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoGravacaoResposta.UsuarioNaoEncontrado

        Return ResultadoGravacaoResposta.OK
    End Function
#End Region
End Class
