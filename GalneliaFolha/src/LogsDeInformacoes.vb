' Manages the user activity log: administrators can delete entries up to a date, and callers can
' list entries joined with user names and action descriptions. Listing builds SQL text with
' optional user and date filters, checks the ORDER BY clause against a pattern and caps the rows
' returned. Both methods use the same session to create their connections.
Imports Galnelia.DBA
Imports System.Text
Imports System.Text.RegularExpressions

Public Class LogsDeInformacoes


    Private minhaSESSAO As Sessao

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub


    ''' <summary>
    ''' UsuarioID 0 deletes entries of every user; the date bound is inclusive.
    ''' </summary>
    Public Function ExcluirLogs(ByVal DataLimite As Date, Optional ByVal UsuarioID As Integer = 0) As Boolean

        Try
            Dim DB As IDBConnection = Nothing

            DB = Cria_Database(minhaSESSAO)

            ' Only a logged-in administrator may delete; otherwise False is returned and nothing
            ' is removed.
            If minhaSESSAO.DadosUsuario.ID = 0 Then Return False
            If minhaSESSAO.DadosUsuario.Administrador = False Then Return False

            DB.Inicia_Delete("logs")
            DB.Insere_Where("data_hora", DataLimite, TiposCampos.Data, "<=")
            If UsuarioID <> 0 Then DB.Insere_Where("usuario_id", UsuarioID, TiposCampos.Inteiro, "=")

            ' False also when the delete matched no rows, so False does not tell a permission
            ' refusal from an empty range.
            If DB.Atualiza = 0 Then Return False

            Return True
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Function RetornaTabelaLogs(Optional ByVal UsuarioID As Integer = 0,
                                      Optional ByVal Ordenacao As String = "Nome, Data_Hora DESC",
                                      Optional ByVal MaximoRegistros As Integer = 100,
                                      Optional ByVal DataHoraInicio As Date = Nothing,
                                      Optional ByVal DataHoraFim As Date = Nothing) As DataTable

        Try
            Dim Str As New StringBuilder
            Dim DB As IDBConnection = Cria_Database(minhaSESSAO)

            Str.Append("select nome, descricao, obs, data_hora ")
            Str.Append("from usuarios, logs, logs_acoes ")
            Str.Append("where acao_id = logs_acoes.id and usuario_id = usuarios.id ")
            If UsuarioID <> 0 Then
                Str.Append("AND usuario_id = ")
                Str.Append(UsuarioID)
            End If

            ' The date filter applies only when both bounds differ from the default Date value;
            ' BETWEEN includes both ends.
            If DataHoraInicio <> Nothing And DataHoraFim <> Nothing Then
                Str.Append(" AND (data_hora between ")
                Str.Append(DB.DataSQL(DataHoraInicio))
                Str.Append(" AND ")
                Str.Append(DB.DataSQL(DataHoraFim))
                Str.Append(")")
            End If
            ' Ordenacao is appended as raw SQL, so it must pass OrdenacaoValida first.
            If Not OrdenacaoValida(Ordenacao) Then Throw New ArgumentException("Ordenacao")
            Str.Append(" ORDER BY ")
            Str.Append(Ordenacao)

            Dim Tab As DataTable = DB.RetornaTabela(Str.ToString, MaximoRegistros)
            Return Tab
        Catch ex As Exception
            Throw
        End Try

    End Function

    Private Shared Function OrdenacaoValida(ByVal Ordenacao As String) As Boolean
        If String.IsNullOrEmpty(Ordenacao) Then Return False
        ' Accepts comma-separated column names (dots allowed after the first character), each
        ' optionally followed by ASC or DESC. "Nome, Data_Hora DESC" and "logs.id asc" pass.
        ' "nome; x" and "Nome Data" fail.
        Return Regex.IsMatch(Ordenacao, "^\s*[A-Za-z0-9_][A-Za-z0-9_\.]*(\s+(ASC|DESC))?\s*(,\s*[A-Za-z0-9_][A-Za-z0-9_\.]*(\s+(ASC|DESC))?\s*)*$", RegexOptions.IgnoreCase)
    End Function

End Class
