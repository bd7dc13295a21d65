' Builds plain-text pay slips for one payroll, one slip per employee, laid out by field rows
' stored in the database. The FolhaId and Layout properties must be set before
' RetornaTextoHolerite, because they load the payroll description, the layout rows, the uppercase
' flag and the slip height. For each employee the employee data, totals and item table are loaded
' first, and then the header, one detail section per item and the footer are printed. Each field
' is placed by moving a shared line counter forward with line breaks until the field's layout line
' is reached, then appended after fixed-width formatting. All slips go into one StringBuilder,
' which is cleared on each call.
Imports System.Text
Imports Galnelia.Folha.HoleritesLayouts

Public Class Holerites

#Region "Declarações..."
    ''' <summary>
    ''' Holds the current employee's printable data and totals; it is rebuilt for each employee and
    ''' read by RetornaDadosCampo while that employee's slip is printed.
    ''' </summary>
    Private Structure stDadosFuncionario
        Dim Id As Integer
        Dim NFolha As String
        Dim Nome As String
        Dim Admissao As Date
        Dim Funcao As String
        Dim Empresa As String
        Dim CNPJ As String
        Dim Salario As Decimal
        Dim Total As Decimal
        Dim TotalCreditos As Decimal
        Dim TotalDebitos As Decimal
        Dim BaseFGTS As Decimal
        Dim TotalFGTS As Decimal
        Dim BaseINSS As Decimal
        Dim BaseIR As Decimal
        Dim AliquotaIR As Decimal
    End Structure

    Private _sessao As Sessao
    Private _textoHolerite As New StringBuilder
    Private _layout As String
    Private _tabelaLayout As DataTable
    ''' <summary>
    ''' Set only when the layout name is found; otherwise this and _quantidadeLinhas keep their
    ''' previous values (False and 0 on a new instance, which means no uppercase and no padding).
    ''' </summary>
    Private _maiusculo As Boolean
    Private _quantidadeLinhas As Integer

    Private _folhaId As Integer
    Private _folhaNome As String
    Private _tabelaFuncionarios As DataTable
    Private _tabelaItens As DataTable

    Private _dadosFuncionario As stDadosFuncionario

    ''' <summary>
    ''' 1-based line of the current slip on which output is now being written; ImprimirSecao only
    ''' moves it forward, so a field whose line is already passed is appended on the current line.
    ''' </summary>
    Private _linha As Integer
    ''' <summary>
    ''' Offset added to detail-section layout lines so that each item prints below the previous one.
    ''' </summary>
    Private _linhasDetalhe As Integer
    ''' <summary>
    ''' Keeps line breaks emitted before the first detail field from being counted in
    ''' _linhasDetalhe.
    ''' </summary>
    Private _imprimiuPrimeiraLinhaDetalhe As Boolean
#End Region

#Region "Propriedades..."
    Public Property FolhaId As Integer
        Get
            Return _folhaId
        End Get
        Set
            ' The description is fetched as soon as the value is set, so this relies on _sessao
            ' from the constructor.
            _folhaNome = New Folha(_sessao).RetornaDescricao(Value)

            _folhaId = Value
        End Set
    End Property

    Public Property Layout As String
        Get
            Return _layout
        End Get
        Set
            ' Single quotes are doubled so the name stays inside the SQL string literal, and
            ' Nothing is queried as an empty name.
            _tabelaLayout = New Consultas(_sessao).RetornaTabela("select * from holerites_layouts where nome = '" & If(Value, String.Empty).Replace("'", "''") & "'", 0, False)

            If _tabelaLayout.Rows.Count > 0 Then
                _maiusculo = _tabelaLayout.Rows(0)("textos_maiusculo")
                _quantidadeLinhas = _tabelaLayout.Rows(0)("linhas")
            End If

            _layout = Value
        End Set
    End Property

#End Region

    Sub New(ByVal DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub

    Public Function RetornaTextoHolerite() As String
        ' Integer.MinValue is the sentinel for all employees of the payroll.
        Return RetornaTextoHolerite(Integer.MinValue)
    End Function

    Public Function RetornaTextoHolerite(ByVal funcionarioId As Integer) As String
        ' Clearing the buffer keeps repeated calls from returning earlier slips again.
        _textoHolerite.Length = 0

        CarregaDadosFuncionarios(If(funcionarioId = Integer.MinValue, CType(Nothing, Integer?), CType(funcionarioId, Integer?)))

        For Each dadosFuncionario As DataRow In _tabelaFuncionarios.Rows
            CarregaDadosFuncionario(dadosFuncionario)

            ' Line tracking is reset for each slip, so layout line numbers are relative to the
            ' start of that slip.
            _linha = 1
            _linhasDetalhe = 0
            _imprimiuPrimeiraLinhaDetalhe = False

            ImprimirSecao(TSecaoLayout.Cabecalho, Nothing)

            For Each item As DataRow In _tabelaItens.Rows
                ImprimirSecao(TSecaoLayout.Detalhe, item)
            Next

            ImprimirSecao(TSecaoLayout.Rodape, Nothing)

            ' Each slip is padded with blank lines to the layout's line count, so every slip
            ' takes the same height and the next one starts on a line of its own.
            While _linha <= _quantidadeLinhas
                _linha += 1
                _textoHolerite.AppendLine()
            End While
        Next

        Return _textoHolerite.ToString
    End Function

    ''' <summary>
    ''' Loads either one employee or all employees of the payroll, limited to the user's allowed
    ''' departments. Current register values are then replaced with the historical values in force
    ''' at the payroll period end.
    ''' </summary>
    Private Sub CarregaDadosFuncionarios(ByVal funcionarioId As Integer?)
        Dim f As New Folha(_sessao)
        Dim funcionarios As New Funcionarios(_sessao)
        Dim periodoFinal As Date = Nothing
        Dim historico As DataRow
        Dim consultas As New Consultas(_sessao)
        Dim sb As New StringBuilder
        Dim usuarios As New Usuarios(_sessao)
        Dim restricoesDepartamento As String
        Dim funcionariosFolha As String

        restricoesDepartamento = usuarios.RetornaRestricoesDepartamentos(_sessao.DadosUsuario.ID)

        sb.Append("select f.id, f.n_folha, f.salario as salario_base, f.tipo_contrato, f.carga_horaria, ")
        sb.Append("f.nome, f.admissao, fun.descricao as funcao, emp.nome as empresa, emp.cnpj ")
        sb.Append("from funcionarios f ")
        sb.Append("inner join funcoes fun on f.funcao_id = fun.id ")
        sb.Append("inner join empresas emp on f.empresa_id = emp.id ")
        sb.Append("where f.id")

        If funcionarioId.HasValue Then
            sb.Append(" = ")
            sb.Append(funcionarioId)
        Else
            ' The ID list and the department restrictions are appended directly after " in ", so
            ' they must already be parenthesised SQL lists.
            funcionariosFolha = f.RetornaIDsFuncionariosFolha(FolhaId)

            If Not String.IsNullOrEmpty(funcionariosFolha) Then
                sb.Append(" in ")
                sb.Append(funcionariosFolha)
            Else
                ' Keeps the statement valid when the payroll lists no employees.
                sb.Append(" = 0")
            End If
        End If

        If Not String.IsNullOrEmpty(restricoesDepartamento) Then
            sb.Append(" and f.departamento_id in ")
            sb.Append(restricoesDepartamento)
        End If

        _tabelaFuncionarios = consultas.RetornaTabela(sb.ToString, 0, False)

        'Para que seja possível alterar os valores da tabela logo abaixo
        For Each coluna In _tabelaFuncionarios.Columns
            CType(coluna, DataColumn).ReadOnly = False
        Next

        ' If the payroll row is missing, periodoFinal stays at the default Date and is passed on
        ' as it is.
        Using periodo As DataTable = consultas.RetornaTabela("select periodo_fim from folha where id = " & FolhaId, 0, False)
            If periodo.Rows.Count > 0 Then
                periodoFinal = periodo.Rows(0)("periodo_fim")
            End If
        End Using

        For Each linha As DataRow In _tabelaFuncionarios.Rows
            ' Rows without a history entry keep the current register values.
            historico = funcionarios.RetornaHistoricoData(linha("id"), periodoFinal)

            If historico IsNot Nothing Then
                linha("n_folha") = historico("n_folha")
                linha("salario_base") = historico("salario_base")
                linha("nome") = historico("nome")
                linha("admissao") = historico("admissao")
                linha("funcao") = historico("funcao")
                linha("empresa") = historico("empresa")
                linha("cnpj") = historico("cnpj")
                linha("tipo_contrato") = historico("tipo_contrato")
                linha("carga_horaria") = historico("carga_horaria")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the employee row into _dadosFuncionario, then loads that employee's items and derives
    ''' the totals printed in the footer.
    ''' </summary>
    Private Sub CarregaDadosFuncionario(ByVal funcionario As DataRow)
        _dadosFuncionario = New stDadosFuncionario
        _dadosFuncionario.Id = funcionario("id")
        _dadosFuncionario.NFolha = funcionario("n_folha").ToString
        _dadosFuncionario.Nome = funcionario("nome").ToString
        _dadosFuncionario.Admissao = funcionario("admissao")
        _dadosFuncionario.Funcao = funcionario("funcao").ToString
        _dadosFuncionario.Empresa = funcionario("empresa").ToString
        _dadosFuncionario.CNPJ = funcionario("cnpj").ToString
        _dadosFuncionario.Salario = funcionario("salario_base")

        ' For contract type 1 the base is multiplied by the workload, e.g. 10.50 × 220 = 2310.00.
        If CByte(funcionario("tipo_contrato")) = 1 Then
            _dadosFuncionario.Salario *= CDec(funcionario("carga_horaria"))
        End If

        ' Must run after the structure reset above, because it also fills BaseINSS, BaseIR and
        ' AliquotaIR, and before the sum below, which reads its item table.
        CarregaItensFolha(_dadosFuncionario.Id)

        ' Tax rows are stored as debits, so TotalDebitos includes taxes as well as debit events.
        For Each item As DataRow In _tabelaItens.Rows
            If item("credito") IsNot DBNull.Value Then
                _dadosFuncionario.TotalCreditos += CDec(item("credito"))
            End If

            If item("debito") IsNot DBNull.Value Then
                _dadosFuncionario.TotalDebitos += CDec(item("debito"))
            End If
        Next

        ' Example: credits 3000 and debits 450 give Total 2550, BaseFGTS 3000 and TotalFGTS 240.
        _dadosFuncionario.Total = _dadosFuncionario.TotalCreditos - _dadosFuncionario.TotalDebitos
        _dadosFuncionario.BaseFGTS = _dadosFuncionario.TotalCreditos
        _dadosFuncionario.TotalFGTS = _dadosFuncionario.BaseFGTS * 0.08D
    End Sub

    ''' <summary>
    ''' Rebuilds the item table for one employee: first the printable events, then one debit row per
    ''' tax.
    ''' </summary>
    Private Sub CarregaItensFolha(ByVal funcionarioId As Integer)
        Dim calculos As New Calculos(_sessao)
        Dim linha As DataRow

        _tabelaItens = New DataTable

        With _tabelaItens.Columns
            ' Numero allows DBNull because tax rows never set it.
            .Add("numero", GetType(String)).AllowDBNull = True
            .Add("descricao", GetType(String))
            .Add("referencia", GetType(String))
            .Add("credito", GetType(Decimal)).AllowDBNull = True
            .Add("debito", GetType(Decimal)).AllowDBNull = True
        End With

        For Each item As DataRow In calculos.RetornaCalculosEventosFuncionario(FolhaId, funcionarioId).Rows
            ' Events with a zero or negative total, or flagged to be hidden, are left off the
            ' slip.
            If CDec(item("total")) > 0 AndAlso Not CBool(item("ignorar_impressao_holerite")) Then
                linha = _tabelaItens.NewRow
                linha("numero") = item("numero")
                linha("descricao") = item("evento")

                ' Type 1 quantities are in minutes and are shown as hours with two decimals, e.g.
                ' 90 becomes 1.50; the text is then passed through Double before being stored in
                ' the String column.
                If CByte(item("tipo_valor")) = 1 Then
                    linha("referencia") = (CInt(item("quantidade")) / 60).ToString("0.00")
                    linha("referencia") = CDbl(linha("referencia"))
                Else
                    linha("referencia") = item("quantidade")
                End If

                ' Event type 0 is a credit; any other type is a debit.
                If CByte(item("tipo_evento")) = 0 Then
                    linha("credito") = item("total")
                Else
                    linha("debito") = item("total")
                End If

                _tabelaItens.Rows.Add(linha)
            End If
        Next

        For Each item As DataRow In calculos.RetornaCalculosTributacoesFuncionario(FolhaId, funcionarioId).Rows
            ' Matching is case-insensitive by uppercasing, and it only captures the bases; every
            ' tax row is added below whatever its name.
            If item("tributacao").ToString.ToUpper.Equals("INSS") Then
                _dadosFuncionario.BaseINSS = item("base")
            ElseIf item("tributacao").ToString.ToUpper.Equals("IMPOSTO DE RENDA") Then
                _dadosFuncionario.BaseIR = item("base")
                _dadosFuncionario.AliquotaIR = item("aliquota")
            End If

            linha = _tabelaItens.NewRow
            linha("descricao") = item("tributacao")
            linha("referencia") = item("aliquota")
            linha("debito") = item("total")
            _tabelaItens.Rows.Add(linha)
        Next
    End Sub

    ''' <summary>
    ''' Prints one section's fields in line and order sequence and writes line breaks to reach each
    ''' field's line. Detail lines are shifted by _linhasDetalhe so that consecutive items stack.
    ''' </summary>
    Private Sub ImprimirSecao(ByVal secao As TSecaoLayout, ByVal linhaDetalhe As DataRow)
        ' The filter uses the enum's numeric value.
        _tabelaLayout.DefaultView.RowFilter = "secao = " & secao
        _tabelaLayout.DefaultView.Sort = "linha, ordem"

        For Each linhaCampo As DataRowView In _tabelaLayout.DefaultView
            Dim linha As Integer
            Dim comando As TCampoLayout
            Dim alinhamento As TipoAlinhamento
            Dim formato As String
            Dim saida As Object

            linha = linhaCampo("linha")

            If secao = TSecaoLayout.Detalhe Then
                linha += _linhasDetalhe
            End If

            While _linha < linha
                _linha += 1
                _textoHolerite.AppendLine()

                If _imprimiuPrimeiraLinhaDetalhe AndAlso secao = TSecaoLayout.Detalhe Then
                    _linhasDetalhe += 1
                End If
            End While

            If Not _imprimiuPrimeiraLinhaDetalhe AndAlso secao = TSecaoLayout.Detalhe Then
                _imprimiuPrimeiraLinhaDetalhe = True
            End If

            comando = linhaCampo("comando")
            alinhamento = linhaCampo("alinhamento")

            If linhaCampo("formato") Is DBNull.Value Then
                formato = ""
            Else
                formato = linhaCampo("formato").ToString
            End If

            ' For fixed text, the layout's formato column holds the text itself.
            If comando = TCampoLayout.TextoFixo Then
                saida = formato
            Else
                saida = RetornaDadosCampo(comando, linhaDetalhe)
            End If

            saida = FormataCampo(comando, alinhamento, linhaCampo("tamanho"), formato, saida)

            _textoHolerite.Append(saida)
        Next

        ' Every detail item ends its line and counts that break, even when the section has no
        ' fields.
        If secao = TSecaoLayout.Detalhe Then
            _linha += 1
            _linhasDetalhe += 1
            _textoHolerite.AppendLine()
        End If
    End Sub

    ''' <summary>
    ''' Maps a layout command to a value. Item commands return an empty string when there is no item
    ''' (header and footer) or when the column is DBNull, and unknown commands also return an empty
    ''' string.
    ''' </summary>
    Private Function RetornaDadosCampo(ByVal comando As TCampoLayout, ByVal item As DataRow) As Object
        Select Case comando
            Case TCampoLayout.EmpresaCNPJ
                Return _dadosFuncionario.CNPJ

            Case TCampoLayout.EmpresaNome
                Return _dadosFuncionario.Empresa

            Case TCampoLayout.EventoDescricao
                If Not item Is Nothing Then
                    If item("descricao") IsNot DBNull.Value Then
                        Return item("descricao")
                    End If
                End If

            Case TCampoLayout.EventoNumero
                If Not item Is Nothing Then
                    If item("numero") IsNot DBNull.Value Then
                        Return item("numero")
                    End If
                End If

            Case TCampoLayout.FolhaAliquotaIR
                Return _dadosFuncionario.AliquotaIR

            Case TCampoLayout.FolhaBaseFGTS
                Return _dadosFuncionario.BaseFGTS

            Case TCampoLayout.FolhaBaseInss
                Return _dadosFuncionario.BaseINSS

            Case TCampoLayout.FolhaBaseIR
                Return _dadosFuncionario.BaseIR

            Case TCampoLayout.FolhaDebitosTributos
                Return _dadosFuncionario.TotalDebitos

            Case TCampoLayout.FolhaDescricao
                Return _folhaNome

            Case TCampoLayout.FolhaFGTS
                Return _dadosFuncionario.TotalFGTS

            Case TCampoLayout.FolhaItemQuantidade
                If Not item Is Nothing Then
                    If item("referencia") IsNot DBNull.Value Then
                        Return item("referencia")
                    End If
                End If

            Case TCampoLayout.FolhaItemTotalCredito
                If Not item Is Nothing Then
                    If item("credito") IsNot DBNull.Value Then
                        Return item("credito")
                    End If
                End If

            Case TCampoLayout.FolhaItemTotalDebitoTributo
                If Not item Is Nothing Then
                    If item("debito") IsNot DBNull.Value Then
                        Return item("debito")
                    End If
                End If

            Case TCampoLayout.FolhaSalarioBase
                Return _dadosFuncionario.Salario

            Case TCampoLayout.FolhaSaldoReceber
                Return _dadosFuncionario.Total

            Case TCampoLayout.FolhaSomaCreditos
                Return _dadosFuncionario.TotalCreditos

            Case TCampoLayout.FuncionarioAdmissao
                Return _dadosFuncionario.Admissao

            Case TCampoLayout.FuncionarioFuncao
                Return _dadosFuncionario.Funcao

            Case TCampoLayout.FuncionarioNFolha
                Return _dadosFuncionario.NFolha

            Case TCampoLayout.FuncionarioNome
                Return _dadosFuncionario.Nome
        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' Converts the value to text according to the command's data type, pads it to tamanho
    ''' according to the alignment, cuts it to tamanho, and uppercases it when the layout asks for
    ''' it.
    ''' </summary>
    Private Function FormataCampo(ByVal comando As TCampoLayout, ByVal alinhamento As TipoAlinhamento, ByVal tamanho As Integer, ByVal formato As String, ByVal dados As Object) As String
        Dim ret As String = String.Empty
        Dim layout As New HoleritesLayouts(_sessao)
        Dim tipo As HoleritesLayouts.TDadosCampo = layout.RetornaTipoCampo(comando)

        Select Case tipo
            Case TDadosCampo.Data
                If Not String.IsNullOrEmpty(formato) Then
                    ' Accepts Portuguese-style patterns such as "dd/mm/aaaa", turning them into
                    ' "dd/MM/yyyy"; every lowercase m becomes month.
                    formato = formato.Replace("a", "y").Replace("A", "y").Replace("m", "M")
                Else
                    formato = "dd/MM/yyyy"
                End If

                ' A value that is not a date, such as the empty string from RetornaDadosCampo,
                ' leaves the field blank.
                Try
                    ret = CDate(dados).ToString(formato)
                Catch ex As Exception
                End Try

            Case TDadosCampo.Numero
                ' Numbers always use two decimals, whatever formato holds, and values that are not
                ' numeric print blank.
                If IsNumeric(dados) Then
                    ret = CDec(dados).ToString("0.00")
                End If

            Case Else
                ret = dados.ToString
        End Select

        ' Other alignment values leave the text unpadded.
        Select Case alinhamento
            Case TipoAlinhamento.Centro
                ret = CentralizaTexto(ret, tamanho)

            Case TipoAlinhamento.Direito
                ret = ret.PadLeft(tamanho)

            Case TipoAlinhamento.Esquerda
                ret = ret.PadRight(tamanho)
        End Select

        ' Right-aligned text keeps its rightmost characters, e.g. "12345.67" in width 6 becomes
        ' "345.67"; any other alignment keeps the leftmost characters.
        If ret.Length > tamanho Then
            If alinhamento = TipoAlinhamento.Direito Then
                ret = ret.Substring(ret.Length - tamanho, tamanho)
            Else
                ret = ret.Substring(0, tamanho)
            End If
        End If

        If _maiusculo Then
            ret = ret.ToUpper
        End If

        Return ret
    End Function

End Class
