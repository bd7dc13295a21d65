' Keeps the health plan's age bands in plano_saude_faixas and prices an employee's plan from them,
' plus a conditional discount record in des_cond_plano_saude. RetornarDadosPlanoSaude loads the
' dependents and checks the employee's birth date. It then reads the bands through RetornarFaixas
' and sums BuscaCustoFaixa's cost for the employee and each dependent. Bands are replaced by
' ExcluirFaixas followed by one IncluirFaixa per band, and the shared gerouLog flag lets that
' sequence write log code 74 once per instance.
Imports Galnelia.DBA

Public Class PlanoSaude

    '------------------------------------------------------------------------------
    ' ESTRUTURAS, ENUMERADORES....
    '------------------------------------------------------------------------------
    Public Structure stuPLANO_SAUDE_FAIXA
        Dim ID As Integer
        Dim EventoID As Integer
        ''' <summary>
        ''' Upper age limit of the band, inclusive, since BuscaCustoFaixa compares with &lt;=.
        ''' </summary>
        Dim Idade As Integer
        Dim Custo As Single
    End Structure

    Public Structure stuDADOS_PLANO_SAUDE
        ''' <summary>
        ''' Sum of band costs; it stays 0 and ListaFaixas stays Nothing when
        ''' ResultadoValidacaoCalculo is DataNascimentoVazia.
        ''' </summary>
        Dim ValorTotalPlano As Double
        Dim ResultadoValidacaoCalculo As ResultadoValidacaoCalculoPlanoSaude
        Dim ListaFaixas As List(Of stuPLANO_SAUDE_FAIXA)
        Dim ListaDependentes As List(Of FuncionariosDependentes.stuDependente)
    End Structure

    Public Enum ResultadoValidacaoCalculoPlanoSaude
        OK
        DataNascimentoVazia
    End Enum

    Public Structure stuDADOS_DESCONTO_CONDICIONAL
        Dim EventoID As Integer
        Dim LimiteFaltas As Double
        Dim PercentualDesconto As Single
    End Structure

    '------------------------------------------------------------------------------
    ' Variaveis Locais
    '------------------------------------------------------------------------------
    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' Set by the first IncluirFaixa or ExcluirFaixas call on this instance and never reset, so
    ''' later calls on the same object skip GeraLog.
    ''' </summary>
    Private gerouLog As Boolean

#Region "Class New Function"
    '------------------------------------------------------------------------------
    '   Construtor da CLASSE
    '------------------------------------------------------------------------------
    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
    End Sub
#End Region

#Region "Incluir|Excluir"

    ''' <summary>
    ''' Inserts the band as given, with no check on order or overlap; RetornarFaixas returns bands
    ''' by id and BuscaCustoFaixa takes the first that fits, so id order must follow ascending
    ''' Idade.
    ''' </summary>
    Public Sub IncluirFaixa(ByVal Faixa As stuPLANO_SAUDE_FAIXA)
        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            xDB.Inicia_Insert("plano_saude_faixas")
            xDB.Insere_Campo("evento_id", Faixa.EventoID, TiposCampos.Inteiro)
            xDB.Insere_Campo("idade", Faixa.Idade, TiposCampos.Inteiro)
            xDB.Insere_Campo("custo", Faixa.Custo, TiposCampos.Decimal)
            xDB.Atualiza()

            If Not gerouLog Then
                Call GeraLog(minhaSESSAO, 74)
                gerouLog = True
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

    Public Sub ExcluirFaixas()
        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            ' No Insere_Where is added, so every band is removed.
            xDB.Inicia_Delete("plano_saude_faixas")
            xDB.Atualiza()

            If Not gerouLog Then
                Call GeraLog(minhaSESSAO, 74)
                gerouLog = True
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function RetornarDadosPlanoSaude(ByVal FuncionarioID As Integer) As stuDADOS_PLANO_SAUDE
        Dim Funcionarios As New Funcionarios(minhaSESSAO)
        Dim Dados As New stuDADOS_PLANO_SAUDE

        ' Dependents are loaded before the birth-date check, so the list comes back even when the
        ' calculation is refused.
        Dados.ListaDependentes = New FuncionariosDependentes(minhaSESSAO).RetornaDependentes(FuncionarioID)

        ' Only the employee's birth date is compared with Nothing, the default value of its type;
        ' dependents' dates are used as given.
        If Funcionarios.RetornaNascimento(FuncionarioID) = Nothing Then
            Dados.ResultadoValidacaoCalculo = ResultadoValidacaoCalculoPlanoSaude.DataNascimentoVazia
            Return Dados
        End If

        Dados.ResultadoValidacaoCalculo = ResultadoValidacaoCalculoPlanoSaude.OK

        Dados.ListaFaixas = RetornarFaixas()

        ' Employee and dependents are each priced by age against the same band list; e.g. an
        ' employee aged 40 with a child aged 8 adds the costs of the bands covering 40 and 8.
        Dim PessoaIdade As Integer = RetornaIdade(Funcionarios.RetornaNascimento(FuncionarioID))
        Dados.ValorTotalPlano += BuscaCustoFaixa(PessoaIdade, Dados.ListaFaixas)

        For Each Dependente In Dados.ListaDependentes
            PessoaIdade = RetornaIdade(Dependente.Nascimento)
            Dados.ValorTotalPlano += BuscaCustoFaixa(PessoaIdade, Dados.ListaFaixas)
        Next

        Return Dados

    End Function

    Public Function RetornarFaixas() As List(Of stuPLANO_SAUDE_FAIXA)
        Try
            Dim Faixas As New List(Of stuPLANO_SAUDE_FAIXA)

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            Dim xDT As DataTable = xDB.RetornaTabela("SELECT * FROM plano_saude_faixas ORDER BY id")
            Dim Dados As stuPLANO_SAUDE_FAIXA

            For Each xDR As DataRow In xDT.Rows
                CarregaDados(xDR, Dados)
                ' The structure is copied on Add, so reusing Dados for every row leaves earlier
                ' entries unchanged.
                Faixas.Add(Dados)
            Next

            Return Faixas

        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function RetornarEventoID() As Integer
        Try
            Dim EventoID As Integer

            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            Dim xDT As DataTable = xDB.RetornaTabela("SELECT evento_id FROM plano_saude_faixas", 1)

            ' Returns the evento_id of the first row read, or 0 when no band exists.
            If xDT.Rows.Count > 0 Then
                EventoID = CInt(xDT.Rows(0).Item("evento_id"))
            End If

            Return EventoID
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function ExistePlanoSaude() As Boolean
        Try

            Dim Faixas As List(Of stuPLANO_SAUDE_FAIXA)

            Faixas = RetornarFaixas()

            ' True means at least one band, which BuscaCustoFaixa requires.
            Return (Faixas.Count > 0)

        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "Desconto Condicional"

    Public Sub IncluiDescontoCondicional(ByVal Dados As stuDADOS_DESCONTO_CONDICIONAL)
        ' All three conditional-discount methods do nothing when ESPECIAL_WELLELIX_PHD is off,
        ' and LozalizaDescontoCondicional then returns False.
        If Not ESPECIAL_WELLELIX_PHD Then
            Exit Sub
        End If

        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            ' Adds a row without clearing old ones; LozalizaDescontoCondicional reads only the
            ' first row, so calling ExcluiDescontoCondicional first leaves the new row as the only
            ' one.
            xDB.Inicia_Insert("des_cond_plano_saude")
            xDB.Insere_Campo("evento_id", Dados.EventoID, TiposCampos.Inteiro)
            xDB.Insere_Campo("limite_faltas", Dados.LimiteFaltas, TiposCampos.Decimal)
            xDB.Insere_Campo("percentual_desconto", Dados.PercentualDesconto, TiposCampos.Decimal)
            xDB.Atualiza()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub ExcluiDescontoCondicional()
        If Not ESPECIAL_WELLELIX_PHD Then
            Exit Sub
        End If

        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            xDB.Inicia_Delete("des_cond_plano_saude")
            xDB.Atualiza()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function LozalizaDescontoCondicional(ByRef Dados As stuDADOS_DESCONTO_CONDICIONAL) As Boolean
        If Not ESPECIAL_WELLELIX_PHD Then
            Return False
        End If

        Try
            Dim xDB As IDBConnection = Cria_Database(minhaSESSAO)

            Dim xDT As DataTable = xDB.RetornaTabela("SELECT * FROM des_cond_plano_saude", 1)

            ' Only the first row is read; with no row, Dados is left unchanged.
            If xDT.Rows.Count > 0 Then
                Dados.EventoID = CInt(xDT.Rows(0).Item("evento_id"))
                Dados.LimiteFaltas = CDbl(xDT.Rows(0).Item("limite_faltas"))
                Dados.PercentualDesconto = CSng(xDT.Rows(0).Item("percentual_desconto"))
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns the cost of the first band, in list order, whose Idade is at least PessoaIdade,
    ''' falling back to the last band's cost. With bands (18, 100), (29, 150), (59, 300): age 10
    ''' gives 100, age 30 gives 300, age 70 matches none and also gets 300. An empty list makes
    ''' Count - 1 equal -1, and the List indexer throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function BuscaCustoFaixa(ByVal PessoaIdade As Integer, PlanoSaudeFaixas As List(Of stuPLANO_SAUDE_FAIXA)) As Single

        Dim CustoFaixa As Single = PlanoSaudeFaixas(PlanoSaudeFaixas.Count - 1).Custo  'Coloca o custo da ultima faixa para o caso de ser da terceira idade ou maior

        For i = 0 To (PlanoSaudeFaixas.Count - 1)

            If PessoaIdade <= PlanoSaudeFaixas(i).Idade Then
                CustoFaixa = PlanoSaudeFaixas(i).Custo
                Exit For
            End If

        Next

        Return CustoFaixa

    End Function

#Region "Funções Auxiliares"

    Private Sub CarregaDados(ByRef xDR As DataRow, ByRef Dados As stuPLANO_SAUDE_FAIXA)
        With xDR
            Dados.ID = CInt(.Item("id"))
            Dados.EventoID = CInt(.Item("evento_id"))
            Dados.Idade = CInt(.Item("idade"))
            Dados.Custo = CSng(.Item("custo"))
        End With
    End Sub

#End Region

End Class
