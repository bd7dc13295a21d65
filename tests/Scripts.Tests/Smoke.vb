Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit
Imports Xunit.Abstractions

Public Class Smoke
    Private ReadOnly o As ITestOutputHelper
    Public Sub New(o As ITestOutputHelper)
        Me.o = o
    End Sub
    <Fact>
    Public Sub Tudo()
        Dim s As Sessao = NovaSessao()
        Dim emp As New Empresas(s)
        o.WriteLine("emp " & emp.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Empresa Ação", .CNPJ = "11.222.333/0001-81", .TributacaoID = New Tributacoes(s).RetornaID("Simples Nacional")}).ToString)
        Dim eid = emp.RetornaID("Empresa Ação") : o.WriteLine("eid " & eid)
        Dim fu As New Funcoes(s) : o.WriteLine("funcao " & fu.IncluirFuncao(New Funcoes.stuFuncao With {.Descricao = "Auxiliar"}).ToString)
        Dim de As New Departamentos(s) : o.WriteLine("dep " & de.IncluirDepartamento(New Departamentos.stuDepartamento With {.Descricao = "RH"}).ToString)
        Dim f As New Funcionarios(s)
        Dim d As New Funcionarios.stuFuncionario With {.Nome = "José", .NFolha = "12", .EmpresaID = eid, .FuncaoID = fu.RetornaID("Auxiliar"), .DepartamentoID = de.RetornaID("RH"),
            .Admissao = New Date(2024, 1, 2), .CargaHoraria = 220, .Salario = 1500.55, .SexoMasculino = True, .Nascimento = New Date(1990, 5, 6), .Obs = "ok"}
        o.WriteLine("func " & f.IncluirFuncionario(d).ToString)
        Dim d2 As New Funcionarios.stuFuncionario
        o.WriteLine("loc " & f.LocalizarFuncionario("12", d2) & " " & d2.ID & " " & d2.Nome & " " & d2.Salario & " " & d2.Admissao & " " & d2.Nascimento & " " & d2.Demissao & " " & d2.SexoMasculino)
        Dim fo As New Folha(s)
        o.WriteLine("folha " & fo.IncluirFolha(New Folha.stFolha With {.Descricao = "Jan", .PeriodoInicio = New Date(2024, 1, 1), .PeriodoFim = New Date(2024, 1, 31)}).ToString)
        Dim foid = fo.RetornaID("Jan")
        Dim ev = New Eventos(s).RetornaID("Horas Normais")
        o.WriteLine("item " & New FolhaItens(s).IncluiFolhaItem(New FolhaItens.stuFolhaItens With {.FolhaID = foid, .EventoID = ev, .FuncionarioID = d2.ID, .Data = New Date(2024, 1, 15), .Quantidade = 480, .Unitario = 0.11, .Total = 52.8}).ToString)
        Dim ex As New ExamesMedicos(s)
        o.WriteLine("exame " & ex.IncluirExameMedico(New ExamesMedicos.DadosExamesMedicos With {.Data = Date.Today, .Hora = "10:00", .FuncionarioId = d2.ID, .Local = "Clínica"}).ToString)
        Call New AgendaTarefas(s).IncluirAgenda(New AgendaTarefas.stuAGENDA With {.Data = Date.Today, .Hora = "10:00"})
        o.WriteLine("agenda " & New AgendaTarefas(s).RetornaTarefasAgendadas(Date.Today).Rows.Count)
        Dim c As New Consultas(s)
        For Each t In {"funcionarios_historico", "folha_itens", "exames_medicos", "logs", "eventos", "tributacoes_func_faixa", "usuarios"}
            Dim dt = c.RetornaTabela("select * from " & t)
            o.WriteLine(t & " " & dt.Rows.Count)
            For Each r As DataRow In dt.Rows
                o.WriteLine("  " & String.Join(" | ", r.ItemArray))
                Exit For
            Next
        Next
        o.WriteLine("eventos tipo_coluna_p4: " & String.Join(",", c.RetornaTabela("select tipo_coluna_p4 from eventos").Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString)))
    End Sub
End Class
