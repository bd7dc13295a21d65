Imports System.Drawing
Imports System.IO
Imports Galnelia.DBA
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit

''' <summary>
''' Its own xUnit collection, so these tests run one after another.
''' </summary>
<Collection("Sessao")>
Public Class CadastrosTests

    ''' <summary>
    ''' Counts the rows of any query through a database object for the session; used for logs and
    ''' lookup tables.
    ''' </summary>
    Private Shared Function Conta(s As Sessao, sql As String) As Integer
        Return Cria_Database(s).RetornaTabela(sql).Rows.Count
    End Function

    ''' <summary>
    ''' Roteiro comum dos cadastros só de descrição (Departamentos, Funcoes, Filtro1–3), pelos
    ''' métodos de cada classe: obrigatória, única, sem injeção, em uso, não encontrado, logs e
    ''' restrição de inclusão.
    ''' </summary>
    Private Shared Sub RoteiroDescricao(s As Sessao, c As Object, nome As String, dados As Func(Of String, Object), coluna As String, logIncluir As Integer,
                                        tela As RestricoesCadastros.TiposTelasCadastro, Optional usaHistorico As Boolean = False)
        ' The three helpers call the Incluir, Alterar and Excluir methods by name at run time.
        ' Each cadastro must therefore follow that naming pattern, and its result enums are
        ' compared by their names.
        Dim incluir = Function(d As String) CallByName(c, "Incluir" & nome, CallType.Method, dados(d)).ToString()
        Dim alterar = Function(id As Integer, d As String) CallByName(c, "Alterar" & nome, CallType.Method, id, dados(d)).ToString()
        Dim excluir = Function(id As Integer) CallByName(c, "Excluir" & nome, CallType.Method, id).ToString()

        ' Surrounding spaces are trimmed: the row is found again as "Norte", and a second "Norte"
        ' counts as a duplicate.
        Assert.Equal("OK", incluir(" Norte "))
        Dim id1 As Integer = c.RetornaID("Norte")
        Assert.Equal("DescricaoJaExistente", incluir("Norte"))
        Assert.Equal("DescricaoVazia", incluir("  "))
        ' A description with a semicolon is refused.
        Assert.Equal("DescricaoCaracsInvalidos", incluir("a; drop table x"))
        Assert.Equal("OK", incluir("Sul"))
        Dim id2 As Integer = c.RetornaID("Sul")
        ' id2 + 50 is an id that no row has.
        Assert.Equal("RegistroNaoEncontrado", alterar(id2 + 50, "Leste"))
        ' Renaming to another row's description is refused, while a free description is accepted
        ' and read back.
        Assert.Equal("DescricaoJaExistente", alterar(id1, "Sul"))
        Assert.Equal("OK", alterar(id1, "Leste"))
        Assert.Equal("Leste", c.RetornaDescricao(id1))

        Dim db As IDBConnection = Cria_Database(s)
        ' The person row is written with raw SQL into the column passed in, because only its
        ' reference to id1 matters for the delete check.
        db.ExecutarComando("insert into funcionarios (nome, " & coluna & ") values ('Ana', " & id1 & ")")
        Assert.Equal("RegistrosEmFuncionarios", excluir(id1))
        ' Only the cadastros run with usaHistorico check the history table. The row is removed
        ' again so that it does not block the delete that follows.
        If usaHistorico Then
            db.ExecutarComando("insert into funcionarios_historico (" & coluna & ") values (" & id2 & ")")
            Assert.Equal("RegistrosEmHistorico", excluir(id2))
            db.ExecutarComando("delete from funcionarios_historico")
        End If
        ' id2 has no references left and is deleted, and deleting it again reports not found.
        Assert.Equal("OK", excluir(id2))
        Assert.Equal("RegistroNaoEncontrado", excluir(id2))
        ' Each of the three consecutive action ids starting at logIncluir must have at least one
        ' row in logs.
        For acao As Integer = logIncluir To logIncluir + 2
            Assert.True(db.TemRegistros("select id from logs where acao_id = " & acao), "log " & acao)
        Next

        ' Once the user is barred from including on this screen, Incluir still answers OK but
        ' writes nothing, so RetornaID gives 0.
        Call New RestricoesCadastros(s).IncluirRestricao(s.DadosUsuario.ID, tela, RestricoesCadastros.TiposAcao.Incluir)
        Assert.Equal("OK", incluir("Oeste"))
        Assert.Equal(0, CInt(c.RetornaID("Oeste")))
    End Sub

    <Fact>
    Public Sub DepartamentosFuncoesEFiltros()
        Dim s As Sessao = NovaSessao()
        ' The log base and screen differ for each cadastro; only Departamentos and Funcoes also
        ' run the history check.
        RoteiroDescricao(s, New Departamentos(s), "Departamento", Function(d) New Departamentos.stuDepartamento With {.Descricao = d}, "departamento_id", 19, RestricoesCadastros.TiposTelasCadastro.Departamentos, True)
        RoteiroDescricao(s, New Funcoes(s), "Funcao", Function(d) New Funcoes.stuFuncao With {.Descricao = d}, "funcao_id", 7, RestricoesCadastros.TiposTelasCadastro.Funcoes, True)
        RoteiroDescricao(s, New Filtro1(s), "Filtro1", Function(d) New Filtro1.stuFILTRO1 With {.Descricao = d}, "filtro1_id", 36, RestricoesCadastros.TiposTelasCadastro.Filtro1)
        RoteiroDescricao(s, New Filtro2(s), "Filtro2", Function(d) New Filtro2.stuFILTRO2 With {.Descricao = d}, "filtro2_id", 39, RestricoesCadastros.TiposTelasCadastro.Filtro2)
        RoteiroDescricao(s, New Filtro3(s), "Filtro3", Function(d) New Filtro3.stuFILTRO3 With {.Descricao = d}, "filtro3_id", 42, RestricoesCadastros.TiposTelasCadastro.Filtro3)
        Dim dep As Departamentos.stuDepartamento, fun As Funcoes.stuFuncao, f1 As Filtro1.stuFILTRO1, f2 As Filtro2.stuFILTRO2, f3 As Filtro3.stuFILTRO3
        ' After each script "Leste" remains (the renamed first row) and "Sul" is gone.
        Assert.True(New Departamentos(s).LocalizarDepartamento("Leste", dep))
        Assert.True(New Funcoes(s).LocalizarFuncao("Leste", fun))
        Assert.True(New Filtro1(s).LocalizarFiltro1("Leste", f1))
        ' Filtro2 is located by id rather than by description.
        Assert.True(New Filtro2(s).LocalizarFiltro2(New Filtro2(s).RetornaID("Leste"), f2))
        Assert.Equal("Leste", f2.Descricao)
        Assert.False(New Filtro3(s).LocalizarFiltro3("Sul", f3))
    End Sub

    <Fact>
    Public Sub EmpresasComLogoCnpjEExclusao()
        Dim s As Sessao = NovaSessao()
        ' A unique temp folder keeps files from other runs away from the File.Exists checks. It
        ' becomes PastaFotos, and the trailing slash lets paths be built by concatenation.
        Dim pasta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(pasta)
        s.SalvarConfig("PastaFotos", pasta)
        Dim e As New Empresas(s)
        Dim dados = Function(nome As String, cnpj As String) New Empresas.stuEMPRESA With {.Nome = nome, .CNPJ = cnpj, .TributacaoID = 1, .Logo = New Bitmap(4, 3)}
        ' The first company gets id 1, and its logo is written as l1.jpg in the photo folder.
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.OK, e.IncluirEmpresa(dados(" Matriz ", "11.222.333/0001-81")))
        Assert.True(File.Exists(pasta & "l1.jpg"))
        Assert.Equal(4, e.RetornaLogo(1).Width)
        Dim m As Empresas.stuEMPRESA
        ' Called with id 0, LocalizarEmpresa still returns True and fills in Matriz, with the name
        ' trimmed.
        Assert.True(e.LocalizarEmpresa(0, m))
        Assert.Equal("Matriz", m.Nome)
        ' The CNPJ is checked for blank, a wrong check digit and an existing one; then a name
        ' already in use is refused even with a valid new CNPJ.
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.CNPJVazio, e.IncluirEmpresa(dados("Filial", " ")))
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.CNPJInvalido, e.IncluirEmpresa(dados("Filial", "11.222.333/0001-82")))
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.CNPJJaExistente, e.IncluirEmpresa(dados("Filial", "11.222.333/0001-81")))
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.NomeJaExistente, e.IncluirEmpresa(dados("Matriz", "34.028.316/0001-03")))
        ' The city is checked before the CNPJ: this record has no CNPJ and still reports the
        ' invalid city.
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.CidadeCaracsInvalidos, e.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "X", .Cidade = "--"}))
        Dim semTrib = dados("Filial", "34.028.316/0001-03")
        semTrib.TributacaoID = 99
        ' A tax regime id with no row behind it is refused.
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.TributacaoInvalida, e.IncluirEmpresa(semTrib))
        ' Sem a máscara, o CNPJ não é validado.
        s.SalvarConfig("CONFIG_Desabilita_Mascara_CNPJ", "True")
        ' The setting is read on each call, so the same Empresas object sees the change at once.
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.OK, e.IncluirEmpresa(dados("Filial", "123")))
        Dim filial As Integer = e.RetornaID("Filial")
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.RegistroNaoEncontrado, e.AlterarEmpresa(99, dados("Outra", "9")))
        ' Even with the mask off, the Filial cannot take Matriz's CNPJ, so uniqueness still
        ' applies.
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.CNPJJaExistente, e.AlterarEmpresa(filial, dados("Filial", "11.222.333/0001-81")))
        Dim semLogo = dados("Filial 2", "123")
        semLogo.Logo = Nothing
        ' With the third argument False, a Nothing logo leaves the file in place; with the
        ' default, the same save deletes l<id>.jpg.
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.OK, e.AlterarEmpresa(filial, semLogo, False))
        Assert.True(File.Exists(pasta & "l" & filial & ".jpg"))
        Assert.Equal(Empresas.ResultadoGravacaoEmpresa.OK, e.AlterarEmpresa(filial, semLogo))
        Assert.False(File.Exists(pasta & "l" & filial & ".jpg"))
        Assert.Equal("Filial 2", e.RetornaNome(filial))

        Dim db As IDBConnection = Cria_Database(s)
        ' Company 1 is refused as the main company.
        Assert.Equal(Empresas.ResultadoExclusaoEmpresa.EmpresaPrincipal, e.ExcluirEmpresa(1))
        ' References are added and cleared one at a time (people, then history), so each refusal
        ' is checked alone.
        db.ExecutarComando("insert into funcionarios (nome, empresa_id) values ('Ana', " & filial & ")")
        Assert.Equal(Empresas.ResultadoExclusaoEmpresa.RegistrosEmPessoas, e.ExcluirEmpresa(filial))
        db.ExecutarComando("update funcionarios set empresa_id = 1")
        db.ExecutarComando("insert into funcionarios_historico (empresa_id) values (" & filial & ")")
        Assert.Equal(Empresas.ResultadoExclusaoEmpresa.RegistrosEmHistorico, e.ExcluirEmpresa(filial))
        db.ExecutarComando("delete from funcionarios_historico")
        ' A registro_sistema row does not block the deletion and is removed along with the
        ' company.
        db.ExecutarComando("insert into registro_sistema (codigo_produto, chave, empresa_id) values (1, 'K', " & filial & ")")
        Assert.Equal(Empresas.ResultadoExclusaoEmpresa.OK, e.ExcluirEmpresa(filial))
        Assert.False(db.TemRegistros("select chave from registro_sistema"))
        Assert.Equal(Empresas.ResultadoExclusaoEmpresa.RegistroNaoEncontrado, e.ExcluirEmpresa(filial))
        ' Action ids 10 to 12 must each appear in the logs.
        For acao As Integer = 10 To 12
            Assert.True(db.TemRegistros("select id from logs where acao_id = " & acao))
        Next

        ' Com as imagens no banco o logotipo vai para arquivo_fotos.
        s.SalvarConfig("SalvarImagensNoBancoDeDados", "True")
        ' After the setting is switched on, saving Matriz again stores its logo in arquivo_fotos
        ' under the key l1.jpg, and RetornaLogo still returns the 4-pixel-wide image.
        e.AlterarEmpresa(1, dados("Matriz", "11.222.333/0001-81"))
        Assert.Equal(1, Conta(s, "select chave from arquivo_fotos where chave = 'l1.jpg'"))
        Assert.Equal(4, e.RetornaLogo(1).Width)
        Directory.Delete(pasta, True)
    End Sub

    <Fact>
    Public Sub EstruturasArvoreDeCodigos()
        Dim s As Sessao = NovaSessao()
        Dim e As New Estruturas(s)
        Dim dados = Function(cod As String, desc As String, codigo As String) New Estruturas.stuESTRUTURA With {.CodEstrutura = cod, .Descricao = desc, .Codigo = codigo}
        ' Spaces around the structure code are trimmed, so " 001 " later clashes with "001".
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.OK, e.IncluirEstrutura(dados(" 001 ", "Diretoria", "DIR")))
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.OK, e.IncluirEstrutura(dados("001001", "Vendas", Nothing)))
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.CodEstruturaJaExistente, e.IncluirEstrutura(dados("001", "Outra", Nothing)))
        ' The optional Codigo must be unique regardless of case: "dir" clashes with "DIR".
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.CodigoJaExistente, e.IncluirEstrutura(dados("002", "Outra", "dir")))
        ' An empty structure code, an empty description and invalid characters in Codigo are each
        ' refused.
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.CodEstruturaVazio, e.IncluirEstrutura(dados("", "Outra", Nothing)))
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.DescricaoVazia, e.IncluirEstrutura(dados("002", " ", Nothing)))
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.CodigoCaracsInvalidos, e.IncluirEstrutura(dados("002", "Outra", "x;")))
        ' RetornaID looks up by structure code and RetornaIDDescricao by description.
        Dim raiz As Integer = e.RetornaID("001"), vendas As Integer = e.RetornaIDDescricao("Vendas")
        Assert.Equal("Diretoria", e.RetornaDescricao(raiz))
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.RegistroNaoEncontrado, e.AlterarEstrutura(999, dados("003", "X", Nothing)))
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.CodEstruturaJaExistente, e.AlterarEstrutura(vendas, dados("001", "Vendas", Nothing)))
        ' Alteration applies the same case-insensitive Codigo check ("Dir").
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.CodigoJaExistente, e.AlterarEstrutura(vendas, dados("001001", "Vendas", "Dir")))
        Assert.Equal(Estruturas.ResultadoGravacaoEstrutura.OK, e.AlterarEstrutura(vendas, dados("001001", "Vendas", "VEN")))
        Dim st As Estruturas.stuESTRUTURA
        Assert.True(e.LocalizarEstrutura("001001", st))
        Assert.Equal("VEN", st.Codigo)

        ' O pai não sai enquanto houver filho (prefixo do código); com pessoas, nenhum sai.
        Assert.Equal(Estruturas.ResultadoExclusaoEstrutura.EstruturaComFilhos, e.ExcluirEstrutura(raiz))
        Cria_Database(s).ExecutarComando("insert into funcionarios (nome, estrutura_id) values ('Ana', " & vendas & ")")
        ' A person in the child blocks its deletion. Once that person is removed, the child and
        ' then the parent can go, in that order.
        Assert.Equal(Estruturas.ResultadoExclusaoEstrutura.RegistrosEmFuncionarios, e.ExcluirEstrutura(vendas))
        Cria_Database(s).ExecutarComando("delete from funcionarios")
        Assert.Equal(Estruturas.ResultadoExclusaoEstrutura.OK, e.ExcluirEstrutura(vendas))
        Assert.Equal(Estruturas.ResultadoExclusaoEstrutura.OK, e.ExcluirEstrutura(raiz))
        Assert.Equal(Estruturas.ResultadoExclusaoEstrutura.RegistroNaoEncontrado, e.ExcluirEstrutura(raiz))
        ' Three distinct action ids between 16 and 18 must appear in the logs.
        Assert.Equal(3, Conta(s, "select distinct acao_id from logs where acao_id between 16 and 18"))
    End Sub

    <Fact>
    Public Sub BancosEContasCorrentes()
        Dim s As Sessao = NovaSessao()
        Dim b As New Bancos(s)
        ' The description is trimmed and cut to 50 characters, and longo rebuilds that value to
        ' look the bank up.
        Assert.Equal(Bancos.ResultadoGravacaoBanco.OK, b.IncluirBanco(New Bancos.stuBANCO With {.Descricao = " Banco Um " & New String("x"c, 60), .Numero = "001"}))
        Dim longo As String = ("Banco Um " & New String("x"c, 60)).Substring(0, 50)
        Dim idBanco As Integer = b.RetornaID(longo)
        Assert.NotEqual(0, idBanco)
        ' The duplicate check ignores case.
        Assert.Equal(Bancos.ResultadoGravacaoBanco.DescricaoJaExiste, b.IncluirBanco(New Bancos.stuBANCO With {.Descricao = longo.ToUpper}))
        ' A default record has no description and is refused.
        Assert.Equal(Bancos.ResultadoGravacaoBanco.DescricaoVazia, b.IncluirBanco(New Bancos.stuBANCO))
        Assert.Equal(Bancos.ResultadoGravacaoBanco.NumeroCaracteresInvalidos, b.IncluirBanco(New Bancos.stuBANCO With {.Descricao = "B", .Numero = "1--"}))
        Assert.Equal(Bancos.ResultadoGravacaoBanco.RegistroNaoEncontrado, b.AlterarBanco(999, New Bancos.stuBANCO With {.Descricao = "Dois"}))
        ' An apostrophe in the description is accepted and saved, together with the new number.
        Assert.Equal(Bancos.ResultadoGravacaoBanco.OK, b.AlterarBanco(idBanco, New Bancos.stuBANCO With {.Descricao = "Banco D'Oeste", .Numero = "341"}))
        Dim st As Bancos.stuBANCO
        Assert.True(b.LocalizarBanco(idBanco, st))
        Assert.Equal("341", st.Numero)

        Dim c As New ContasCorrentes(s)
        Dim novaConta = Function(desc As String) New ContasCorrentes.DadosContaCorrente With {.Descricao = desc, .Agencia = "1234", .AgenciaDigito = "5", .NumeroContaCorrente = "99", .ContaCorrenteDigito = "0", .BancoId = idBanco}
        ' The account description is trimmed like the others.
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.OK, c.IncluirContaCorrente(novaConta(" Pagamentos ")))
        Dim idConta As Integer = c.RetornaId("Pagamentos")
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.DescricaoJaExiste, c.IncluirContaCorrente(novaConta("Pagamentos")))
        Dim semDigito = novaConta("Outra")
        semDigito.AgenciaDigito = ""
        ' An empty agency digit is refused, and a Nothing account number also counts as empty.
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.AgenciaDigitoVazio, c.IncluirContaCorrente(semDigito))
        Dim soDigito = novaConta("Outra")
        soDigito.NumeroContaCorrente = Nothing
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.NUmeroContaCorrenteVazio, c.IncluirContaCorrente(soDigito))
        Dim msg = novaConta("Outra")
        msg.Mensagem = "select 1"
        ' A message of "select 1" is refused as invalid characters.
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.MensagemCaracteresInvalidos, c.IncluirContaCorrente(msg))
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.RegistroNaoEncontrado, c.AlterarContaCorrente(999, novaConta("Nova")))
        Assert.Equal(ContasCorrentes.ResultadoGravacaoContaCorrente.OK, c.AlterarContaCorrente(idConta, novaConta("Folha")))
        Dim dados As New ContasCorrentes.DadosContaCorrente
        Assert.True(c.LocalizarContaCorrente(idConta, dados))
        Assert.Equal("1234", dados.Agencia)
        Assert.Equal(idBanco, dados.BancoId)
        ' A new account has an initial balance of 0, and the list returns it under its altered
        ' description.
        Assert.Equal(0, c.RetornaSaldoInicial(idConta))
        Assert.Equal("Folha", CStr(Assert.Single(c.RetornarContasCorrentes().Rows)("descricao")))

        Dim db As IDBConnection = Cria_Database(s)
        ' Raw inserts link one person, one payroll and one item of 100, so
        ' RetornarPessoasContaCorrente lists the account's people with their totals in that
        ' payroll.
        db.ExecutarComando("insert into funcionarios (nome, conta_empresa_id) values ('Ana', " & idConta & ")")
        Dim idFunc As Integer = db.RetornaUltimoID("funcionarios", "id")
        db.ExecutarComando("insert into folha (descricao) values ('Jan')")
        Dim idFolha As Integer = db.RetornaUltimoID("folha", "id")
        db.ExecutarComando("insert into folha_itens (folha_id, funcionario_id, evento_id, total) values (" & idFolha & ", " & idFunc & ", 1, 100)")
        Dim pessoa As DataRow = Assert.Single(c.RetornarPessoasContaCorrente(idConta, idFolha).Rows)
        Assert.Equal("Ana", pessoa("nome"))
        Assert.Equal(100.0, CDbl(pessoa("total")))
        ' While a person points to the account, neither the account nor its bank can be deleted.
        ' Clearing the link frees the account first.
        Assert.Equal(ContasCorrentes.ResultadoExclusaoContaCorrente.RegistrosEmFuncionarios, c.ExcluirContaCorrente(idConta))
        Assert.Equal(Bancos.ResultadoExclusaoBanco.RegistrosEmContasCorrentes, b.ExcluirBanco(idBanco))
        db.ExecutarComando("update funcionarios set conta_empresa_id = null")
        Assert.Equal(ContasCorrentes.ResultadoExclusaoContaCorrente.OK, c.ExcluirContaCorrente(idConta))
        Assert.Equal(ContasCorrentes.ResultadoExclusaoContaCorrente.RegistroNaoEncontrado, c.ExcluirContaCorrente(idConta))
        ' Sem contas correntes, o banco sai.
        Assert.Equal(Bancos.ResultadoExclusaoBanco.OK, b.ExcluirBanco(idBanco))
        Assert.Equal(Bancos.ResultadoExclusaoBanco.RegistroNaoEncontrado, b.ExcluirBanco(idBanco))
        ' Six distinct action ids, in two blocks of three, must be logged.
        Assert.Equal(6, Conta(s, "select distinct acao_id from logs where acao_id between 51 and 53 or acao_id between 75 and 77"))
    End Sub

    <Fact>
    Public Sub FeriadosPorEmpresaEPadroes()
        Dim s As Sessao = NovaSessao()
        Dim f As New Feriados(s)
        Dim dia As New Date(2026, 3, 19)
        Assert.Equal(Feriados.ResultadoGravacaoFeriado.OK, f.IncluirFeriado(New Feriados.stuFERIADO With {.Data = dia, .Descricao = "São José"}))
        Dim id As Integer = f.RetornaID(dia)
        ' The date is unique: a second holiday on the same date is refused even without a
        ' description.
        Assert.Equal(Feriados.ResultadoGravacaoFeriado.DataJaExistente, f.IncluirFeriado(New Feriados.stuFERIADO With {.Data = dia}))
        ' A record with no date is refused.
        Assert.Equal(Feriados.ResultadoGravacaoFeriado.DataVazia, f.IncluirFeriado(New Feriados.stuFERIADO With {.Descricao = "X"}))
        Assert.Equal(Feriados.ResultadoGravacaoFeriado.DescricaoCaracsInvalidos, f.IncluirFeriado(New Feriados.stuFERIADO With {.Data = dia.AddDays(1), .Descricao = "a;b"}))
        Assert.Equal(Feriados.ResultadoGravacaoFeriado.RegistroNaoEncontrado, f.AlterarFeriado(999, New Feriados.stuFERIADO With {.Data = dia.AddDays(2)}))
        Assert.Equal(dia, f.RetornaData(id))

        ' Sem ligação vale para todas; com ligação, só para as ligadas.
        Assert.True(f.EFeriado(dia, 7))
        Assert.True(f.IncluiFeriadosEmpresas(id, 1))
        f.IncluiFeriadosEmpresas(id, 3)
        ' The linked ids come back as a list in parentheses; with no links the result is an empty
        ' string.
        Assert.Equal("(1, 3)", f.RetornaLigacoesEmpresas(id))
        Assert.True(f.EFeriado(dia, 3))
        Assert.False(f.EFeriado(dia, 7))
        ' The next day is no holiday, and the company argument is optional.
        Assert.False(f.EFeriado(dia.AddDays(1)))
        ' With a company id one link is removed; without it, every link of the holiday goes.
        Assert.True(f.ApagaFeriadosEmpresas(id, 3))
        Assert.True(f.ApagaFeriadosEmpresas(id))
        Assert.Equal("", f.RetornaLigacoesEmpresas(id))

        f.IncluirFeriadosPadroes(2026)
        ' After the standard holidays for the year are added, the table holds 9 rows, São José
        ' included, and Christmas and the September holiday can be looked up.
        Assert.Equal(9, Conta(s, "select id from feriados"))
        Dim natal As Feriados.stuFERIADO
        Assert.True(f.LocalizarFeriado(New Date(2026, 12, 25), natal))
        Assert.Equal("Natal", natal.Descricao)
        Assert.True(f.EFeriado(New Date(2026, 9, 7)))
        Assert.Equal(Feriados.ResultadoExclusaoFeriado.OK, f.ExcluirFeriado(id))
        Assert.Equal(Feriados.ResultadoExclusaoFeriado.RegistroNaoEncontrado, f.ExcluirFeriado(id))
        ' Only the two action ids 22 and 24 are checked here.
        Assert.Equal(2, Conta(s, "select distinct acao_id from logs where acao_id in (22, 24)"))
    End Sub

    <Fact>
    Public Sub TiposFotosEPerguntasAdicionais()
        Dim s As Sessao = NovaSessao()
        Dim pasta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N")) & "/"
        Directory.CreateDirectory(pasta)
        s.SalvarConfig("PastaFotos", pasta)
        Dim t As New TiposFotos(s)
        ' Descriptions are trimmed.
        Assert.Equal(TiposFotos.ResultadoGravacaoTiposFotos.OK, t.IncluirTipoFoto(New TiposFotos.stuFOTO With {.Descricao = " Perfil ", .Ordem = 2}))
        Dim id As Integer = t.RetornaID("Perfil")
        Assert.Equal(TiposFotos.ResultadoGravacaoTiposFotos.DescricaoJaExistente, t.IncluirTipoFoto(New TiposFotos.stuFOTO With {.Descricao = "Perfil"}))
        ' "Foto principal" already exists in a new session, so renaming to it is refused.
        Assert.Equal(TiposFotos.ResultadoGravacaoTiposFotos.DescricaoJaExistente, t.AlterarTipoFoto(id, New TiposFotos.stuFOTO With {.Descricao = "Foto principal"}))
        Assert.Equal(TiposFotos.ResultadoGravacaoTiposFotos.RegistroNaoEncontrado, t.AlterarTipoFoto(999, New TiposFotos.stuFOTO With {.Descricao = "Outra"}))
        ' ConfigurarOrdem returns False for an unknown id, and the new order is read back by
        ' LocalizarTipoFoto.
        Assert.True(t.ConfigurarOrdem(id, 5))
        Assert.False(t.ConfigurarOrdem(999, 5))
        Dim foto As TiposFotos.stuFOTO
        Assert.True(t.LocalizarTipoFoto(id, foto))
        Assert.Equal(5, foto.Ordem)
        ' Type 1 is refused with ExcluirID1.
        Assert.Equal(TiposFotos.ResultadoExclusaoTiposFotos.ExcluirID1, t.ExcluirTipoFoto(1))
        ' A file in the photo folder named with the 12- prefix and this type's id counts as a
        ' photo of the type and blocks the deletion.
        File.WriteAllText(pasta & "12-" & id & ".jpg", "")
        Assert.Equal(TiposFotos.ResultadoExclusaoTiposFotos.FotosJaCadastradas, t.ExcluirTipoFoto(id))
        File.Delete(pasta & "12-" & id & ".jpg")
        Assert.Equal(TiposFotos.ResultadoExclusaoTiposFotos.OK, t.ExcluirTipoFoto(id))
        Assert.Equal(TiposFotos.ResultadoExclusaoTiposFotos.RegistroNaoEncontrado, t.ExcluirTipoFoto(id))
        Assert.Equal(3, Conta(s, "select distinct acao_id from logs where acao_id in (25, 27, 38)"))
        Directory.Delete(pasta, True)

        Dim p As New PerguntasAdicionais(s)
        ' IncluirPadroes creates the standard questions, ALTURA and PESO among them; afterwards
        ' the table holds 17 rows.
        p.IncluirPadroes()
        Assert.Equal(17, Conta(s, "select id from perguntas_adicionais"))
        Dim pergunta = Function(desc As String, tam As Short) New PerguntasAdicionais.stuPERGUNTA With {.Descricao = desc, .Grupo = "G", .Tamanho = tam}
        ' Duplicates are detected on the description.
        Assert.Equal(PerguntasAdicionais.ResultadoGravacaoPergunta.DescricaoJaExiste, p.IncluirPergunta(pergunta("ALTURA", 5)))
        ' A size of 0 is refused, and so are invalid characters in the group.
        Assert.Equal(PerguntasAdicionais.ResultadoGravacaoPergunta.TamanhoVazio, p.IncluirPergunta(pergunta("Time", 0)))
        Assert.Equal(PerguntasAdicionais.ResultadoGravacaoPergunta.GrupoCaracsInvalidos, p.IncluirPergunta(New PerguntasAdicionais.stuPERGUNTA With {.Descricao = "Time", .Grupo = "/*", .Tamanho = 1}))
        Dim altura As Integer = p.RetornaID("ALTURA")
        Assert.Equal(PerguntasAdicionais.ResultadoGravacaoPergunta.DescricaoJaExiste, p.AlterarPergunta(altura, pergunta("PESO", 5)))
        Assert.Equal(PerguntasAdicionais.ResultadoGravacaoPergunta.RegistroNaoEncontrado, p.AlterarPergunta(999, pergunta("Time", 5)))
        ' An alteration with no group is accepted.
        Assert.Equal(PerguntasAdicionais.ResultadoGravacaoPergunta.OK, p.AlterarPergunta(altura, New PerguntasAdicionais.stuPERGUNTA With {.Descricao = "ALTURA (m)", .Tamanho = 4, .NaoImprimir = True}))
        Assert.True(p.ConfigurarOrdem(altura, 30))
        Dim st As PerguntasAdicionais.stuPERGUNTA
        Assert.True(p.LocalizarPergunta(altura, st))
        ' Order, size and NaoImprimir are read back as text so that one array comparison covers
        ' them.
        Assert.Equal({"ALTURA (m)", "30", "4", "True"}, {st.Descricao, CStr(st.Ordem), CStr(st.Tamanho), CStr(st.NaoImprimir)})
        ' A stored answer for the question blocks its deletion, while PESO has none and is
        ' deleted.
        Cria_Database(s).ExecutarComando("insert into funcionarios_respostas (funcionario_id, pergunta_id, resposta) values (1, " & altura & ", '1,80')")
        Assert.Equal(PerguntasAdicionais.ResultadoExclusaoPergunta.RegistrosEmFuncionariosRespostas, p.ExcluirPergunta(altura))
        Assert.Equal(PerguntasAdicionais.ResultadoExclusaoPergunta.OK, p.ExcluirPergunta(p.RetornaID("PESO")))
        Assert.Equal(PerguntasAdicionais.ResultadoExclusaoPergunta.RegistroNaoEncontrado, p.ExcluirPergunta(999))
        Assert.Equal(3, Conta(s, "select distinct acao_id from logs where acao_id between 28 and 30"))
    End Sub

End Class
