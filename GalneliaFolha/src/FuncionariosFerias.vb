' Keeps an employee's vacation ledger in the funcionarios_ferias table, where each entry either
' adds days (Aquisicao) or uses them up (Gozo). Inserts and updates first pass through
' ConsistirDados, which checks the dates, the day count and any conflicting entry before anything
' is written through the database connection built from the session. Insert, update and delete
' each write a log event whose code depends on the entry type, and on an exception they record the
' error and rethrow it. The read side loads one entry, lists an employee's entries as display
' rows, computes the balance as days acquired minus days taken, and works out the next admission
' anniversary.
Imports System.Text
Imports Galnelia.DBA

Public Class FuncionariosFerias

    ''' <summary>
    ''' Returned by IncluirFerias and AlterarFerias; apart from OK and the lookup failures, each
    ''' value comes from the first failing check in ConsistirDados.
    ''' </summary>
    Public Enum ResultadoGravacaoFerias As Byte
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
        Data1Invalida
        Data2Invalida
        PeriodoSobreposto
        PeriodoInvalido
        QuantidadeDeDiasInvalido
    End Enum

    Public Enum ResultadoExclusaoFerias As Byte
        OK
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

    ''' <summary>
    ''' Stored in the tipo column as its byte value (1 or 2); CalcularSaldo counts Aquisicao days as
    ''' positive and every other type as negative.
    ''' </summary>
    Public Enum TipoLancamentoFerias As Byte
        Aquisicao = 1
        Gozo = 2
    End Enum

    ''' <summary>
    ''' For a Gozo entry, Data1 to Data2 is the period taken; for an Aquisicao entry, the grid shows
    ''' Data2 as the due date. Only Dias, not the date span, feeds the balance.
    ''' </summary>
    Public Class DadosFerias
        Public Property Id As Integer
        Public Property FuncionarioID As Integer
        Public Property TipoLancamento As TipoLancamentoFerias
        Public Property Data1 As DateTime
        Public Property Data2 As DateTime
        Public Property Dias As Integer
        Public Property CriacaoUsuarioId As Integer
        Public Property CriacaoData As DateTime
        Public Property AlteracaoUsuarioId As Integer
        Public Property AlteracaoData As DateTime
        Public Property GeracaoAutomatica As Boolean
    End Class

    Private _sessao As Sessao
    ''' <summary>
    ''' Created once from the session in the constructor and shared by every method, so statements
    ''' built on it belong to this instance.
    ''' </summary>
    Private _banco As IDBConnection

    Public Sub New(ByVal sessao As Sessao)
        _sessao = sessao
        _banco = Cria_Database(_sessao)
    End Sub

    Public Function IncluirFerias(ByVal dadosFerias As DadosFerias) As ResultadoGravacaoFerias

        ' Se não for geração automática e não houver usuário logado nenhum, não serão feitas as gravações...
        If Not dadosFerias.GeracaoAutomatica AndAlso _sessao.DadosUsuario.ID = 0 Then Return ResultadoGravacaoFerias.UsuarioNaoEncontrado

        Try

            ' A validation failure returns inside the Try before any field is queued, so no insert
            ' is started. With Id left at 0 on a new entry, the overlap query's id filter excludes
            ' no row that has a nonzero id.
            Dim resultadoConsistencia = ConsistirDados(dadosFerias)
            If resultadoConsistencia <> ResultadoGravacaoFerias.OK Then Return resultadoConsistencia

            _banco.Inicia_Insert("funcionarios_ferias")

            _banco.Insere_Campo("funcionario_id", dadosFerias.FuncionarioID, TiposCampos.Inteiro)
            _banco.Insere_Campo("tipo", CType(dadosFerias.TipoLancamento, Byte), TiposCampos.Inteiro)
            _banco.Insere_Campo("data1", dadosFerias.Data1, TiposCampos.Data)
            _banco.Insere_Campo("data2", dadosFerias.Data2, TiposCampos.Data)
            _banco.Insere_Campo("dias", dadosFerias.Dias, TiposCampos.Inteiro)

            ' Automatic entries record creator id 1 instead of the session user.
            If dadosFerias.GeracaoAutomatica Then
                _banco.Insere_Campo("criacao_usu_id", 1, TiposCampos.Inteiro)
            Else
                _banco.Insere_Campo("criacao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            End If
            _banco.Insere_Campo("criacao_data", Now, TiposCampos.Data)
            _banco.Atualiza()

            ' The log code is picked by entry type, so the Gozo branch covers every type other
            ' than Aquisicao.
            If dadosFerias.TipoLancamento = TipoLancamentoFerias.Aquisicao Then
                GeraLog(_sessao, 81, "")
            Else
                GeraLog(_sessao, 84, "")
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            ' The error is recorded and then rethrown, so callers still see the exception.
            Throw
        End Try

        Return ResultadoGravacaoFerias.OK

    End Function

    Public Function AlterarFerias(ByVal dadosFerias As DadosFerias) As ResultadoGravacaoFerias

        ' Se não houver usuário logado nenhum, não serão feitas as gravações...
        If _sessao.DadosUsuario.ID = 0 Then Return ResultadoGravacaoFerias.UsuarioNaoEncontrado

        Try

            ' Validation runs before the existence check, so an invalid entry reports its
            ' validation result even when the id does not exist.
            Dim resultadoConsistencia = ConsistirDados(dadosFerias)
            If resultadoConsistencia <> ResultadoGravacaoFerias.OK Then Return resultadoConsistencia

            If Not _banco.TemRegistros("Select id from funcionarios_ferias where id = " & dadosFerias.Id, 0) Then Return ResultadoGravacaoFerias.RegistroNaoEncontrado

            ' funcionario_id is not among the updated fields, so an entry stays with its employee.
            ' ConsistirDados still uses the FuncionarioID passed in, so the caller must supply the
            ' entry's real employee.
            _banco.Inicia_Update("funcionarios_ferias")

            _banco.Insere_Campo("tipo", CType(dadosFerias.TipoLancamento, Byte), TiposCampos.Inteiro)
            _banco.Insere_Campo("data1", dadosFerias.Data1, TiposCampos.Data)
            _banco.Insere_Campo("data2", dadosFerias.Data2, TiposCampos.Data)
            _banco.Insere_Campo("dias", dadosFerias.Dias, TiposCampos.Inteiro)
            _banco.Insere_Campo("alteracao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            _banco.Insere_Campo("alteracao_data", Now, TiposCampos.Data)
            _banco.Insere_Where("id", dadosFerias.Id, TiposCampos.Inteiro, "=")
            _banco.Atualiza()

            If dadosFerias.TipoLancamento = TipoLancamentoFerias.Aquisicao Then
                GeraLog(_sessao, 82, "")
            Else
                GeraLog(_sessao, 85, "")
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw
        End Try

        Return ResultadoGravacaoFerias.OK

    End Function

    Public Function ExcluirFerias(ByVal feriasId As Integer) As ResultadoExclusaoFerias

        ' Se não houver usuário logado nenhum, não serão feitas as gravações...
        If _sessao.DadosUsuario.ID = 0 Then Return ResultadoExclusaoFerias.UsuarioNaoEncontrado

        Try

            ' The type is read before the delete because the row is gone afterwards, and it is
            ' needed to choose the log code.
            Dim dt = _banco.RetornaTabela("select id, tipo from funcionarios_ferias where id = " & feriasId, 0)
            If dt.Rows.Count < 1 Then Return ResultadoExclusaoFerias.RegistroNaoEncontrado

            _banco.Inicia_Delete("funcionarios_ferias")
            _banco.Insere_Where("id", feriasId, TiposCampos.Inteiro, "=")
            _banco.Atualiza()

            If CType(dt.Rows(0)("tipo"), Byte) = TipoLancamentoFerias.Aquisicao Then
                GeraLog(_sessao, 83, "")
            Else
                GeraLog(_sessao, 86, "")
            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
            Throw
        End Try

        Return ResultadoExclusaoFerias.OK

    End Function

    ''' <summary>
    ''' Errors are recorded but not rethrown, so a failed query and a missing id both return False
    ''' and leave dadosFerias as it was.
    ''' </summary>
    Public Function LocalizarFerias(ByVal feriasId As Integer, ByRef dadosFerias As DadosFerias) As Boolean
        Try
            Dim select1 = "SELECT * FROM funcionarios_ferias WHERE id = " & feriasId
            Using dt = _banco.RetornaTabela(select1, 0)
                If dt.Rows.Count > 0 Then
                    dadosFerias = CarregarDados(dt)
                    Return True
                End If
            End Using
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Newest entries come first by id, and the raw rows are reshaped into display rows by
    ''' MontarDataTableGrid.
    ''' </summary>
    Public Function ListarFerias(ByVal funcionarioId As Integer) As DataTable

        Dim sql As New StringBuilder()
        sql.Append("select id, tipo, data1, data2, dias ")
        sql.Append("from funcionarios_ferias ")
        sql.Append("where funcionario_id = ")
        sql.Append(funcionarioId)
        sql.Append(" order by id desc")

        Using dt = _banco.RetornaTabela(sql.ToString(), 0)
            Return MontarDataTableGrid(dt)
        End Using

    End Function

    ''' <summary>
    ''' Aggregate SUM without GROUP BY returns exactly one row, which is NULL when the employee has
    ''' no entries; that case returns 0. Example: 30 days acquired and 10 taken gives 20.
    ''' </summary>
    Public Function CalcularSaldo(ByVal funcionarioId As Integer) As Integer

        Dim sql As New StringBuilder()

        With sql
            .Append("select sum(case tipo when ")
            .Append(CType(TipoLancamentoFerias.Aquisicao, Byte))
            .Append(" then dias else - dias end) dias ")
            .Append(" from funcionarios_ferias ")
            .Append(" where funcionario_id = ")
            .Append(funcionarioId)
        End With

        Using dt = _banco.RetornaTabela(sql.ToString(), 0)
            If dt.Rows(0)("dias") IsNot DBNull.Value Then Return CInt(dt.Rows(0)("dias"))
        End Using

        Return 0

    End Function

    ''' <summary>
    ''' Returns Nothing (DateTime.MinValue) for a dismissed employee. Rows(0) requires the employee
    ''' row to exist.
    ''' </summary>
    Public Function RetornarProximaAquisicao(ByVal funcionarioId As Integer) As DateTime

        Dim sql = "select admissao, demissao from funcionarios where id = " & funcionarioId

        Using dt = _banco.RetornaTabela(sql, 0)

            If dt.Rows(0)("demissao") IsNot DBNull.Value Then Return Nothing

            Dim admissao = CDate(dt.Rows(0)("admissao"))
            ' proximaAdmissaoCurta is True when this year's anniversary is still ahead, giving
            ' admissao plus diferencaAnos. Otherwise a year is added. Admission 15/06/2010 on
            ' 10/03/2023 (day 69 < 166) gives 15/06/2023, and on 20/07/2023 it gives 15/06/2024.
            ' The anniversary day itself counts as passed.
            Dim diferencaAnos = Now.Year - admissao.Year

            Dim proximaAdmissaoCurta As Boolean
            If DateTime.IsLeapYear(admissao.Year) AndAlso Not DateTime.IsLeapYear(Now.Year) Then
                '(Admissão=29/02/2004; Hoje=01/03/2013) devemos pegar 01/03/2013  (diferença em dias: 366-60 = 306 >= 366-1)
                If admissao.DayOfYear < (New DateTime(2000, 2, 29)).DayOfYear Then
                    proximaAdmissaoCurta = Now.DayOfYear < admissao.DayOfYear
                Else
                    proximaAdmissaoCurta = Now.DayOfYear < (admissao.DayOfYear - 1)
                End If
                '(Admissão=01/03/2004; Hoje=01/03/2013) deveriamos pegar 01/03/2013 mas vamos pegar 28/02/2014 pq é +- o que o empregado espera
            Else
                proximaAdmissaoCurta = Now.DayOfYear < admissao.DayOfYear
            End If

            If proximaAdmissaoCurta Then
                Return admissao.AddYears(diferencaAnos)
            Else
                Return admissao.AddYears(diferencaAnos + 1)
            End If
        End Using

    End Function

    ''' <summary>
    ''' Reports whether an entry exactly matching employee, both dates, type and day count already
    ''' exists; the Id is not compared.
    ''' </summary>
    Public Function LocalizarFerias(ByVal dadosFerias As DadosFerias) As Boolean

        Dim sql As New StringBuilder()
        sql.Append("Select id from funcionarios_ferias where ")
        sql.Append(" funcionario_id = ")
        sql.Append(dadosFerias.FuncionarioID)
        sql.Append(" and data1 = ")
        sql.Append(_banco.DataSQL(dadosFerias.Data1))
        sql.Append(" and data2 = ")
        sql.Append(_banco.DataSQL(dadosFerias.Data2))
        sql.Append(" and tipo = ")
        sql.Append(CType(dadosFerias.TipoLancamento, Byte))
        sql.Append(" and dias = ")
        sql.Append(dadosFerias.Dias)

        Return _banco.TemRegistros(sql.ToString(), 0)

    End Function

    ''' <summary>
    ''' Columns added by name only default to String, so the grid holds formatted text rather than
    ''' dates. Example Gozo row: "Gozo de Férias 05/01/2024 - 15/01/2024", with the words translated
    ''' by the session.
    ''' </summary>
    Private Function MontarDataTableGrid(ByVal dataTable As DataTable) As DataTable

        Dim tabela = New DataTable()

        tabela.Columns.Add("id")
        tabela.Columns.Add("Data")
        tabela.Columns.Add("Historico")
        tabela.Columns.Add("Dias")

        For Each linha As DataRow In dataTable.Rows

            Dim novaLinha = tabela.NewRow()
            novaLinha("id") = linha("id")

            ' The Data column always shows data1. For an acquisition, data2 is shown only inside
            ' the description, as the due date.
            novaLinha("Data") = CDate(linha("Data1")).ToString("dd/MM/yyyy")

            Dim sb = New StringBuilder()
            If CType(linha("tipo"), Byte) = TipoLancamentoFerias.Aquisicao Then
                sb.Append(_sessao.TraduzPalavra("Aquisição de", False, False))
                sb.Append(" ")
                sb.Append(_sessao.TraduzPalavra("Férias", True, False))
                sb.Append(" - ")
                sb.Append(_sessao.TraduzPalavra("Vencimento em", False, False))
                sb.Append(" ")
                sb.Append(CDate(linha("data2")).ToString("dd/MM/yyyy"))

            Else ' Gozo
                sb.Append(_sessao.TraduzPalavra("Gozo de", False, False))
                sb.Append(" ")
                sb.Append(_sessao.TraduzPalavra("Férias", True, False))
                sb.Append(" ")
                sb.Append(CDate(linha("data1")).ToString("dd/MM/yyyy"))
                sb.Append(" - ")
                sb.Append(CDate(linha("data2")).ToString("dd/MM/yyyy"))
            End If
            novaLinha("Historico") = sb.ToString()

            novaLinha("Dias") = linha("dias")

            tabela.Rows.Add(novaLinha)
        Next

        Return tabela

    End Function

    ''' <summary>
    ''' Checks run from cheapest to the database query, and the first failure is returned. Equal
    ''' Data1 and Data2 pass. Dias must be at least 1 but is not compared with the length of the
    ''' period.
    ''' </summary>
    Private Function ConsistirDados(ByVal dadosFerias As DadosFerias) As ResultadoGravacaoFerias

        If Not TestaPeriodoSmallDate(dadosFerias.Data1) Then Return ResultadoGravacaoFerias.Data1Invalida
        If Not TestaPeriodoSmallDate(dadosFerias.Data2) Then Return ResultadoGravacaoFerias.Data2Invalida
        If dadosFerias.Data1 > dadosFerias.Data2 Then Return ResultadoGravacaoFerias.PeriodoInvalido
        If dadosFerias.Dias <= 0 Then Return ResultadoGravacaoFerias.QuantidadeDeDiasInvalido

        If Not ConsistirPeriodoSobreposto(dadosFerias) Then Return ResultadoGravacaoFerias.PeriodoSobreposto

        Return ResultadoGravacaoFerias.OK

    End Function

    Private Function ConsistirPeriodoSobreposto(ByVal dadosFerias As DadosFerias) As Boolean

        Dim sql As New StringBuilder()

        sql.Append("select id from funcionarios_ferias where funcionario_id = ")
        sql.Append(dadosFerias.FuncionarioID)
        ' Excluding the entry's own id lets an update keep its own period without conflicting with
        ' itself.
        sql.Append(" and id <> ")
        sql.Append(dadosFerias.Id)

        ' A leave entry conflicts only with other leave entries that have an endpoint inside
        ' the new range, or that hold the new start. Existing 10/01–20/01 against new 05/01–15/01
        ' matches on data1; against new 12/01–14/01, on the new start.
        If dadosFerias.TipoLancamento = TipoLancamentoFerias.Gozo Then
            sql.Append(" and ((data2 between ")
            sql.Append(_banco.DataSQL(dadosFerias.Data1))
            sql.Append(" and ")
            sql.Append(_banco.DataSQL(dadosFerias.Data2))
            sql.Append(" ) or ( ")
            sql.Append(" data1 between ")
            sql.Append(_banco.DataSQL(dadosFerias.Data1))
            sql.Append(" and ")
            sql.Append(_banco.DataSQL(dadosFerias.Data2))
            sql.Append(" ) or @data1 between data1 and data2)")

            sql.Append(" and tipo = ")
            sql.Append(CType(TipoLancamentoFerias.Gozo, Byte))

        Else  ' Aquisicao
            ' An acquisition conflicts only with another acquisition having exactly the same two
            ' dates, so acquisition periods that merely overlap are accepted.
            sql.Append(" and data1 = ")
            sql.Append(_banco.DataSQL(dadosFerias.Data1))
            sql.Append(" and data2 = ")
            sql.Append(_banco.DataSQL(dadosFerias.Data2))
            sql.Append(" and tipo = ")
            sql.Append(CType(TipoLancamentoFerias.Aquisicao, Byte))

        End If

        ' True means no conflict was found, which is the opposite of whether the query returns
        ' rows.
        _banco.PreparaSelectComando(sql.ToString(), 0)
        ' The parameter carries the new start date that the Gozo branch compares against each
        ' existing period; it is bound in both branches.
        _banco.Insere_Parametro("@data1", dadosFerias.Data1, TiposCampos.Data)
        If _banco.RetornaSelectComando().Rows.Count > 0 Then
            Return False
        Else
            Return True
        End If


    End Function

    ''' <summary>
    ''' Only the first row is read. When the alteration columns are NULL, their properties keep
    ''' their defaults of 0 and DateTime.MinValue.
    ''' </summary>
    Private Function CarregarDados(ByVal dataTableFerias As DataTable) As DadosFerias

        Dim dados As New DadosFerias

        With dataTableFerias
            dados.Id = .Rows(0)("id")
            dados.FuncionarioID = .Rows(0)("funcionario_id")
            dados.TipoLancamento = CType(.Rows(0)("tipo"), Byte)
            dados.Data1 = .Rows(0)("data1")
            dados.Data2 = .Rows(0)("data2")
            dados.Dias = .Rows(0)("dias")
            dados.CriacaoData = .Rows(0)("criacao_data")
            dados.CriacaoUsuarioId = .Rows(0)("criacao_usu_id")

            If .Rows(0)("alteracao_data") IsNot DBNull.Value Then dados.AlteracaoData = .Rows(0)("alteracao_data")
            If .Rows(0)("alteracao_usu_id") IsNot DBNull.Value Then dados.AlteracaoUsuarioId = .Rows(0)("alteracao_usu_id")
        End With

        Return dados

    End Function

End Class
