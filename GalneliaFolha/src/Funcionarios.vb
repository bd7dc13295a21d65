' Keeps employee records in the funcionarios table: it validates and writes them, looks them up by
' ID or other fields, deletes them with their dependent rows, keeps a history of employment
' changes, and stores photos either on disk or in the database. Every method opens its own
' connection through Cria_Database(_sessao). The shared state is the session plus configuration
' flags read in the constructor, and one of them is read again on each save. A save runs in this
' order: restriction check, Checa_Dados normalization and validation, uniqueness queries, the
' insert or update, payroll-number generation for new rows, default events, a history row, then
' the log. LoadData maps the first row of a SELECT * result into stuFuncionario for both
' LocalizarFuncionario overloads.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Drawing.Image
Imports Galnelia.DBA
Imports Galnelia.Traducao

''' <summary>
''' An instance is bound to the session given to New, and the constructor is where the
''' payroll-number and PIS configuration flags are loaded.
''' </summary>
Public Class Funcionarios

#Region "ESTRUTURAS"

    ''' <summary>
    ''' In-memory copy of one funcionarios row. LoadData fills it and IncluiAlteraFuncionario writes
    ''' it back. When a nullable column is NULL, LoadData leaves the matching field untouched, so
    ''' reusing a variable can carry old values into a new lookup.
    ''' </summary>
    Public Structure stuFuncionario
        Dim ID As Integer
        ''' <summary>
        ''' On save and lookup this is passed through TiraZerosEsquerda unless either multi-company
        ''' numbering flag is on, so stored and searched values go through the same normalization.
        ''' </summary>
        Dim NFolha As String
        ''' <summary>
        ''' Checa_Dados rewrites this through Somente_Numeros and TiraZerosEsquerda before
        ''' validating it, so the stored value can differ from what the caller passed.
        ''' </summary>
        Dim NPis As String
        Dim Nome As String
        Dim CTPS As String
        Dim EmpresaID As Integer
        Dim FuncaoID As Integer
        Dim DepartamentoID As Integer
        Dim Admissao As Date
        ''' <summary>
        ''' Date.MinValue (the default) is written as NULL. DateTime.MaxValue is rejected by
        ''' Checa_Dados as DemissaoInvalido.
        ''' </summary>
        Dim Demissao As Date
        Dim TipoContrato As TipoContrato
        ''' <summary>
        ''' A change in this field, Salario, Admissao, Demissao, company, department, function or
        ''' contract type makes an update write a history row.
        ''' </summary>
        Dim CargaHoraria As Double
        Dim Salario As Double
        Dim EspeciePagto As TipoFormaPagto
        ''' <summary>
        ''' Values of zero or less are written as NULL in banco_id.
        ''' </summary>
        Dim BancoID As Integer
        Dim Agencia As String
        Dim AgenciaDigito As String
        Dim ContaCorrenteNumero As String
        Dim ContaCorrenteDigito As String
        Dim Obs As String
        ''' <summary>
        ''' Zero is rejected by Checa_Dados. A negative value passes validation and is written as
        ''' NULL.
        ''' </summary>
        Dim EstruturaID As Integer
        Dim Endereco As String
        Dim Bairro As String
        Dim Cidade As String
        Dim Cep As String
        Dim UF As String
        Dim Pais As String
        Dim Telefone As String
        Dim Celular As String
        Dim CPF As String
        Dim Nascimento As Date
        Dim EMail As String
        Dim NomePai As String
        Dim NomeMae As String
        Dim Ramal As String
        Dim RG As String
        Dim RGExped As Date
        Dim RGSSP As String
        Dim Naturalidade As String
        Dim EstadoCivil As TipoEstadoCivil
        Dim SexoMasculino As Boolean
        ''' <summary>
        ''' Each of the five filter IDs is written as NULL when zero, and LoadData leaves it at its
        ''' prior value when the column is NULL.
        ''' </summary>
        Dim Filtro1ID As Integer
        Dim Filtro2ID As Integer
        Dim Filtro3ID As Integer
        Dim Filtro4ID As Integer
        Dim Filtro5ID As Integer
        Dim Invisivel As Boolean
        Dim ControleReg As ControleDeRegistro
        ''' <summary>
        ''' Stored in conta_empresa_id only when EspeciePagto is TranferenciaBancaria and this is
        ''' non-zero. In every other case the column is set to NULL.
        ''' </summary>
        Dim ContaEmpresa As Integer
    End Structure

#End Region

