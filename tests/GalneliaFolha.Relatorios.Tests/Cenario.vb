Imports Galnelia.Folha
Imports Galnelia.Testes

''' <summary>
''' Empresas, departamentos, funções, estruturas, pessoas e uma folha gravados pelas próprias classes.
''' </summary>
Public Class Cenario

    ''' <summary>
    ''' Every Cenario opens its own session, so all ids below belong to that session's database.
    ''' </summary>
    Public ReadOnly S As Sessao = NovaSessao()
    ''' <summary>
    ''' These are filled by the constructor through each class's RetornaID, and they stay 0 for
    ''' anything not created.
    ''' </summary>
    Public Alfa, Beta, Vendas, Fabrica, Vendedor, Operador, Diretoria, Comercial, Producao As Integer
    ''' <summary>
    ''' Folha and Fevereiro stay 0 when the constructor gets comFolha False.
    ''' </summary>
    Public Ana, Bruno, Carla, Folha, Fevereiro As Integer

    Public Sub New(Optional comFolha As Boolean = True)
        ' The tax regime, with one FGTS item of 8% over a base of 100, is created first because
        ' both companies point to it through TributacaoID.
        Dim trib As New Tributacoes(S)
        trib.IncluiTributacao(New Tributacoes.stuTRIBUTACAO With {.Descricao = "Simples"})
        Dim tribID As Integer = trib.RetornaID("Simples")
        Dim tIt As New TributacoesItens(S)
        tIt.IncluiItemTributacao(New TributacoesItens.stuTRIBUTACAO_ITENS With {.TributacaoID = tribID, .Nome = "FGTS", .Base = 100, .Aliquota = 8})

        Dim emp As New Empresas(S, True)
        ' Alfa carries the city and CNPJ that the receipt texts show; Beta has no city.
        emp.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Alfa", .CNPJ = "11.222.333/0001-81", .Cidade = "Santos", .TributacaoID = tribID})
        emp.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Beta", .CNPJ = "11.444.777/0001-61", .TributacaoID = tribID})
        Alfa = emp.RetornaID("Alfa") : Beta = emp.RetornaID("Beta")

        Dim dep As New Departamentos(S)
        dep.IncluirDepartamento(New Departamentos.stuDepartamento With {.Descricao = "Vendas"})
        dep.IncluirDepartamento(New Departamentos.stuDepartamento With {.Descricao = "Fábrica"})
        Vendas = dep.RetornaID("Vendas") : Fabrica = dep.RetornaID("Fábrica")

        Dim fun As New Funcoes(S)
        fun.IncluirFuncao(New Funcoes.stuFuncao With {.Descricao = "Vendedor"})
        fun.IncluirFuncao(New Funcoes.stuFuncao With {.Descricao = "Operador"})
        Vendedor = fun.RetornaID("Vendedor") : Operador = fun.RetornaID("Operador")

        Dim est As New Estruturas(S)
        ' Structure codes form a tree by prefix: Comercial (001001) sits under Diretoria (001),
        ' while Produção (002) is a separate root.
        For Each e In {({"001", "Diretoria"}), ({"001001", "Comercial"}), ({"002", "Produção"})}
            est.IncluirEstrutura(New Estruturas.stuESTRUTURA With {.CodEstrutura = e(0), .Descricao = e(1)})
        Next
        Diretoria = est.RetornaID("001") : Comercial = est.RetornaID("001001") : Producao = est.RetornaID("002")

        ' Birth dates are relative to today. Ana's birthday is 3 days ahead, Bruno's 60 days
        ' ahead, and Carla's was 20 days ago; the warning and birthday tests depend on this.
        Ana = Pessoa("1", "Ana", Alfa, Vendas, Vendedor, Comercial, Now.Date.AddYears(-30).AddDays(3), TipoContrato.Mensalista)
        ' Bruno is the only hourly worker and the only one paid by cheque; the other two keep the
        ' default Dinheiro.
        Bruno = Pessoa("2", "Bruno", Alfa, Fabrica, Operador, Producao, Now.Date.AddYears(-40).AddDays(60), TipoContrato.Horista, TipoFormaPagto.Cheque)
        Carla = Pessoa("3", "Carla", Beta, Vendas, Vendedor, Diretoria, Now.Date.AddYears(-25).AddDays(-20), TipoContrato.Mensalista)

        ' Tests that need no payroll stop here, so Folha and Fevereiro keep 0.
        If Not comFolha Then Return
        Dim fol As New Folha(S)
        ' Only January has a payment date. February leaves it empty, and the receipt then shows
        ' today's date.
        fol.IncluirFolha(New Folha.stFolha With {.Descricao = "Janeiro", .PeriodoInicio = #1/1/2026#, .PeriodoFim = #1/31/2026#, .DataPagamento = #2/5/2026#})
        fol.IncluirFolha(New Folha.stFolha With {.Descricao = "Fevereiro", .PeriodoInicio = #2/1/2026#, .PeriodoFim = #2/28/2026#})
        Folha = fol.RetornaID("Janeiro") : Fevereiro = fol.RetornaID("Fevereiro")
        ' Eventos da carga inicial: 1 Normais (crédito, horas), 2 Faltas (débito), 3 Extras, 4 Comissões, 5 Vale Transporte (benefício).
        Item(Folha, Ana, 1, 1000, 10) : Item(Folha, Ana, 2, 100, 2) : Item(Folha, Ana, 5, 50, 1)
        ' Bruno has 2000 of normal hours and 300 of extras, and Carla has only a 500 commission.
        Item(Folha, Bruno, 1, 2000, 20) : Item(Folha, Bruno, 3, 300, 3)
        Item(Folha, Carla, 4, 500, 1)
        ' A single February item for Ana, with a distinctive total, shows whether reports filtered
        ' to January leave it out.
        Item(Fevereiro, Ana, 1, 7777, 1)
    End Sub

    ''' <summary>
    ''' Creates a person through Funcionarios with a fixed admission date and returns the id found
    ''' by payroll number. Any result other than OK throws with the result's name, so a broken setup
    ''' stops the test at once.
    ''' </summary>
    Public Function Pessoa(nFolha As String, nome As String, empresa As Integer, depto As Integer, funcao As Integer, estrutura As Integer, nascimento As Date, contrato As TipoContrato, Optional pagto As TipoFormaPagto = TipoFormaPagto.Dinheiro) As Integer
        Dim f As New Funcionarios(S)
        Dim r = f.IncluirFuncionario(New Funcionarios.stuFuncionario With {.NFolha = nFolha, .Nome = nome, .EmpresaID = empresa, .DepartamentoID = depto,
            .FuncaoID = funcao, .EstruturaID = estrutura, .Nascimento = nascimento, .Admissao = #1/1/2020#, .TipoContrato = contrato, .EspeciePagto = pagto})
        If r <> Funcionarios.ResultadoGravacaoFuncionario.OK Then Throw New InvalidOperationException(r.ToString)
        Return f.RetornaID(Funcionarios.CamposPesquisa.NFolha, nFolha)
    End Function

    Public Sub Item(folhaID As Integer, funcionario As Integer, evento As Integer, total As Double, quantidade As Double)
        ' Items of Fevereiro are dated in February and every other payroll in January. Unitario is
        ' derived as total / quantidade, so Ana's normal hours give 1000 / 10 = 100.
        Dim r = New FolhaItens(S).IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.FolhaID = folhaID, .FuncionarioID = funcionario, .EventoID = evento,
            .Data = If(folhaID = Fevereiro, #2/10/2026#, #1/10/2026#), .Total = total, .Quantidade = quantidade, .Unitario = total / quantidade})
        If r <> FolhaItens.RespostaGravacaoFolhaItem.OK Then Throw New InvalidOperationException(r.ToString)
    End Sub

    ''' <summary>Restringe o usuário da sessão às empresas e departamentos dados.</summary>
    Public Sub Restringe(empresas As Integer(), departamentos As Integer())
        ' The links are added to the session's current user. As the report tests show, once any
        ' link exists, the reports only see the linked companies or departments.
        Dim u As New Usuarios(S)
        For Each e In empresas : u.IncluiUsuariosEmpresas(S.DadosUsuario.ID, e) : Next
        For Each d In departamentos : u.IncluiUsuariosDepartamentos(S.DadosUsuario.ID, d) : Next
    End Sub

End Class
