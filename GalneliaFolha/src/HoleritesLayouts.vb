' Keeps the payslip layouts in the holerites_layouts table, where each row places one field
' (company, employee, event, payroll figure or fixed text) at a line and order within a section,
' and all rows sharing a name form one layout. The write methods validate through ChecaDados
' before building statements with the IDBConnection builder (Inicia_*, Insere_Campo, Insere_Where,
' then Atualiza), then log through GeraLog. CriaArquivoLayout exports a layout to a pipe-delimited
' text file and ImportarArquivoLayout reads that format back, inserting each row through
' IncluirLayout. Field, section and alignment values cross the file as text, converted by the
' private helpers at the end.
Imports Galnelia.DBA

Public Class HoleritesLayouts

    ''' <summary>
    ''' Session given at construction and used by every method for the current user ID, translated
    ''' texts, logging and for opening a fresh IDBConnection per call.
    ''' </summary>
    Private minhaSESSAO As Sessao

    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSESSAO = DLLSessao
    End Sub

    ''' <summary>
    ''' Outcome of ExcluirLayout. The shown methods return only Ok, RegistroNaoEncontrado or
    ''' UsuarioNaoEncontrado.
    ''' </summary>
    Public Enum ResultadoExclusaoLayout
        Ok = 0
        RegistrosEmContasCorrentes = 1
        RegistroNaoEncontrado = 2
        UsuarioNaoEncontrado = 3
    End Enum

    ''' <summary>
    ''' Outcome of IncluirLayout and AlterarLayout. Every value except Ok and RegistroNaoEncontrado
    ''' comes from ChecaDados. RegistroNaoEncontrado comes only from an update that touched no row.
    ''' </summary>
    Public Enum ResultadoGravacaoLayout
        Ok = 0
        NomeVazio = 1
        NomeCaracteresInvalidos = 2
        ValorCaracteresInvalidos = 3
        OrdemJaExiste = 4
        RegistroNaoEncontrado = 5
        UsuarioNaoEncontrado = 6
    End Enum

    ''' <summary>
    ''' Stored as a byte in the secao column. CriaArquivoLayout orders rows by secao, so the numeric
    ''' order here is the order sections appear in an exported file.
    ''' </summary>
    Public Enum TSecaoLayout As Byte
        Cabecalho = 0
        Detalhe = 1
        Rodape = 2
    End Enum

    Public Enum TDadosCampo As Byte
        Texto = 0
        Numero = 1
        Data = 2
    End Enum

    ''' <summary>
    ''' Stored in the alinhamento column and written to files as the words DIREITA, ESQUERDA or
    ''' CENTRO.
    ''' </summary>
    Public Enum TipoAlinhamento As Integer
        Esquerda = 0
        Direito = 1
        Centro = 2
    End Enum

    ''' <summary>
    ''' Members have implicit values 0 to 21 (EmpresaNome = 0, TextoFixo = 21), and that integer is
    ''' what the comando column stores. Inserting or reordering members changes the meaning of rows
    ''' already saved.
    ''' </summary>
    Public Enum TCampoLayout As Integer
        EmpresaNome
        EmpresaCNPJ
        FolhaDescricao
        FuncionarioNome
        FuncionarioFuncao
        FuncionarioNFolha
        FuncionarioAdmissao
        EventoNumero
        EventoDescricao
        FolhaItemQuantidade
        FolhaItemTotalCredito
        FolhaItemTotalDebitoTributo
        FolhaSomaCreditos
        FolhaDebitosTributos
        FolhaSaldoReceber
        FolhaSalarioBase
        FolhaBaseInss
        FolhaBaseFGTS
        FolhaFGTS
        FolhaBaseIR
        FolhaAliquotaIR
        TextoFixo
    End Enum

    ''' <summary>
    ''' One row of holerites_layouts. Nome groups rows into a layout, and Linha plus Ordem place the
    ''' field inside the layout.
    ''' </summary>
    Public Structure stuLAYOUT
        Dim id As Integer
        Dim Nome As String
        Dim Campo As TCampoLayout
        ''' <summary>
        ''' Line within the layout that the field is printed on. As a Byte it only holds 0 to 255,
        ''' and the importer converts it with CByte.
        ''' </summary>
        Dim Linha As Byte
        ''' <summary>
        ''' Width given to the field, read and written as the tamanho column.
        ''' </summary>
        Dim Tamanho As Integer
        ''' <summary>
        ''' Format text for the value; an empty string when the column is null.
        ''' </summary>
        Dim Formato As String
        ''' <summary>
        ''' Position of the field within its line. ChecaDados rejects a second row with the same
        ''' name, Linha and Ordem.
        ''' </summary>
        Dim Ordem As Integer
        Dim Secao As TSecaoLayout
        Dim TextosEmMaiusculo As Boolean
        Dim Alinhamento As TipoAlinhamento
        ''' <summary>
        ''' Total line count of the layout. The importer sets the same value on every row, and the
        ''' exporter reads it from the first row only.
        ''' </summary>
        Dim Linhas As Integer
    End Structure

    ''' <summary>
    ''' Copies one holerites_layouts row into the structure. Columns go through implicit
    ''' conversions, so a null in any column other than formato or nome makes the assignment throw.
    ''' nome is safe here because DBNull.ToString gives an empty string.
    ''' </summary>
    Private Sub LoadData(ByVal dr As DataRow, ByRef Dados As stuLAYOUT)
        Dados.id = dr.Item("id")
        Dados.Nome = dr.Item("nome").ToString()
        ' The comando column holds the TCampoLayout integer.
        Dados.Campo = dr.Item("comando")
        If dr.Item("formato") Is DBNull.Value Then
            Dados.Formato = String.Empty
        Else
            Dados.Formato = dr.Item("formato").ToString()
        End If
        Dados.Linha = dr.Item("linha")
        Dados.Tamanho = dr.Item("tamanho")
        Dados.Alinhamento = dr.Item("alinhamento")
        Dados.Ordem = dr.Item("ordem")
        Dados.Secao = dr.Item("secao")
        Dados.TextosEmMaiusculo = dr.Item("textos_maiusculo")
        ' CByte raises an overflow if the stored value is outside 0 to 255, even though Linhas
        ' itself is an Integer.
        Dados.Linhas = CByte(dr.Item("linhas"))
    End Sub

    ''' <summary>
    ''' Validates a row before it is written and returns the first failure found, in this order: no
    ''' logged-in user, empty name, name rejected by AntiSQLIn, format rejected by AntiSQLIn, then a
    ''' duplicate position. Dados is ByRef, so the trimmed Nome and Formato reach the caller's copy
    ''' and are what gets saved.
    ''' </summary>
    Private Function ChecaDados(ByRef Dados As stuLAYOUT, ByVal xDB As IDBConnection, Optional ByVal Alterando As Boolean = False) As ResultadoGravacaoLayout
        If minhaSESSAO.DadosUsuario.ID = 0 Then
            Return ResultadoGravacaoLayout.UsuarioNaoEncontrado
        End If

        'Tira os espaços antes e depois do nome e formato
        If Not String.IsNullOrEmpty(Dados.Nome) Then
            Dados.Nome = Dados.Nome.Trim()
        End If

        If Not String.IsNullOrEmpty(Dados.Formato) Then
            Dados.Formato = Dados.Formato.Trim()
        End If

        ' Checked after trimming, so a name of only spaces becomes empty here and returns
        ' NomeVazio.
        If String.IsNullOrEmpty(Dados.Nome) Then
            Return ResultadoGravacaoLayout.NomeVazio
        ElseIf xDB.AntiSQLIn(Dados.Nome) Then
            Return ResultadoGravacaoLayout.NomeCaracteresInvalidos
        ElseIf xDB.AntiSQLIn(Dados.Formato) Then
            Return ResultadoGravacaoLayout.ValorCaracteresInvalidos
        ElseIf xDB.TemRegistros("select id from holerites_layouts where nome = '" & Dados.Nome.Replace("'", "''") & "' and ordem = " & Dados.Ordem.ToString & " and linha = " & Dados.Linha.ToString & If(Alterando, " and id <> " & Dados.id.ToString, ""), 0) Then
            Return ResultadoGravacaoLayout.OrdemJaExiste
        End If

        Return ResultadoGravacaoLayout.Ok
    End Function

    ''' <summary>
    ''' Inserts one layout row and returns Ok, or returns the ChecaDados failure without writing
    ''' anything. The ByVal copy is trimmed by ChecaDados before the insert uses it.
    ''' </summary>
    Public Function IncluirLayout(ByVal Dados As stuLAYOUT) As ResultadoGravacaoLayout
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        Dim result As ResultadoGravacaoLayout = ChecaDados(Dados, xDB)
        If result <> ResultadoGravacaoLayout.Ok Then Return result

        ' Enum fields are cast to numbers so the columns store the integers that LoadData casts
        ' back.
        xDB.Inicia_Insert("holerites_layouts")
        xDB.Insere_Campo("nome", Dados.Nome, TiposCampos.Texto)
        xDB.Insere_Campo("comando", CInt(Dados.Campo), TiposCampos.Inteiro)
        xDB.Insere_Campo("linha", Dados.Linha, TiposCampos.Inteiro)
        xDB.Insere_Campo("ordem", Dados.Ordem, TiposCampos.Inteiro)
        xDB.Insere_Campo("formato", Dados.Formato, TiposCampos.Texto)
        xDB.Insere_Campo("tamanho", Dados.Tamanho, TiposCampos.Inteiro)
        xDB.Insere_Campo("secao", CByte(Dados.Secao), TiposCampos.Inteiro)
        xDB.Insere_Campo("alinhamento", CByte(Dados.Alinhamento), TiposCampos.Inteiro)
        xDB.Insere_Campo("textos_maiusculo", Dados.TextosEmMaiusculo, TiposCampos.Booleano)
        xDB.Insere_Campo("linhas", Dados.Linhas, TiposCampos.Inteiro)
        xDB.Atualiza()

        ' The log entry records the id read back with RetornaUltimoID after the insert.
        GeraLog(minhaSESSAO, TiposLogs.InclusaoLayoutHolerite, "ID: " & xDB.RetornaUltimoID("holerites_layouts", "").ToString)

        Return result
    End Function

    ''' <summary>
    ''' Updates the row with id xID with all fields of Dados. Validation runs before the update, so
    ''' a missing id with invalid data reports the validation error instead of
    ''' RegistroNaoEncontrado.
    ''' </summary>
    Public Function AlterarLayout(ByVal xID As Integer, ByVal Dados As stuLAYOUT) As ResultadoGravacaoLayout
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
        Dim retorno As ResultadoGravacaoLayout

        ' Setting the id lets the duplicate check in ChecaDados skip this same row.
        Dados.id = xID

        retorno = ChecaDados(Dados, xDB, True)
        If retorno <> ResultadoGravacaoLayout.Ok Then Return retorno

        xDB.Inicia_Update("holerites_layouts")
        xDB.Insere_Campo("nome", Dados.Nome, TiposCampos.Texto)
        xDB.Insere_Campo("comando", CInt(Dados.Campo), TiposCampos.Inteiro)
        xDB.Insere_Campo("linha", Dados.Linha, TiposCampos.Inteiro)
        xDB.Insere_Campo("ordem", Dados.Ordem, TiposCampos.Inteiro)
        xDB.Insere_Campo("formato", Dados.Formato, TiposCampos.Texto)
        xDB.Insere_Campo("tamanho", Dados.Tamanho, TiposCampos.Inteiro)
        xDB.Insere_Campo("secao", CByte(Dados.Secao), TiposCampos.Inteiro)
        xDB.Insere_Campo("alinhamento", CByte(Dados.Alinhamento), TiposCampos.Inteiro)
        xDB.Insere_Campo("textos_maiusculo", Dados.TextosEmMaiusculo, TiposCampos.Booleano)
        xDB.Insere_Campo("linhas", Dados.Linhas, TiposCampos.Inteiro)
        xDB.Insere_Where("id", xID, TiposCampos.Inteiro, "=")

        ' Atualiza returns the affected row count. Zero means no row had this id, and then nothing
        ' is logged.
        If xDB.Atualiza() = 0 Then Return ResultadoGravacaoLayout.RegistroNaoEncontrado

        GeraLog(minhaSESSAO, TiposLogs.AlteracaoLayoutHolerite, "ID: " & xID.ToString)

        Return retorno
    End Function

    ''' <summary>
    ''' Deletes a single layout row by id. With no logged-in user (ID 0) it returns
    ''' UsuarioNaoEncontrado without touching the database.
    ''' </summary>
    Public Function ExcluirLayout(ByVal xID As Integer) As ResultadoExclusaoLayout
        Dim retorno As ResultadoExclusaoLayout = ResultadoExclusaoLayout.Ok

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            retorno = ResultadoExclusaoLayout.UsuarioNaoEncontrado
        End If

        If retorno = ResultadoExclusaoLayout.Ok Then
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
            xDB.Inicia_Delete("holerites_layouts")
            xDB.Insere_Where("id", xID, TiposCampos.Inteiro, "=")

            ' Zero affected rows means the id did not exist, so no log entry is written.
            If xDB.Atualiza() = 0 Then Return ResultadoExclusaoLayout.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, TiposLogs.ExclusaoLayoutHolerite, "ID: " & xID.ToString)
        End If

        Return retorno
    End Function

    ''' <summary>
    ''' Deletes every row stored under this exact name, which removes the whole layout. It also
    ''' returns RegistroNaoEncontrado when no row matched.
    ''' </summary>
    Public Function ExcluirLayout(ByVal Nome As String) As ResultadoExclusaoLayout
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
        Dim retorno As ResultadoExclusaoLayout = ResultadoExclusaoLayout.Ok

        If minhaSESSAO.DadosUsuario.ID = 0 Then
            retorno = ResultadoExclusaoLayout.UsuarioNaoEncontrado
        End If

        If retorno = ResultadoExclusaoLayout.Ok Then
            xDB.Inicia_Delete("holerites_layouts")
            xDB.Insere_Where("nome", Nome, TiposCampos.Texto, "=")

            If xDB.Atualiza() = 0 Then Return ResultadoExclusaoLayout.RegistroNaoEncontrado

            GeraLog(minhaSESSAO, TiposLogs.ExclusaoLayoutHolerite, "Nome: " & Nome)
        End If

        Return retorno
    End Function

    ''' <summary>
    ''' Sets the uppercase-text flag on every row of the named layout at once. It runs no user check
    ''' or validation, writes no log, and ignores the affected row count.
    ''' </summary>
    Public Sub AlteraTextosMaiusculo(ByVal NomeLayout As String, ByVal TextosMaiusculo As Boolean)
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Update("holerites_layouts")
        xDB.Insere_Campo("textos_maiusculo", TextosMaiusculo, TiposCampos.Booleano)

        xDB.Insere_Where("nome", NomeLayout, TiposCampos.Texto, "=")

        xDB.Atualiza()
    End Sub

    ''' <summary>
    ''' Renames a layout by updating the name on all its rows. No validation or duplicate check
    ''' happens here; TestaNomeLayout is the check that covers names.
    ''' </summary>
    Public Sub AlteraNome(ByVal NomeAntigo As String, ByVal NovoNome As String)

        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        xDB.Inicia_Update("holerites_layouts")
        xDB.Insere_Campo("nome", NovoNome, TiposCampos.Texto)
        xDB.Insere_Where("nome", NomeAntigo, TiposCampos.Texto, "=")

        xDB.Atualiza()
    End Sub

    ''' <summary>
    ''' Loads the row with id xID into Dados and returns True. When no row matches it returns False
    ''' and leaves Dados unchanged.
    ''' </summary>
    Public Function LocalizarLayout(ByVal xID As Integer, ByRef Dados As stuLAYOUT) As Boolean
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)
        Dim existe As Boolean = False

        Using dt As DataTable = xDB.RetornaTabela("select * from holerites_layouts where id = " & xID.ToString, 0)
            If dt.Rows.Count > 0 Then
                LoadData(dt.Rows(0), Dados)
                existe = True
            End If
        End Using

        Return existe
    End Function

    ''' <summary>
    ''' Suggests the next order for the named layout: one more than the highest ordem stored under
    ''' that name, or 1 when the layout has no rows.
    ''' </summary>
    Public Function NovaOrdem(ByVal Nome As String) As Integer
        Const ORDEM_PADRAO As Integer = 1
        Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

        ' Sorting by ordem descending puts the highest value in the first row, the only one read.
        Using dt As DataTable = xDB.RetornaTabela("select ordem from holerites_layouts where nome = '" & Nome.Replace("'", "''") & "' order by ordem desc", 1)
            If dt.Rows.Count > 0 Then
                ' For example, if the layout's highest ordem is 4, this returns 5.
                Return CInt(dt.Rows(0).Item("ordem")) + 1
            Else
                Return ORDEM_PADRAO
            End If
        End Using
    End Function

    ''' <summary>
    ''' Gives the translated display label of a field. A value outside the enum leaves the label as
    ''' an empty string, unlike RetornaTextoCampo, which falls back to the fixed-text label.
    ''' </summary>
    Public Function CampoEnumToString(ByVal Campo As TCampoLayout) As String
        Dim NomeCampo As String = ""

        Select Case Campo
            Case TCampoLayout.EmpresaNome
                NomeCampo = minhaSESSAO.TraduzPalavra("Empresa - Nome", False, False)
                Exit Select
            Case TCampoLayout.EmpresaCNPJ
                NomeCampo = minhaSESSAO.TraduzPalavra("Empresa - CNPJ", False, False)
                Exit Select
            Case TCampoLayout.FolhaDescricao
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Descrição", False, False)
                Exit Select
            Case TCampoLayout.FuncionarioNome
                NomeCampo = minhaSESSAO.TraduzPalavra("Funcionário - Nome", False, False)
                Exit Select
            Case TCampoLayout.FuncionarioFuncao
                NomeCampo = minhaSESSAO.TraduzPalavra("Funcionário - Função", False, False)
                Exit Select
            Case TCampoLayout.FuncionarioNFolha
                ' This label is not a single translated phrase. It joins the translated word with
                ' a configurable field name read from the session, whose default is "Nº
                ' Provisório".
                NomeCampo = minhaSESSAO.TraduzPalavra("Funcionário", False, False) & " - " & minhaSESSAO.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório")
                Exit Select
            Case TCampoLayout.FuncionarioAdmissao
                NomeCampo = minhaSESSAO.TraduzPalavra("Funcionário - Admissão", False, False)
                Exit Select
            Case TCampoLayout.EventoNumero
                NomeCampo = minhaSESSAO.TraduzPalavra("Evento - Número", False, False)
                Exit Select
            Case TCampoLayout.EventoDescricao
                NomeCampo = minhaSESSAO.TraduzPalavra("Evento - Descrição", False, False)
                Exit Select
            Case TCampoLayout.FolhaItemQuantidade
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha Item - Quantidade", False, False)
                Exit Select
            Case TCampoLayout.FolhaItemTotalCredito
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha Item - Total Crédito", False, False)
                Exit Select
            Case TCampoLayout.FolhaItemTotalDebitoTributo
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha Item - Total Débito e Tributo", False, False)
                Exit Select
            Case TCampoLayout.FolhaSomaCreditos
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Soma Créditos", False, False)
                Exit Select
            Case TCampoLayout.FolhaDebitosTributos
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Débitos e Tributos", False, False)
                Exit Select
            Case TCampoLayout.FolhaSaldoReceber
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Saldo a receber", False, False)
                Exit Select
            Case TCampoLayout.FolhaSalarioBase
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Salário Base", False, False)
                Exit Select
            Case TCampoLayout.FolhaBaseInss
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Base INSS", False, False)
                Exit Select
            Case TCampoLayout.FolhaBaseFGTS
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Base FGTS", False, False)
                Exit Select
            Case TCampoLayout.FolhaFGTS
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - FGTS", False, False)
                Exit Select
            Case TCampoLayout.FolhaBaseIR
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Base IR", False, False)
                Exit Select
            Case TCampoLayout.FolhaAliquotaIR
                NomeCampo = minhaSESSAO.TraduzPalavra("Folha - Alíquota IR", False, False)
                Exit Select
            Case TCampoLayout.TextoFixo
                NomeCampo = minhaSESSAO.TraduzPalavra("Texto Fixo", False, False)
                Exit Select
        End Select

        Return NomeCampo
    End Function

    ''' <summary>
    ''' Validates a layout name for the user interface and returns a translated message for the
    ''' first problem found, or an empty string when the name is acceptable.
    ''' </summary>
    Public Function TestaNomeLayout(ByVal NomeAntigo As String, ByVal Nome As String) As String
        Dim consulta = New Consultas(minhaSESSAO)
        ' A null Nome throws here, since Trim is called on it directly.
        If Nome.Trim().Length = 0 Then
            Return minhaSESSAO.TraduzPalavra("Preencha o campo", False, False) & " '" & minhaSESSAO.TraduzPalavra("Nome", False, False) & "' " & minhaSESSAO.TraduzPalavra("corretamente", False, False)
        End If

        If consulta.TestaAntiSQLInjection(Nome) Then
            Return minhaSESSAO.TraduzPalavra("O campo", False, False) & " '" & minhaSESSAO.TraduzPalavra("Nome", False, False) & "' " & minhaSESSAO.TraduzPalavra("possui caracteres inválidos", False, False)
        End If

        ' The duplicate lookup runs only for a new layout (no old name) or when the name changed.
        ' The comparison is exact and untrimmed, so changing only letter case or surrounding
        ' spaces still triggers the lookup.
        If String.IsNullOrEmpty(NomeAntigo) OrElse NomeAntigo <> Nome Then
            If consulta.TemRegistros("select id from holerites_layouts where nome = '" & Nome.Replace("'", "''") & "'", 0) Then
                Return minhaSESSAO.TraduzPalavra("Já existe um", False, False) & " '" & minhaSESSAO.TraduzPalavra("Layout", False, False) & "' " & minhaSESSAO.TraduzPalavra("cadastrado com este nome", False, False)
            End If
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Classifies a field by the kind of value it prints. The eleven listed payroll amounts are
    ''' numbers and the admission date is a date. Everything else is text, including EventoNumero
    ''' and FolhaItemQuantidade.
    ''' </summary>
    Public Function RetornaTipoCampo(ByVal campo As TCampoLayout) As TDadosCampo
        Select Case campo
            Case TCampoLayout.FolhaAliquotaIR,
                TCampoLayout.FolhaBaseFGTS,
                TCampoLayout.FolhaBaseInss,
                TCampoLayout.FolhaBaseIR,
                TCampoLayout.FolhaDebitosTributos,
                TCampoLayout.FolhaFGTS,
                TCampoLayout.FolhaItemTotalCredito,
                TCampoLayout.FolhaItemTotalDebitoTributo,
                TCampoLayout.FolhaSalarioBase,
                TCampoLayout.FolhaSaldoReceber,
                TCampoLayout.FolhaSomaCreditos
                Return TDadosCampo.Numero
            Case TCampoLayout.FuncionarioAdmissao
                Return TDadosCampo.Data
            Case Else
                Return TDadosCampo.Texto
        End Select
    End Function

    ''' <summary>
    ''' Imports a layout from a file in the format written by CriaArquivoLayout. The first line
    ''' holds name|uppercase flag|total lines, and each following non-empty line describes one row.
    ''' Messages collect in erros, while Nome, TextosMaiusculo and TotalLinhas are returned to the
    ''' caller. Rows are inserted one by one, so rows saved before a failure stay in the table.
    ''' </summary>
    Public Function ImportarArquivoLayout(ByVal CaminhoArquivo As String, ByRef Nome As String, ByRef TextosMaiusculo As Boolean,
                                            ByVal erros As List(Of String), ByRef TotalLinhas As Integer) As Boolean
        Dim qtdImportados As Integer = 0

        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            Using sr = New IO.StreamReader(CaminhoArquivo, System.Text.Encoding.Default)
                Dim linha As String = sr.ReadLine()
                ' An empty file makes ReadLine return Nothing and this Split throw. Fewer than
                ' three header fields throws at the index access below. Both cases end in the
                ' Catch and return False.
                Dim split = linha.Split(New Char() {Convert.ToChar("|")})

                Nome = split(0)
                ' The name is compared in uppercase, so a stored "Padrao" blocks importing
                ' "PADRAO". The early Return exits the Using, which closes the reader.
                If xDB.TemRegistros("select id from holerites_layouts where upper(nome) = '" & Nome.ToUpper.Replace("'", "''") & "'", 0) Then
                    erros.Add(minhaSESSAO.TraduzPalavra("Já existe um layout cadastrado com este nome", False, False))
                    Return False
                End If

                ' Boolean.TryParse accepts "True" or "False" in any letter case, matching the
                ' CBool(...).ToString text the exporter writes.
                If Not Boolean.TryParse(split(1), TextosMaiusculo) Then
                    erros.Add(minhaSESSAO.TraduzPalavra("Falha ao verificar textos em maíusculo", False, False))
                    Return False
                End If

                If Not Integer.TryParse(split(2), TotalLinhas) Then
                    erros.Add(minhaSESSAO.TraduzPalavra("Falha ao verificar número de linhas", False, False))
                    Return False
                End If

                'APAGA SE TIVER MESMO NOME DO LAYOUT A SER IMPORTADO
                xDB.Inicia_Delete("holerites_layouts")
                ' Clears any rows stored under exactly this name, so the rows inserted below start
                ' from an empty layout.
                xDB.Insere_Where("nome", Nome, TiposCampos.Texto, "=")
                xDB.Atualiza()

                While sr.EndOfStream = False
                    linha = sr.ReadLine()

                    ' Blank lines are skipped, so a trailing empty line in the file is harmless.
                    If Not String.IsNullOrEmpty(linha) Then
                        Dim layout = New stuLAYOUT
                        split = linha.Split(New Char() {Convert.ToChar("|")})

                        ' Values from the header line are copied onto every row, which keeps name,
                        ' uppercase flag and total lines the same across the layout.
                        layout.Linhas = TotalLinhas
                        layout.Nome = Nome
                        layout.TextosEmMaiusculo = TextosMaiusculo
                        ' An unrecognised section word becomes Rodape, and an unrecognised
                        ' alignment word below becomes Centro. Neither adds an error.
                        layout.Secao = RetornaTipoSecao(split(0))
                        ' The label read is passed through TraduzPalavra before lookup, so a match
                        ' depends on what TraduzPalavra returns for that text. A label that
                        ' matches nothing becomes TextoFixo silently.
                        layout.Campo = RetornaCampoPorNome(minhaSESSAO.TraduzPalavra(split(1), False, False))
                        layout.Formato = split(2)
                        ' CByte and CInt throw on non-numeric or out-of-range text. Linha and
                        ' Ordem both go through CByte, so values above 255 fail, and the exception
                        ' ends the whole import in the Catch.
                        layout.Linha = CByte(split(3))
                        layout.Alinhamento = RetornaTipoAlinhamento(split(4))
                        layout.Tamanho = CInt(split(5))
                        layout.Ordem = CByte(split(6))
                        ' Each failed row adds one message and is skipped; the loop goes on with
                        ' the next line.
                        Select Case IncluirLayout(layout)
                            Case ResultadoGravacaoLayout.NomeCaracteresInvalidos
                                erros.Add(minhaSESSAO.TraduzPalavra("Campo nome", False, False) & " '" & Nome & "' " & minhaSESSAO.TraduzPalavra("possui caracteres inválidos", False, False))
                            Case ResultadoGravacaoLayout.NomeVazio
                                erros.Add(minhaSESSAO.TraduzPalavra("Nome do layout vazio", False, False))
                            Case ResultadoGravacaoLayout.OrdemJaExiste
                                erros.Add(minhaSESSAO.TraduzPalavra("O campo", False, False) & " '" & split(1) & "' " & minhaSESSAO.TraduzPalavra("está com ordem já em uso na linha", False, False))
                            Case ResultadoGravacaoLayout.ValorCaracteresInvalidos
                                erros.Add(minhaSESSAO.TraduzPalavra("Campo formato possui caracteres inválidos", False, False))
                            Case ResultadoGravacaoLayout.RegistroNaoEncontrado
                                erros.Add(minhaSESSAO.TraduzPalavra("Registro não encontrado", False, False))
                            Case ResultadoGravacaoLayout.UsuarioNaoEncontrado
                                erros.Add(minhaSESSAO.TraduzPalavra("Usuário não encontrado", False, False))
                            Case ResultadoGravacaoLayout.Ok
                                qtdImportados += 1
                        End Select

                        ' After a ninth message the import stops with a closing message. It
                        ' reports True if at least one row was saved, even though errors occurred.
                        If erros.Count > 8 Then
                            erros.Add(minhaSESSAO.TraduzPalavra("Verifique os erros acima e recomeçe a importação", False, False))

                            If qtdImportados > 0 Then
                                Return True
                            Else
                                Return False
                            End If
                        End If
                    End If
                End While

                sr.Close()
            End Using

            ' Reaching the end returns True only with no messages and at least one row. For
            ' example, three rows where one hits OrdemJaExiste leave two rows saved but return
            ' False.
            If erros.Count = 0 And qtdImportados > 0 Then
                Return True
            End If

            Return False
        Catch ex As Exception
            erros.Add(ex.Message)
            GravaErro(minhaSESSAO, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the named layout to CaminhoArquivo in the pipe-delimited format that
    ''' ImportarArquivoLayout reads, replacing any existing file.
    ''' </summary>
    Public Function CriaArquivoLayout(ByVal NomeLayout As String, ByVal CaminhoArquivo As String) As Boolean
        Dim consulta = New Consultas(minhaSESSAO)
        Try
            ' The name is matched in uppercase. Rows are ordered by section, line and order, so
            ' the file lists the layout in print order.
            Dim tabela As DataTable = consulta.RetornaTabela("select * from HOLERITES_LAYOUTS where ucase(nome) = '" & NomeLayout.ToUpper.Replace("'", "''") & "' order by secao, linha, ordem", 0, False)
            Using sw = New IO.StreamWriter(CaminhoArquivo, False, System.Text.Encoding.Default)
                ' The header line is written from the first row only. When the layout has no rows
                ' the file is created empty, and importing that file later fails.
                If tabela.Rows.Count <> 0 Then
                    sw.Write(tabela.Rows(0).Item("nome"))
                    sw.Write("|")
                    sw.Write(CBool(tabela.Rows(0).Item("TEXTOS_MAIUSCULO")).ToString)
                    sw.Write("|")
                    sw.WriteLine(tabela.Rows(0).Item("linhas"))
                End If

                ' Each row becomes section|field label|format|line|alignment|size|order, the same
                ' seven positions the importer reads as split(0) to split(6).
                For Each row As DataRow In tabela.Rows
                    sw.Write(RetornaTextoTipoSecao(CByte(row.Item("secao"))))
                    sw.Write("|")
                    sw.Write(RetornaTextoCampo(CInt(row.Item("COMANDO"))))
                    sw.Write("|")

                    ' A null format leaves the field empty between the pipes, and the importer
                    ' reads it back as an empty string.
                    If Not IsDBNull(row.Item("FORMATO")) Then
                        sw.Write(row.Item("FORMATO"))
                    End If

                    sw.Write("|")
                    sw.Write(row.Item("LINHA"))
                    sw.Write("|")
                    sw.Write(RetornaTextoTipoAlinhamento(CInt(row.Item("ALINHAMENTO"))))
                    sw.Write("|")
                    sw.Write(row.Item("tamanho"))
                    sw.Write("|")
                    sw.WriteLine(row.Item("ordem"))
                Next

                sw.Flush()
                sw.Close()
                sw.Dispose()
            End Using
            ' True once the file is written; an error is logged and gives False.
            Return True
        Catch ex As Exception
            GravaErro(minhaSESSAO, ex)
        End Try
    End Function

#Region " Internal "

    ''' <summary>
    ''' Section word written to files; RetornaTipoSecao reads it back. Any value other than
    ''' Cabecalho or Detalhe is written as RODAPE.
    ''' </summary>
    Private Function RetornaTextoTipoSecao(ByVal Secao As TSecaoLayout) As String
        Select Case Secao
            Case TSecaoLayout.Cabecalho
                Return "CABEÇALHO"
            Case TSecaoLayout.Detalhe
                Return "DETALHE"
            Case Else
                Return "RODAPE"
        End Select
    End Function

    Private Function RetornaTextoTipoAlinhamento(ByVal Alinhamento As TipoAlinhamento) As String
        Select Case Alinhamento
            Case TipoAlinhamento.Direito
                Return "DIREITA"
            Case TipoAlinhamento.Esquerda
                Return "ESQUERDA"
            Case Else
                Return "CENTRO"
        End Select
    End Function

    ''' <summary>
    ''' Inverse of RetornaTextoTipoSecao. Input is uppercased first, so "detalhe" matches, and any
    ''' unknown word becomes Rodape.
    ''' </summary>
    Private Function RetornaTipoSecao(ByVal Secao As String) As TSecaoLayout
        Select Case Secao.ToUpper
            Case "CABEÇALHO"
                Return TSecaoLayout.Cabecalho
            Case "DETALHE"
                Return TSecaoLayout.Detalhe
            Case Else
                Return TSecaoLayout.Rodape
        End Select
    End Function

    ''' <summary>
    ''' Inverse of RetornaTextoTipoAlinhamento. Input is uppercased, and anything other than DIREITA
    ''' or ESQUERDA becomes Centro.
    ''' </summary>
    Private Function RetornaTipoAlinhamento(ByVal Alinhamento As String) As TipoAlinhamento
        Select Case Alinhamento.ToUpper
            Case "DIREITA"
                Return TipoAlinhamento.Direito
            Case "ESQUERDA"
                Return TipoAlinhamento.Esquerda
            Case Else
                Return TipoAlinhamento.Centro
        End Select
    End Function

    ''' <summary>
    ''' Field label written to exported files. It uses the same texts as CampoEnumToString, so
    ''' RetornaCampoPorNome can map the label back to the enum.
    ''' </summary>
    Private Function RetornaTextoCampo(ByVal NomeCampo As TCampoLayout) As String
        Select Case NomeCampo
            Case TCampoLayout.EmpresaNome
                Return minhaSESSAO.TraduzPalavra("Empresa - Nome", False, False)
            Case TCampoLayout.EmpresaCNPJ
                Return minhaSESSAO.TraduzPalavra("Empresa - CNPJ", False, False)
            Case TCampoLayout.FolhaDescricao
                Return minhaSESSAO.TraduzPalavra("Folha - Descrição", False, False)
            Case TCampoLayout.FuncionarioNome
                Return minhaSESSAO.TraduzPalavra("Funcionário - Nome", False, False)
            Case TCampoLayout.FuncionarioFuncao
                Return minhaSESSAO.TraduzPalavra("Funcionário - Função", False, False)
            Case TCampoLayout.FuncionarioNFolha
                Return minhaSESSAO.TraduzPalavra("Funcionário", False, False) & " - " & minhaSESSAO.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório")
            Case TCampoLayout.FuncionarioAdmissao
                Return minhaSESSAO.TraduzPalavra("Funcionário - Admissão", False, False)
            Case TCampoLayout.EventoNumero
                Return minhaSESSAO.TraduzPalavra("Evento - Número", False, False)
            Case TCampoLayout.EventoDescricao
                Return minhaSESSAO.TraduzPalavra("Evento - Descrição", False, False)
            Case TCampoLayout.FolhaItemQuantidade
                Return minhaSESSAO.TraduzPalavra("Folha Item - Quantidade", False, False)
            Case TCampoLayout.FolhaItemTotalCredito
                Return minhaSESSAO.TraduzPalavra("Folha Item - Total Crédito", False, False)
            Case TCampoLayout.FolhaItemTotalDebitoTributo
                Return minhaSESSAO.TraduzPalavra("Folha Item - Total Débito e Tributo", False, False)
            Case TCampoLayout.FolhaSomaCreditos
                Return minhaSESSAO.TraduzPalavra("Folha - Soma Créditos", False, False)
            Case TCampoLayout.FolhaDebitosTributos
                Return minhaSESSAO.TraduzPalavra("Folha - Débitos e Tributos", False, False)
            Case TCampoLayout.FolhaSaldoReceber
                Return minhaSESSAO.TraduzPalavra("Folha - Saldo a receber", False, False)
            Case TCampoLayout.FolhaSalarioBase
                Return minhaSESSAO.TraduzPalavra("Folha - Salário Base", False, False)
            Case TCampoLayout.FolhaBaseInss
                Return minhaSESSAO.TraduzPalavra("Folha - Base INSS", False, False)
            Case TCampoLayout.FolhaBaseFGTS
                Return minhaSESSAO.TraduzPalavra("Folha - Base FGTS", False, False)
            Case TCampoLayout.FolhaFGTS
                Return minhaSESSAO.TraduzPalavra("Folha - FGTS", False, False)
            Case TCampoLayout.FolhaBaseIR
                Return minhaSESSAO.TraduzPalavra("Folha - Base IR", False, False)
            Case TCampoLayout.FolhaAliquotaIR
                Return minhaSESSAO.TraduzPalavra("Folha - Alíquota IR", False, False)
            Case TCampoLayout.TextoFixo
                Return minhaSESSAO.TraduzPalavra("Texto Fixo", False, False)
            ' Unknown values are written as the fixed-text label, so on import they come back as
            ' TextoFixo.
            Case Else
                Return minhaSESSAO.TraduzPalavra("Texto Fixo", False, False)
        End Select
    End Function

    ''' <summary>
    ''' Maps a translated label back to its field, so each Case here must use the same text as
    ''' RetornaTextoCampo for that field.
    ''' </summary>
    Private Function RetornaCampoPorNome(ByVal NomeCampo As String) As TCampoLayout
        ' The Case expressions are not constants, so they are evaluated in order until one equals
        ' NomeCampo, calling TraduzPalavra for each label tried, and the first match wins.
        Select Case NomeCampo
            Case minhaSESSAO.TraduzPalavra("Empresa - Nome", False, False)
                Return TCampoLayout.EmpresaNome
            Case minhaSESSAO.TraduzPalavra("Empresa - CNPJ", False, False)
                Return TCampoLayout.EmpresaCNPJ
            Case minhaSESSAO.TraduzPalavra("Folha - Descrição", False, False)
                Return TCampoLayout.FolhaDescricao
            Case minhaSESSAO.TraduzPalavra("Funcionário - Nome", False, False)
                Return TCampoLayout.FuncionarioNome
            Case minhaSESSAO.TraduzPalavra("Funcionário - Função", False, False)
                Return TCampoLayout.FuncionarioFuncao
            Case minhaSESSAO.TraduzPalavra("Funcionário", False, False) & " - " & minhaSESSAO.RetornaNomeCampo("CONFIG_Nome_Pessoas_NFolha", "Nº Provisório")
                Return TCampoLayout.FuncionarioNFolha
            Case minhaSESSAO.TraduzPalavra("Funcionário - Admissão", False, False)
                Return TCampoLayout.FuncionarioAdmissao
            Case minhaSESSAO.TraduzPalavra("Evento - Número", False, False)
                Return TCampoLayout.EventoNumero
            Case minhaSESSAO.TraduzPalavra("Evento - Descrição", False, False)
                Return TCampoLayout.EventoDescricao
            Case minhaSESSAO.TraduzPalavra("Folha Item - Quantidade", False, False)
                Return TCampoLayout.FolhaItemQuantidade
            Case minhaSESSAO.TraduzPalavra("Folha Item - Total Crédito", False, False)
                Return TCampoLayout.FolhaItemTotalCredito
            Case minhaSESSAO.TraduzPalavra("Folha Item - Total Débito e Tributo", False, False)
                Return TCampoLayout.FolhaItemTotalDebitoTributo
            Case minhaSESSAO.TraduzPalavra("Folha - Soma Créditos", False, False)
                Return TCampoLayout.FolhaSomaCreditos
            Case minhaSESSAO.TraduzPalavra("Folha - Débitos e Tributos", False, False)
                Return TCampoLayout.FolhaDebitosTributos
            Case minhaSESSAO.TraduzPalavra("Folha - Saldo a receber", False, False)
                Return TCampoLayout.FolhaSaldoReceber
            Case minhaSESSAO.TraduzPalavra("Folha - Salário Base", False, False)
                Return TCampoLayout.FolhaSalarioBase
            Case minhaSESSAO.TraduzPalavra("Folha - Base INSS", False, False)
                Return TCampoLayout.FolhaBaseInss
            Case minhaSESSAO.TraduzPalavra("Folha - Base FGTS", False, False)
                Return TCampoLayout.FolhaBaseFGTS
            Case minhaSESSAO.TraduzPalavra("Folha - FGTS", False, False)
                Return TCampoLayout.FolhaFGTS
            Case minhaSESSAO.TraduzPalavra("Folha - Base IR", False, False)
                Return TCampoLayout.FolhaBaseIR
            Case minhaSESSAO.TraduzPalavra("Folha - Alíquota IR", False, False)
                Return TCampoLayout.FolhaAliquotaIR
            Case minhaSESSAO.TraduzPalavra("Texto Fixo", False, False)
                Return TCampoLayout.TextoFixo
            ' Any text that matches no label, including an empty one, becomes TextoFixo instead of
            ' raising an error.
            Case Else
                Return TCampoLayout.TextoFixo
        End Select
    End Function

#End Region

End Class