#Region "ENUMERACOES"

    ''' <summary>
    ''' Chooses the column RetornaID searches. NPis values are passed through TiraZerosEsquerda, and
    ''' NFolha values are too unless a multi-company flag is on. RG, CPF and Nome are matched
    ''' exactly as given.
    ''' </summary>
    Public Enum CamposPesquisa
        NPis
        NFolha
        RG
        CPF
        Nome
    End Enum

    ''' <summary>
    ''' Save outcome. Checa_Dados returns the first failing check, so the order of checks there
    ''' decides which value a caller sees when several fields are bad.
    ''' </summary>
    Public Enum ResultadoGravacaoFuncionario As Byte
        OK
        RGJaExistente
        NFolhaJaExistente
        NomeCaracsInvalidos
        RGCaracsInvalidos
        OBSCaracsInvalidos
        EnderecoCaracsInvalidos
        BairroCaracsInvalidos
        CidadeCaracsInvalidos
        CepCaracsInvalidos
        UFCaracsInvalidos
        PaisCaracsInvalidos
        TelefoneCaracsInvalidos
        CelularCaracsInvalidos
        CPFCaracsInvalidos
        EmailCaracsInvalidos
        NomePaiCaracsInvalidos
        NomeMaeCaracsInvalidos
        RamalCaracsInvalidos
        NFolhaCaracsInvalidos
        RGSSPCaracsInvalidos
        NaturalidadeCaracsInvalidos
        EmpresaIDVazia
        FuncaoIDVazia
        DepartamentoIDVazia
        EstruturaIDVazio
        NomeVazio
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
        NFolhaVazio
        NPisCaracsInvalidos
        NPisJaExistente
        NPisInvalido
        AgenciaCaracsInvalidos
        AgenciaDigitoCaracInvalidos
        ContaCorrenteNumeroCaracsInvalidos
        ContaCorrenteDigitoCaracsInvalidos
        AgenciaDigitoVazio
        ContaCorrenteDigitoVazio
        AdmissaoVazio
        AdmissaoInvalido
        DemissaoInvalido
        NascimentoInvalido
        RgExpedicaoInvalido
    End Enum

    ''' <summary>
    ''' ExcluirFuncionario tests the blocking conditions in this order: user, structures, pending
    ''' items, payroll items. It returns the first one that applies before anything is deleted.
    ''' </summary>
    Public Enum ResultadoExclusaoFuncionario As Byte
        OK
        RegistrosEmEstruturas
        RegistrosEmLancamentosFuturos
        RegistrosEmFolhas
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum

#End Region

#Region "ATRIBUTOS"

    ''' <summary>
    ''' Supplies configuration, the logged-in user, the database type and the application path.
    ''' Every database and photo helper here receives it.
    ''' </summary>
    Private _sessao As Sessao
    ''' <summary>
    ''' When True, Checa_Dados skips ValidaPIS but still strips and checks the PIS characters.
    ''' </summary>
    Private _naoConsistePis As Boolean
    ''' <summary>
    ''' When True, and the Ponto4 flag is False, a new employee gets a number built by
    ''' GerarNumeroFolhaMultiEmpresa. Either multi-company flag also turns off the TiraZerosEsquerda
    ''' normalization of NFolha.
    ''' </summary>
    Private _usaNroFolhaMultiEmpresa As Boolean
    Private _usaNroFolhaMultiEmpresaPonto4 As Boolean
    ''' <summary>
    ''' Read in New and again at the start of each save's NFolha checks. When True, a new employee's
    ''' number becomes its own ID, and NFolha may be empty or duplicated on input.
    ''' </summary>
    Private _usaNroFolhaAutomatico As Boolean
    ''' <summary>
    ''' Used only as the input to MD5 in EncryptData and DecryptData to derive the Triple DES key,
    ''' so changing it makes previously encrypted strings unreadable.
    ''' </summary>
    Private Const _MINHA_CHAVE As String = "CHAVE_AQUI"


    Private _CadastroViaImportacao As Boolean
    ''' <summary>
    ''' When True, IncluiAlteraFuncionario does not generate a multi-company number for a new record
    ''' and keeps the NFolha supplied by the caller.
    ''' </summary>
    Public Property CadastroViaImportacao As Boolean
        Get
            Return _CadastroViaImportacao
        End Get
        Set(ByVal value As Boolean)
            _CadastroViaImportacao = value
        End Set
    End Property

#End Region

#Region "METODOS PUBLICOS"

    ''' <summary>
    ''' Boolean.TryParse leaves a flag False when the setting is missing or is not "True"/"False",
    ''' so absent settings mean the feature is off.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao)
        _sessao = SessaoAtual
        Boolean.TryParse(_sessao.LerConfig("CONFIG_Desabilita_PIS"), _naoConsistePis)
        Boolean.TryParse(_sessao.LerConfig("CONFIG_NFolha_MultiEmpresa"), _usaNroFolhaMultiEmpresa)
        Boolean.TryParse(_sessao.LerConfig("CONFIG_NFolha_ME_Ponto4"), _usaNroFolhaMultiEmpresaPonto4)
        Boolean.TryParse(_sessao.LerConfig("CONFIG_NFolha_Auto"), _usaNroFolhaAutomatico)
    End Sub

    ''' <summary>
    ''' Updates only the email column. Input flagged by AntiSQLIn is refused before any SQL is
    ''' built.
    ''' </summary>
    Public Function AlteraEmail(ByVal FuncionarioID As Integer, ByVal Email As String) As ResultadoGravacaoFuncionario

        Dim xDB As IDBConnection

        xDB = Cria_Database(_sessao)

        If xDB.AntiSQLIn(Email) Then
            Return ResultadoGravacaoFuncionario.EmailCaracsInvalidos
        End If

        xDB.Inicia_Update("funcionarios")
        xDB.Insere_Where("id", FuncionarioID, TiposCampos.Inteiro, "=")

        ' A blank or whitespace-only address is stored as NULL rather than as an empty string.
        If Email.Trim = "" Then
            xDB.Insere_Campo("email", DBNull.Value, TiposCampos.Texto)
        Else
            xDB.Insere_Campo("email", Email, TiposCampos.Texto)
        End If

        ' Atualiza returns the affected row count here, and 0 means no employee has that ID.
        If xDB.Atualiza = 0 Then
            Return ResultadoGravacaoFuncionario.RegistroNaoEncontrado
        Else
            Return ResultadoGravacaoFuncionario.OK
        End If

    End Function

    ''' <summary>
    ''' Writes the flag regardless of whether any health plan exists.
    ''' RetornaCalculoAutomaticoPlanoSaude applies that condition when the flag is read back.
    ''' </summary>
    Public Function AlteraCalculoAutomaticoPlanoSaude(ByVal FuncionarioID As Integer, ByVal CalcularPlanoSaudeAutomaticamente As Boolean) As ResultadoGravacaoFuncionario

        Dim xDB As IDBConnection

        xDB = Cria_Database(_sessao)

        xDB.Inicia_Update("funcionarios")
        xDB.Insere_Where("id", FuncionarioID, TiposCampos.Inteiro, "=")
        xDB.Insere_Campo("calc_plano_saude_auto", CalcularPlanoSaudeAutomaticamente, TiposCampos.Booleano)

        If xDB.Atualiza = 0 Then
            Return ResultadoGravacaoFuncionario.RegistroNaoEncontrado
        Else
            Return ResultadoGravacaoFuncionario.OK
        End If

    End Function

    ''' <summary>
    ''' Convenience overload that stamps the history row with the logged-in user and the current
    ''' time.
    ''' </summary>
    Public Sub InsereHistorico(ByVal Dados As Funcionarios.stuFuncionario)
        InsereHistorico(Dados, _sessao.DadosUsuario.ID, Now)
    End Sub

    ''' <summary>
    ''' Records only the employment fields (dates, company, department, function, contract, hours,
    ''' salary). RetornaHistorico and RetornaHistoricoData read these rows back.
    ''' </summary>
    Public Sub InsereHistorico(ByVal dados As Funcionarios.stuFuncionario, ByVal usuarioId As Integer, ByVal dataAlteracao As Date)

        Dim xDB As IDBConnection

        xDB = Cria_Database(_sessao)
        xDB.Inicia_Insert("funcionarios_historico")
        xDB.Insere_Campo("funcionario_id", dados.ID, TiposCampos.Inteiro)
        xDB.Insere_Campo("data_alteracao", dataAlteracao, TiposCampos.Data)
        xDB.Insere_Campo("usuario_alteracao_id", usuarioId, TiposCampos.Inteiro)
        xDB.Insere_Campo("admissao", dados.Admissao, TiposCampos.Data)
        xDB.Insere_Campo("demissao", dados.Demissao, TiposCampos.Data)
        xDB.Insere_Campo("empresa_id", dados.EmpresaID, TiposCampos.Inteiro)
        xDB.Insere_Campo("departamento_id", dados.DepartamentoID, TiposCampos.Inteiro)
        xDB.Insere_Campo("funcao_id", dados.FuncaoID, TiposCampos.Inteiro)
        xDB.Insere_Campo("tipo_contrato", CInt(dados.TipoContrato), TiposCampos.Inteiro)
        xDB.Insere_Campo("carga_horaria", dados.CargaHoraria, TiposCampos.Decimal)
        xDB.Insere_Campo("salario", dados.Salario, TiposCampos.Decimal)

        xDB.Atualiza()

    End Sub

    ''' <summary>
    ''' Removes every history row of the employee without any restriction or existence check.
    ''' </summary>
    Public Sub ExcluirHistorico(ByVal funcionarioId As Integer)

        Dim xDB As IDBConnection

        xDB = Cria_Database(_sessao)
        xDB.Inicia_Delete("funcionarios_historico")
        xDB.Insere_Where("funcionario_id", funcionarioId, TiposCampos.Inteiro, "=")

        xDB.Atualiza()

    End Sub


    ''' <summary>
    ''' Because every join is an inner join, a history row whose user, employee, company, department
    ''' or function row is missing is left out. Rows come newest first by history ID.
    ''' </summary>
    Public Function RetornaHistorico(ByVal FuncionarioID As Integer) As DataTable

        Dim consultaSql As Text.StringBuilder
        Dim ferramentasConsultas As Consultas

        consultaSql = New Text.StringBuilder
        ferramentasConsultas = New Consultas(_sessao)

        consultaSql.Append("select f.nome nome_funcionario, e.nome empresa, d.descricao departamento, fu.descricao funcao, ")
        consultaSql.Append("fh.tipo_contrato, fh.salario, fh.carga_horaria, fh.admissao, fh.demissao, u.nome usuario_alteracao, fh.data_alteracao  ")
        consultaSql.Append("from funcionarios_historico fh ")
        consultaSql.Append("inner join usuarios u on u.id = fh.usuario_alteracao_id ")
        consultaSql.Append("inner join funcionarios f on f.id = fh.funcionario_id ")
        consultaSql.Append("inner join empresas e on e.id = fh.empresa_id ")
        consultaSql.Append("inner join departamentos d on d.id = fh.departamento_id ")
        consultaSql.Append("inner join funcoes fu on fu.id = fh.funcao_id ")
        consultaSql.Append("where f.id = ")
        ' FuncionarioID is an Integer, so only digits (and a sign) can enter the SQL text here.
        consultaSql.Append(FuncionarioID.ToString)
        consultaSql.Append(" order by fh.id desc")

        Return ferramentasConsultas.RetornaTabela(consultaSql.ToString, 0, False)

    End Function

    ''' <summary>
    ''' Returns False without querying the employee when no health plan is registered. A missing
    ''' employee or a NULL flag also yields False.
    ''' </summary>
    Public Function RetornaCalculoAutomaticoPlanoSaude(ByVal FuncionarioID As Integer) As Boolean

        Dim xDB As IDBConnection
        Dim xDT As DataTable
        Dim naoExistePlanoSaude As Boolean
        Dim plano As PlanoSaude
        Dim xCalcular As Boolean

        Try

            plano = New PlanoSaude(_sessao)
            naoExistePlanoSaude = Not plano.ExistePlanoSaude

            If naoExistePlanoSaude Then
                Return False
            End If

            xDB = Cria_Database(_sessao)
            xDB.PreparaSelectComando("SELECT calc_plano_saude_auto FROM funcionarios WHERE id = @id", 0)
            xDB.Insere_Parametro("@id", FuncionarioID, TiposCampos.Inteiro)
            xDT = xDB.RetornaSelectComando

            If xDT.Rows.Count = 0 OrElse IsDBNull(xDT.Rows(0).Item("calc_plano_saude_auto")) Then
                xCalcular = False
            Else
                xCalcular = CBool(xDT.Rows(0).Item("calc_plano_saude_auto"))
            End If

            xDT.Dispose()
            Return xCalcular

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Calls the shared save path with the default ID Integer.MinValue, which selects the insert
    ''' branch.
    ''' </summary>
    Public Function IncluirFuncionario(ByVal DadosFuncionario As stuFuncionario) As ResultadoGravacaoFuncionario

        Return IncluiAlteraFuncionario(DadosFuncionario)

    End Function

    ''' <summary>
    ''' Any FuncionarioID of zero or less makes IncluiAlteraFuncionario insert a new record instead
    ''' of updating.
    ''' </summary>
    Public Function AlterarFuncionario(ByVal FuncionarioID As Integer, ByVal DadosFuncionario As stuFuncionario) As ResultadoGravacaoFuncionario

        Return IncluiAlteraFuncionario(DadosFuncionario, FuncionarioID)

    End Function

    ''' <summary>
    ''' Deletion proceeds in stages: restriction and reference checks come first, then the child
    ''' tables, then the employee row, and the photos only if that row existed. A log entry is
    ''' written last.
    ''' </summary>
    Public Function ExcluirFuncionario(ByVal FuncionarioID As Integer) As ResultadoExclusaoFuncionario

        Dim xDB As IDBConnection
        Dim xPasta As String
        Dim arquivo As String
        Dim restricao As RestricoesCadastros

        Try

            restricao = New RestricoesCadastros(_sessao)

            ' When the user is restricted from deleting, this returns OK although nothing is
            ' removed. Callers cannot tell the two apart from the result.
            If restricao.VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Funcionarios, RestricoesCadastros.TiposAcao.Excluir) = True Then
                Return ResultadoExclusaoFuncionario.OK
            End If

            xDB = Cria_Database(_sessao)

            ' User ID 0 is treated as no logged-in user and blocks the deletion before any
            ' reference query.
            If _sessao.DadosUsuario.ID = 0 Then
                Return ResultadoExclusaoFuncionario.UsuarioNaoEncontrado
            Else
                ' An employee set as responsible for any structure cannot be deleted.
                If xDB.TemRegistros("select id from estruturas where responsavel_id = " & FuncionarioID, 1) = True Then
                    Return ResultadoExclusaoFuncionario.RegistrosEmEstruturas
                End If
            End If

            ' Items with no folha_id block the deletion as RegistrosEmLancamentosFuturos. Items
            ' already tied to a payroll are tested next and reported as RegistrosEmFolhas.
            If xDB.TemRegistros("select id from folha_itens where folha_id is null and funcionario_id = " & FuncionarioID, 1) = True Then
                Return ResultadoExclusaoFuncionario.RegistrosEmLancamentosFuturos
            End If

            If xDB.TemRegistros("select id from folha_itens where folha_id is not null and funcionario_id = " & FuncionarioID, 1) = True Then
                Return ResultadoExclusaoFuncionario.RegistrosEmFolhas
            End If

            ' Child rows in history, events, dependents, medical exams and vacations are removed
            ' before the employee row itself.
            xDB.Inicia_Delete("funcionarios_historico")
            xDB.Insere_Where("Funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
            xDB.Atualiza()

            xDB.Inicia_Delete("funcionarios_eventos")
            xDB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
            xDB.Atualiza()

            xDB.Inicia_Delete("funcionarios_dependentes")
            xDB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
            xDB.Atualiza()

            xDB.Inicia_Delete("exames_medicos")
            xDB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
            xDB.Atualiza()

            xDB.Inicia_Delete("funcionarios_ferias")
            xDB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
            xDB.Atualiza()

            xDB.Inicia_Delete("Funcionarios")
            xDB.Insere_Where("id", FuncionarioID, TiposCampos.Inteiro, "=")
            ' No affected row means the ID did not exist. Returning here skips the photo removal
            ' and the log.
            If xDB.Atualiza = 0 Then
                Return ResultadoExclusaoFuncionario.RegistroNaoEncontrado
            End If

            'Excluir foto do banco de dados
            If _sessao.LerConfig("SalvarImagensNoBancoDeDados") = "True" Then

                xDB.Inicia_Delete("arquivo_fotos")
                ' Matches keys that start with the ID and a hyphen. For ID 5 the pattern is "5-%",
                ' which matches "5-1" but not "15-1".
                xDB.Insere_Where("chave", FuncionarioID & "-%", TiposCampos.Texto, " LIKE ")
                xDB.Atualiza()

            Else

                'Excluir foto do disco
                xPasta = _sessao.LerConfig("PastaFotos")

                ' Same fallback as SalvaFoto: with no PastaFotos setting, the application's fotos
                ' folder is used.
                If xPasta = "" Then
                    CriaDiretorioFotos(_sessao)
                    xPasta = _sessao.CaminhoApp & "fotos\"
                End If

                ' The "<id>-*.jpg" mask removes every photo type of this employee. For ID 5 it
                ' matches 5-1.jpg and 5-2.jpg but not 15-1.jpg.
                For Each arquivo In My.Computer.FileSystem.GetFiles(xPasta, FileIO.SearchOption.SearchTopLevelOnly, FuncionarioID & "-*.jpg")
                    File.Delete(arquivo)
                Next
            End If

            GeraLog(_sessao, TiposLogs.ExclusaoFuncionario, "ID " & FuncionarioID)
            Return ResultadoExclusaoFuncionario.OK

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Looks up by payroll number. Input flagged by AntiSQLIn returns False instead of throwing. If
    ''' several rows share the number, only the first one returned is loaded.
    ''' </summary>
    Public Function LocalizarFuncionario(ByVal NFolha As String, ByRef DadosFuncionario As stuFuncionario) As Boolean

        Dim xDB As IDBConnection
        Dim xDT As DataTable
        Dim xEncontrado As Boolean

        Try

            xDB = Cria_Database(_sessao)

            If xDB.AntiSQLIn(NFolha) Then
                Return False
            End If

            ' Applies the same normalization as IncluiAlteraFuncionario so the search value
            ' matches how the number was stored.
            If _usaNroFolhaMultiEmpresa = False And _usaNroFolhaMultiEmpresaPonto4 = False Then
                NFolha = TiraZerosEsquerda(NFolha)
            End If

            xDB.PreparaSelectComando("SELECT * FROM Funcionarios WHERE N_Folha = @n_folha", 0)
            xDB.Insere_Parametro("@n_folha", NFolha, TiposCampos.Texto)
            xDT = xDB.RetornaSelectComando

            If xDT.Rows.Count = 0 Then
                xEncontrado = False
            Else
                LoadData(xDT, DadosFuncionario)
                xEncontrado = True
                xDT.Dispose()
            End If

            Return xEncontrado

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 when the value is rejected by AntiSQLIn or no row matches. When several rows
    ''' match, the first row's ID is returned.
    ''' </summary>
    Public Function RetornaID(ByVal Campo As CamposPesquisa, ByVal Valor As String) As Integer

        Dim xDB As IDBConnection
        Dim xDT As DataTable
        Dim xID As Integer
        Dim SQL As New Text.StringBuilder

        Try

            xID = 0

            xDB = Cria_Database(_sessao)

            If xDB.AntiSQLIn(Valor) Then
                Return 0
            End If

            ' Only NPis and NFolha are normalized, and NFolha only when neither multi-company flag
            ' is on. This mirrors how Checa_Dados and IncluiAlteraFuncionario store these columns.
            If Campo <> CamposPesquisa.RG And Campo <> CamposPesquisa.CPF And Campo <> CamposPesquisa.Nome Then
                If Campo = CamposPesquisa.NFolha Then
                    If _usaNroFolhaMultiEmpresa = False And _usaNroFolhaMultiEmpresaPonto4 = False Then
                        Valor = TiraZerosEsquerda(Valor)
                    End If
                Else
                    Valor = TiraZerosEsquerda(Valor)
                End If
            End If

            SQL.Append("SELECT ID FROM Funcionarios WHERE ")

            ' The column name comes from the enum, while the searched value always travels as the
            ' @valor parameter.
            Select Case Campo
                Case CamposPesquisa.NPis
                    SQL.Append("n_pis")
                Case CamposPesquisa.NFolha
                    SQL.Append("n_folha")
                Case CamposPesquisa.RG
                    SQL.Append("rg")
                Case CamposPesquisa.CPF
                    SQL.Append("cpf")
                Case CamposPesquisa.Nome
                    SQL.Append("nome")
            End Select

            SQL.Append(" = @valor")

            xDB.PreparaSelectComando(SQL.ToString, 0)
            xDB.Insere_Parametro("@valor", Valor, TiposCampos.Texto)
            xDT = xDB.RetornaSelectComando
            If xDT.Rows.Count <> 0 Then
                xID = CInt(xDT.Rows(0).Item(0))
            End If

            xDT.Dispose()
            Return xID

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string when no employee has the ID.
    ''' </summary>
    Public Function RetornaNome(ByVal FuncionarioID As Integer) As String

        Dim xDB As IDBConnection
        Dim xDT As DataTable
        Dim xNome As String

        Try

            xNome = ""

            xDB = Cria_Database(_sessao)

            xDB.PreparaSelectComando("SELECT nome FROM Funcionarios WHERE id = @id", 0)

            xDB.Insere_Parametro("@id", FuncionarioID, TiposCampos.Texto)
            xDT = xDB.RetornaSelectComando

            If xDT.Rows.Count <> 0 Then
                xNome = CStr(xDT.Rows(0).Item(0))
            End If

            xDT.Dispose()
            Return xNome

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns Date's default value (Date.MinValue) when the employee is missing or has no birth
    ''' date, so callers must test for it.
    ''' </summary>
    Public Function RetornaNascimento(ByVal FuncionarioID As Integer) As Date

        Dim xDB As IDBConnection
        Dim xDT As DataTable
        Dim xDtNasc As Date

        Try

            xDB = Cria_Database(_sessao)

            xDT = xDB.RetornaTabela("SELECT nascimento FROM funcionarios WHERE id = " & FuncionarioID, 0)

            If xDT.Rows.Count > 0 Then
                If Not IsDBNull(xDT.Rows(0).Item("nascimento")) Then
                    xDtNasc = CDate(xDT.Rows(0).Item("nascimento"))
                End If
            End If

            xDT.Dispose()

            Return xDtNasc

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Looks up by primary key. When the row is missing, DadosFuncionario is left unchanged and the
    ''' result is False.
    ''' </summary>
    Public Function LocalizarFuncionario(ByVal FuncionarioID As Integer, ByRef DadosFuncionario As stuFuncionario) As Boolean
        Dim xDB As IDBConnection
        Dim xDT As DataTable
        Dim xEncontrado As Boolean

        Try

            xDB = Cria_Database(_sessao)

            xDT = xDB.RetornaTabela("SELECT * FROM Funcionarios WHERE ID = " & FuncionarioID, 0)

            If xDT.Rows.Count = 0 Then
                xEncontrado = False
            Else
                LoadData(xDT, DadosFuncionario)
                xEncontrado = True
                xDT.Dispose()
            End If

            Return xEncontrado

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Builds "&lt;folder&gt;\&lt;employee&gt;-&lt;type&gt;.jpg", for example "...\12-3.jpg" for
    ''' employee 12 and type 3. The string is used as a file path on disk or as the key in database
    ''' mode. Errors are passed to GravaErro and not rethrown.
    ''' </summary>
    Public Sub SalvaFoto(ByVal IDFuncionario As Integer, ByVal IDTipoFoto As Integer, ByVal Foto As Image)

        Dim xPasta As String
        Dim xSalvaBD As Boolean

        xSalvaBD = False

        ' Only the exact string "True" turns on database storage; any other value keeps photos on
        ' disk.
        If _sessao.LerConfig("SalvarImagensNoBancoDeDados") = "True" Then
            xSalvaBD = True
        End If

        xPasta = _sessao.LerConfig("PastaFotos")

        ' With no configured folder, the application's fotos folder is used, and it is created
        ' only when photos go to disk.
        If xPasta = "" Then
            CriaDiretorioFotos(_sessao)
            xPasta = _sessao.CaminhoApp & "fotos\"

            If xSalvaBD = False Then
                If Not Directory.Exists(_sessao.CaminhoApp & "fotos") Then
                    Directory.CreateDirectory(_sessao.CaminhoApp & "fotos")
                End If
            End If

        End If

        ' Guarantees a separator before the file name whether or not the configured folder ends
        ' with one.
        If Not xPasta.EndsWith("\") Then
            xPasta = xPasta & "\"
        End If

        xPasta = xPasta & IDFuncionario & "-" & IDTipoFoto & ".jpg"

        Try

            If xSalvaBD = True Then

                IncluirImagemBD(_sessao, xPasta, Foto, Nothing)

            Else

                ' The old file is deleted first, so passing Nothing for Foto removes the
                ' employee's photo of that type.
                If File.Exists(xPasta) Then
                    File.Delete(xPasta)
                End If

                If Not IsNothing(Foto) Then
                    ' Saved through a stream: under Mono, GDI+ takes the path as given and does not
                    ' map the backslashes the way file streams do with MONO_IOMAP.
                    Using arquivoFoto As FileStream = File.Create(xPasta)
                        Foto.Save(arquivoFoto, Imaging.ImageFormat.Jpeg)
                    End Using
                End If

            End If

        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds exactly the same path or key as SalvaFoto. Both must stay in sync or saved photos
    ''' are not found again.
    ''' </summary>
    Public Function AbreFoto(ByVal IDFuncionario As Integer, ByVal IDTipoFoto As Integer) As Image

        Dim xPasta As String
        Dim xSalvaBD As Boolean

        xSalvaBD = False

        If _sessao.LerConfig("SalvarImagensNoBancoDeDados") = "True" Then
            xSalvaBD = True
        End If

        xPasta = _sessao.LerConfig("PastaFotos")

        ' In database mode the folder is not created, but the fallback path is still built because
        ' it is part of the lookup key.
        If xPasta = "" Then
            If xSalvaBD = False Then
                CriaDiretorioFotos(_sessao)
            End If

            xPasta = _sessao.CaminhoApp & "fotos\"

        End If

        If Not xPasta.EndsWith("\") Then
            xPasta = xPasta & "\"
        End If

        xPasta = xPasta & IDFuncionario & "-" & IDTipoFoto & ".jpg"

        If xSalvaBD = True Then
            Return RetornaImagemBD(_sessao, xPasta)
        Else
            Return AbrirImagem(xPasta)
        End If

    End Function

    ''' <summary>
    ''' Returns the highest employee ID. SQL Server uses the connection's RetornaUltimoID, and other
    ''' databases take the first row of a descending ID query. An empty table yields 0.
    ''' </summary>
    Public Function RetornaUltimoID() As Integer

        Dim xDB As IDBConnection
        Dim xDT As DataTable
        Dim xID As Integer

        Try

            xDB = Cria_Database(_sessao)

            'Se estiver utilizando o SQL Server refaz a consulta para retornar o ultimo id
            If _sessao.TipoBancoDeDados = TiposBancoDeDados.SQLServer Then

                xID = xDB.RetornaUltimoID("Funcionarios", "id")

            Else

                xDT = xDB.RetornaTabela("SELECT id FROM Funcionarios order by id desc", 1)

                If xDT.Rows.Count <> 0 Then
                    xID = CType(xDT.Rows(0).Item(0), Integer)
                End If

                xDT.Dispose()

            End If

            Return xID

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the history row as it stood before Data. The comparison is strict, so a change
    ''' stamped exactly at Data is excluded. Nothing is returned when no earlier row exists.
    ''' </summary>
    Public Function RetornaHistoricoData(ByVal FuncionarioID As Integer, ByVal Data As Date) As DataRow

        Dim SQL As New Text.StringBuilder
        Dim fe As Consultas = New Consultas(_sessao)
        Dim xDT As New DataTable

        SQL.Append("select f.n_folha, f.nome nome, e.nome empresa, e.cnpj, fu.descricao funcao, ")
        SQL.Append("fh.salario as salario_base, fh.tipo_contrato, fh.carga_horaria, fh.admissao ")
        SQL.Append("from funcionarios_historico fh ")
        SQL.Append("inner join funcionarios f on f.id = fh.funcionario_id ")
        SQL.Append("inner join empresas e on e.id = fh.empresa_id ")
        SQL.Append("inner join funcoes fu on fu.id = fh.funcao_id ")
        SQL.Append("where f.id = ")
        SQL.Append(FuncionarioID.ToString)
        SQL.Append(" and fh.data_alteracao < ")
        SQL.Append(fe.DataSQL(Data))
        ' Ordering by history ID means the most recently inserted qualifying row wins, not
        ' necessarily the one with the latest data_alteracao.
        SQL.Append(" order by fh.id desc")

        xDT = fe.RetornaTabela(SQL.ToString, 1, False)

        If xDT.Rows.Count > 0 Then
            Return xDT.Rows(0)
        Else
            Return Nothing
        End If

    End Function

#End Region

#Region "METODOS PRIVADOS"

    ''' <summary>
    ''' Shared insert/update path. An ID of zero or less means insert and a positive ID means
    ''' update. The result is OK or the first reason the save was refused.
    ''' </summary>
    Private Function IncluiAlteraFuncionario(ByVal DadosFuncionario As stuFuncionario, Optional ByVal FuncionarioID As Integer = Integer.MinValue) As ResultadoGravacaoFuncionario

        Dim xRetorno As ResultadoGravacaoFuncionario
        Dim xResult As ResultadoGravacaoFuncionario
        Dim xDB As IDBConnection
        Dim xDadosAtuais As New stuFuncionario
        Dim xIncluirHistorico As Boolean
        Dim restricao As RestricoesCadastros
        Dim acao As RestricoesCadastros.TiposAcao

        'VERIFICA RESTRICOES
        If FuncionarioID <= 0 Then
            acao = RestricoesCadastros.TiposAcao.Incluir
        Else
            ' Loads the stored values before anything is written so that the history comparison
            ' further down sees the old data.
            LocalizarFuncionario(FuncionarioID, xDadosAtuais)
            xDadosAtuais.ID = FuncionarioID
            acao = RestricoesCadastros.TiposAcao.Alterar
        End If

        restricao = New RestricoesCadastros(_sessao)

        ' A restricted user gets OK back with nothing saved, the same convention as
        ' ExcluirFuncionario.
        If restricao.VerificaRestricaoCadastro(_sessao.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Funcionarios, acao) = True Then
            Return ResultadoGravacaoFuncionario.OK
        End If

        xDB = Cria_Database(_sessao)

        ' Checa_Dados takes the record ByRef, so the trimmed Nome and the normalized NPis are what
        ' gets stored.
        xResult = Checa_Dados(DadosFuncionario, xDB)
        If xResult <> ResultadoGravacaoFuncionario.OK Then
            Return xResult
        End If

        If _usaNroFolhaMultiEmpresa = False And _usaNroFolhaMultiEmpresaPonto4 = False Then
            DadosFuncionario.NFolha = TiraZerosEsquerda(DadosFuncionario.NFolha)
        End If

        ' On update the record's own ID is excluded from the uniqueness queries. For ID 42 the
        ' text " and id <> 42" is appended, so an unchanged RG does not collide with itself.
        Dim noId As String = String.Empty
        If FuncionarioID > 0 Then
            noId = " and id <> " & FuncionarioID
        End If

        ' RG uniqueness is checked across all companies and only when an RG is given.
        If DadosFuncionario.RG <> "" Then
            xDB.PreparaSelectComando("SELECT ID FROM Funcionarios WHERE rg = @rg" & noId, 0)
            xDB.Insere_Parametro("@rg", DadosFuncionario.RG, TiposCampos.Texto)
            If xDB.RetornaSelectComando.Rows.Count > 0 Then
                Return ResultadoGravacaoFuncionario.RGJaExistente
            End If
        End If


        ' The flag is re-read here so a configuration change takes effect on the next save without
        ' a new instance. Checa_Dados above ran with the value held before this read.
        Boolean.TryParse(_sessao.LerConfig("CONFIG_NFolha_Auto"), _usaNroFolhaAutomatico)

        ' With automatic numbering the number is replaced after the insert, so no uniqueness check
        ' is done on the typed value.
        If DadosFuncionario.NFolha <> "" AndAlso _usaNroFolhaAutomatico = False Then
            xDB.PreparaSelectComando("SELECT ID FROM Funcionarios WHERE n_folha = @n_folha" & noId, 0)
            xDB.Insere_Parametro("@n_folha", DadosFuncionario.NFolha, TiposCampos.Texto)
            If xDB.RetornaSelectComando.Rows.Count > 0 Then
                Return ResultadoGravacaoFuncionario.NFolhaJaExistente
            End If
        End If

        ' PIS must be unique only within the same company, and the check is skipped when the PIS
        ' is empty or begins with a lowercase "d".
        If Not String.IsNullOrEmpty(DadosFuncionario.NPis) AndAlso Not DadosFuncionario.NPis.StartsWith("d") Then
            xDB.PreparaSelectComando("SELECT ID FROM Funcionarios WHERE n_pis = @n_pis AND empresa_id = " & DadosFuncionario.EmpresaID.ToString & noId, 0)
            xDB.Insere_Parametro("@n_pis", DadosFuncionario.NPis, TiposCampos.Texto)
            If xDB.RetornaSelectComando.Rows.Count > 0 Then
                Return ResultadoGravacaoFuncionario.NPisJaExistente
            End If
        End If

        ' An update stamps alteracao_usu_id/alteracao_data, and an insert stamps
        ' criacao_usu_id/criacao_data. The field list that follows is shared by both commands.
        If FuncionarioID > 0 Then

            xDB.Inicia_Update("Funcionarios")
            xDB.Insere_Where("id", FuncionarioID, TiposCampos.Inteiro, "=")
            xDB.Insere_Campo("alteracao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            xDB.Insere_Campo("alteracao_data", Now, TiposCampos.Data)

        Else

            xDB.Inicia_Insert("Funcionarios")
            xDB.Insere_Campo("criacao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            xDB.Insere_Campo("criacao_data", Now, TiposCampos.Data)

        End If

        xDB.Insere_Campo("n_folha", DadosFuncionario.NFolha, TiposCampos.Texto)
        xDB.Insere_Campo("n_pis", DadosFuncionario.NPis, TiposCampos.Texto)
        xDB.Insere_Campo("nome", DadosFuncionario.Nome, TiposCampos.Texto)
        xDB.Insere_Campo("ctps", DadosFuncionario.CTPS, TiposCampos.Texto)
        xDB.Insere_Campo("empresa_id", DadosFuncionario.EmpresaID, TiposCampos.Inteiro)
        xDB.Insere_Campo("funcao_id", DadosFuncionario.FuncaoID, TiposCampos.Inteiro)
        xDB.Insere_Campo("departamento_id", DadosFuncionario.DepartamentoID, TiposCampos.Inteiro)

        xDB.Insere_Campo("admissao", DadosFuncionario.Admissao, TiposCampos.Data)

        ' Date.MinValue, the value of a new or unset Date, is the marker for no dismissal and
        ' becomes NULL.
        If DadosFuncionario.Demissao.Equals(DateTime.MinValue) Then
            xDB.Insere_Campo("demissao", DBNull.Value, TiposCampos.Data)
        Else
            xDB.Insere_Campo("demissao", DadosFuncionario.Demissao, TiposCampos.Data)
        End If


        ' Enum values are stored as their Byte codes, and LoadData casts them back with CByte.
        xDB.Insere_Campo("tipo_contrato", CByte(DadosFuncionario.TipoContrato), TiposCampos.Inteiro)
        xDB.Insere_Campo("carga_horaria", DadosFuncionario.CargaHoraria, TiposCampos.Decimal)
        xDB.Insere_Campo("salario", DadosFuncionario.Salario, TiposCampos.Decimal)
        xDB.Insere_Campo("especie_pagto", CByte(DadosFuncionario.EspeciePagto), TiposCampos.Inteiro)

        If DadosFuncionario.EspeciePagto = TipoFormaPagto.TranferenciaBancaria AndAlso DadosFuncionario.ContaEmpresa <> 0 Then
            xDB.Insere_Campo("conta_empresa_id", DadosFuncionario.ContaEmpresa, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("conta_empresa_id", DBNull.Value, TiposCampos.Inteiro)
        End If

        If DadosFuncionario.BancoID > 0 Then
            xDB.Insere_Campo("banco_id", DadosFuncionario.BancoID, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("banco_id", DBNull.Value, TiposCampos.Inteiro)
        End If

        xDB.Insere_Campo("agencia", DadosFuncionario.Agencia, TiposCampos.Texto)
        xDB.Insere_Campo("agencia_digito", DadosFuncionario.AgenciaDigito, TiposCampos.Texto)
        xDB.Insere_Campo("n_conta_corrente", DadosFuncionario.ContaCorrenteNumero, TiposCampos.Texto)
        xDB.Insere_Campo("conta_corrente_digito", DadosFuncionario.ContaCorrenteDigito, TiposCampos.Texto)
        xDB.Insere_Campo("obs", DadosFuncionario.Obs, TiposCampos.Texto)

        If DadosFuncionario.EstruturaID > 0 Then
            xDB.Insere_Campo("estrutura_id", DadosFuncionario.EstruturaID, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("estrutura_id", DBNull.Value, TiposCampos.Inteiro)
        End If

        xDB.Insere_Campo("endereco", DadosFuncionario.Endereco, TiposCampos.Texto)
        xDB.Insere_Campo("bairro", DadosFuncionario.Bairro, TiposCampos.Texto)
        xDB.Insere_Campo("cidade", DadosFuncionario.Cidade, TiposCampos.Texto)
        xDB.Insere_Campo("cep", DadosFuncionario.Cep, TiposCampos.Texto)
        xDB.Insere_Campo("UF", DadosFuncionario.UF, TiposCampos.Texto)
        xDB.Insere_Campo("pais", DadosFuncionario.Pais, TiposCampos.Texto)
        xDB.Insere_Campo("telefone", DadosFuncionario.Telefone, TiposCampos.Texto)
        xDB.Insere_Campo("celular", DadosFuncionario.Celular, TiposCampos.Texto)
        xDB.Insere_Campo("cpf", DadosFuncionario.CPF, TiposCampos.Texto)
        xDB.Insere_Campo("nascimento", DadosFuncionario.Nascimento, TiposCampos.Data)
        xDB.Insere_Campo("email", DadosFuncionario.EMail, TiposCampos.Texto)
        xDB.Insere_Campo("nome_pai", DadosFuncionario.NomePai, TiposCampos.Texto)
        xDB.Insere_Campo("nome_mae", DadosFuncionario.NomeMae, TiposCampos.Texto)
        xDB.Insere_Campo("ramal", DadosFuncionario.Ramal, TiposCampos.Texto)
        xDB.Insere_Campo("rg", DadosFuncionario.RG, TiposCampos.Texto)
        xDB.Insere_Campo("rg_exped", DadosFuncionario.RGExped, TiposCampos.Data)
        xDB.Insere_Campo("rg_ssp", DadosFuncionario.RGSSP, TiposCampos.Texto)
        xDB.Insere_Campo("naturalidade", DadosFuncionario.Naturalidade, TiposCampos.Texto)
        xDB.Insere_Campo("estado_civil", CByte(DadosFuncionario.EstadoCivil), TiposCampos.Inteiro)
        xDB.Insere_Campo("sexo_masculino", DadosFuncionario.SexoMasculino, TiposCampos.Booleano)

        If DadosFuncionario.Filtro1ID = 0 Then
            xDB.Insere_Campo("filtro1_id", DBNull.Value, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("filtro1_id", DadosFuncionario.Filtro1ID, TiposCampos.Inteiro)
        End If

        If DadosFuncionario.Filtro2ID = 0 Then
            xDB.Insere_Campo("filtro2_id", DBNull.Value, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("filtro2_id", DadosFuncionario.Filtro2ID, TiposCampos.Inteiro)
        End If

        If DadosFuncionario.Filtro3ID = 0 Then
            xDB.Insere_Campo("filtro3_id", DBNull.Value, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("filtro3_id", DadosFuncionario.Filtro3ID, TiposCampos.Inteiro)
        End If

        If DadosFuncionario.Filtro4ID = 0 Then
            xDB.Insere_Campo("filtro4_id", DBNull.Value, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("filtro4_id", DadosFuncionario.Filtro4ID, TiposCampos.Inteiro)
        End If

        If DadosFuncionario.Filtro5ID = 0 Then
            xDB.Insere_Campo("filtro5_id", DBNull.Value, TiposCampos.Inteiro)
        Else
            xDB.Insere_Campo("filtro5_id", DadosFuncionario.Filtro5ID, TiposCampos.Inteiro)
        End If

        xDB.Insere_Campo("invisivel", DadosFuncionario.Invisivel, TiposCampos.Booleano)

        ' Runs the insert or update built above. Everything after this point assumes the row
        ' exists.
        xDB.Atualiza()

        If FuncionarioID <= 0 Then
            ' The new ID is obtained by asking for the highest ID after the insert.
            DadosFuncionario.ID = RetornaUltimoID()

            ' Automatic numbering makes the number equal the new ID. Any employee already holding
            ' that number first has it cleared through AlterarNumeroFolha. For example, new ID 57
            ' clears an older employee whose n_folha is "57".
            If _usaNroFolhaAutomatico Then
                DadosFuncionario.NFolha = DadosFuncionario.ID.ToString()
                Using funcionarioMesmoNumero As DataTable = xDB.RetornaTabela("SELECT id FROM funcionarios WHERE n_folha = '" & DadosFuncionario.NFolha & "'", 0)
                    For Each funcionarioComNumeroGerado As DataRow In funcionarioMesmoNumero.Rows
                        AlterarNumeroFolha(CInt(funcionarioComNumeroGerado("id")), String.Empty)
                    Next
                End Using
                xDB.Inicia_Update("funcionarios")
                xDB.Insere_Where("id", DadosFuncionario.ID, TiposCampos.Inteiro, "=")
                xDB.Insere_Campo("n_folha", DadosFuncionario.NFolha, TiposCampos.Texto)
                xDB.Atualiza()
            ElseIf CadastroViaImportacao = False AndAlso _usaNroFolhaMultiEmpresa AndAlso _usaNroFolhaMultiEmpresaPonto4 = False Then
                DadosFuncionario.NFolha = GerarNumeroFolhaMultiEmpresa(DadosFuncionario.ID.ToString, DadosFuncionario.EmpresaID)
                If TestaNumeroJaExiste(xDB, DadosFuncionario.NFolha) = False Then
                    xDB.Inicia_Update("funcionarios")
                    xDB.Insere_Where("id", DadosFuncionario.ID, TiposCampos.Inteiro, "=")
                    xDB.Insere_Campo("n_folha", DadosFuncionario.NFolha, TiposCampos.Texto)
                    xDB.Atualiza()
                End If
            End If
        End If

        ' A new employee always gets a first history row. An update gets one only when one of the
        ' compared employment fields changed.
        xIncluirHistorico = FuncionarioID <= 0
        xRetorno = ResultadoGravacaoFuncionario.OK

        If FuncionarioID <= 0 Then

            ' Only new employees receive the default events.
            IncluiEventosPadroes(DadosFuncionario.ID)

        Else

            DadosFuncionario.ID = FuncionarioID

            If Not xDadosAtuais.Admissao.Equals(DadosFuncionario.Admissao) Then
                xIncluirHistorico = True
            End If

            If Not xDadosAtuais.Demissao.Equals(DadosFuncionario.Demissao) Then
                xIncluirHistorico = True
            End If

            If Not xDadosAtuais.CargaHoraria.Equals(DadosFuncionario.CargaHoraria) Then
                xIncluirHistorico = True
            End If

            If xDadosAtuais.DepartamentoID <> DadosFuncionario.DepartamentoID Then
                xIncluirHistorico = True
            End If

            If xDadosAtuais.EmpresaID <> DadosFuncionario.EmpresaID Then
                xIncluirHistorico = True
            End If

            If xDadosAtuais.FuncaoID <> DadosFuncionario.FuncaoID Then
                xIncluirHistorico = True
            End If

            If xDadosAtuais.Salario <> DadosFuncionario.Salario Then
                xIncluirHistorico = True
            End If

            If xDadosAtuais.TipoContrato <> DadosFuncionario.TipoContrato Then
                xIncluirHistorico = True
            End If

        End If

        ' The history snapshot is taken from the data just saved, stamped with the current user
        ' and time.
        If xIncluirHistorico Then
            InsereHistorico(DadosFuncionario)
        End If

        If FuncionarioID <= 0 Then
            GeraLog(_sessao, TiposLogs.InclusaoFuncionario, "ID " & DadosFuncionario.ID)
        Else
            GeraLog(_sessao, TiposLogs.AlteracaoFuncionario, "ID " & DadosFuncionario.ID)
        End If

        Return xRetorno

    End Function

    ''' <summary>
    ''' Builds the company ID as at least two digits followed by the number padded with zeros to
    ''' twenty characters. For company 3 and ID "57" the result is "03" followed by eighteen zeros
    ''' and "57". Numbers longer than twenty characters first lose their first two characters, and
    ''' spaces become zeros.
    ''' </summary>
    Private Function GerarNumeroFolhaMultiEmpresa(ByVal NumeroFolha As String, ByVal EmpresaId As Integer) As String
        If NumeroFolha.Length > 20 Then
            NumeroFolha = NumeroFolha.Substring(2)
        End If

        Return EmpresaId.ToString("00") & NumeroFolha.Replace(" "c, "0"c).PadLeft(20, "0"c)
    End Function

    ''' <summary>
    ''' Sets or clears one employee's payroll number. An empty number skips the duplicate check,
    ''' which is how IncluiAlteraFuncionario frees a number taken over by a new employee.
    ''' </summary>
    Private Function AlterarNumeroFolha(ByVal FuncionarioId As Integer, ByVal NovoNumero As String) As ResultadoGravacaoFuncionario
        Try
            NovoNumero = TiraZerosEsquerda(NovoNumero)

            Dim xDB As IDBConnection = Cria_Database(_sessao)

            If xDB.AntiSQLIn(NovoNumero) Then
                Return ResultadoGravacaoFuncionario.NFolhaCaracsInvalidos
            End If

            ' Confirms the employee exists before checking duplicates, so a missing ID reports
            ' RegistroNaoEncontrado even when the number is also taken.
            Dim existeFuncionario As Boolean = xDB.TemRegistros("SELECT id FROM funcionarios WHERE id = " & FuncionarioId, 0)

            If existeFuncionario = False Then
                Return ResultadoGravacaoFuncionario.RegistroNaoEncontrado
            End If

            Dim existeNumero As Boolean = False
            If NovoNumero <> String.Empty Then
                xDB.PreparaSelectComando("SELECT id FROM funcionarios WHERE id <> " & FuncionarioId & " AND n_folha = @n_folha", 0)
                xDB.Insere_Parametro("@n_folha", NovoNumero, TiposCampos.Texto)
                existeNumero = xDB.RetornaSelectComando.Rows.Count > 0
            End If

            If existeNumero Then
                Return ResultadoGravacaoFuncionario.NFolhaJaExistente
            End If

            xDB.Inicia_Update("funcionarios")
            xDB.Insere_Campo("n_folha", NovoNumero, TiposCampos.Texto)
            xDB.Insere_Campo("alteracao_usu_id", _sessao.DadosUsuario.ID, TiposCampos.Inteiro)
            xDB.Insere_Campo("alteracao_data", Now, TiposCampos.Data)
            xDB.Insere_Where("id", FuncionarioId, TiposCampos.Inteiro, "=")
            xDB.Atualiza()

            GeraLog(_sessao, TiposLogs.AlteracaoFuncionario, "ID " & FuncionarioId)

            Return ResultadoGravacaoFuncionario.OK
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Attaches every event marked incluir_auto, in ordem order, to the new employee. One record is
    ''' reused and only EventoID changes between inserts.
    ''' </summary>
    Private Sub IncluiEventosPadroes(ByVal FuncionarioID As Integer)

        Dim SQL As New Consultas(_sessao)
        Dim xFE As New FuncionariosEventos(_sessao)
        Dim xFuncionarioEvento As New FuncionariosEventos.stFuncionariosEventos

        xFuncionarioEvento.FuncionarioID = FuncionarioID
        xFuncionarioEvento.Lancamento = FuncionariosEventos.TipoFuncionarioEventoLancamento.PreenchidoFolhaPagamento
        ' Nothing leaves Valor and Dia at their type defaults, so the amount is filled in on the
        ' payroll, as the PreenchidoFolhaPagamento launch type indicates.
        xFuncionarioEvento.Valor = Nothing
        xFuncionarioEvento.Dia = Nothing

        Using xDT As DataTable = SQL.RetornaTabela("select id from eventos where incluir_auto = " & SQL.BooleanSQL(True) & " order by ordem", 0, False)
            For Each xDR As DataRow In xDT.Rows
                xFuncionarioEvento.EventoID = CInt(xDR("id"))
                xFE.IncluirFuncionariosEventos(xFuncionarioEvento)
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Reads only the first row. id, nome, admissao, tipo_contrato, carga_horaria, salario,
    ''' especie_pagto and invisivel are converted without a DBNull test, so a NULL there throws. For
    ''' other NULL columns the struct keeps its previous value.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As DataTable, ByRef Data As stuFuncionario)

        With xDT

            Data.ID = CInt(.Rows(0).Item("id"))

            ' n_pis and n_folha become empty strings when NULL. Other text fields stay as they
            ' were, which is Nothing for a new struct.
            If Not .Rows(0).Item("n_pis") Is DBNull.Value Then
                Data.NPis = .Rows(0).Item("n_pis").ToString
            Else
                Data.NPis = ""
            End If
            If Not IsDBNull(.Rows(0).Item("n_folha")) Then
                Data.NFolha = CStr(.Rows(0).Item("n_folha"))
            Else
                Data.NFolha = ""
            End If
            If Not IsDBNull(.Rows(0).Item("n_folha")) Then
                Data.NFolha = CStr(.Rows(0).Item("n_folha"))
            Else
                Data.NFolha = ""
            End If

            Data.Nome = CStr(.Rows(0).Item("nome"))
            If Not IsDBNull(.Rows(0).Item("ctps")) Then
                Data.CTPS = CStr(.Rows(0).Item("ctps"))
            End If
            If Not IsDBNull(.Rows(0).Item("empresa_id")) Then
                Data.EmpresaID = CInt(.Rows(0).Item("empresa_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("funcao_id")) Then
                Data.FuncaoID = CInt(.Rows(0).Item("funcao_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("departamento_id")) Then
                Data.DepartamentoID = CInt(.Rows(0).Item("departamento_id"))
            End If

            Data.Admissao = CDate(.Rows(0).Item("admissao"))

            If Not IsDBNull(.Rows(0).Item("demissao")) Then
                Data.Demissao = CDate(.Rows(0).Item("demissao"))
            End If

            If Not IsDBNull(.Rows(0).Item("rg")) Then
                Data.RG = CStr(.Rows(0).Item("rg"))
            End If
            Data.TipoContrato = CByte(.Rows(0).Item("tipo_contrato"))
            Data.CargaHoraria = CDbl(.Rows(0).Item("carga_horaria"))
            Data.Salario = CDbl(.Rows(0).Item("salario"))
            Data.EspeciePagto = CByte(.Rows(0).Item("especie_pagto"))

            If Not IsDBNull(.Rows(0).Item("conta_empresa_id")) Then
                Data.ContaEmpresa = CInt(.Rows(0).Item("conta_empresa_id"))
            End If

            If Not IsDBNull(.Rows(0).Item("banco_id")) Then
                Data.BancoID = CInt(.Rows(0).Item("banco_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("agencia")) Then
                Data.Agencia = CStr(.Rows(0).Item("agencia"))
            End If
            If Not IsDBNull(.Rows(0).Item("agencia_digito")) Then
                Data.AgenciaDigito = CStr(.Rows(0).Item("agencia_digito"))
            End If
            If Not IsDBNull(.Rows(0).Item("n_conta_corrente")) Then
                Data.ContaCorrenteNumero = CStr(.Rows(0).Item("n_conta_corrente"))
            End If
            If Not IsDBNull(.Rows(0).Item("conta_corrente_digito")) Then
                Data.ContaCorrenteDigito = CStr(.Rows(0).Item("conta_corrente_digito"))
            End If
            If Not IsDBNull(.Rows(0).Item("obs")) Then
                Data.Obs = CStr(.Rows(0).Item("obs"))
            End If

            If Not IsDBNull(.Rows(0).Item("estrutura_id")) Then
                Data.EstruturaID = CInt(.Rows(0).Item("estrutura_id"))
            End If

            If Not IsDBNull(.Rows(0).Item("endereco")) Then
                Data.Endereco = CStr(.Rows(0).Item("endereco"))
            End If
            If Not IsDBNull(.Rows(0).Item("bairro")) Then
                Data.Bairro = CStr(.Rows(0).Item("bairro"))
            End If
            If Not IsDBNull(.Rows(0).Item("cidade")) Then
                Data.Cidade = CStr(.Rows(0).Item("cidade"))
            End If
            If Not IsDBNull(.Rows(0).Item("cep")) Then
                Data.Cep = CStr(.Rows(0).Item("cep"))
            End If
            If Not IsDBNull(.Rows(0).Item("uf")) Then
                Data.UF = CStr(.Rows(0).Item("uf"))
            End If
            If Not IsDBNull(.Rows(0).Item("pais")) Then
                Data.Pais = CStr(.Rows(0).Item("pais"))
            End If
            If Not IsDBNull(.Rows(0).Item("telefone")) Then
                Data.Telefone = CStr(.Rows(0).Item("telefone"))
            End If
            If Not IsDBNull(.Rows(0).Item("celular")) Then
                Data.Celular = CStr(.Rows(0).Item("celular"))
            End If
            If Not IsDBNull(.Rows(0).Item("cpf")) Then
                Data.CPF = CStr(.Rows(0).Item("cpf"))
            End If
            If Not IsDBNull(.Rows(0).Item("nascimento")) Then
                Data.Nascimento = CDate(.Rows(0).Item("nascimento"))
            End If
            If Not IsDBNull(.Rows(0).Item("email")) Then
                Data.EMail = CStr(.Rows(0).Item("email"))
            End If
            If Not IsDBNull(.Rows(0).Item("nome_pai")) Then
                Data.NomePai = CStr(.Rows(0).Item("nome_pai"))
            End If
            If Not IsDBNull(.Rows(0).Item("nome_mae")) Then
                Data.NomeMae = CStr(.Rows(0).Item("nome_mae"))
            End If
            If Not IsDBNull(.Rows(0).Item("ramal")) Then
                Data.Ramal = CStr(.Rows(0).Item("ramal"))
            End If
            If Not IsDBNull(.Rows(0).Item("rg")) Then
                Data.RG = CStr(.Rows(0).Item("rg"))
            End If
            If Not IsDBNull(.Rows(0).Item("rg_exped")) Then
                Data.RGExped = CDate(.Rows(0).Item("rg_exped"))
            End If
            If Not IsDBNull(.Rows(0).Item("rg_ssp")) Then
                Data.RGSSP = CStr(.Rows(0).Item("rg_ssp"))
            End If
            If Not IsDBNull(.Rows(0).Item("naturalidade")) Then
                Data.Naturalidade = CStr(.Rows(0).Item("naturalidade"))
            End If

            ' A NULL marital status is read as Solteiro rather than left unchanged.
            If IsDBNull(.Rows(0).Item("estado_civil")) Then
                Data.EstadoCivil = TipoEstadoCivil.Solteiro
            Else
                Data.EstadoCivil = CByte(.Rows(0).Item("estado_civil"))
            End If

            If Not IsDBNull(.Rows(0).Item("sexo_masculino")) Then
                Data.SexoMasculino = CBool(.Rows(0).Item("sexo_masculino"))
            End If

            If Not IsDBNull(.Rows(0).Item("filtro1_id")) Then
                Data.Filtro1ID = CInt(.Rows(0).Item("filtro1_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("filtro2_id")) Then
                Data.Filtro2ID = CInt(.Rows(0).Item("filtro2_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("filtro3_id")) Then
                Data.Filtro3ID = CInt(.Rows(0).Item("filtro3_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("filtro4_id")) Then
                Data.Filtro4ID = CInt(.Rows(0).Item("filtro4_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("filtro5_id")) Then
                Data.Filtro5ID = CInt(.Rows(0).Item("filtro5_id"))
            End If

            If Not IsDBNull(.Rows(0).Item("criacao_usu_id")) Then
                Data.ControleReg.CriacaoIDUsuario = CInt(.Rows(0).Item("criacao_usu_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("criacao_data")) Then
                Data.ControleReg.CriacaoData = CDate(.Rows(0).Item("criacao_data"))
            End If
            If Not IsDBNull(.Rows(0).Item("alteracao_usu_id")) Then
                Data.ControleReg.AlteracaoIDUsuario = CInt(.Rows(0).Item("alteracao_usu_id"))
            End If
            If Not IsDBNull(.Rows(0).Item("alteracao_data")) Then
                Data.ControleReg.AlteracaoData = CDate(.Rows(0).Item("alteracao_data"))
            End If
            Data.Invisivel = CBool(.Rows(0).Item("invisivel"))

        End With

    End Sub

    ''' <summary>
    ''' Normalizes Nome and NPis in place, then returns the first failure in a fixed order: empty
    ''' name, bad characters, missing company or structure, missing payroll number, invalid PIS,
    ''' bank data, dates, user.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosFuncionario As stuFuncionario, ByRef xDB As IDBConnection) As ResultadoGravacaoFuncionario

        If Not String.IsNullOrEmpty(DadosFuncionario.Nome) Then
            DadosFuncionario.Nome = DadosFuncionario.Nome.Trim
        End If

        If Not String.IsNullOrEmpty(DadosFuncionario.NPis) Then
            DadosFuncionario.NPis = TiraZerosEsquerda(Somente_Numeros(DadosFuncionario.NPis))
        End If

        ' Tested after trimming, so a name of only spaces is reported as NomeVazio.
        If String.IsNullOrEmpty(DadosFuncionario.Nome) Then
            Return ResultadoGravacaoFuncionario.NomeVazio
        End If

        If xDB.AntiSQLIn(DadosFuncionario.NFolha) Then
            Return ResultadoGravacaoFuncionario.NFolhaCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Nome) Then
            Return ResultadoGravacaoFuncionario.NomeCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.RG) Then
            Return ResultadoGravacaoFuncionario.RGCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Obs) Then
            Return ResultadoGravacaoFuncionario.OBSCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Endereco) Then
            Return ResultadoGravacaoFuncionario.EnderecoCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Bairro) Then
            Return ResultadoGravacaoFuncionario.BairroCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Cidade) Then
            Return ResultadoGravacaoFuncionario.CidadeCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Cep) Then
            Return ResultadoGravacaoFuncionario.CepCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.UF) Then
            Return ResultadoGravacaoFuncionario.UFCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Pais) Then
            Return ResultadoGravacaoFuncionario.PaisCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Telefone) Then
            Return ResultadoGravacaoFuncionario.TelefoneCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Celular) Then
            Return ResultadoGravacaoFuncionario.CelularCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.CPF) Then
            Return ResultadoGravacaoFuncionario.CPFCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.EMail) Then
            Return ResultadoGravacaoFuncionario.EmailCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.NomePai) Then
            Return ResultadoGravacaoFuncionario.NomePaiCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.NomeMae) Then
            Return ResultadoGravacaoFuncionario.NomeMaeCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Ramal) Then
            Return ResultadoGravacaoFuncionario.RamalCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.NFolha) Then
            Return ResultadoGravacaoFuncionario.NFolhaCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.RGSSP) Then
            Return ResultadoGravacaoFuncionario.RGSSPCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.Naturalidade) Then
            Return ResultadoGravacaoFuncionario.NaturalidadeCaracsInvalidos
        End If
        If xDB.AntiSQLIn(DadosFuncionario.NPis) Then
            Return ResultadoGravacaoFuncionario.NPisCaracsInvalidos
        End If
        ' Both 0 and Integer.MinValue count as no company selected.
        If DadosFuncionario.EmpresaID = 0 Or DadosFuncionario.EmpresaID = Integer.MinValue Then
            Return ResultadoGravacaoFuncionario.EmpresaIDVazia
        End If
        If DadosFuncionario.EstruturaID = 0 Then
            Return ResultadoGravacaoFuncionario.EstruturaIDVazio
        End If

        ' A payroll number is required unless automatic numbering is on. A whitespace-only number
        ' counts as empty.
        If _usaNroFolhaAutomatico = False AndAlso (String.IsNullOrEmpty(DadosFuncionario.NFolha) OrElse DadosFuncionario.NFolha.Trim.Equals(String.Empty)) Then
            Return ResultadoGravacaoFuncionario.NFolhaVazio
        End If

        ' ValidaPIS runs only on a non-empty PIS and only when CONFIG_Desabilita_PIS is not True.
        If Not String.IsNullOrEmpty(DadosFuncionario.NPis) Then
            If _naoConsistePis = False AndAlso Not ValidaPIS(DadosFuncionario.NPis) Then
                Return ResultadoGravacaoFuncionario.NPisInvalido
            End If
        End If

        If xDB.AntiSQLIn(DadosFuncionario.Agencia) Then
            Return ResultadoGravacaoFuncionario.AgenciaCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosFuncionario.AgenciaDigito) Then
            Return ResultadoGravacaoFuncionario.AgenciaDigitoCaracInvalidos
        End If

        If xDB.AntiSQLIn(DadosFuncionario.ContaCorrenteNumero) Then
            Return ResultadoGravacaoFuncionario.ContaCorrenteNumeroCaracsInvalidos
        End If

        If xDB.AntiSQLIn(DadosFuncionario.ContaCorrenteDigito) Then
            Return ResultadoGravacaoFuncionario.ContaCorrenteDigitoCaracsInvalidos
        End If

        ' VB string comparison treats Nothing as "", so an agency without a check digit is refused
        ' whether the digit is Nothing or empty. A digit without an agency is accepted.
        If DadosFuncionario.Agencia <> "" And DadosFuncionario.AgenciaDigito = "" Then
            Return ResultadoGravacaoFuncionario.AgenciaDigitoVazio
        End If

        If DadosFuncionario.ContaCorrenteNumero <> "" And DadosFuncionario.ContaCorrenteDigito = "" Then
            Return ResultadoGravacaoFuncionario.ContaCorrenteDigitoVazio
        End If

        ' Date compared with Nothing means Date.MinValue, the unset value.
        If DadosFuncionario.Admissao = Nothing Then
            Return ResultadoGravacaoFuncionario.AdmissaoVazio
        End If

        ' DateTime.MaxValue is treated as the marker for an invalid date in each of the four date
        ' fields.
        If DadosFuncionario.Admissao = DateTime.MaxValue Then
            Return ResultadoGravacaoFuncionario.AdmissaoInvalido
        End If

        If DadosFuncionario.Demissao = DateTime.MaxValue Then
            Return ResultadoGravacaoFuncionario.DemissaoInvalido
        End If

        If DadosFuncionario.Nascimento = DateTime.MaxValue Then
            Return ResultadoGravacaoFuncionario.NascimentoInvalido
        End If

        If DadosFuncionario.RGExped = DateTime.MaxValue Then
            Return ResultadoGravacaoFuncionario.RgExpedicaoInvalido
        End If

        ' User ID 0 means no logged-in user, so the audit columns could not be filled.
        If _sessao.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoFuncionario.UsuarioNaoEncontrado
        End If

        Return ResultadoGravacaoFuncionario.OK

    End Function

    ''' <summary>
    ''' True when any employee, including the one just inserted, already has exactly this number.
    ''' </summary>
    Private Function TestaNumeroJaExiste(ByVal xDB As IDBConnection, ByVal NFolha As String) As Boolean
        If xDB.TemRegistros("SELECT ID FROM Funcionarios WHERE n_folha = '" & NFolha & "'", 0) = True Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Derives a sixteen-byte key from the MD5 hash of the constant's ASCII bytes, encrypts with
    ''' Triple DES in ECB mode and returns Base64. An empty input returns an empty string.
    ''' Characters outside ASCII are replaced during encoding and do not come back from DecryptData.
    ''' </summary>
    Private Function EncryptData(ByVal xDATA As String) As String

        Dim objDESProvider As TripleDESCryptoServiceProvider
        Dim objHashMD5 As MD5CryptoServiceProvider
        Dim xKey As Byte()
        Dim xInput As Byte()
        Dim Encryptor As ICryptoTransform
        Dim Ascii As ASCIIEncoding

        If xDATA = "" Then
            Return ""
        End If

        objDESProvider = New TripleDESCryptoServiceProvider()
        objHashMD5 = New MD5CryptoServiceProvider()
        xKey = objHashMD5.ComputeHash(Encoding.ASCII.GetBytes(_MINHA_CHAVE))
        objDESProvider.Key = xKey
        objDESProvider.Mode = CipherMode.ECB
        Encryptor = objDESProvider.CreateEncryptor
        Ascii = New ASCIIEncoding()
        xInput = Encoding.ASCII.GetBytes(xDATA)

        Return Convert.ToBase64String(Encryptor.TransformFinalBlock(xInput, 0, xInput.Length))

    End Function

    ''' <summary>
    ''' Reverses EncryptData with the same derived key and mode. Input that is not valid Base64, or
    ''' was not produced with this key, throws from FromBase64String or TransformFinalBlock.
    ''' </summary>
    Private Function DecryptData(ByVal xDATA As String) As String

        Dim objDESProvider As TripleDESCryptoServiceProvider
        Dim objHashMD5 As MD5CryptoServiceProvider
        Dim xKey As Byte()
        Dim xInput As Byte()
        Dim Decryptor As ICryptoTransform

        If xDATA = "" Then
            Return ""
        End If

        objDESProvider = New TripleDESCryptoServiceProvider()
        objHashMD5 = New MD5CryptoServiceProvider()
        xKey = objHashMD5.ComputeHash(Encoding.ASCII.GetBytes(_MINHA_CHAVE))

        objDESProvider.Key = xKey
        objDESProvider.Mode = CipherMode.ECB

        Decryptor = objDESProvider.CreateDecryptor

        xInput = Convert.FromBase64String(xDATA)

        Return System.Text.Encoding.ASCII.GetString(Decryptor.TransformFinalBlock(xInput, 0, xInput.Length))

    End Function

#End Region

End Class
