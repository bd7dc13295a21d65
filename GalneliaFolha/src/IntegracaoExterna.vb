' Processes pending rows of the integracao_externa table. Each unread row either deletes the
' employee with that n_folha or creates or updates an employee from the row's columns, and the row
' is then marked as read with the time and a response text. TestaIntegracaoExterna drives the loop
' and hands each row to ExcluirFuncionario or ImportarFuncionario. ImportarFuncionario turns text
' columns such as company CNPJ, function, department, structure code and the five filters into IDs
' through small lookup functions, and most of those functions create the missing record on the
' spot. An empty response string means the row was handled without an error message, and the
' session given to the constructor is the only state shared by every method.
Imports Galnelia.DBA
Imports Galnelia.PessoasDLL.CamposDinamicosDLL
Imports System.Text
Imports Galnelia.Traducao
Imports System.IO
Imports System.Data.OleDb

Public Class IntegracaoExterna
    ''' <summary>
    ''' Session supplied at construction. It is the class's only field, and each method uses it for
    ''' Cria_Database, TraduzPalavra, Idioma or RetornaNomeCampo.
    ''' </summary>
    Dim minhaSessao As Sessao

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub

    ''' <summary>
    ''' Runs one pass over the unread integration rows, handling each row on its own and recording
    ''' its outcome in the same table.
    ''' </summary>
    Public Sub TestaIntegracaoExterna()
        ' This object carries both the select and the per-row status updates. The import and
        ' delete helpers each get their own object from Cria_Database.
        Dim Database As IDBConnection = Cria_Database(minhaSessao)

        Dim Resposta As String = ""
        Dim INTEX As New StringBuilder
        With INTEX
            .Append("select * ")
            .Append(" from integracao_externa where leitura_status = @status order by n_folha")
        End With

        ' Only rows whose leitura_status is false are read, so a row marked below is not picked up
        ' again on a later call.
        Database.PreparaSelectComando(INTEX.ToString, 0)
        Database.Insere_Parametro("@status", False, TiposCampos.Booleano)

        ' The result is loaded into a DataTable before any update runs, so marking rows inside the
        ' loop does not change the rows being iterated.
        Using Registros As DataTable = Database.RetornaSelectComando
            For Each RegistrosRow As DataRow In Registros.Rows
                ' Inicia_Update opens the update for this row. The Insere_Campo and Insere_Where
                ' calls below fill it and Atualiza runs it, so these steps must stay in this
                ' order.
                Database.Inicia_Update("integracao_externa")
                ' The excluir_Funcionario column is used directly as a Boolean condition. When it
                ' is true, the row selects deletion by n_folha; otherwise the whole row goes to
                ' the import.
                If RegistrosRow("excluir_Funcionario") Then
                    Resposta = ExcluirFuncionario(RegistrosRow("n_folha").ToString)
                Else
                    Resposta = ImportarFuncionario(RegistrosRow)
                End If
                ' The row is marked as read whatever the outcome. The response column gets the
                ' helper's error text, or an empty string when the helper reported success.
                Database.Insere_Campo("leitura_status", True, TiposCampos.Booleano)
                Database.Insere_Campo("leitura_data", Now, TiposCampos.Data)
                Database.Insere_Campo("leitura_resposta", Resposta, TiposCampos.Texto)
                ' The where clause uses n_folha alone, so every integracao_externa row sharing
                ' this n_folha, read or not, receives the same status, time and response.
                Database.Insere_Where("n_folha", RegistrosRow("n_folha").ToString, TiposCampos.Texto, "=")
                Database.Atualiza()
            Next
        End Using

    End Sub
    ''' <summary>
    ''' Creates or updates one employee from an integration row and returns an error message, or an
    ''' empty string on success. The steps run in this order: check text fields with AntiSQLIn, find
    ''' an existing employee by key, copy the row's columns over, resolve lookup IDs, save, then
    ''' store the photo.
    ''' </summary>
    Private Function ImportarFuncionario(ByVal dr As DataRow) As String

        Dim integra As New Funcionarios(minhaSessao)
        Dim integraFunc As Funcionarios.stuFuncionario = New Funcionarios.stuFuncionario
        Dim resultSave As Funcionarios.ResultadoGravacaoFuncionario
        Dim database As IDBConnection = Cria_Database(minhaSessao)

        Dim Mensagem As String = ""
        ' Records which key (n_folha, PIS, RG or CPF) was last used to look up the ID. After an
        ' insert, the same key is used to fetch the new ID.
        Dim campoArmazenado As Funcionarios.CamposPesquisa = Funcionarios.CamposPesquisa.NFolha

        ' Each failing check overwrites Mensagem, so when several fields fail only the last one in
        ' this sequence is reported, and n_folha, checked last, takes precedence. Columns without
        ' a DBNull guard rely on DBNull.ToString returning an empty string.
        If database.AntiSQLIn(dr("funcao").ToString) Then
            Mensagem = "O campo funcao possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("departamento").ToString) Then
            Mensagem = "O campo departamento possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("empresa_cnpj").ToString) Then
            Mensagem = "O campo empresa_cnpj possui caracteres inválidos"
        End If

        If Not dr("tipo_contrato") Is DBNull.Value AndAlso database.AntiSQLIn(dr("tipo_contrato").ToString) Then
            Mensagem = "O campo tipo_contrato possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("estado_civil").ToString) Then
            Mensagem = "O campo estado_civil possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("filtro1").ToString) Then
            Mensagem = "O campo filtro1 possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("filtro2").ToString) Then
            Mensagem = "O campo filtro2 possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("filtro3").ToString) Then
            Mensagem = "O campo filtro3 possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("filtro4").ToString) Then
            Mensagem = "O campo filtro4 possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("filtro5").ToString) Then
            Mensagem = "O campo filtro5 possui caracteres inválidos"
        End If

        If Not dr("ctps") Is DBNull.Value AndAlso database.AntiSQLIn(dr("ctps").ToString) Then
            Mensagem = "O campo CTPS possui caracteres inválidos"
        End If

        If database.AntiSQLIn(dr("n_folha").ToString) Then
            Mensagem = "O campo n_folha possui caracteres inválidos"
        End If

        ' Any failed check returns here, before any lookup, insert or update is attempted.
        If Mensagem.Length > 0 Then
            Return Mensagem
        End If

        ' The existing employee is searched by key in a fixed priority: n_folha, then PIS, RG and
        ' CPF. Each key is tried only while no ID above 0 has been found, and only if that key is
        ' non-empty. Example: n_folha "A1" not found, PIS null, RG "55" not found and CPF empty
        ' leaves the ID unresolved, with campoArmazenado set to RG.
        integraFunc.NFolha = dr("n_folha").ToString()
        If integraFunc.NFolha.Length > 0 Then
            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.NFolha, integraFunc.NFolha)
            campoArmazenado = Funcionarios.CamposPesquisa.NFolha
        End If

        If Not dr("n_pis") Is DBNull.Value Then
            integraFunc.NPis = dr("n_pis").ToString()
        Else
            integraFunc.NPis = ""
        End If

        If integraFunc.ID <= 0 And integraFunc.NPis.Length > 0 Then
            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.NPis, integraFunc.NPis)
            campoArmazenado = Funcionarios.CamposPesquisa.NPis
        End If

        If Not dr("rg") Is DBNull.Value Then
            integraFunc.RG = dr("rg").ToString()
        End If

        ' RG is forced to an empty string when the column was null, so the Length test below never
        ' runs on Nothing. CPF gets the same treatment further down.
        If integraFunc.RG Is Nothing Then
            integraFunc.RG = ""
        End If

        If integraFunc.ID <= 0 And integraFunc.RG.Length > 0 Then
            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.RG, integraFunc.RG)
            campoArmazenado = Funcionarios.CamposPesquisa.RG
        End If

        If Not dr("cpf") Is DBNull.Value Then
            integraFunc.CPF = dr("cpf").ToString()
        End If

        If integraFunc.CPF Is Nothing Then
            integraFunc.CPF = ""
        End If

        If integraFunc.ID <= 0 And integraFunc.CPF.Length > 0 Then
            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.CPF, integraFunc.CPF)
            campoArmazenado = Funcionarios.CamposPesquisa.CPF
        End If

        ' When an employee was found, LocalizarFuncionario receives its ID and integraFunc before
        ' the row's columns are copied in. Columns that are null in the row are not assigned
        ' below, so those fields keep whatever integraFunc holds after this call.
        If integraFunc.ID > 0 Then
            integra.LocalizarFuncionario(integraFunc.ID, integraFunc)
        End If

        ' The key fields are assigned again after the lookup, so the row's own values take
        ' precedence over anything LocalizarFuncionario may have set.
        integraFunc.NFolha = dr("n_folha").ToString()
        If Not dr("n_pis") Is DBNull.Value Then
            integraFunc.NPis = dr("n_pis").ToString()
        End If

        If Not dr("rg") Is DBNull.Value Then
            integraFunc.RG = dr("rg").ToString()
        End If

        If Not dr("cpf") Is DBNull.Value Then
            integraFunc.CPF = dr("cpf").ToString()
        End If

        If Not dr("nome") Is DBNull.Value Then
            integraFunc.Nome = dr("nome").ToString()
        End If

        If Not dr("ctps") Is DBNull.Value Then
            integraFunc.CTPS = dr("ctps").ToString()
        End If

        If Not dr("rg_exped") Is DBNull.Value Then
            integraFunc.RGExped = dr("rg_exped")
        End If

        If Not dr("rg_ssp") Is DBNull.Value Then
            integraFunc.RGSSP = dr("rg_ssp").ToString()
        End If

        ' Empresa may create a company from the CNPJ text. If empresa_cnpj is null, EmpresaID
        ' keeps whatever integraFunc already holds, which is 0 for a new employee.
        If Not dr("empresa_cnpj") Is DBNull.Value Then
            integraFunc.EmpresaID = Empresa(dr("empresa_cnpj").ToString())
        End If

        ' An EmpresaID of 0 means the company was neither found nor created, and the import stops
        ' here without saving the employee.
        If integraFunc.EmpresaID = 0 Then
            Return "Empresa não encontrada"
        End If

        ' The admission date is assigned without a DBNull test, so every row sent for import must
        ' carry one.
        integraFunc.Admissao = dr("admissao")

        If Not dr("demissao") Is DBNull.Value Then
            integraFunc.Demissao = dr("demissao")
        End If

        ' Funcao, Departamento and the Filtro functions match on exact description text and insert
        ' a record when none matches, so a spelling variant in the row creates a separate entry.
        If Not dr("funcao") Is DBNull.Value Then
            integraFunc.FuncaoID = Funcao(dr("funcao").ToString())
        End If

        If Not dr("departamento") Is DBNull.Value Then
            integraFunc.DepartamentoID = Departamento(dr("departamento").ToString())
        End If

        If Not dr("obs") Is DBNull.Value Then
            integraFunc.Obs = dr("obs").ToString()
        End If

        ' Horista is the default when tipo_contrato is null. Any non-null text that does not match
        ' the translated word for horista becomes Mensalista.
        integraFunc.TipoContrato = TipoContrato.Horista
        If Not dr("tipo_contrato") Is DBNull.Value Then
            integraFunc.TipoContrato = RetornaTipoContrato(dr("tipo_contrato").ToString())
        End If

        If Not dr("carga_horaria") Is DBNull.Value Then
            integraFunc.CargaHoraria = dr("carga_horaria")
        End If

        If Not dr("salario") Is DBNull.Value Then
            integraFunc.Salario = dr("salario")
        End If

        ' Estrutura never creates a structure. An unknown code, or a code that parses as integer
        ' 0, yields 0, which is replaced further down.
        If Not dr("estrutura_codigo") Is DBNull.Value Then
            integraFunc.EstruturaID = Estrutura(dr("estrutura_codigo").ToString())
        End If

        If Not dr("email") Is DBNull.Value Then
            integraFunc.EMail = dr("email").ToString()
        End If

        If Not dr("ramal") Is DBNull.Value Then
            integraFunc.Ramal = dr("ramal").ToString()
        End If

        If Not dr("filtro1") Is DBNull.Value Then
            integraFunc.Filtro1ID = Filtro1(dr("filtro1").ToString())
        End If

        If Not dr("filtro2") Is DBNull.Value Then
            integraFunc.Filtro2ID = Filtro2(dr("filtro2").ToString())
        End If

        If Not dr("filtro3") Is DBNull.Value Then
            integraFunc.Filtro3ID = Filtro3(dr("filtro3").ToString())
        End If

        If Not dr("filtro4") Is DBNull.Value Then
            integraFunc.Filtro4ID = Filtro4(dr("filtro4").ToString())
        End If

        If Not dr("filtro5") Is DBNull.Value Then
            integraFunc.Filtro5ID = Filtro5(dr("filtro5").ToString())
        End If

        If Not dr("endereco") Is DBNull.Value Then
            integraFunc.Endereco = dr("endereco").ToString()
        End If

        If Not dr("bairro") Is DBNull.Value Then
            integraFunc.Bairro = dr("bairro").ToString()
        End If

        If Not dr("cidade") Is DBNull.Value Then
            integraFunc.Cidade = dr("cidade").ToString()
        End If

        If Not dr("uf") Is DBNull.Value Then
            integraFunc.UF = dr("uf").ToString()
        End If

        If Not dr("cep") Is DBNull.Value Then
            integraFunc.Cep = dr("cep").ToString()
        End If

        If Not dr("nascimento") Is DBNull.Value Then
            integraFunc.Nascimento = dr("nascimento").ToString()
        End If

        If Not dr("nome_pai") Is DBNull.Value Then
            integraFunc.NomePai = dr("nome_pai").ToString()
        End If

        If Not dr("nome_mae") Is DBNull.Value Then
            integraFunc.NomeMae = dr("nome_mae").ToString()
        End If

        If Not dr("telefone") Is DBNull.Value Then
            integraFunc.Telefone = dr("telefone").ToString()
        End If

        If Not dr("celular") Is DBNull.Value Then
            integraFunc.Celular = dr("celular").ToString()
        End If

        If Not dr("naturalidade") Is DBNull.Value Then
            integraFunc.Naturalidade = dr("naturalidade").ToString()
        End If

        If Not dr("nacionalidade") Is DBNull.Value Then
            integraFunc.Pais = dr("nacionalidade").ToString()
        End If

        ' estado_civil is read without a DBNull test. A null becomes an empty string, which
        ' EstadoCivil turns into Solteiro.
        integraFunc.EstadoCivil = EstadoCivil(dr("estado_civil").ToString())

        ' sexo_masculino has no DBNull test either; its value is used directly as the condition.
        If dr("sexo_masculino") Then
            integraFunc.SexoMasculino = True
        Else
            integraFunc.SexoMasculino = False
        End If

        ' A structure ID of 0 is replaced by Int32.MinValue before saving, whether it came from an
        ' unknown code, a code of 0, or a new employee whose row has no estrutura_codigo.
        If integraFunc.EstruturaID = 0 Then
            integraFunc.EstruturaID = Int32.MinValue
        End If

        integraFunc.Invisivel = dr("invisivel")

        ' Only an ID of exactly 0 inserts a new employee. Any other value is passed to
        ' AlterarFuncionario as the record to update.
        If integraFunc.ID = 0 Then
            resultSave = integra.IncluirFuncionario(integraFunc)
        Else
            resultSave = integra.AlterarFuncionario(integraFunc.ID, integraFunc)
        End If

        ' Turns the save result into a message. The n_folha messages use the configurable label
        ' from RetornaNomeCampo, with "Nº Provisório" as its default, and the PIS messages join
        ' translated pieces with spaces.
        Select Case resultSave
            Case Funcionarios.ResultadoGravacaoFuncionario.BairroCaracsInvalidos
                Mensagem = "O campo bairro possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.CelularCaracsInvalidos
                Mensagem = "O campo celular possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.CepCaracsInvalidos
                Mensagem = "O campo cep possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.CidadeCaracsInvalidos
                Mensagem = "O campo cidade possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.DepartamentoIDVazia
                Mensagem = "O campo Departamento está vazio"
            Case Funcionarios.ResultadoGravacaoFuncionario.CPFCaracsInvalidos
                Mensagem = "O campo cpf possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.EmailCaracsInvalidos
                Mensagem = "O campo e-mail possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.EmpresaIDVazia
                Mensagem = "Empresa não encontrada"
            Case Funcionarios.ResultadoGravacaoFuncionario.EnderecoCaracsInvalidos
                Mensagem = "O campo endereço possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.EstruturaIDVazio
                Mensagem = "O campo estrutura_id está vazio"
            Case Funcionarios.ResultadoGravacaoFuncionario.NaturalidadeCaracsInvalidos
                Mensagem = "O campo naturalidade possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.NFolhaCaracsInvalidos
                Mensagem = "O campo " + minhaSessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório") + " possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.NFolhaJaExistente
                Mensagem = "O campo " + minhaSessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório") + " já está cadastrado para outro funcionário"
            Case Funcionarios.ResultadoGravacaoFuncionario.NFolhaVazio
                Mensagem = "O campo " + minhaSessao.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório") + " está vazio"
            Case Funcionarios.ResultadoGravacaoFuncionario.NomeCaracsInvalidos
                Mensagem = "O campo nome possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.NomeMaeCaracsInvalidos
                Mensagem = "O campo nome da mãe possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.NomePaiCaracsInvalidos
                Mensagem = "O campo nome do pai possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.NomeVazio
                Mensagem = "O campo nome está vazio"
            Case Funcionarios.ResultadoGravacaoFuncionario.OBSCaracsInvalidos
                Mensagem = "O campo obs possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.PaisCaracsInvalidos
                Mensagem = "O campo país possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.RamalCaracsInvalidos
                Mensagem = "O campo ramal possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.RegistroNaoEncontrado
                Mensagem = "Registro não encontrado"
            Case Funcionarios.ResultadoGravacaoFuncionario.RGCaracsInvalidos
                Mensagem = "O campo RG possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.RGJaExistente
                Mensagem = "Já existe um funcionário cadastrado com este RG"
            Case Funcionarios.ResultadoGravacaoFuncionario.RGSSPCaracsInvalidos
                Mensagem = "O campo SSP possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.TelefoneCaracsInvalidos
                Mensagem = "O campo telefone possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.UFCaracsInvalidos
                Mensagem = "O campo UF possui caracteres inválidos"
            Case Funcionarios.ResultadoGravacaoFuncionario.UsuarioNaoEncontrado
                Mensagem = "Usuário não encontrado"
            Case Funcionarios.ResultadoGravacaoFuncionario.NPisCaracsInvalidos
                Mensagem = minhaSessao.TraduzPalavra("O campo", False, False) + " " + minhaSessao.TraduzPalavra("Nº Pis", False, False) + " " + minhaSessao.TraduzPalavra("possui caracteres inválidos", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NPisJaExistente
                Mensagem = minhaSessao.TraduzPalavra("Este", False, False) + " " + minhaSessao.TraduzPalavra("Nº Pis", False, False) + " " + minhaSessao.TraduzPalavra("já está sendo utilizado por outro funcionário", False, False)
            Case Funcionarios.ResultadoGravacaoFuncionario.NPisInvalido
                Mensagem = minhaSessao.TraduzPalavra("O campo", False, False) + " " + minhaSessao.TraduzPalavra("Nº Pis", False, False) + " " + minhaSessao.TraduzPalavra("é inválido", False, False)
            ' After an insert, integraFunc.ID is still 0, so the new ID is fetched by the key
            ' stored in campoArmazenado before SalvaFoto uses it.
            Case Funcionarios.ResultadoGravacaoFuncionario.OK
                If integraFunc.ID = 0 Then
                    Select Case campoArmazenado
                        Case Funcionarios.CamposPesquisa.NFolha
                            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.NFolha, integraFunc.NFolha)
                        Case Funcionarios.CamposPesquisa.RG
                            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.RG, integraFunc.RG)
                        Case Funcionarios.CamposPesquisa.CPF
                            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.CPF, integraFunc.CPF)
                        Case Funcionarios.CamposPesquisa.NPis
                            integraFunc.ID = integra.RetornaID(Funcionarios.CamposPesquisa.NPis, integraFunc.NPis)
                    End Select
                End If

                ' The foto column holds a file path, and the photo is stored only after a
                ' successful save and only when that path exists on disk. Disposing the Image at
                ' the end of the Using block releases the file that Image.FromFile keeps open.
                If Not dr("foto") Is DBNull.Value Then
                    If File.Exists(dr("foto").ToString()) Then
                        Using foto As System.Drawing.Image = System.Drawing.Image.FromFile(dr("foto").ToString())
                            integra.SalvaFoto(integraFunc.ID, 1, foto)
                        End Using
                    End If

                End If
        End Select

        Return Mensagem

    End Function
    ''' <summary>
    ''' Compares the trimmed, lower-cased description with the translation of "horista" as
    ''' TraduzPalavra returns it. Any text that does not match yields Mensalista.
    ''' </summary>
    Private Function RetornaTipoContrato(ByVal Descricao As String) As TipoContrato
        If Descricao.Trim().ToLower() = minhaSessao.TraduzPalavra("horista", False, False) Then
            Return Galnelia.Folha.TipoContrato.Horista
        Else
            Return Galnelia.Folha.TipoContrato.Mensalista
        End If
    End Function
    ''' <summary>
    ''' Returns the ID of the company whose CNPJ matches the given one after both sides pass through
    ''' Somente_Numeros, and creates a company when none matches.
    ''' </summary>
    Private Function Empresa(ByVal EmpresaCNPJ As String) As Integer
        Dim Consultas As New Consultas(minhaSessao)
        Dim Empresas As New Empresas(minhaSessao, False)
        Dim EmpresaStu As New Empresas.stuEMPRESA
        Using Dt As DataTable = Consultas.RetornaTabela("select id, cnpj from empresas", 0, False)

            ' The row's CNPJ is normalized once, then compared against every company's. When the
            ' normalized value is "0" the comparison is skipped, so nothing matches and a new
            ' company is always created.
            Dim Num As String = Somente_Numeros(EmpresaCNPJ)
            For Each Row As DataRow In Dt.Rows
                If Num <> "0" Then
                    If Somente_Numeros(Row("cnpj")) = Num Then
                        Return CInt(Row("id"))
                    End If
                End If
            Next
        End Using

        ' A new company uses the raw CNPJ text as both its name and its CNPJ. Its TributacaoID is
        ' the lowest tributacao id when that table has rows; otherwise it keeps the structure's
        ' default.
        EmpresaStu.Nome = EmpresaCNPJ
        EmpresaStu.CNPJ = EmpresaCNPJ
        Using Dt As DataTable = Consultas.RetornaTabela("select id from tributacao order by id", 1, False)
            If Dt.Rows.Count > 0 Then
                EmpresaStu.TributacaoID = CInt(Dt.Rows(0).Item(0))
            End If
        End Using

        ' On a successful insert, the new company's ID is taken as the highest id in empresas.
        ' This relies on no other company being inserted between the two statements.
        If Empresas.IncluirEmpresa(EmpresaStu) = Empresas.ResultadoGravacaoEmpresa.OK Then
            Using Dt As DataTable = Consultas.RetornaTabela("select id from empresas order by id desc", 1, False)
                Return CInt(Dt.Rows(0).Item(0))
            End Using
        Else
            ' Returning 0 for a failed insert makes ImportarFuncionario stop with "Empresa não
            ' encontrada".
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Returns the ID of the function whose description equals the given text exactly, and creates
    ''' the function when none does.
    ''' </summary>
    Private Function Funcao(ByVal FuncaoNome As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Funcoes As New Funcoes(minhaSessao)
        Dim FuncaoStu As New Funcoes.stuFuncao

        ' If several functions share the description, the first row returned is used.
        Database.PreparaSelectComando("select id from funcoes where descricao = @descricao", 0)
        Database.Insere_Parametro("@descricao", FuncaoNome, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                Return CInt(Dt.Rows(0).Item("id"))
            Else
                FuncaoStu.Descricao = FuncaoNome
                ' The result of IncluirFuncao is not checked. The ID comes from Funcoes.RetornaID,
                ' looked up by the same name.
                Funcoes.IncluirFuncao(FuncaoStu)
                Return Funcoes.RetornaID(FuncaoNome)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Maps a marital-status text to TipoEstadoCivil, with Outros for anything unrecognized.
    ''' </summary>
    Private Function EstadoCivil(ByVal Descricao As String) As TipoEstadoCivil
        ' An empty description, which is also what a null column produces, is treated as Solteiro.
        If Descricao.Length = 0 Then
            Descricao = "Solteiro"
        End If

        ' In Portuguese the last character is replaced with "o" to fold feminine forms into
        ' masculine ones: "Casada" becomes "Casado" and "Solteiro" stays "Solteiro". This happens
        ' before trimming, so "Casada " becomes "Casadao" and falls to Outros, and a one-character
        ' input becomes "o". In other languages the text is passed through TraduzPalavra instead.
        If minhaSessao.Idioma = Idiomas.Portugues Then
            Descricao = Descricao.Substring(0, Descricao.Length - 1)
            Descricao = Descricao + "o"
        Else
            Descricao = minhaSessao.TraduzPalavra(Descricao, False, False)
        End If


        ' The lower-cased, trimmed text goes through Tira_Acentos and is compared with lower-cased
        ' translations of the four keys. Anything unmatched is Outros.
        Dim Desc As String = Tira_Acentos(Descricao.ToLower().Trim())
        If Desc = minhaSessao.TraduzPalavra("solteiro", False, False).ToLower() Then
            Return TipoEstadoCivil.Solteiro
        ElseIf Desc = minhaSessao.TraduzPalavra("casado", False, False).ToLower() Then
            Return TipoEstadoCivil.Casado
        ElseIf Desc = minhaSessao.TraduzPalavra("divorciado", False, False).ToLower() Then
            Return TipoEstadoCivil.Divorciado
        ElseIf Desc = minhaSessao.TraduzPalavra("viuvo", False, False).ToLower() Then
            Return TipoEstadoCivil.Viuvo
        Else
            Return TipoEstadoCivil.Outros
        End If
    End Function

    ''' <summary>
    ''' Returns the ID of the department whose description equals the given text exactly. When none
    ''' matches, it inserts one without checking the result and looks up its ID by name.
    ''' </summary>
    Private Function Departamento(ByVal DeptoNome As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Dept As New Departamentos(minhaSessao)
        Dim DeptStu As New Departamentos.stuDepartamento

        Database.PreparaSelectComando("select id from departamentos where descricao = @descricao", 0)
        Database.Insere_Parametro("@descricao", DeptoNome, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                Return CInt(Dt.Rows(0).Item("id"))
            Else
                DeptStu.Descricao = DeptoNome
                Dept.IncluirDepartamento(DeptStu)
                Return Dept.RetornaID(DeptoNome)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Resolves a structure code to its ID, returning 0 when there is no match. Unlike the other
    ''' lookups, it never inserts a record.
    ''' </summary>
    Private Function Estrutura(ByVal EstruturaCodigo As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)

        Dim IntCodigo As Integer
        ' Codes that parse as integer 0, such as "0" or "000", return 0 without a query.
        ' Non-numeric codes are sent to the query as text.
        If Integer.TryParse(EstruturaCodigo, IntCodigo) AndAlso IntCodigo = 0 Then
            Return 0
        End If

        Dim res As Integer = 0
        Database.PreparaSelectComando("select id from estruturas where codigo = @codigo", 0)
        Database.Insere_Parametro("@codigo", EstruturaCodigo, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                res = CInt(Dt.Rows(0).Item("id"))
            End If
        End Using

        Return res
    End Function
    ''' <summary>
    ''' Returns the ID of the filtro1 entry whose description equals the given text exactly. When
    ''' none matches, it inserts one without checking the result and fetches its ID by name.
    ''' </summary>
    Private Function Filtro1(ByVal Filtro1Nome As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Filtro As New Filtro1(minhaSessao)
        Dim FiltroStu As New Filtro1.stuFILTRO1

        Database.PreparaSelectComando("select id from filtro1 where descricao = @descricao", 0)
        Database.Insere_Parametro("@descricao", Filtro1Nome, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                Return CInt(Dt.Rows(0).Item("id"))
            Else
                FiltroStu.Descricao = Filtro1Nome
                Filtro.IncluirFiltro1(FiltroStu)
                Return Filtro.RetornaID(Filtro1Nome)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Same lookup-or-insert pattern as Filtro1, applied to the filtro2 table.
    ''' </summary>
    Private Function Filtro2(ByVal Filtro2Nome As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Filtro As New Filtro2(minhaSessao)
        Dim FiltroStu As New Filtro2.stuFILTRO2

        Database.PreparaSelectComando("select id from filtro2 where descricao = @descricao", 0)
        Database.Insere_Parametro("@descricao", Filtro2Nome, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                Return CInt(Dt.Rows(0).Item("id"))
            Else
                FiltroStu.Descricao = Filtro2Nome
                Filtro.IncluirFiltro2(FiltroStu)
                Return Filtro.RetornaID(Filtro2Nome)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Same lookup-or-insert pattern as Filtro1, applied to the filtro3 table.
    ''' </summary>
    Private Function Filtro3(ByVal Filtro3Nome As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Filtro As New Filtro3(minhaSessao)
        Dim FiltroStu As New Filtro3.stuFILTRO3

        Database.PreparaSelectComando("select id from filtro3 where descricao = @descricao", 0)
        Database.Insere_Parametro("@descricao", Filtro3Nome, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                Return CInt(Dt.Rows(0).Item("id"))
            Else
                FiltroStu.Descricao = Filtro3Nome
                Filtro.IncluirFiltro3(FiltroStu)
                Return Filtro.RetornaID(Filtro3Nome)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Same lookup-or-insert pattern as Filtro1, applied to the filtro4 table.
    ''' </summary>
    Private Function Filtro4(ByVal Filtro4Nome As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Filtro As New Filtro4(minhaSessao)
        Dim FiltroStu As New Filtro4.stuFILTRO4

        Database.PreparaSelectComando("select id from filtro4 where descricao = @descricao", 0)
        Database.Insere_Parametro("@descricao", Filtro4Nome, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                Return CInt(Dt.Rows(0).Item("id"))
            Else
                FiltroStu.Descricao = Filtro4Nome
                Filtro.IncluirFiltro4(FiltroStu)
                Return Filtro.RetornaID(Filtro4Nome)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Same lookup-or-insert pattern as Filtro1, applied to the filtro5 table.
    ''' </summary>
    Private Function Filtro5(ByVal Filtro5Nome As String) As Integer
        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Filtro As New Filtro5(minhaSessao)
        Dim FiltroStu As New Filtro5.stuFILTRO5

        Database.PreparaSelectComando("select id from filtro5 where descricao = @descricao", 0)
        Database.Insere_Parametro("@descricao", Filtro5Nome, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando
            If Dt.Rows.Count > 0 Then
                Return CInt(Dt.Rows(0).Item("id"))
            Else
                FiltroStu.Descricao = Filtro5Nome
                Filtro.IncluirFiltro5(FiltroStu)
                Return Filtro.RetornaID(Filtro5Nome)
            End If
        End Using
    End Function
    ''' <summary>
    ''' Deletes the employee with the given n_folha and returns an error message, or an empty string
    ''' when the deletion reported OK.
    ''' </summary>
    Private Function ExcluirFuncionario(ByVal N_Folha As String) As String

        Dim Database As IDBConnection = Cria_Database(minhaSessao)
        Dim Funcionario As New Funcionarios(minhaSessao)
        Dim Resposta As String = ""

        ' If several employees share the n_folha, only the first row returned is deleted.
        Database.PreparaSelectComando("select id from Funcionarios where n_folha = @n_folha", 0)
        Database.Insere_Parametro("@n_folha", N_Folha, TiposCampos.Texto)
        Using Dt As DataTable = Database.RetornaSelectComando

            If Dt.Rows.Count > 0 Then
                ' Each listed result returns its own message immediately, and OK returns the empty
                ' string that marks success.
                Select Case Funcionario.ExcluirFuncionario(CInt(Dt.Rows(0).Item("id")))
                    Case Funcionarios.ResultadoExclusaoFuncionario.RegistroNaoEncontrado
                        Resposta = "Registro não encontrado"
                        Return Resposta
                    Case Funcionarios.ResultadoExclusaoFuncionario.RegistrosEmEstruturas
                        Resposta = "Registros em estruturas"
                        Return Resposta
                    Case Funcionarios.ResultadoExclusaoFuncionario.UsuarioNaoEncontrado
                        Resposta = "Usuário não encontrado"
                        Return Resposta
                    Case Funcionarios.ResultadoExclusaoFuncionario.OK
                        Resposta = ""
                        Return Resposta
                End Select
            Else
                ' With no employee for this n_folha, the response is "Registro não encontrado" and
                ' nothing is deleted.
                Resposta = "Registro não encontrado"
                Return Resposta
            End If
        End Using

        ' Reached only when ExcluirFuncionario returns a result not listed above, in which case
        ' the empty initial response is returned.
        Return Resposta
    End Function
End Class
