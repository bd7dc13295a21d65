Imports Galnelia.Folha
Imports Galnelia.Testes

''' <summary>
''' Banco único da folha (com os eventos e tributos semeados pela sessão) e os cadastros que os
''' testes usam, criados pelas próprias classes.
''' </summary>
Friend Module Cenario
    ''' <summary>
    ''' Every test shares this session. Both test classes belong to the xUnit "Folha" collection, so
    ''' they do not run in parallel against it.
    ''' </summary>
    Friend ReadOnly S As Sessao = BancoDeTeste.NovaSessao()
    ''' <summary>
    ''' Module fields initialise in declaration order, so this runs after S exists. It holds the
    ''' company, department and function ids, in that order.
    ''' </summary>
    Private ReadOnly Cadastros As Integer() = CriaCadastros()
    ''' <summary>
    ''' Counter that gives each employee a distinct name and NFolha across calls.
    ''' </summary>
    Private _n As Integer

    Private Function CriaCadastros() As Integer()
        ' TributacaoID 1 ties the company to taxation 1, which is why CadastrosFolhaTests expects
        ' deleting that taxation to be refused.
        Call New Empresas(S).IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Empresa Folha", .CNPJ = "11.222.333/0001-81", .TributacaoID = 1})
        Call New Departamentos(S).IncluirDepartamento(New Departamentos.stuDepartamento With {.Descricao = "Pessoal"})
        Call New Funcoes(S).IncluirFuncao(New Funcoes.stuFuncao With {.Descricao = "Analista"})
        ' The ids are read back by description because the include calls above return none.
        Return {New Empresas(S).RetornaID("Empresa Folha"), New Departamentos(S).RetornaID("Pessoal"), New Funcoes(S).RetornaID("Analista")}
    End Function

    ''' <summary>Mensalista de 220 h admitido em 2026, com os eventos automáticos (Normais, Faltas, Extras).</summary>
    Friend Function NovoFuncionario(salario As Double, Optional nascimento As Date = Nothing, Optional demissao As Date = Nothing,
                                    Optional contaEmpresa As Integer = 0, Optional cpf As String = Nothing) As Integer
        ' The nth call produces "Func n" with NFolha 900 + n, for example "Func 1" and "901".
        _n += 1
        Dim f As New Funcionarios(S)
        ' A ContaEmpresa above 0 selects bank transfer as the payment type; otherwise cash is
        ' used.
        Dim r = f.IncluirFuncionario(New Funcionarios.stuFuncionario With {.Nome = "Func " & _n, .NFolha = (900 + _n).ToString, .EmpresaID = Cadastros(0),
            .DepartamentoID = Cadastros(1), .FuncaoID = Cadastros(2), .EstruturaID = 1, .Admissao = #1/1/2026#, .Demissao = demissao, .CargaHoraria = 220,
            .Salario = salario, .Nascimento = nascimento, .CPF = cpf, .ContaEmpresa = contaEmpresa,
            .EspeciePagto = If(contaEmpresa > 0, TipoFormaPagto.TranferenciaBancaria, TipoFormaPagto.Dinheiro)})
        ' Throwing with the result name makes a failed fixture stop the calling test at once.
        If r <> Funcionarios.ResultadoGravacaoFuncionario.OK Then Throw New InvalidOperationException(r.ToString)
        ' RetornaUltimoID is read straight after the insert, so it gives this employee's id.
        Return f.RetornaUltimoID()
    End Function

    Friend Function NovaFolha(descricao As String, inicio As Date, fim As Date) As Integer
        Dim f As New Folha(S)
        If f.IncluirFolha(New Folha.stFolha With {.Descricao = descricao, .PeriodoInicio = inicio, .PeriodoFim = fim}) <> Folha.ResultadoGravacaoFolha.OK Then Throw New InvalidOperationException(descricao)
        ' Descriptions are unique, so reading the id back by description finds the payroll just
        ' created.
        Return f.RetornaID(descricao)
    End Function

    Friend Function Evento(descricao As String) As Integer
        Return New Eventos(S).RetornaID(descricao)
    End Function

    Friend Function Tributo(nome As String) As Integer
        Return New TributacoesFuncionarios(S).RetornaId(nome)
    End Function

    ''' <summary>Total gravado de cada tributo do funcionário na folha, por nome.</summary>
    Friend Function Tributos(folhaID As Integer, funcID As Integer) As Dictionary(Of String, Decimal)
        Dim d As New Dictionary(Of String, Decimal)
        ' Each row is keyed by its tributacao name, and a repeated name keeps the last total. The
        ' dictionary is empty when no tax row exists.
        For Each r As DataRow In New Calculos(S).RetornaCalculosTributacoesFuncionario(folhaID, funcID).Rows
            d(r("tributacao").ToString) = CDec(r("total"))
        Next
        Return d
    End Function

    Friend Function NovoEvento(descricao As String, tipo As TipoEvento, Optional percentualMaximo As Double? = Nothing) As Integer
        Dim e As New Eventos(S)
        ' The reduced name is the first 20 characters of the description, so two descriptions
        ' sharing those characters would clash on NomeReduzido.
        Dim r = e.IncluirEvento(New Eventos.stEvento With {.Descricao = descricao, .NomeReduzido = Left(descricao, 20), .Tipo = tipo,
            .ImportUsoMensalista = Eventos.TipoUsoMensalista.ProporcionalHoraTrabalho, .PercentualMaximoDesconto = percentualMaximo})
        If r <> Eventos.ResultadoGravacaoEvento.OK Then Throw New InvalidOperationException(r.ToString)
        Return e.RetornaID(descricao)
    End Function
End Module
