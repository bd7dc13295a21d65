Imports Galnelia.DBA
Imports System.Linq
Imports System.IO
Imports System.Drawing

Public Class Empresas

    Dim minhaSESSAO As Sessao

    Private xN_CARREGA_FOTO As Boolean

    ''' <summary>
    ''' NaoCarregaLogos is kept for the instance's lifetime and decides both whether reads load
    ''' logos and whether writes touch them at all.
    ''' </summary>
    Public Sub New(ByRef SessaoAtual As Sessao, Optional NaoCarregaLogos As Boolean = False)
        xN_CARREGA_FOTO = NaoCarregaLogos
        minhaSESSAO = SessaoAtual
    End Sub

    ''' <summary>
    ''' ExcluirEmpresa returns these values, and it also returns OK without deleting anything when
    ''' the cadastro restriction check returns True.
    ''' </summary>
    Public Enum ResultadoExclusaoEmpresa As Byte
        OK = 0
        RegistrosEmPessoas = 1
        RegistrosEmHistorico = 2
        RegistroNaoEncontrado = 3
        UsuarioNaoEncontrado = 4
        EmpresaPrincipal = 5
    End Enum

    ''' <summary>
    ''' Checa_Dados and the two save methods return these values. Checa_Dados stops at the first
    ''' field that fails, so only one problem is reported per call.
    ''' </summary>
    Public Enum ResultadoGravacaoEmpresa As Byte
        OK = 0
        NomeVazio = 1
        NomeJaExistente = 2
        NomeCaracsInvalidos = 3
        InscricaoCaracsInvalidos = 4
        CNPJVazio = 5
        CNPJInvalido = 6
        CNPJJaExistente = 7
        CNPJCaracsInvalidos = 8
        EnderecoCaracsInvalidos = 9
        BairroCaracsInvalidos = 10
        CidadeCaracsInvalidos = 11
        CepCaracsInvalidos = 12
        UFCaracsInvalidos = 13
        TelefoneCaracsInvalidos = 14
        FaxCaracsInvalidos = 15
        OBSCaracsInvalidos = 16
        ResponsavelCaracsInvalidos = 17
        TributacaoInvalida = 18
        RegistroNaoEncontrado = 19
        UsuarioNaoEncontrado = 20
    End Enum

    ''' <summary>
    ''' ID and ControleReg are filled only by LoadData. IncluirEmpresa ignores the ID it receives,
    ''' AlterarEmpresa takes the row ID as a separate argument, and both write the audit columns
    ''' from the session user and Now instead of from ControleReg.
    ''' </summary>
    Public Structure stuEMPRESA
        Public ID As Integer
        Public Nome As String
        Public Inscricao As String
        Public CNPJ As String
        Public Endereco As String
        Public Bairro As String
        Public Cidade As String
        Public CEP As String
        Public UF As String
        Public Telefone As String
        Public Fax As String
        Public Obs As String
        Public Responsavel As String
        ''' <summary>
        ''' This is Nothing when the instance was built with NaoCarregaLogos True. On a save,
        ''' Nothing makes Save_Logo delete the stored file and write none.
        ''' </summary>
        Public Logo As Bitmap
        ''' <summary>
        ''' LoadData sets Integer.MinValue here when the column is NULL, and Checa_Dados rejects any
        ''' value that has no matching row in tributacao.
        ''' </summary>
        Public TributacaoID As Integer
        Public ControleReg As ControleDeRegistro
    End Structure

    ''' <summary>
    ''' DadosEmpresa is a ByVal copy, so the trimming that Checa_Dados does (ByRef) changes only
    ''' this local copy. The caller's structure keeps its untrimmed name and never receives the new
    ''' ID.
    ''' </summary>
    Public Function IncluirEmpresa(ByVal DadosEmpresa As stuEMPRESA) As ResultadoGravacaoEmpresa
        Dim xDB As Galnelia.DBA.IDBConnection
        Try
            ' When the restriction check returns True, the method returns OK without validating or
            ' inserting anything, so OK alone does not prove a row was written.
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Empresas, RestricoesCadastros.TiposAcao.Incluir) Then
                Return ResultadoGravacaoEmpresa.OK
            End If

            xDB = Cria_Database(minhaSESSAO)
            ' Checa_Dados runs before the duplicate queries, so the name used in them is already
            ' trimmed and has passed AntiSQLIn, and the CNPJ is no longer Nothing.
            Dim ResultadoCheck = Checa_Dados(DadosEmpresa, xDB)
            If ResultadoCheck <> ResultadoGravacaoEmpresa.OK Then
                Return ResultadoCheck
            End If
            If xDB.TemRegistros("SELECT ID FROM empresas WHERE nome = '" & DadosEmpresa.Nome & "'") Then
                ResultadoCheck = ResultadoGravacaoEmpresa.NomeJaExistente
            End If
            ' The CNPJ check runs after the name check and overwrites its result. If both the name
            ' and the CNPJ are taken, the caller gets CNPJJaExistente.
            If DadosEmpresa.CNPJ <> "" Then
                If xDB.TemRegistros("SELECT ID FROM empresas WHERE CNPJ = '" & DadosEmpresa.CNPJ & "'") Then
                    ResultadoCheck = ResultadoGravacaoEmpresa.CNPJJaExistente
                End If
            End If

            If ResultadoCheck = ResultadoGravacaoEmpresa.OK Then

                xDB.Inicia_Insert("empresas")

                xDB.Insere_Campo("nome", DadosEmpresa.Nome)
                xDB.Insere_Campo("inscricao", DadosEmpresa.Inscricao)
                xDB.Insere_Campo("cnpj", DadosEmpresa.CNPJ)
                xDB.Insere_Campo("endereco", DadosEmpresa.Endereco)
                xDB.Insere_Campo("bairro", DadosEmpresa.Bairro)
                xDB.Insere_Campo("cidade", DadosEmpresa.Cidade)
                xDB.Insere_Campo("cep", DadosEmpresa.CEP)
                xDB.Insere_Campo("UF", DadosEmpresa.UF)
                xDB.Insere_Campo("telefone", DadosEmpresa.Telefone)
                xDB.Insere_Campo("fax", DadosEmpresa.Fax)
                xDB.Insere_Campo("obs", DadosEmpresa.Obs)
                xDB.Insere_Campo("responsavel", DadosEmpresa.Responsavel)
                xDB.Insere_Campo("tributacao_id", DadosEmpresa.TributacaoID, Galnelia.DBA.TiposCampos.Inteiro)
                xDB.Insere_Campo("criacao_usu_id", minhaSESSAO.DadosUsuario.ID, Galnelia.DBA.TiposCampos.Inteiro)
                xDB.Insere_Campo("criacao_data", Now, Galnelia.DBA.TiposCampos.DataHora)

                xDB.Atualiza()

                ResultadoCheck = ResultadoGravacaoEmpresa.OK

                ' The new row's ID is read back by name, which works because the duplicate-name
                ' check above stops two companies from sharing a name. The logo file is then keyed
                ' by that ID.
                DadosEmpresa.ID = RetornaID(DadosEmpresa.Nome)

                ' Save_Logo catches and logs its own errors, so a failed logo write still leaves
                ' the result OK.
                Save_Logo(DadosEmpresa.ID, DadosEmpresa.Logo)

                GeraLog(minhaSESSAO, 10, "ID " & RetornaID(DadosEmpresa.Nome))

            End If

            Return ResultadoCheck

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' This overload always rewrites the logo, so a structure whose Logo is Nothing removes the
    ''' existing one.
    ''' </summary>
    Public Function AlterarEmpresa(ByVal EmpresaID As Integer, ByVal DadosEmpresa As stuEMPRESA) As ResultadoGravacaoEmpresa
        Return AlterarEmpresa(EmpresaID, DadosEmpresa, True)
    End Function

    ''' <summary>
    ''' Pass AlterarLogo False to update only the text fields, for example when the structure came
    ''' from an instance that does not load logos.
    ''' </summary>
    Public Function AlterarEmpresa(ByVal EmpresaID As Integer, ByVal DadosEmpresa As stuEMPRESA, ByVal AlterarLogo As Boolean) As ResultadoGravacaoEmpresa
        Dim xDB As Galnelia.DBA.IDBConnection

        Try
            If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Empresas, RestricoesCadastros.TiposAcao.Alterar) Then
                Return ResultadoGravacaoEmpresa.OK
            End If

            xDB = Cria_Database(minhaSESSAO)
            Dim ResultadoCheck = Checa_Dados(DadosEmpresa, xDB)
            If ResultadoCheck <> ResultadoGravacaoEmpresa.OK Then
                Return ResultadoCheck
            End If

            ' The existence check comes first, and when it fails the uniqueness queries are
            ' skipped and RegistroNaoEncontrado is returned.
            If xDB.TemRegistros("SELECT ID FROM empresas WHERE ID = " & EmpresaID) = False Then
                ResultadoCheck = ResultadoGravacaoEmpresa.RegistroNaoEncontrado
            Else
                ' Excluding the row's own ID lets a company be saved under its current name or
                ' CNPJ without counting as a conflict with itself.
                If xDB.TemRegistros("SELECT ID FROM empresas WHERE ID <> " & EmpresaID & " AND nome = '" & DadosEmpresa.Nome & "'") Then
                    ResultadoCheck = ResultadoGravacaoEmpresa.NomeJaExistente
                End If
                If DadosEmpresa.CNPJ <> "" Then
                    If xDB.TemRegistros("SELECT ID FROM empresas WHERE ID <> " & EmpresaID & " AND CNPJ = '" & DadosEmpresa.CNPJ & "'") Then
                        ResultadoCheck = ResultadoGravacaoEmpresa.CNPJJaExistente
                    End If
                End If
            End If

            If ResultadoCheck = ResultadoGravacaoEmpresa.OK Then

                xDB.Inicia_Update("empresas")

                xDB.Insere_Campo("nome", DadosEmpresa.Nome)
                xDB.Insere_Campo("inscricao", DadosEmpresa.Inscricao)
                xDB.Insere_Campo("cnpj", DadosEmpresa.CNPJ)
                xDB.Insere_Campo("endereco", DadosEmpresa.Endereco)
                xDB.Insere_Campo("bairro", DadosEmpresa.Bairro)
                xDB.Insere_Campo("cidade", DadosEmpresa.Cidade)
                xDB.Insere_Campo("cep", DadosEmpresa.CEP)
                xDB.Insere_Campo("UF", DadosEmpresa.UF)
                xDB.Insere_Campo("telefone", DadosEmpresa.Telefone)
                xDB.Insere_Campo("fax", DadosEmpresa.Fax)
                xDB.Insere_Campo("obs", DadosEmpresa.Obs)
                xDB.Insere_Campo("responsavel", DadosEmpresa.Responsavel)
                xDB.Insere_Campo("tributacao_id", DadosEmpresa.TributacaoID, Galnelia.DBA.TiposCampos.Inteiro)
                xDB.Insere_Campo("alteracao_usu_id", minhaSESSAO.DadosUsuario.ID, Galnelia.DBA.TiposCampos.Inteiro)
                xDB.Insere_Campo("alteracao_data", Now, Galnelia.DBA.TiposCampos.DataHora)

                ' The WHERE on id limits the update to the single row being edited.
                xDB.Insere_Where("id", EmpresaID, Galnelia.DBA.TiposCampos.Inteiro)

                xDB.Atualiza()

                ' This is skipped when AlterarLogo is False, so the stored image stays exactly as
                ' it was.
                If AlterarLogo Then Save_Logo(EmpresaID, DadosEmpresa.Logo)

                GeraLog(minhaSESSAO, 11, "ID " & EmpresaID)

                ResultadoCheck = ResultadoGravacaoEmpresa.OK
            End If
            Return ResultadoCheck
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The checks run in a fixed order: user, restriction, main company, dependent employees, then
    ''' history. Nothing is deleted until all of them pass.
    ''' </summary>
    Public Function ExcluirEmpresa(ByVal EmpresaID As Integer) As ResultadoExclusaoEmpresa
        Dim xDB As Galnelia.DBA.IDBConnection

        'Verifica permissões do usuario
        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoExclusaoEmpresa.UsuarioNaoEncontrado
        End If

        'Verifica restrições
        If New RestricoesCadastros(minhaSESSAO).VerificaRestricaoCadastro(minhaSESSAO.DadosUsuario.ID, RestricoesCadastros.TiposTelasCadastro.Empresas, RestricoesCadastros.TiposAcao.Excluir) Then
            Return ResultadoExclusaoEmpresa.OK
        End If

        ' Company ID 1 can never be deleted. LocalizarEmpresa also falls back to this ID when it
        ' is given 0.
        If EmpresaID = 1 Then Return ResultadoExclusaoEmpresa.EmpresaPrincipal

        Try
            'Verifica se há registros em outras tabelas
            xDB = Cria_Database(minhaSESSAO)

            If xDB.TemRegistros("select id from funcionarios where empresa_id = " & EmpresaID) Then
                Return ResultadoExclusaoEmpresa.RegistrosEmPessoas
            End If

            ' History rows also block deletion, even when no current employee still points at the
            ' company.
            If xDB.TemRegistros("select id from funcionarios_historico where empresa_id = " & EmpresaID) Then
                Return ResultadoExclusaoEmpresa.RegistrosEmHistorico
            End If

            'Exclui registros de configuração
            xDB.Inicia_Delete("registro_sistema")
            ' Config rows in registro_sistema that belong to this company are removed before the
            ' company row itself.
            xDB.Insere_Where("empresa_id", EmpresaID, Galnelia.DBA.TiposCampos.Inteiro)
            xDB.Atualiza()

            xDB.Inicia_Delete("empresas")
            xDB.Insere_Where("id", EmpresaID, Galnelia.DBA.TiposCampos.Inteiro)
            Dim nLIN = xDB.Atualiza()
            ' A zero result from Atualiza is taken to mean no company row had this ID.
            If nLIN = 0 Then
                Return ResultadoExclusaoEmpresa.RegistroNaoEncontrado
            End If

            'Grava os logs
            Save_Logo(EmpresaID, Nothing)

            GeraLog(minhaSESSAO, 12, "ID " & EmpresaID)

            Return ResultadoExclusaoEmpresa.OK

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' If AntiSQLIn flags the name, the method returns False without querying. Only the first
    ''' matching row is loaded into DadosEmpresa.
    ''' </summary>
    Public Function LocalizarEmpresa(ByVal Nome As String, ByRef DadosEmpresa As Empresas.stuEMPRESA) As Boolean
        Dim xDB As Galnelia.DBA.IDBConnection
        Dim xDT As System.Data.DataTable

        Try
            xDB = Cria_Database(minhaSESSAO)
            If xDB.AntiSQLIn(Nome) Then
                Return False
            End If

            xDT = xDB.RetornaTabela("SELECT * FROM Empresas WHERE nome = '" & Nome & "'")

            ' Rows.Count is used as a Boolean, so any non-zero count counts as found.
            If xDT.Rows.Count Then
                LoadData(xDT, DadosEmpresa)
                xDT.Dispose()
                Return True
            End If

            Return False

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The result is 0 both when the name is rejected by AntiSQLIn and when no row matches, so 0
    ''' means "not found" to callers such as IncluirEmpresa.
    ''' </summary>
    Public Function RetornaID(ByVal Nome As String) As Integer
        Dim xDB As Galnelia.DBA.IDBConnection
        Dim xDT As System.Data.DataTable
        Dim xReturn As Integer = 0

        Try
            xDB = Cria_Database(minhaSESSAO)
            If xDB.AntiSQLIn(Nome) Then
                Return 0
            End If

            xDT = xDB.RetornaTabela("SELECT ID FROM Empresas WHERE nome = '" & Nome & "'")

            If xDT.Rows.Count = 0 Then
                xDT.Dispose()
                Return xReturn
            End If

            ' The first column of the first row is converted implicitly to Integer.
            xReturn = xDT.Rows(0).Item(0)

            xDT.Dispose()
            Return xReturn

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The result is an empty string when no company has the given ID.
    ''' </summary>
    Public Function RetornaNome(ByVal EmpresaID As Integer) As String
        Dim xDB As Galnelia.DBA.IDBConnection
        Dim xDT As System.Data.DataTable
        Dim xReturn As String = ""

        Try
            xDB = Cria_Database(minhaSESSAO)

            xDT = xDB.RetornaTabela("SELECT nome FROM Empresas WHERE id = " & EmpresaID)

            If xDT.Rows.Count = 0 Then
                xDT.Dispose()
                Return xReturn
            End If

            xReturn = xDT.Rows(0).Item(0)

            xDT.Dispose()
            Return xReturn

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The lookup goes through the ID overload of LocalizarEmpresa, so ID 0 returns company 1's
    ''' logo. The result is Nothing when the instance skips logo loading or the company does not
    ''' exist.
    ''' </summary>
    Public Function RetornaLogo(ByVal EmpresaID As Integer) As Image
        Dim xReturn As Image = Nothing
        Dim Empresa As New Empresas.stuEMPRESA

        If LocalizarEmpresa(EmpresaID, Empresa) Then
            xReturn = Empresa.Logo
        End If

        Return xReturn
    End Function

    ''' <summary>
    ''' RetornaLogo uses this overload as well as the edit screens, and the lookup loads every
    ''' column plus the logo through LoadData.
    ''' </summary>
    Public Function LocalizarEmpresa(ByVal EmpresaID As Integer, ByRef DadosEmpresa As Empresas.stuEMPRESA) As Boolean
        Dim xDB As Galnelia.DBA.IDBConnection
        Dim xDT As System.Data.DataTable

        Try
            xDB = Cria_Database(minhaSESSAO)
            If EmpresaID = 0 Then EmpresaID = 1 'esta editando cadastro novo, carrega sempre a empresa matriz
            xDT = xDB.RetornaTabela("SELECT * FROM Empresas WHERE ID = " & EmpresaID)

            If xDT.Rows.Count Then
                LoadData(xDT, DadosEmpresa)
                xDT.Dispose()
                Return True
            End If

            Return False

        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 is read. The id and nome columns are copied without a DBNull check, while any
    ''' other NULL column leaves the matching field in Data unchanged, so a reused structure keeps
    ''' its earlier values there.
    ''' </summary>
    Private Sub LoadData(ByRef xDT As System.Data.DataTable, ByRef Data As Empresas.stuEMPRESA)
        Dim SalvarImagensNoBD As Boolean = False

        ' This is the same config key Save_Logo reads, so reading and writing always agree on
        ' whether images are kept in the database or on disk.
        If minhaSESSAO.LerConfig("SalvarImagensNoBancoDeDados") = "True" Then
            SalvarImagensNoBD = True
        End If

        With xDT
            'Carrega os dados
            Data.ID = xDT.Rows(0).Item("id")
            Data.Nome = xDT.Rows(0).Item("nome")
            If Not IsDBNull(xDT.Rows(0).Item("inscricao")) Then Data.Inscricao = xDT.Rows(0).Item("inscricao")
            If Not IsDBNull(xDT.Rows(0).Item("cnpj")) Then Data.CNPJ = xDT.Rows(0).Item("cnpj")
            If Not IsDBNull(xDT.Rows(0).Item("endereco")) Then Data.Endereco = xDT.Rows(0).Item("endereco")
            If Not IsDBNull(xDT.Rows(0).Item("bairro")) Then Data.Bairro = xDT.Rows(0).Item("bairro")
            If Not IsDBNull(xDT.Rows(0).Item("cidade")) Then Data.Cidade = xDT.Rows(0).Item("cidade")
            If Not IsDBNull(xDT.Rows(0).Item("cep")) Then Data.CEP = xDT.Rows(0).Item("cep")
            If Not IsDBNull(xDT.Rows(0).Item("uf")) Then Data.UF = xDT.Rows(0).Item("uf")
            If Not IsDBNull(xDT.Rows(0).Item("telefone")) Then Data.Telefone = xDT.Rows(0).Item("telefone")
            If Not IsDBNull(xDT.Rows(0).Item("fax")) Then Data.Fax = xDT.Rows(0).Item("fax")
            If Not IsDBNull(xDT.Rows(0).Item("obs")) Then Data.Obs = xDT.Rows(0).Item("obs")
            If Not IsDBNull(xDT.Rows(0).Item("responsavel")) Then Data.Responsavel = xDT.Rows(0).Item("responsavel")
            If Not IsDBNull(xDT.Rows(0).Item("criacao_usu_id")) Then Data.ControleReg.CriacaoIDUsuario = xDT.Rows(0).Item("criacao_usu_id")
            If Not IsDBNull(xDT.Rows(0).Item("criacao_data")) Then Data.ControleReg.CriacaoData = xDT.Rows(0).Item("criacao_data")
            If Not IsDBNull(xDT.Rows(0).Item("alteracao_usu_id")) Then Data.ControleReg.AlteracaoIDUsuario = xDT.Rows(0).Item("alteracao_usu_id")
            If Not IsDBNull(xDT.Rows(0).Item("alteracao_data")) Then Data.ControleReg.AlteracaoData = xDT.Rows(0).Item("alteracao_data")

            If xN_CARREGA_FOTO = False Then
                ' When PastaFotos is empty, the default folder is the application path plus
                ' "fotos\".
                Dim xFOTO_PATH As String = minhaSESSAO.LerConfig("PastaFotos")
                If xFOTO_PATH = "" Then
                    CriaDiretorioFotos(minhaSESSAO)
                    xFOTO_PATH = minhaSESSAO.CaminhoApp & "fotos\"
                End If
                ' The logo is keyed by company ID. For example, ID 7 with folder C:\App\fotos\
                ' gives C:\App\fotos\l7.jpg, a string that also serves as the key for
                ' RetornaImagemBD.
                xFOTO_PATH &= "l" & Data.ID & ".jpg"
                If SalvarImagensNoBD = True Then
                    Data.Logo = RetornaImagemBD(minhaSESSAO, xFOTO_PATH)
                Else
                    Data.Logo = AbrirImagem(xFOTO_PATH)
                End If

            End If

            ' A NULL tributacao_id becomes Integer.MinValue, which Checa_Dados later reports as
            ' TributacaoInvalida unless a tributacao row has that ID.
            If xDT.Rows.Item(0).Item("tributacao_id") IsNot DBNull.Value Then
                Data.TributacaoID = xDT.Rows.Item(0).Item("tributacao_id")
            Else
                Data.TributacaoID = Integer.MinValue
            End If

        End With
    End Sub

    ''' <summary>
    ''' DadosEmpresa is ByRef so that the Nothing-to-empty CNPJ change and the trimmed name carry
    ''' back into the save method that called it.
    ''' </summary>
    Private Function Checa_Dados(ByRef DadosEmpresa As stuEMPRESA, ByRef xDB As Galnelia.DBA.IDBConnection) As ResultadoGravacaoEmpresa
        If DadosEmpresa.CNPJ Is Nothing Then
            DadosEmpresa.CNPJ = String.Empty
        End If

        ' Only the name is trimmed, and a name made only of spaces becomes empty and is reported
        ' as NomeVazio on the next line.
        If Not String.IsNullOrEmpty(DadosEmpresa.Nome) Then
            DadosEmpresa.Nome = DadosEmpresa.Nome.Trim()
        End If

        If String.IsNullOrEmpty(DadosEmpresa.Nome) Then Return ResultadoGravacaoEmpresa.NomeVazio
        If xDB.AntiSQLIn(DadosEmpresa.Nome) Then Return ResultadoGravacaoEmpresa.NomeCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Inscricao) Then Return ResultadoGravacaoEmpresa.InscricaoCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.CNPJ) Then Return ResultadoGravacaoEmpresa.CNPJCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Endereco) Then Return ResultadoGravacaoEmpresa.EnderecoCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Bairro) Then Return ResultadoGravacaoEmpresa.BairroCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Cidade) Then Return ResultadoGravacaoEmpresa.CidadeCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.CEP) Then Return ResultadoGravacaoEmpresa.CepCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.UF) Then Return ResultadoGravacaoEmpresa.UFCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Telefone) Then Return ResultadoGravacaoEmpresa.TelefoneCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Fax) Then Return ResultadoGravacaoEmpresa.FaxCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Obs) Then Return ResultadoGravacaoEmpresa.OBSCaracsInvalidos
        If xDB.AntiSQLIn(DadosEmpresa.Responsavel) Then Return ResultadoGravacaoEmpresa.ResponsavelCaracsInvalidos
        ' The user ID is checked only after all the field checks, so a session with no user still
        ' gets field errors first.
        If minhaSESSAO.DadosUsuario.ID = 0 Then Return ResultadoGravacaoEmpresa.UsuarioNaoEncontrado

        ' The CNPJ is required here, and a value made only of spaces counts as empty.
        If String.IsNullOrEmpty(DadosEmpresa.CNPJ.Trim()) Then
            Return ResultadoGravacaoEmpresa.CNPJVazio
        End If

        ' The comparison is an exact, case-sensitive match on "True". Any other value keeps
        ' validation on: the CNPJ after Somente_Numeros must be at least 14 characters and pass
        ' ValidaCNPJ.
        If minhaSESSAO.LerConfig("CONFIG_Desabilita_Mascara_CNPJ").Equals("True") = False Then
            Dim xCNPJ_SEMMASCARA As String = modPUBLICO.Somente_Numeros(DadosEmpresa.CNPJ)
            If xCNPJ_SEMMASCARA.Length < 14 OrElse modPUBLICO.ValidaCNPJ(xCNPJ_SEMMASCARA) = False Then
                Return ResultadoGravacaoEmpresa.CNPJInvalido
            End If
        End If

        ' This runs last, so it is the only check in this method that needs a query, and it fails
        ' for the Integer.MinValue that LoadData gives to a NULL tributacao.
        If xDB.TemRegistros("select id from tributacao where id = " & DadosEmpresa.TributacaoID) = False Then
            Return ResultadoGravacaoEmpresa.TributacaoInvalida
        End If

        Return ResultadoGravacaoEmpresa.OK
    End Function

    ''' <summary>
    ''' Every call is routed through here: insert, update and delete. When the instance was built
    ''' with NaoCarregaLogos True, nothing at all is written or deleted.
    ''' </summary>
    Private Sub Save_Logo(ByVal xID As Integer, ByVal xPHOTO As Image)
        Dim SalvarImagensNoBD As Boolean
        If minhaSESSAO.LerConfig("SalvarImagensNoBancoDeDados") = "True" Then
            SalvarImagensNoBD = True
        End If

        Dim xFOTO_PATH As String = minhaSESSAO.LerConfig("PastaFotos")
        If xFOTO_PATH = "" Then
            CriaDiretorioFotos(minhaSESSAO)
            xFOTO_PATH = minhaSESSAO.CaminhoApp & "fotos\"
            ' The fotos folder is created here only in file mode, and only when PastaFotos is
            ' empty. A configured folder is expected to exist already.
            If SalvarImagensNoBD = False Then
                If Not Directory.Exists(minhaSESSAO.CaminhoApp & "fotos") Then
                    Directory.CreateDirectory(minhaSESSAO.CaminhoApp & "fotos")
                End If
            End If
        End If
        ' This builds the same l<ID>.jpg name as LoadData, so a logo saved here is the one
        ' LoadData reads back.
        xFOTO_PATH &= "l" & xID & ".jpg"

        If xN_CARREGA_FOTO = False Then
            Try
                GC.Collect()
                If SalvarImagensNoBD Then
                    modPUBLICO.IncluirImagemBD(minhaSESSAO, xFOTO_PATH, xPHOTO, Nothing)
                Else
                    ' Deleting first means a Nothing logo leaves no file behind, and a new logo
                    ' never mixes with the old file.
                    If System.IO.File.Exists(xFOTO_PATH) Then System.IO.File.Delete(xFOTO_PATH)
                    If Not IsNothing(xPHOTO) Then
                        ' Saved through a stream: under Mono, Image.Save(path) ignores MONO_IOMAP.
                        Using arquivoLogo As FileStream = File.Create(xFOTO_PATH)
                            xPHOTO.Save(arquivoLogo, System.Drawing.Imaging.ImageFormat.Jpeg)
                        End Using
                    End If
                End If

            Catch ex As Exception
                ' Errors are logged and swallowed, so the calling insert, update or delete still
                ' returns its normal result.
                GravaErro(minhaSESSAO, ex)
            End Try

        End If

    End Sub

End Class
