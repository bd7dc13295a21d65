Imports System.Drawing
Imports System.IO
Imports Galnelia.DBA
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit
Imports Func = Galnelia.Folha.Funcionarios
Imports R = Galnelia.Folha.Funcionarios.ResultadoGravacaoFuncionario

''' <summary>
''' Each test gets its own session from Cenario, so the fixed employee ids 1 to 4 used below follow
''' the order of the successful inserts.
''' </summary>
Public Class FuncionariosTests

    <Fact>
    Public Sub FuncionarioCadastroHistoricoEExclusao()
        Dim s As Sessao = Nothing
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        Assert.Equal(R.OK, fu.IncluirFuncionario(dados))
        Dim id = fu.RetornaUltimoID()
        ' The key array is indexed by the enum's integer value, so it relies on CamposPesquisa
        ' running 0 to 4 in this order; every key must find the employee just saved.
        For Each c As Func.CamposPesquisa In [Enum].GetValues(GetType(Func.CamposPesquisa))
            Assert.True(id = fu.RetornaID(c, {"012345678900", "012", "11", "1", "Ana"}(c)), c.ToString)
        Next
        ' A name carrying SQL-like text finds no one and yields 0.
        Assert.Equal(0, fu.RetornaID(Func.CamposPesquisa.Nome, "x; drop table funcionarios"))
        Dim lido As New Func.stuFuncionario
        Assert.True(fu.LocalizarFuncionario("0012", lido))
        ' Values come back normalized: name trimmed, leading zero dropped from "0012", PIS
        ' punctuation removed, and MinValue read back as 0.
        Assert.Equal(("Ana", "12", "12345678900", 2500.5, 0), (lido.Nome, lido.NFolha, lido.NPis, lido.Salario, lido.EstruturaID))
        Assert.Equal("Ana", fu.RetornaNome(id))
        ' Saving writes one history row with the company, department and function names.
        Dim h As DataRow = Assert.Single(fu.RetornaHistorico(id).Rows)
        Assert.Equal(("Alfa", "RH", "Analista"), (CStr(h("empresa")), CStr(h("departamento")), CStr(h("funcao"))))

        ' Só os campos de contrato geram histórico; os chamadores passam MinValue para "sem estrutura".
        lido.EstruturaID = Integer.MinValue
        lido.Endereco = "Rua 1"
        Assert.Equal(R.OK, fu.AlterarFuncionario(id, lido))
        Assert.Equal(1, fu.RetornaHistorico(id).Rows.Count)
        lido.Salario = 3000
        Assert.Equal(R.OK, fu.AlterarFuncionario(id, lido))
        Assert.Equal(2, fu.RetornaHistorico(id).Rows.Count)
        ' Adds a history entry dated 5 Jan 2021; the lookup by date finds salary 3000 on 1 Feb
        ' 2021 and tomorrow, but nothing on 5 Jan 2021 itself.
        fu.InsereHistorico(lido, 1, New Date(2021, 1, 5))
        Assert.Equal(3000.0, CDbl(fu.RetornaHistoricoData(id, New Date(2021, 2, 1))("salario_base")))
        Assert.Null(fu.RetornaHistoricoData(id, New Date(2021, 1, 5)))
        Assert.Equal(3000.0, CDbl(fu.RetornaHistoricoData(id, Today.AddDays(1))("salario_base")))

        Assert.Equal(R.OK, fu.AlteraEmail(id, "ana@x.com"))
        Assert.Equal(R.RegistroNaoEncontrado, fu.AlteraEmail(id + 1, "b@x.com"))
        Assert.Equal(R.EmailCaracsInvalidos, fu.AlteraEmail(id, "x'; drop table funcionarios"))
        Assert.True(fu.LocalizarFuncionario(id, lido))
        Assert.Equal("ana@x.com", lido.EMail)
        fu.AlteraEmail(id, " ")
        ' A blank address was stored as null.
        Assert.Equal(1, Conta(s, "select id from funcionarios where email is null"))

        ' A exclusão leva histórico, itens, dependentes, exames e férias.
        Assert.Equal(FuncionariosDependentes.ResultadoGravacaoDependente.OK, New FuncionariosDependentes(s).InsereDependente(New FuncionariosDependentes.stuDependente With {.Nome = "Bia", .FuncionarioID = id}))
        Assert.True(New FuncionariosEventos(s).IncluirFuncionariosEventos(New FuncionariosEventos.stFuncionariosEventos With {.FuncionarioID = id, .EventoID = 9}))
        Call New ExamesMedicos(s).IncluirExameMedico(New ExamesMedicos.DadosExamesMedicos With {.FuncionarioId = id, .Data = Today, .Hora = "08:00"})
        Call New FuncionariosFerias(s).IncluirFerias(New FuncionariosFerias.DadosFerias With {.FuncionarioID = id, .TipoLancamento = FuncionariosFerias.TipoLancamentoFerias.Aquisicao, .Data1 = Today, .Data2 = Today, .Dias = 30})
        ' Each related table must be empty after the delete.
        Assert.Equal(Func.ResultadoExclusaoFuncionario.OK, fu.ExcluirFuncionario(id))
        For Each t In {"funcionarios", "funcionarios_historico", "funcionarios_eventos", "funcionarios_dependentes", "exames_medicos", "funcionarios_ferias"}
            Assert.Equal(0, Conta(s, "select * from " & t))
        Next
        ' A second delete finds nothing.
        Assert.Equal(Func.ResultadoExclusaoFuncionario.RegistroNaoEncontrado, fu.ExcluirFuncionario(id))
        ' Each of log action ids 13, 14 and 15 must have at least one row after these operations.
        For Each acao In {13, 14, 15}
            Assert.NotEqual(0, Conta(s, "select id from logs where acao_id = " & acao))
        Next
    End Sub

    <Fact>
    Public Sub FuncionarioRegrasDeGravacao()
        Dim s As Sessao = Nothing
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        Assert.Equal(R.OK, fu.IncluirFuncionario(dados))
        ' From here the base record has NFolha 13 and empty RG and PIS, so each case differs from
        ' a valid insert only in the field it changes.
        dados.NFolha = "13" : dados.RG = "" : dados.NPis = ""
        Dim d As Func.stuFuncionario
        d = dados : d.Nome = " " : Assert.Equal(R.NomeVazio, fu.IncluirFuncionario(d))
        d = dados : d.Nome = "a'; delete from x" : Assert.Equal(R.NomeCaracsInvalidos, fu.IncluirFuncionario(d))
        d = dados : d.EmpresaID = 0 : Assert.Equal(R.EmpresaIDVazia, fu.IncluirFuncionario(d))
        d = dados : d.EstruturaID = 0 : Assert.Equal(R.EstruturaIDVazio, fu.IncluirFuncionario(d))
        d = dados : d.NFolha = " " : Assert.Equal(R.NFolhaVazio, fu.IncluirFuncionario(d))
        ' "00012" clashes with the stored "12", so leading zeros are ignored in the duplicate
        ' check.
        d = dados : d.NFolha = "00012" : Assert.Equal(R.NFolhaJaExistente, fu.IncluirFuncionario(d))
        d = dados : d.RG = "11" : Assert.Equal(R.RGJaExistente, fu.IncluirFuncionario(d))
        ' The same PIS in the same company is a duplicate; one differing only in its last digit is
        ' refused as invalid.
        d = dados : d.NPis = "12345678900" : Assert.Equal(R.NPisJaExistente, fu.IncluirFuncionario(d))
        d = dados : d.NPis = "12345678901" : Assert.Equal(R.NPisInvalido, fu.IncluirFuncionario(d))
        ' An agency or account number without its digit is refused.
        d = dados : d.Agencia = "123" : Assert.Equal(R.AgenciaDigitoVazio, fu.IncluirFuncionario(d))
        d = dados : d.ContaCorrenteNumero = "9" : Assert.Equal(R.ContaCorrenteDigitoVazio, fu.IncluirFuncionario(d))
        d = dados : d.Admissao = Nothing : Assert.Equal(R.AdmissaoVazio, fu.IncluirFuncionario(d))
        ' Date.MaxValue as dismissal is refused, like an empty admission date.
        d = dados : d.Demissao = Date.MaxValue : Assert.Equal(R.DemissaoInvalido, fu.IncluirFuncionario(d))
        Dim id = fu.RetornaUltimoID()
        ' Giving the first employee its own number "12" is OK, so the duplicate check leaves out
        ' the record being changed.
        d = dados : d.NFolha = "12" : Assert.Equal(R.OK, fu.AlterarFuncionario(id, d))

        ' O mesmo PIS vale em outra empresa; com CONFIG_Desabilita_PIS um PIS inválido passa.
        Dim e As New Empresas(s)
        e.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Beta", .CNPJ = "11444777000161", .TributacaoID = 1})
        ' The same PIS is accepted in another company.
        d = dados : d.NPis = "12345678900" : d.EmpresaID = e.RetornaID("Beta") : Assert.Equal(R.OK, fu.IncluirFuncionario(d))
        s.SalvarConfig("CONFIG_Desabilita_PIS", "True")
        ' A new instance is built after the setting changes; with it the PIS "555" is accepted.
        d = dados : d.NFolha = "14" : d.NPis = "555" : Assert.Equal(R.OK, New Func(s).IncluirFuncionario(d))

        ' Conta da empresa só com transferência bancária; sem usuário nada é gravado; restrição: OK sem gravar.
        d = dados : d.NFolha = "15" : d.ContaEmpresa = 3 : d.EspeciePagto = TipoFormaPagto.Cheque : fu.IncluirFuncionario(d)
        ' With payment by cheque, no row keeps conta_empresa_id, though the insert's result is not
        ' checked.
        Assert.Equal(0, Conta(s, "select id from funcionarios where conta_empresa_id is not null"))
        ' With an Incluir restriction for the current user the insert reports OK yet stores
        ' nothing, as the lookup of "16" returns 0.
        Call New RestricoesCadastros(s).IncluirRestricao(s.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Funcionarios, RestricoesCadastros.TiposAcao.Incluir)
        d = dados : d.NFolha = "16" : Assert.Equal(R.OK, fu.IncluirFuncionario(d))
        Assert.Equal(0, fu.RetornaID(Func.CamposPesquisa.NFolha, "16"))
        ' An empty user record makes the change fail with UsuarioNaoEncontrado.
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        d = dados : d.NFolha = "17" : Assert.Equal(R.UsuarioNaoEncontrado, fu.AlterarFuncionario(id, d))
    End Sub

    <Fact>
    Public Sub FuncionarioNumeracaoAutomaticaEMultiEmpresa()
        Dim s As Sessao = Nothing
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        dados.NFolha = "2"
        Assert.Equal(R.OK, fu.IncluirFuncionario(dados))
        s.SalvarConfig("CONFIG_NFolha_Auto", "True")
        fu = New Func(s)
        dados.NFolha = "" : dados.RG = "" : dados.NPis = ""
        Assert.Equal(R.OK, fu.IncluirFuncionario(dados))
        ' O segundo recebe o número 2 e o primeiro, que o tinha, fica sem número.
        Assert.Equal({"2", ""}, {2, 1}.Select(Function(i) CStr(Cria_Database(s).RetornaTabela("select n_folha from funcionarios where id = " & i, 0).Rows(0)(0))))
        ' The number "2" now finds the second employee.
        Assert.Equal(2, fu.RetornaID(Func.CamposPesquisa.NFolha, "2"))

        s.SalvarConfig("CONFIG_NFolha_Auto", "False")
        s.SalvarConfig("CONFIG_NFolha_MultiEmpresa", "True")
        fu = New Func(s)
        dados.NFolha = "007"
        Assert.Equal(R.OK, fu.IncluirFuncionario(dados))
        Dim lido As New Func.stuFuncionario
        Assert.True(fu.LocalizarFuncionario(3, lido))
        ' In multi-company mode the stored number is the company id in two digits followed by "3"
        ' zero-padded to 20, 22 characters, not the typed "007"; searching by that full value
        ' finds id 3.
        Assert.Equal(dados.EmpresaID.ToString("00") & "3".PadLeft(20, "0"c), lido.NFolha)
        Assert.Equal(3, fu.RetornaID(Func.CamposPesquisa.NFolha, lido.NFolha))
        ' With CadastroViaImportacao set, the employee is found by "0099" exactly as typed.
        fu.CadastroViaImportacao = True
        dados.NFolha = "0099"
        Assert.Equal(R.OK, fu.IncluirFuncionario(dados))
        Assert.Equal(4, fu.RetornaID(Func.CamposPesquisa.NFolha, "0099"))
    End Sub

    <Fact>
    Public Sub FuncionarioExclusaoRecusada()
        Dim s As Sessao = Nothing
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        fu.IncluirFuncionario(dados)
        Dim est As New Estruturas(s)
        ' A structure whose responsible is employee 1 blocks the delete.
        est.IncluirEstrutura(New Estruturas.stuESTRUTURA With {.Descricao = "Matriz", .CodEstrutura = "001", .ResponsavelID = 1})
        Assert.Equal(Func.ResultadoExclusaoFuncionario.RegistrosEmEstruturas, fu.ExcluirFuncionario(1))
        est.ExcluirEstrutura(est.RetornaID("001"))
        Dim db As IDBConnection = Cria_Database(s)
        ' A folha_itens row with only funcionario_id blocks the delete as a future entry.
        db.Inicia_Insert("folha_itens")
        db.Insere_Campo("funcionario_id", 1, TiposCampos.Inteiro)
        db.Atualiza()
        Assert.Equal(Func.ResultadoExclusaoFuncionario.RegistrosEmLancamentosFuturos, fu.ExcluirFuncionario(1))
        ' The update has no filter, so it sets folha_id on every folha_itens row, here only one;
        ' the row then counts as payroll data.
        db.Inicia_Update("folha_itens")
        db.Insere_Campo("folha_id", 1, TiposCampos.Inteiro)
        db.Atualiza()
        Assert.Equal(Func.ResultadoExclusaoFuncionario.RegistrosEmFolhas, fu.ExcluirFuncionario(1))
        ' The refused deletes left the history row in place.
        Assert.Equal(1, Conta(s, "select id from funcionarios_historico"))
        s.DadosUsuario = New Usuarios.stuUSUARIOS
        Assert.Equal(Func.ResultadoExclusaoFuncionario.UsuarioNaoEncontrado, fu.ExcluirFuncionario(1))
    End Sub

    <Fact>
    Public Sub FuncionarioFotosEmDiscoENoBanco()
        Dim s As Sessao = Nothing
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        fu.IncluirFuncionario(dados)
        ' A unique temporary folder keeps this test's photo files apart.
        Dim pasta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(pasta)
        s.SalvarConfig("PastaFotos", pasta)
        Dim foto As New Bitmap(4, 3)
        fu.SalvaFoto(1, 2, foto)
        ' The file name joins the two arguments with a hyphen: SalvaFoto(1, 2, ...) writes
        ' "1-2.jpg".
        Assert.True(File.Exists(Path.Combine(pasta, "1-2.jpg")))
        Assert.Equal(New Size(4, 3), fu.AbreFoto(1, 2).Size)
        ' An empty slot returns Nothing.
        Assert.Null(fu.AbreFoto(1, 3))
        ' Saving Nothing deletes the file.
        fu.SalvaFoto(1, 2, Nothing)
        Assert.False(File.Exists(Path.Combine(pasta, "1-2.jpg")))
        fu.SalvaFoto(1, 3, foto)
        ' Deleting the employee removes its remaining photo files.
        fu.ExcluirFuncionario(1)
        Assert.Empty(Directory.GetFiles(pasta))

        ' With this setting photos go to arquivo_fotos and the folder stays empty; deleting the
        ' employee removes its rows.
        s.SalvarConfig("SalvarImagensNoBancoDeDados", "True")
        fu.IncluirFuncionario(dados)
        fu.SalvaFoto(2, 1, foto)
        Assert.Equal(New Size(4, 3), fu.AbreFoto(2, 1).Size)
        Assert.Empty(Directory.GetFiles(pasta))
        fu.SalvaFoto(2, 4, foto)
        Assert.Equal(2, Conta(s, "select chave from arquivo_fotos"))
        fu.ExcluirFuncionario(2)
        Assert.Equal(0, Conta(s, "select chave from arquivo_fotos"))
    End Sub

    <Fact>
    Public Sub FuncionarioCalculoAutomaticoDoPlanoDeSaude()
        Dim s As Sessao = Nothing
        Dim dados = Cenario(s)
        Dim fu As New Func(s)
        fu.IncluirFuncionario(dados)
        Assert.Equal(R.OK, fu.AlteraCalculoAutomaticoPlanoSaude(1, True))
        Assert.Equal(R.RegistroNaoEncontrado, fu.AlteraCalculoAutomaticoPlanoSaude(2, True))
        ' The flag alone is not enough: the check stays False until a plan band exists, and is
        ' False again once the flag is cleared.
        Assert.False(fu.RetornaCalculoAutomaticoPlanoSaude(1))
        Call New PlanoSaude(s).IncluirFaixa(New PlanoSaude.stuPLANO_SAUDE_FAIXA With {.EventoID = 1, .Idade = 99, .Custo = 10})
        Assert.True(fu.RetornaCalculoAutomaticoPlanoSaude(1))
        fu.AlteraCalculoAutomaticoPlanoSaude(1, False)
        Assert.False(fu.RetornaCalculoAutomaticoPlanoSaude(1))
    End Sub

End Class
