Imports Galnelia.Folha

''' <summary>
''' Exemplo curto da biblioteca: inicia a sessão a partir de um conexao_db.ini (caminho no
''' argumento), entra como Administrador e roda um cadastro, uma folha e um relatório.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.WriteLine("Uso: ExemploFolha <caminho do conexao_db.ini>")
            Return 2
        End If

        ' Sessão, conexão e valores iniciais, como o programa principal faz.
        Dim s As New Sessao
        s.CaminhoApp = AppDomain.CurrentDomain.BaseDirectory
        s.LerArquivoIdioma()
        s.NomeSistema = "ExemploFolha"
        Dim cb As New ConexaoBancoDeDados(s)
        Dim cfg As ConexaoBancoDeDados.stuCONFIG_BANCO = cb.CarregaArquivo(args(0))
        s.TipoBancoDeDados = cfg.TipoBancoDados
        s.ConexaoBancoDeDados = cb.RetornaStringConexao(cfg)
        s.InsereValoresIniciais()

        Dim u As New Usuarios(s), usuario As Usuarios.stuUSUARIOS
        Dim login As Usuarios.ResultadoLoginUsuario = u.TentaLogin("Administrador", "", usuario)
        Console.WriteLine("Login do Administrador: " & login.ToString())
        If login <> Usuarios.ResultadoLoginUsuario.OK Then Return 1
        s.DadosUsuario = usuario
        u.RegistraLogin(usuario.ID)

        ' Cadastro: a empresa, um departamento e uma pessoa mensalista.
        Dim empresas As New Empresas(s, True)
        Console.WriteLine("Cadastro da empresa: " & empresas.IncluirEmpresa(New Empresas.stuEMPRESA With {
            .Nome = "Empresa Exemplo", .CNPJ = "11.222.333/0001-81", .TributacaoID = 1}).ToString())
        Dim departamentos As New Departamentos(s)
        Console.WriteLine("Cadastro do departamento: " & departamentos.IncluirDepartamento(New Departamentos.stuDepartamento With {
            .Descricao = "Administração"}).ToString())
        Dim funcionarios As New Funcionarios(s)
        Console.WriteLine("Cadastro da pessoa: " & funcionarios.IncluirFuncionario(New Funcionarios.stuFuncionario With {
            .Nome = "Maria Exemplo", .NFolha = "1", .EmpresaID = empresas.RetornaID("Empresa Exemplo"),
            .DepartamentoID = departamentos.RetornaID("Administração"), .EstruturaID = Integer.MinValue,
            .Admissao = #1/1/2026#, .CargaHoraria = 220, .Salario = 3000, .EspeciePagto = TipoFormaPagto.Dinheiro}).ToString())
        Dim pessoa As Integer = funcionarios.RetornaID(Funcionarios.CamposPesquisa.NFolha, "1")

        ' Folha de pagamento: a pessoa entra na folha de janeiro e os tributos são calculados.
        Dim folha As New Folha(s)
        Dim criada As Folha.ResultadoGravacaoFolha = folha.IncluirFolha(New Folha.stFolha With {
            .Descricao = "Janeiro 2026", .PeriodoInicio = #1/1/2026#, .PeriodoFim = #1/31/2026#})
        Dim folhaID As Integer = folha.RetornaID("Janeiro 2026")
        If criada = Folha.ResultadoGravacaoFolha.OK Then
            Console.WriteLine("Pessoa na folha: " & folha.InsereFuncionarioFolha(pessoa, folhaID).ToString())
        End If
        Dim saldo, total As Double, pendente As Boolean
        For Each linha As DataRow In folha.RetornaTabelaResumoFolha(folhaID, saldo, total, pendente).Rows
            Console.WriteLine("Folha Janeiro 2026: {0} ({1}), saldo {2:N2}", linha("nome"), linha("departamento"), linha("saldo"))
        Next

        ' Relatório: relação de pagamentos da folha.
        For Each linha As DataRow In New Relatorios(s).RelacaoPagamentos(folhaID, 0, "", False).DT.Rows
            Console.WriteLine("Relação de pagamentos: {0} recebe {1:N2} ({2})", linha("nome"), linha("valor"), linha("formapagto"))
        Next

        s.FazerLogout()
        Return 0
    End Function

End Module
