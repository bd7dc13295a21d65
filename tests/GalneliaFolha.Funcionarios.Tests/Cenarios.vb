Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit
Imports Func = Galnelia.Folha.Funcionarios

''' <summary>
''' Shared setup for the employee tests; each helper builds its records in the session it receives
''' or creates.
''' </summary>
Module Cenarios

    ' Sessão nova com tributação, empresa, departamento e função criados pelas suas classes; devolve
    ' um funcionário pronto para gravar.
    Public Function Cenario(ByRef s As Sessao) As Func.stuFuncionario
        ' When s is Nothing a new session is created and handed back through ByRef, so the caller
        ' keeps using it for later checks.
        If s Is Nothing Then s = NovaSessao()
        Dim t As New Tributacoes(s)
        t.IncluiTributacao(New Tributacoes.stuTRIBUTACAO With {.Descricao = "Simples"})
        Dim e As New Empresas(s)
        e.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Alfa", .CNPJ = "11222333000181", .TributacaoID = t.RetornaID("Simples")})
        Dim d As New Departamentos(s)
        d.IncluirDepartamento(New Departamentos.stuDepartamento With {.Descricao = "RH"})
        Dim f As New Funcoes(s)
        f.IncluirFuncao(New Funcoes.stuFuncao With {.Descricao = "Analista"})
        ' The record is not saved here; its name has surrounding spaces, NFolha a leading zero and
        ' the PIS punctuation, which the tests expect stored as "Ana", "12" and digits only.
        Return New Func.stuFuncionario With {.Nome = " Ana ", .NFolha = "0012", .NPis = "123.45678.90-0", .RG = "11",
            .EmpresaID = e.RetornaID("Alfa"), .DepartamentoID = d.RetornaID("RH"), .FuncaoID = f.RetornaID("Analista"),
            .EstruturaID = Integer.MinValue, .Admissao = New Date(2020, 3, 10), .Salario = 2500.5, .CargaHoraria = 220, .CPF = "1"}
    End Function

    ' Cenário com o funcionário já gravado; devolve o id.
    Public Function ComFuncionario(ByRef s As Sessao) As Integer
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        Assert.Equal(Func.ResultadoGravacaoFuncionario.OK, fu.IncluirFuncionario(dados))
        Return fu.RetornaUltimoID()
    End Function

    ''' <summary>
    ''' Counts the rows any query returns, for checking table contents directly.
    ''' </summary>
    Public Function Conta(s As Sessao, sql As String) As Integer
        Return Cria_Database(s).RetornaTabela(sql, 0).Rows.Count
    End Function

End Module
