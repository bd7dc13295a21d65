Imports System.Drawing
Imports System.IO
Imports System.Text
Imports Galnelia.DBA
Imports Galnelia.Folha
Imports Galnelia.Testes
Imports Xunit
Imports Campo = Galnelia.Folha.ImportacaoFuncionariosLayout.CampoImportacao

' Uma classe só: NovaSessao regrava o conexao_db.ini da pasta de testes.
Public Class ImportacaoTests

    ''' <summary>
    ''' Runs the query on a new database object for the session and returns all rows of the result
    ''' as an array, because Select with no filter returns every row. The tests use it to read back
    ''' what the code under test wrote.
    ''' </summary>
    Private Shared Function Consulta(s As Sessao, sql As String) As DataRow()
        Return Cria_Database(s).RetornaTabela(sql, 0).Select()
    End Function

    ''' <summary>
    ''' Writes the lines to a new temporary file in code page 1252 and returns its path. In that
    ''' encoding each accented character, as in "José Conceição", takes one byte, so a fixed-width
    ''' field has the same byte and character count.
    ''' </summary>
    Private Shared Function Arquivo(ParamArray linhas() As String) As String
        Dim caminho As String = Path.GetTempFileName()
        File.WriteAllLines(caminho, linhas, Encoding.GetEncoding(1252))
        Return caminho
    End Function

    ''' <summary>
    ''' Overwrites the given file with a blank 4×4 bitmap saved as JPEG and returns the same path,
    ''' giving the tests a small valid photo.
    ''' </summary>
    Private Shared Function Jpeg(caminho As String) As String
        Using b As New Bitmap(4, 4)
            b.Save(caminho, Imaging.ImageFormat.Jpeg)
        End Using
        Return caminho
    End Function

    ' NFolha 5, Nome 20, CNPJ 18, Departamento 10, Admissão 10, Filtro1 8, Foto 60
    Private Shared Function Linha(ParamArray v() As String) As String
        ' Pads each value on the right to the width at its index and joins the results. Fewer
        ' values give only the leading fields, e.g. five values give 5+20+18+10+10 = 63
        ' characters. At most seven values fit the width list.
        Return String.Concat(v.Select(Function(x, i) x.PadRight({5, 20, 18, 10, 10, 8, 60}(i))))
    End Function

    ''' <summary>
    ''' Builds a seven-field fixed-width layout and imports a three-line file. It then checks the
    ''' progress events, the accepted and rejected lines, the stored references and the photo, and
    ''' that a second import updates the same person.
    ''' </summary>
    <Fact>
    Public Sub ImportaPessoasDeArquivoComLayoutDeLargurasFixas()
        Dim s As Sessao = NovaSessao()
        ' Once Filtro1 has a name, it shows up in the layout lists under that name, here "Turno".
        s.SalvarConfig("Nome_Filtro1", "Turno")
        Dim layout As New ImportacaoFuncionariosLayout(s)
        Dim posicao As Integer = 1
        ' Positions are 1-based, and each field starts right after the one before: 1, 6, 26, 44,
        ' 54, 64 and 72. These are the same widths Linha pads to.
        For Each c In {(Campo.NumeroFolha, 5), (Campo.Nome, 20), (Campo.Empresa, 18), (Campo.Departamento, 10), (Campo.Admissao, 10), (Campo.Filtro1, 8), (Campo.Foto, 60)}
            Assert.Equal(ImportacaoFuncionariosLayout.ResultadoGravacaoItemLayout.OK,
                         layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = c.Item1, .Posicao = posicao, .Tamanho = c.Item2}))
            posicao += c.Item2
        Next
        ' The display names come back in layout order, and the Filtro1 item shows the configured
        ' "Turno".
        Assert.Equal({"Nº Folha", "Nome", "CNPJ da Empresa", "Departamento", "Admissão", "Turno", "Foto"}, layout.RetornarListaLayoutExportacao().Select(Function(d) d.NomeCampo))
        Assert.Equal(35, layout.RetornarListaCampos().Rows.Count) ' Filtro2 a 5 sem nome ficam fora

        ' The Foto field carries the path of this JPEG, so after the import AbreFoto must find an
        ' image for the new employee.
        Dim foto As String = Jpeg(Path.GetTempFileName())
        ' Clears the file at the path where the first employee's photo is expected, so a file left
        ' by an earlier run cannot satisfy the AbreFoto check.
        File.Delete(s.CaminhoApp & "fotos\1-1.jpg") ' de uma execução anterior
        Dim imp As New ImportacaoFuncionarios(s)
        Dim passos As New List(Of Integer)
        ' Records the first argument of each Processo event. The expected {1, 2, 3} shows one
        ' event per file line, and the blank line also raises one.
        AddHandler imp.Processo, Sub(p, t, m) passos.Add(p)
        ' The first line is a full record with a photo, the second is empty, and the third has the
        ' impossible date 31/02/2020 and no Filtro1 or photo.
        Dim r = imp.ImportarArquivo(Arquivo(Linha("00001", "José Conceição", "11.222.333/0001-81", "Obras", "01/02/2020", "Sul", foto), "",
                                            Linha("00002", "Maria", "11.222.333/0001-81", "", "31/02/2020")))
        ' A rejected line does not change the overall response: it stays OK, and the line is
        ' listed in FuncionariosRejeitados.
        Assert.Equal(ImportacaoFuncionarios.TipoResposta.OK, r.Resposta)
        Assert.Equal({1, 2, 3}, passos)
        Dim rejeitada As DataRow = Assert.Single(r.FuncionariosRejeitados.Rows)
        ' The line number is 3 because the empty second line is counted; both values are compared
        ' as text.
        Assert.Equal({"3", "Data de admissão inválida"}, {rejeitada("nro_linha"), rejeitada("motivo")})

        ' Uses inner joins on function and Filtro1 as well, so the row exists only if the importer
        ' filled every reference. The function, which the layout does not carry, must point to a
        ' record named "(Desconhecida)".
        Dim f As DataRow = Assert.Single(Consulta(s, "select f.id, f.n_folha, f.nome, e.cnpj, d.descricao depto, fu.descricao funcao, t.descricao turno " &
            "from funcionarios f join empresas e on e.id = f.empresa_id join departamentos d on d.id = f.departamento_id " &
            "join funcoes fu on fu.id = f.funcao_id join filtro1 t on t.id = f.filtro1_id"))
        ' Skip(1) drops the generated id. The n_folha "00001" is stored as "1", without its
        ' leading zeros.
        Assert.Equal({"1", "José Conceição", "11.222.333/0001-81", "Obras", "(Desconhecida)", "Sul"}, f.ItemArray.Skip(1).Select(Function(x) CStr(x)))
        ' Picture index 1 of the new employee must hold the image read from the JPEG path.
        Assert.NotNull(New Funcionarios(s).AbreFoto(CInt(f("id")), 1))

        ' A mesma pessoa (Nº folha com zeros) é atualizada, não duplicada.
        r = imp.ImportarArquivo(Arquivo(Linha("001", "José C. Souza", "11.222.333/0001-81", "Obras", "01/02/2020", "Sul")))
        ' "001" matches the stored "1", so the line is accepted as an update.
        Assert.Empty(r.FuncionariosRejeitados.Rows)
        ' Still exactly one row in funcionarios, now with the new name.
        Assert.Equal("José C. Souza", Assert.Single(Consulta(s, "select nome from funcionarios"))(0))
    End Sub

    ''' <summary>
    ''' Without any layout item the import stops at once. The test then edits layout items, tries a
    ''' missing file and cancels an import from inside the progress event.
    ''' </summary>
    <Fact>
    Public Sub ImportacaoPessoasSemArquivoSemLayoutECancelada()
        Dim s As Sessao = NovaSessao()
        Dim imp As New ImportacaoFuncionarios(s)
        ' Each line carries n_folha, name, CNPJ, an empty department and the admission date. The
        ' file is read again after the layout below is built.
        Dim txt As String = Arquivo(Linha("1", "Ana", "11.222.333/0001-81", "", "01/02/2020"), Linha("2", "Bia", "11.222.333/0001-81", "", "01/02/2020"))
        ' The fresh session has no layout items, so the file is not read and LayoutNaoConfigurado
        ' comes back.
        Assert.Equal(ImportacaoFuncionarios.TipoResposta.LayoutNaoConfigurado, imp.ImportarArquivo(txt).Resposta)

        Dim layout As New ImportacaoFuncionariosLayout(s)
        For Each c In {Campo.NumeroFolha, Campo.Empresa, Campo.Admissao}
            ' Temporary items at position enum value plus one with width 5. They exist only to be
            ' altered or deleted below.
            layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = c, .Posicao = c + 1, .Tamanho = 5})
        Next
        ' The assertions below rely on this list being in insertion order: index 1 is Empresa and
        ' index 2 is Admissao.
        Dim itens = layout.RetornarListaLayoutExportacao()
        Assert.Equal(ImportacaoFuncionariosLayout.ResultadoGravacaoItemLayout.OK,
                     layout.AlterarLayout(New DadosImportacaoLayout With {.LayoutId = itens(2).LayoutId, .Campo = Campo.Nome, .Posicao = 6, .Tamanho = 20}))
        Assert.Equal(ImportacaoFuncionariosLayout.ResultadoExclusaoItemLayout.OK, layout.ExcluirLayout(itens(1).LayoutId))
        ' Deleting an id that is already gone returns RegistroNaoEncontrado, not OK.
        Assert.Equal(ImportacaoFuncionariosLayout.ResultadoExclusaoItemLayout.RegistroNaoEncontrado, layout.ExcluirLayout(itens(1).LayoutId))
        Assert.Equal({"Nº Folha", "Nome"}, layout.RetornarListaLayoutExportacao().Select(Function(d) d.NomeCampo))
        ' Empresa goes in at 26 because 5+20 characters come before the CNPJ. Admissao goes in at
        ' 54 because 5+20+18+10 characters come before the date.
        For Each c In {(Campo.Empresa, 26, 18), (Campo.Admissao, 54, 10)}
            layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = c.Item1, .Posicao = c.Item2, .Tamanho = c.Item3})
        Next

        ' A path with no file gives ArquivoNaoEncontrado before any line is processed.
        Assert.Equal(ImportacaoFuncionarios.TipoResposta.ArquivoNaoEncontrado, imp.ImportarArquivo("/tmp/nao_existe.txt").Resposta)
        ' Cancelada no aviso da 2ª linha: a 1ª fica gravada.
        AddHandler imp.Processo, Sub(p, t, m) If p = 2 Then imp.CancelarImportacao()
        Assert.Equal(ImportacaoFuncionarios.TipoResposta.ImportacaoCancelada, imp.ImportarArquivo(txt).Resposta)
        Assert.Equal("Ana", Assert.Single(Consulta(s, "select nome from funcionarios"))(0))

        ' Um ItemLayout zerado apaga todos.
        Assert.Equal(ImportacaoFuncionariosLayout.ResultadoExclusaoItemLayout.OK, layout.ExcluirLayout(0))
        ' After ExcluirLayout(0) the list is empty.
        Assert.Empty(layout.RetornarListaLayoutExportacao())
    End Sub

    ''' <summary>
    ''' The layout has no Empresa field, so the importer falls back to a provisional company with
    ''' CNPJ "1". Whether that company is accepted depends on the CNPJ mask setting.
    ''' </summary>
    <Fact>
    Public Sub ImportacaoPessoasSemEmpresaCadastradaCriaAEmpresaProvisoria()
        Dim s As Sessao = NovaSessao()
        Dim layout As New ImportacaoFuncionariosLayout(s)
        layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = Campo.NumeroFolha, .Posicao = 1, .Tamanho = 5})
        layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = Campo.Nome, .Posicao = 6, .Tamanho = 20})
        layout.IncluirLayout(New DadosImportacaoLayout With {.Campo = Campo.Admissao, .Posicao = 26, .Tamanho = 10})
        ' 5 + 20 + 10 characters, matching the items at positions 1, 6 and 26.
        Dim txt As String = Arquivo("00001" & "José".PadRight(20) & "01/02/2020")
        Dim imp As New ImportacaoFuncionarios(s)

        ' Com a máscara de CNPJ, a empresa provisória (CNPJ "1") é recusada e a linha também.
        Assert.Equal("O campo empresa está vazio", Assert.Single(imp.ImportarArquivo(txt).FuncionariosRejeitados.Rows)("motivo"))
        ' The setting is saved in the session, and the same ImportacaoFuncionarios instance
        ' follows it on its next call.
        s.SalvarConfig("CONFIG_Desabilita_Mascara_CNPJ", "True")
        Assert.Empty(imp.ImportarArquivo(txt).FuncionariosRejeitados.Rows)
        ' The provisional company is joined to the imported employee, with the name "<Nome da
        ' empresa>", CNPJ "1" and tributacao_id 1.
        Dim e As DataRow = Assert.Single(Consulta(s, "select e.nome, e.cnpj, e.tributacao_id from empresas e join funcionarios f on f.empresa_id = e.id"))
        Assert.Equal({"<Nome da empresa>", "1", "1"}, e.ItemArray.Select(Function(x) CStr(x)))
    End Sub

    ''' <summary>
    ''' Adds one row to integracao_externa, the table IntegracaoExterna processes. Admission,
    ''' function, department, civil status, contract type and salary are fixed. When excluir is
    ''' True, the row asks for the employee with that n_folha to be removed.
    ''' </summary>
    Private Shared Sub InsereIntegracao(db As IDBConnection, nFolha As String, nome As String, cnpj As String, Optional excluir As Boolean = False)
        db.Inicia_Insert("integracao_externa")
        db.Insere_Campo("n_folha", nFolha, TiposCampos.Texto)
        db.Insere_Campo("nome", nome, TiposCampos.Texto)
        db.Insere_Campo("empresa_cnpj", cnpj, TiposCampos.Texto)
        db.Insere_Campo("admissao", New Date(2020, 1, 2), TiposCampos.Data)
        db.Insere_Campo("funcao", "Pedreiro", TiposCampos.Texto)
        db.Insere_Campo("departamento", "Obras", TiposCampos.Texto)
        db.Insere_Campo("estado_civil", "Casada", TiposCampos.Texto)
        db.Insere_Campo("tipo_contrato", "Mensalista", TiposCampos.Texto)
        db.Insere_Campo("salario", 1234.5, TiposCampos.Decimal)
        db.Insere_Campo("excluir_Funcionario", excluir, TiposCampos.Booleano)
        ' Atualiza runs the insert built by Inicia_Insert and the Insere_Campo calls.
        db.Atualiza()
    End Sub

    ''' <summary>
    ''' The first pass creates Ana and Bia. The second pass, on the same instance, changes Ana and
    ''' removes Bia.
    ''' </summary>
    <Fact>
    Public Sub IntegracaoExternaIncluiAlteraExcluiEGravaAResposta()
        Dim s As Sessao = NovaSessao()
        Dim db As IDBConnection = Cria_Database(s)
        InsereIntegracao(db, "10", "Ana", "11.222.333/0001-81")
        ' Same CNPJ digits without punctuation, so both employees must end up on one company.
        InsereIntegracao(db, "11", "Bia", "11222333000181")
        Dim ie As New IntegracaoExterna(s)
        ie.TestaIntegracaoExterna()
        InsereIntegracao(db, "10", "Ana Maria", "11222333000181")
        ' Name and CNPJ are Nothing because a removal row is identified by n_folha alone.
        InsereIntegracao(db, "11", Nothing, Nothing, True)
        ie.TestaIntegracaoExterna()

        ' Every row from both passes must be marked read, with a date and an empty reply.
        For Each l In Consulta(s, "select leitura_status, leitura_data, leitura_resposta from integracao_externa")
            Assert.True(CBool(l(0)))
            Assert.False(IsDBNull(l(1)))
            Assert.Equal("", l(2).ToString)
        Next
        ' Mesma empresa pelos dígitos do CNPJ; Bia excluída; Ana alterada.
        Dim f As DataRow = Assert.Single(Consulta(s, "select f.nome, e.cnpj, fu.descricao, d.descricao, f.salario, f.estado_civil, f.tipo_contrato " &
            "from funcionarios f join empresas e on e.id = f.empresa_id join funcoes fu on fu.id = f.funcao_id join departamentos d on d.id = f.departamento_id"))
        ' The salary comes back in comma format as "1234,5". "Casada" is stored as estado_civil 1
        ' and "Mensalista" as tipo_contrato 0. The company keeps its formatted CNPJ even though
        ' the update row had digits only.
        Assert.Equal({"Ana Maria", "11.222.333/0001-81", "Pedreiro", "Obras", "1234,5", "1", "0"}, f.ItemArray.Select(Function(x) CStr(x)))
    End Sub

    ''' <summary>
    ''' Each refused row gets its reason in leitura_resposta; an accepted row gets "".
    ''' </summary>
    <Fact>
    Public Sub IntegracaoExternaRespondeOsRegistrosRecusados()
        Dim s As Sessao = NovaSessao()
        Dim db As IDBConnection = Cria_Database(s)
        InsereIntegracao(db, "1", "", "11.222.333/0001-81")
        InsereIntegracao(db, "2", "Ana", "123")
        InsereIntegracao(db, "3", "Bia", "60.701.190/0001-04")
        InsereIntegracao(db, "4", Nothing, Nothing, True)
        InsereIntegracao(db, "5;", "Caio", "11.222.333/0001-81")
        Call New IntegracaoExterna(s).TestaIntegracaoExterna()

        ' Sorted by n_folha: "1" has an empty name, "2" has CNPJ "123", "3" is accepted, "4" asks
        ' to remove an unknown n_folha, and "5;" contains a semicolon.
        Assert.Equal({"O campo nome está vazio", "Empresa não encontrada", "", "Registro não encontrado", "O campo n_folha possui caracteres inválidos"},
                     Consulta(s, "select leitura_resposta from integracao_externa order by n_folha").Select(Function(l) l(0).ToString))
        ' CNPJ desconhecido e válido cria a empresa com a primeira tributação; o n_folha recusado não cria nada.
        Assert.Equal({"60.701.190/0001-04;1", "11.222.333/0001-81;1"}, Consulta(s, "select cnpj, tributacao_id from empresas order by id desc").Select(Function(l) l(0) & ";" & l(1)))
    End Sub

    <Fact>
    Public Sub IntegracaoExternaMarcaComoLidoONFolhaComApostrofo()
        Dim s As Sessao = NovaSessao()
        InsereIntegracao(Cria_Database(s), "77'A", "Ana", "11.222.333/0001-81")
        Call New IntegracaoExterna(s).TestaIntegracaoExterna()
        ' The apostrophe in n_folha must not stop the row from being marked read.
        Assert.True(CBool(Assert.Single(Consulta(s, "select leitura_status from integracao_externa"))(0)))
    End Sub

    ''' <summary>
    ''' Banco de origem: a cópia feita pelo backup do próprio sistema (nbackup -L, cópia), que só abre
    ''' depois do nbackup -F que a importação roda.
    ''' </summary>
    Private Shared Function BancoDeOrigem(ByRef pastaFotos As String) As String
        ' Builds the source data in a fresh session of its own, then copies that database through
        ' the session's backup, which produces the file returned.
        Dim o As Sessao = NovaSessao()
        ' The database file name is read from the session's conexao_db.ini, and the copy's name is
        ' derived from it by replacing ".fdb".
        Dim nome As String = New ConexaoBancoDeDados(o).CarregaArquivo(o.CaminhoApp & "conexao_db.ini").NomeBanco
        Dim emp As New Empresas(o, False)
        emp.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Construtora Sul", .CNPJ = "11.222.333/0001-81", .TributacaoID = 1})
        Dim est As New Estruturas(o)
        est.IncluirEstrutura(New Estruturas.stuESTRUTURA With {.Codigo = "A", .Descricao = "Matriz", .CodEstrutura = "001", .ResponsavelID = Integer.MinValue})
        ' The employee is placed in "Obra 1", code 001001, which the target must keep.
        est.IncluirEstrutura(New Estruturas.stuESTRUTURA With {.Codigo = "B", .Descricao = "Obra 1", .CodEstrutura = "001001", .ResponsavelID = Integer.MinValue})
        Call New Filtro1(o).IncluirFiltro1(New Filtro1.stuFILTRO1 With {.Descricao = "Noite"})
        ' Looks up "Horas Normais" by name and enables its import multiplier of 1.5. The target
        ' must read back import_modo_calculo 0 and multiplier 1.5.
        Dim ev As New Eventos(o), dadosEvento As New Eventos.stEvento, eventoID As Integer = ev.RetornaID("Horas Normais")
        Assert.True(ev.LocalizarEvento(eventoID, dadosEvento))
        dadosEvento.UsaImportMultiplicador = True
        dadosEvento.ImportMultiplicador = 1.5
        Assert.Equal(Eventos.ResultadoGravacaoEvento.OK, ev.AlterarEvento(eventoID, dadosEvento))
        Call New PerguntasAdicionais(o).IncluirPergunta(New PerguntasAdicionais.stuPERGUNTA With {.Descricao = "Time?", .Ordem = 1, .Tamanho = 20})
        ' Adds a user whose password must read back unchanged on the target after the import.
        Call New Usuarios(o).IncluirUsuario(New Usuarios.stuUSUARIOS With {.Nome = "Carla", .SenhaEntrada = "abc123"})
        Dim f As New Funcionarios(o)
        f.IncluirFuncionario(New Funcionarios.stuFuncionario With {.Nome = "José", .NFolha = "7", .RG = "123", .Admissao = New Date(2020, 1, 2), .Salario = 1500,
            .EmpresaID = emp.RetornaID("Construtora Sul"), .DepartamentoID = Integer.MinValue, .FuncaoID = Integer.MinValue,
            .EstruturaID = est.RetornaIDDescricao("Obra 1"), .Filtro1ID = New Filtro1(o).RetornaID("Noite")})
        ' The entry is a fixed value of 50.5 on day 5. On the target it must appear under the
        ' description "Comissões", since ids there may differ.
        Assert.True(New FuncionariosEventos(o).IncluirFuncionariosEventos(New FuncionariosEventos.stFuncionariosEventos With {.FuncionarioID = f.RetornaUltimoID(),
            .EventoID = 4, .Lancamento = FuncionariosEventos.TipoFuncionarioEventoLancamento.ValorFixo, .Valor = 50.5, .Dia = 5}))
        ' A unique folder per call keeps photos from other runs apart.
        pastaFotos = Path.Combine(Path.GetTempPath(), "fotos_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(pastaFotos)
        ' The photo is named "<employee id>-1.jpg", the same pattern the fotos folder uses in the
        ' file import test.
        Jpeg(Path.Combine(pastaFotos, f.RetornaUltimoID() & "-1.jpg"))
        ' Saved before the backup so the copy carries the setting, which the target must read back
        ' as "True".
        o.SalvarConfig("SalvarImagensNoBancoDeDados", "True")
        Dim copia As String = nome.Replace(".fdb", "_copia.fdb")
        ' ExecutaBackup returns an empty string on success.
        Assert.Equal("", o.ExecutaBackup(copia))
        Return copia
    End Function

    Private Shared Function Importacao(s As Sessao, nomeBanco As String, pastaFotos As String) As ImportacaoBanco
        ' Connects to the copy through a Firebird server on localhost and reads photos from the
        ' given folder.
        Return New ImportacaoBanco(s, New BancoExternoImportacao With {.Tipo = TiposBancoDeDados.FirebirdServer, .Servidor = "localhost",
            .NomeBanco = nomeBanco, .Usuario = "SYSDBA", .Senha = "masterkey", .CaminhoFotos = pastaFotos})
    End Function

    <Fact>
    Public Sub ImportaTudoDeOutroBancoFirebirdComAsFotos()
        Dim fotos As String = Nothing
        Dim origem As String = BancoDeOrigem(fotos)
        Dim s As Sessao = NovaSessao()
        ' The employee must still end up on "Noite" even though the target's Filtro1 ids are
        ' shifted by "Dia".
        Call New Filtro1(s).IncluirFiltro1(New Filtro1.stuFILTRO1 With {.Descricao = "Dia"}) ' ids diferentes dos da origem
        Dim ib As ImportacaoBanco = Importacao(s, origem, fotos)
        Dim passos As New List(Of String)
        ' Keeps a message only when its step count reaches the total, so each finished stage is
        ' listed once.
        AddHandler ib.Progresso, Sub(m, p, t) If p = t Then passos.Add(m)
        ' An empty string means success; failures come back as message text.
        Assert.Equal("", ib.ImportarFolhaNet())

        Assert.Contains("Importando funcionários", passos)
        Assert.Contains("Importando estruturas", passos)
        Dim f As DataRow = Assert.Single(Consulta(s, "select f.id, f.n_folha, e.nome, es.cod_estrutura, t.descricao from funcionarios f " &
            "join empresas e on e.id = f.empresa_id join estruturas es on es.id = f.estrutura_id join filtro1 t on t.id = f.filtro1_id"))
        Assert.Equal({"7", "Construtora Sul", "001001", "Noite"}, f.ItemArray.Skip(1).Select(Function(x) CStr(x)))
        Dim ev As DataRow = Assert.Single(Consulta(s, "select e.descricao, fe.valor, fe.dia from funcionarios_eventos fe join eventos e on e.id = fe.evento_id where fe.lancamento = 1"))
        Assert.Equal({"Comissões", "50,5", "5"}, ev.ItemArray.Select(Function(x) CStr(x)))
        ' Aggregate joins the two columns with ";", giving "0;1,5" in comma format.
        Assert.Equal("0;1,5", Assert.Single(Consulta(s, "select import_modo_calculo, import_multiplicador from eventos where descricao = 'Horas Normais'")).ItemArray.Aggregate(Function(x, y) x & ";" & y)) ' ValorExato e 1,5, como na origem
        Assert.Equal("Time?;1", Assert.Single(Consulta(s, "select descricao, ordem from perguntas_adicionais")).ItemArray.Aggregate(Function(x, y) x & ";" & y))
        Assert.Equal("True", s.LerConfig("SalvarImagensNoBancoDeDados"))
        Assert.NotNull(New Funcionarios(s).AbreFoto(CInt(f("id")), 1))
        Dim u As New Usuarios.stuUSUARIOS
        Assert.True(New Usuarios(s).LocalizarUsuario("Carla", u))
        Assert.Equal("abc123", u.SenhaEntrada)
    End Sub

    <Fact>
    Public Sub ImportacaoBancoInformaFalhaDeConexaoLinhaRecusadaECancelamento()
        Dim fotos As String = Nothing
        Dim origem As String = BancoDeOrigem(fotos)
        Dim s As Sessao = NovaSessao()
        ' A database file that does not exist fails at connection time, before the photo folder
        ' matters.
        Assert.Equal("Não foi possível conectar com o banco de dados", Importacao(s, "/tmp/nao_existe.fdb", Nothing).ImportarFolhaNet())

        Dim ib As ImportacaoBanco = Importacao(s, origem, fotos)
        ' Cancels when the users stage starts. Afterwards the funcionarios table must still be
        ' empty.
        AddHandler ib.Progresso, Sub(m, p, t) If m = "Importando usuários" Then ib.Cancelar()
        Assert.Equal("Importação foi cancelada", ib.ImportarFolhaNet())
        Assert.Empty(Consulta(s, "select id from funcionarios"))

        ' Outra pessoa com o mesmo RG já cadastrada: a 1ª linha de funcionarios falha.
        Dim emp As New Empresas(s, False)
        ' A second company with a different CNPJ, so that "Rui" is a separate person who shares
        ' the RG "123" with José in the source.
        emp.IncluirEmpresa(New Empresas.stuEMPRESA With {.Nome = "Outra", .CNPJ = "60.701.190/0001-04", .TributacaoID = 1})
        Assert.Equal(Funcionarios.ResultadoGravacaoFuncionario.OK, New Funcionarios(s).IncluirFuncionario(New Funcionarios.stuFuncionario With {
            .Nome = "Rui", .NFolha = "9", .RG = "123", .Admissao = New Date(2021, 1, 1), .EmpresaID = emp.RetornaID("Outra"),
            .DepartamentoID = Integer.MinValue, .FuncaoID = Integer.MinValue, .EstruturaID = Integer.MinValue}))
        ' The error message names the table and the failing line, here 1.
        Assert.Equal("Houve um erro ao abrir tabela de funcionarios (Linha 1)", Importacao(s, origem, fotos).ImportarFolhaNet())
    End Sub

End Class
