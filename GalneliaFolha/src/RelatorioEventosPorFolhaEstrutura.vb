Imports System.Text

''' <summary>
''' Builds one row per organisational unit with a quantity and total pair for up to four items,
''' a net total, and a level. The totals arrays use index 0 to 3 for columns evento1 to evento4.
''' </summary>
Public Class RelatorioEventosPorFolhaEstrutura

    'CLASSE QUE GERA O RELATÓRIO DE EVENTOS POR FOLHA E ESTRUTURA

#Region "Variáveis"

    Private minhaSessao As Sessao

    Private tabelaRelatorio As DataTable
    'Tabela final utilizada no relatório

    Private idEmpresa As Integer
    'ID da Empresa

    Private eventosDescricao(3) As String
    'Guarda a descrição do evento sempre nivelado com o índice do evento na tabela criada: EVENTO1 = [Descrição do evento] smp se mantendo na posição 0 na matriz eventos. 

    Private eventosQuantidadeTotal(3) As Double
    'Guarda o valor total da quantidade para cada coluna de evento. Índice zero na matriz corresponde a coluna: Evento1_quantidade

    Private eventosTipoValor(3) As Eventos.TipoValor
    'Armazena o tipo de valor de cada evento, necessário para formatar o valor da quantidade na hora de mostrar na tela.
    'Índice zero nessa matriz faz referência aos valores do evento que será mostrado na coluna: Evento1_quantidade

    Private quantColunasEventos As Integer
    'Contém a quantidade total de eventos que serão apresentados no relatório.

    Private lstEventosOmitidos As StringBuilder
    'Guarda a relação dos eventos que foram omitidos, caso existam

    Private quantEventosOmitidos As Integer
    'Acumula a quantidade de eventos omitidos do relatório. Todos os eventos da lista lstEventosOmitidos são contabilizados

    Private eventosTotal(3) As Double
    'Totaliza o valor de cada evento para colocar no rodapé das colunas de valor correspondentes / 'tem que ser igual aos valores das colunas

    Private totalFinalTodasEstruturas As Double
    'totaliza o valor total global (Geral)

    Private Const QUANT_MAXIMA_COLUNAS_EVENTOS As Integer = 4
    'Corresponde a quantidade máxima de eventos que podem ser mostrados no relatório

    Private Const QUANT_MAXIMA_EVENTOS_OMITIDOS As Integer = 10
    'Corresponde a quantidade de eventos omitidos que serão exibidos no rodapé do relatório. A partir da 11ª exibir: 'Entre outros'.

#End Region

#Region "Propriedades"

    Public ReadOnly Property QuantidadeMaximaColunasEventos() As Integer
        Get
            Return QUANT_MAXIMA_COLUNAS_EVENTOS
        End Get
    End Property

    ''' <summary>
    ''' The index runs from 0 to 3 and matches evento1 to evento4. Columns no item claimed
    ''' return an empty string.
    ''' </summary>
    Default Public ReadOnly Property EventoDescricao(ByVal indice As Integer) As String
        'Retonar a descrição do evento de acordo com o Índice
        Get
            Return eventosDescricao(indice)
        End Get
    End Property

    ''' <summary>
    ''' Hours columns show the floored total through HoraMinutos, matching how
    ''' FormataValoresQuantidades shows each row.
    ''' </summary>
    Public ReadOnly Property EventoQuantidadeTotal(ByVal indice As Integer) As String
        'Retona o detalhe do evento, quantidade ou total
        Get
            If eventosTipoValor(indice) = Eventos.TipoValor.Horas Then
                Return modPUBLICO.HoraMinutos(CInt(Math.Floor(eventosQuantidadeTotal(indice))))
            Else
                Return modPUBLICO.AcertaSeparador(eventosQuantidadeTotal(indice))
            End If
        End Get
    End Property

    Public ReadOnly Property EventoTotal(ByVal indice As Integer) As String
        Get
            Return modPUBLICO.AcertaSeparador(eventosTotal(indice))
        End Get
    End Property

    Public ReadOnly Property TotalFinal() As String
        'Retornar o total final com todas as estruturas
        Get
            Return modPUBLICO.AcertaSeparador(totalFinalTodasEstruturas)
        End Get
    End Property

    Public ReadOnly Property EventosOmitidos() As String
        'Retorna a lista dos eventos omitidos do relatório separados por: [vbCrLf]
        Get
            Return lstEventosOmitidos.ToString
        End Get
    End Property

#End Region

#Region "Métodos"

    Public Sub New(ByVal sessao As Sessao)
        Me.minhaSessao = sessao
    End Sub

    Public Function RetornaDadosRelatorio(ByVal FolhaID As Integer, ByVal Eventos As String(), ByVal EmpresaID As Integer,
                                          ByVal TipoContrato As TipoContrato?, ByVal FuncaoID As Integer,
                                          ByVal DepartamentoID As Integer, ByVal Filtro1ID As Integer, ByVal Filtro2ID As Integer,
                                          ByVal Filtro3ID As Integer, ByVal Filtro4ID As Integer, ByVal Filtro5ID As Integer,
                                          ByVal SomarEstruturas As Boolean) As Relatorios.stuRELATORIO

        ''FUNÇÃO QUE INICIALIZA O PROCESSAMENTO DOS DADOS
        ''RETORNA O DATATABLE CONFORME LAYOUT DE RELATÓRIO DESTA CLASSE

        Dim conBanco As New Consultas(minhaSessao)
        Dim bUsuario As New Usuarios(minhaSessao)
        Dim bEmpresa As New Empresas(minhaSessao, False)
        Dim bFolha As New Folha(minhaSessao)

        Dim sbsubtitulo As New StringBuilder
        Dim sbSQL As New StringBuilder

        Dim retornoStu As New Relatorios.stuRELATORIO

        Dim restricoes As String
        Dim eventosIDs As String


        'Zera a estrutura de retorno
        retornoStu = Nothing
        'Inicia as variáveis
        InicializaVariaveis()

        sbsubtitulo.Append(minhaSessao.TraduzPalavra("Folha", False, False))
        sbsubtitulo.Append(": ")
        sbsubtitulo.Append(bFolha.RetornaDescricao(FolhaID))
        sbsubtitulo.Append(". ")

        ' Each id passes through CLng, so only numeric text reaches the IN list. A non-numeric
        ' id throws here, before any query runs.
        eventosIDs = "(" + String.Join(", ", Array.ConvertAll(Eventos, Function(id) CLng(id).ToString)) + ")"

        sbSQL.Append("SELECT f.empresa_id, e.descricao AS estrutura, t.evento_tipo, t.evento_tipo_valor, t.evento, t.ordem, e.cod_estrutura as cod_estrutura, ")
        sbSQL.Append("CASE WHEN t.quantidade IS NULL THEN 0 ELSE t.quantidade END AS quantidade, CASE WHEN t.total IS NULL THEN 0 ELSE t.total END AS total ")
        sbSQL.Append("FROM estruturas e ")
        ' LEFT JOIN keeps units that have no employees or no selected items, so parent units
        ' still get a row to receive rolled-up values. INNER JOIN lists only units that have
        ' items in this payroll.
        If SomarEstruturas Then
            sbSQL.Append("LEFT JOIN funcionarios f ON f.estrutura_id = e.id LEFT JOIN (")
        Else
            sbSQL.Append("INNER JOIN funcionarios f ON f.estrutura_id = e.id INNER JOIN (")
        End If
        sbSQL.Append("SELECT est.id, e.tipo AS evento_tipo, e.tipo_valor AS evento_tipo_valor, e.descricao AS evento, e.ordem, SUM(fi.quantidade) AS quantidade, SUM(fi.total) AS total ")
        sbSQL.Append("FROM folha_itens fi ")
        sbSQL.Append("INNER JOIN funcionarios f ON f.id = fi.funcionario_id ")
        sbSQL.Append("INNER JOIN estruturas est ON est.id = f.estrutura_id ")
        sbSQL.Append("INNER JOIN eventos e ON e.id = fi.evento_id ")
        sbSQL.Append("WHERE e.id IN ")
        sbSQL.Append(eventosIDs)
        sbSQL.Append(" AND fi.folha_id = ")
        sbSQL.Append(FolhaID)
        sbSQL.Append(" GROUP BY est.id, e.tipo, e.tipo_valor, e.descricao, e.ordem) t ON t.id = e.id ")
        ' The null branch keeps the unit rows produced by the LEFT JOIN when no employee
        ' matched.
        sbSQL.Append("WHERE (f.invisivel = ")
        sbSQL.Append(conBanco.BooleanSQL(False))
        sbSQL.Append(" or f.invisivel is null) ")
        ' The filters below are moved into the item sums before ORDER BY, so a unit counts only the
        ' chosen employees' items and parent units keep their row for the roll-up.
        Dim inicioFiltros As Integer = sbSQL.Length

        If EmpresaID > 0 Then
            sbsubtitulo.Append(minhaSessao.TraduzPalavra("Empresa", False, False))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bEmpresa.RetornaNome(EmpresaID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" and f.empresa_id = ")
            sbSQL.Append(EmpresaID.ToString)
        Else
            ' The restriction text is appended right after "IN ", so it must already be a
            ' parenthesised list. An empty result means no company filter is applied.
            restricoes = bUsuario.RetornaRestricoesEmpresas(minhaSessao.DadosUsuario.ID)

            If Not String.IsNullOrEmpty(restricoes) Then
                sbSQL.Append(" and f.empresa_id IN ")
                sbSQL.Append(restricoes)
            End If
        End If

        If TipoContrato IsNot Nothing Then
            sbsubtitulo.Append(minhaSessao.TraduzPalavra("Tipo Contrato", False, False))
            sbsubtitulo.Append(": ")

            ' Contract type 1 is labelled Horista and any other value Mensalista. The SQL
            ' filter uses the byte value either way.
            If CByte(TipoContrato) = 1 Then
                sbsubtitulo.Append(minhaSessao.TraduzPalavra("Horista", False, False))
            Else
                sbsubtitulo.Append(minhaSessao.TraduzPalavra("Mensalista", False, False))
            End If
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.tipo_contrato = ")
            sbSQL.Append(CByte(TipoContrato).ToString)
        End If

        If FuncaoID > 0 Then
            Dim bFuncao As New Funcoes(minhaSessao)

            sbsubtitulo.Append(minhaSessao.TraduzPalavra("Função", False, False))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bFuncao.RetornaDescricao(FuncaoID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.funcao_id = ")
            sbSQL.Append(FuncaoID.ToString)
        End If

        If DepartamentoID > 0 Then
            Dim bDepartamento As New Departamentos(minhaSessao)

            sbsubtitulo.Append(minhaSessao.TraduzPalavra("Departamento", False, False))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bDepartamento.RetornaDescricao(DepartamentoID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.departamento_id = ")
            sbSQL.Append(DepartamentoID.ToString)
        Else
            ' Same rule as the company restriction: an empty result leaves departments
            ' unfiltered.
            restricoes = bUsuario.RetornaRestricoesDepartamentos(minhaSessao.DadosUsuario.ID)

            If Not String.IsNullOrEmpty(restricoes) Then
                sbSQL.Append(" AND f.departamento_id IN ")
                sbSQL.Append(restricoes)
            End If
        End If

        If Filtro1ID > 0 Then
            Dim bFiltro1 As New Filtro1(minhaSessao)

            sbsubtitulo.Append(minhaSessao.LerConfig("Nome_Filtro1"))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bFiltro1.RetornaDescricao(Filtro1ID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.filtro1_id = ")
            sbSQL.Append(Filtro1ID.ToString)
        End If

        If Filtro2ID > 0 Then
            Dim bFiltro2 As New Filtro2(minhaSessao)

            sbsubtitulo.Append(minhaSessao.LerConfig("Nome_Filtro2"))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bFiltro2.RetornaDescricao(Filtro2ID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.filtro2_id = ")
            sbSQL.Append(Filtro2ID.ToString)
        End If

        If Filtro3ID > 0 Then
            Dim bFiltro3 As New Filtro3(minhaSessao)

            sbsubtitulo.Append(minhaSessao.LerConfig("Nome_Filtro3"))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bFiltro3.RetornaDescricao(Filtro3ID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.filtro3_id = ")
            sbSQL.Append(Filtro3ID.ToString)
        End If

        If Filtro4ID > 0 Then
            Dim bFiltro4 As New Filtro4(minhaSessao)

            sbsubtitulo.Append(minhaSessao.LerConfig("Nome_Filtro4"))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bFiltro4.RetornaDescricao(Filtro4ID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.filtro4_id = ")
            sbSQL.Append(Filtro4ID.ToString)
        End If

        If Filtro5ID > 0 Then
            Dim bFiltro5 As New Filtro5(minhaSessao)

            sbsubtitulo.Append(minhaSessao.LerConfig("Nome_Filtro5"))
            sbsubtitulo.Append(": ")
            sbsubtitulo.Append(bFiltro5.RetornaDescricao(Filtro5ID))
            sbsubtitulo.Append(". ")

            sbSQL.Append(" AND f.filtro5_id = ")
            sbSQL.Append(Filtro5ID.ToString)
        End If

        Dim filtros As String = sbSQL.ToString(inicioFiltros, sbSQL.Length - inicioFiltros)
        sbSQL.Remove(inicioFiltros, filtros.Length).Replace(" GROUP BY est.id", filtros & " GROUP BY est.id")
        ' Sorting by cod_estrutura keeps each unit's rows together, which TrataDataTable needs
        ' to build one row per unit. It also puts a parent code before its longer child codes,
        ' which the bottom-up roll-up relies on. Ordering by ordem decides which items claim
        ' the four columns first.
        sbSQL.Append(" ORDER BY e.cod_estrutura, t.ordem")

        TrataDataTable(conBanco.RetornaTabela(sbSQL.ToString, 0, False))
        FormataTabulacaoNomeEstrutura()

        If SomarEstruturas AndAlso tabelaRelatorio.Rows.Count > 0 Then
            CalculaValoresEstruturasSuperiores()
        End If

        ' CalculaTotais reads the quantity columns as numbers, so it runs before
        ' FormataValoresQuantidades rewrites them as display text.
        CalculaTotais(SomarEstruturas)
        FormataValoresQuantidades()
        ' ExcluiEstruturasEmBranco converts every shown event total with CDbl, so null totals
        ' must already be replaced here.
        FormataValoresNulos()

        'FUNÇÃO QUE EXCLUI AS ESTRUTURAS SEM MOVIMENTAÇÃO:
        ExcluiEstruturasEmBranco()
        'A função será chamada no final, após os totalizadores serem adicionados às tabelas

        retornoStu.DT = tabelaRelatorio
        retornoStu.Logo = bEmpresa.RetornaLogo(If(EmpresaID > 0, EmpresaID, Me.idEmpresa))
        retornoStu.Subtitulo = sbsubtitulo.ToString

        Return retornoStu
    End Function

    ''' <summary>
    ''' A unit is removed only if its net total is zero and every shown event total is zero. A
    ''' unit whose additions and deductions cancel out still appears. Rows are visited from last
    ''' to first so RemoveAt does not shift rows not yet checked.
    ''' </summary>
    Private Sub ExcluiEstruturasEmBranco()

        'Exclui as estruturas onde não existam valores / Obs.: Chamada deste método:
        'RetornaDadosRelatorio()

        'Flag que indica que todos os valores da coluna estão zerados
        Dim vazio As Boolean

        Dim indexColuna As Integer

        'Percorre as estruturas da última para a primeira
        For linha = tabelaRelatorio.Rows.Count - 1 To 0 Step -1

            'Analisa o total final de cada estrutura assim como o total em cada evento
            If CDbl(tabelaRelatorio.Rows(linha)("estrutura_total_final")) = 0 Then
                vazio = True
                For indexColuna = 0 To quantColunasEventos - 1

                    'Se pelo menos um dos eventos tiver valor então exibir estrutura
                    If CDbl(tabelaRelatorio.Rows(linha)("evento" & (indexColuna + 1).ToString & "_total")) <> 0 Then
                        vazio = False
                        Exit For
                    End If
                Next

                If vazio Then
                    tabelaRelatorio.Rows.RemoveAt(linha)
                    'Vai ao loop na próxima estrutura
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Must run before TrataDataTable, because RetornaNumeroColuna treats empty descriptions as
    ''' free columns. idEmpresa starts at 1 and is replaced only when the query returns rows.
    ''' </summary>
    Private Sub InicializaVariaveis()

        'Monta a estrutura e inicializa variáveis para nova pesquisa
        'Obs.: Função chamada em: [RetornaDadosRelatorio()]

        'Estrutura da tabela final:
        Me.tabelaRelatorio = New DataTable

        tabelaRelatorio.Columns.Add("estrutura_descricao")
        tabelaRelatorio.Columns.Add("evento1_quantidade")
        tabelaRelatorio.Columns.Add("evento1_total")
        tabelaRelatorio.Columns.Add("evento2_quantidade")
        tabelaRelatorio.Columns.Add("evento2_total")
        tabelaRelatorio.Columns.Add("evento3_quantidade")
        tabelaRelatorio.Columns.Add("evento3_total")
        tabelaRelatorio.Columns.Add("evento4_quantidade")
        tabelaRelatorio.Columns.Add("evento4_total")
        tabelaRelatorio.Columns.Add("estrutura_total_final")
        tabelaRelatorio.Columns.Add("estrutura_nivel")
        tabelaRelatorio.Columns.Add("evento")

        'Inicialiazação variáveis
        Me.idEmpresa = 1
        Me.eventosDescricao = {"", "", "", ""}
        Me.eventosQuantidadeTotal = New Double(3) {}
        Me.eventosTotal = New Double(3) {}
        Me.totalFinalTodasEstruturas = 0
        Me.eventosTipoValor = New Eventos.TipoValor(3) {}

        Me.quantColunasEventos = 0

        Me.lstEventosOmitidos = New StringBuilder
        Me.quantEventosOmitidos = 0

    End Sub

    Private Sub TrataDataTable(ByVal dt As DataTable)
        If dt.Rows.Count = 0 Then Return
        Dim dr As DataRow
        Dim indexColuna As Integer
        Dim nomeEstrutura As String

        'Remove eventos omitidos
        TrataEventosOmitidos(dt)

        'Tratar a tabela para apresentar os dados de cada estrutura em linhas únicas
        dr = tabelaRelatorio.NewRow
        indexColuna = Nothing
        nomeEstrutura = Nothing

        dr("estrutura_descricao") = String.Empty 'Condição inicial do IF: Deve ser diferente do nome da estrutura

        For Each linha As DataRow In dt.Rows
            'Condição para identificar se a estrutura é nova na iteração ou não
            'Os dados da linha só entram nas colunas de valor da estrutura

            'quando o ID é 'null', 'e uma das quebras. Quando for null, é substituído pelo nome na instrução acima
            If CStr(dr("estrutura_descricao")) <> CStr(linha("estrutura")) AndAlso CStr(dr("estrutura_descricao")) <> String.Empty Then

                'Em caso de valores nulos, jogar zero:
                If IsDBNull(dr("estrutura_total_final")) Then dr("estrutura_total_final") = "0"

                'Conversão para 'String' justifica-se pela instrução acima que colocra: String.empty
                'Se obtiver valor menor que Zero então zera o valor
                If CDbl(dr("estrutura_total_final")) < 0 Then
                    dr("estrutura_total_final") = "0"
                End If

                dr("estrutura_total_final") = modPUBLICO.AcertaSeparador(CDbl(dr("estrutura_total_final")))
                tabelaRelatorio.Rows.Add(dr)

                'Recria a instância da linha
                dr = tabelaRelatorio.NewRow
            End If
            'Eventos do tipo 1 são 'descontados' no final da linha
            'Os demais tipos são 'acrescidos' no final da linha

            'Se o evento não for nulo, Verifica se a coluna é a mesma e a estrutura é a mesma

            'ENTÃO PREPARA A LINHA <dr> PARA RECEBER OS DADOS ADICIONADOS A SEGUIR COM A INSTRUÇÃO: 'TrataLinha()'

            If linha("evento") Is DBNull.Value Then
                dr("estrutura_descricao") = linha("estrutura")
                dr("estrutura_nivel") = linha("cod_estrutura").ToString.Length / 3

            ElseIf indexColuna = RetornaNumeroColuna(CStr(linha("evento"))) AndAlso nomeEstrutura = CStr(linha("estrutura")) Then
                TrataLinha(linha, dr, indexColuna, False)

            Else
                'Atribui o número da linha para a próxima iteração: Loop
                indexColuna = RetornaNumeroColuna(CStr(linha("evento")))
                nomeEstrutura = CStr(linha("estrutura"))
                TrataLinha(linha, dr, indexColuna, True)
            End If

        Next

        'As linhas são adicionadas na próxima iteração do Loop, a última linha após a saída
        'não é tratada dentro do Loop. Esta é tratada fora do Loop para adicionar a linha corretamente.

        'Inserir a última linha / Repetindo o mesmo procedimento para o Loop

        'Em caso de valores nulos, jogar zero:
        If IsDBNull(dr("estrutura_total_final")) Then dr("estrutura_total_final") = "0"

        'Conversão para 'String' justifica-se pela instrução acima que colocra: String.empty
        'Se obtiver valor menor que Zero então zera o valor
        If CDbl(dr("estrutura_total_final")) < 0 Then
            dr("estrutura_total_final") = "0"
        End If

        dr("estrutura_total_final") = modPUBLICO.AcertaSeparador(CDbl(dr("estrutura_total_final")))
        tabelaRelatorio.Rows.Add(dr)

        'Retonar o código da empresa => Parâmetro necessário para os filtros
        If Not IsDBNull(dt.Rows(0)("empresa_id")) Then
            Me.idEmpresa = CInt(dt.Rows(0)("empresa_id"))
        Else
            Me.idEmpresa = 0
        End If


    End Sub

    ''' <summary>
    ''' Only the first four distinct items met in query order are kept. Because rows are ordered
    ''' by unit first, these are the first four found while scanning units in code order, not
    ''' the four lowest ordem values overall. Rows with a null evento are units without items
    ''' and are always kept.
    ''' </summary>
    Private Sub TrataEventosOmitidos(ByRef dt As DataTable)

        'Função que separa, exclui e grava os dados dos eventos que serão omitidos do relatório / 'Sub-rotina'
        'Os eventos mantidos são referências aos 4 eventos contidos nas colunas: Evento1 - 4 

        If dt.Rows.Count <> 0 Then
            Dim lstEventosLimite As List(Of String) 'Estrutura contendo os eventos que serão exibidos

            lstEventosLimite = New List(Of String)

            'pequeno laço para selecionar apenas os 4 primeiros eventos que serão exibidos: lstEventosLimite
            For linha = 0 To dt.Rows.Count - 1
                If Not IsDBNull(dt.Rows(linha).Item("evento")) Then
                    'Eventos únicos
                    If Not lstEventosLimite.Contains(CStr(dt.Rows(linha).Item("evento"))) Then
                        ' The literal 4 must match QUANT_MAXIMA_COLUNAS_EVENTOS and the four
                        ' column pairs created in InicializaVariaveis.
                        If lstEventosLimite.Count < 4 Then
                            lstEventosLimite.Add(CStr(dt.Rows(linha).Item("evento")))
                        End If
                    End If
                End If
            Next

            'Remove os eventos omitidos
            For linha = dt.Rows.Count - 1 To 0 Step -1
                If Not IsDBNull(dt.Rows(linha).Item("evento")) Then
                    'Eventos únicos
                    If Not lstEventosLimite.Contains(CStr(dt.Rows(linha).Item("evento"))) Then
                        AdicionaEventoOmitido(CStr(dt.Rows(linha).Item("evento")))
                        dt.Rows.RemoveAt(linha)
                    End If
                End If
            Next

        End If

    End Sub

    Private Sub AdicionaEventoOmitido(ByVal evento As String)
        'Necessário para pode acrescentar os valores a cada novo evento na lista, pois até aqui os eventos só podem ser acrescidos 
        If quantEventosOmitidos <= QUANT_MAXIMA_EVENTOS_OMITIDOS AndAlso Array.IndexOf(lstEventosOmitidos.ToString.Split(New String() {vbCrLf}, StringSplitOptions.None), evento) < 0 Then

            If lstEventosOmitidos.Length > 0 Then
                'Apenas adiciona a quebra de linha se já existe algum evento (Evita começar com uma quebra
                'na string)
                lstEventosOmitidos.Append(vbCrLf)
            End If

            quantEventosOmitidos += 1

            If quantEventosOmitidos > QUANT_MAXIMA_EVENTOS_OMITIDOS Then
                'A sequência de exibição deverá ser assim:
                '# Evento - 1 até 10
                '# [vbCrLf]
                '# Entre outros

                'Utilizamos um número limite e inserimos o '...Entre outros.'
                lstEventosOmitidos.Append(vbCrLf)
                lstEventosOmitidos.Append(minhaSessao.TraduzPalavra("Entre outros", False, False))

                'Pega os eventos até a ultima possição permitida
            Else
                lstEventosOmitidos.Append(evento)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Copies one source row into its column pair of the unit row. Items with evento_tipo 1 are
    ''' subtracted from the net total, other types are added, and a null type leaves it
    ''' unchanged. Example: additions of 1000 and 200 with a deduction of 150 give 1050.
    ''' </summary>
    Private Sub TrataLinha(ByVal linha_origem As DataRow, ByRef linha_destino As DataRow, ByVal numero_coluna As Integer, ByVal calcularTotal As Boolean)

        Dim tipoValor As Eventos.TipoValor, valorQuantidade As Double


        'Adiciona os dados da linha orginal na linha de destino
        linha_destino("estrutura_descricao") = linha_origem("estrutura")
        linha_destino("estrutura_nivel") = linha_origem("cod_estrutura").ToString.Length / 3

        tipoValor = CType(CByte(linha_origem("evento_tipo_valor")), Eventos.TipoValor)
        If IsDBNull(linha_origem("quantidade")) Then
            valorQuantidade = 0
        Else
            valorQuantidade = CDbl(linha_origem("quantidade"))
        End If

        'Armazena a descrição e o tipovalor de cada um dos eventos na matriz para ser apresentado no relatório

        'O número da coluna menos um corresponde à posição nas matrizes:
        '*******************************************************************
        'coluna1:EVENTO1 = posição [0] ... coluna4:EVENTO4 = posição [3] 
        eventosDescricao(numero_coluna - 1) = CStr(linha_origem("evento"))
        eventosTipoValor(numero_coluna - 1) = tipoValor

        'Inclui as informações dos eventos nas colunas
        linha_destino("evento" & numero_coluna & "_quantidade") = valorQuantidade

        If IsDBNull(linha_origem("total")) Then
            linha_destino("evento" & numero_coluna & "_total") = "0"
        Else
            linha_destino("evento" & numero_coluna & "_total") = modPUBLICO.AcertaSeparador(CStr(linha_origem("total")))
        End If

        If calcularTotal Then

            'Caso tenha valor já no acumulador recuperar o mesmo, 
            'Caso contrário retornar Zero, é necessário para a primeira linha da(s) estrutura(s)
            Dim somaEstrutura As Double = If(IsDBNull(linha_destino("estrutura_total_final")), 0, CDbl(linha_destino("estrutura_total_final")))

            If Not IsDBNull(linha_origem("evento_tipo")) Then
                If CInt(linha_origem("evento_tipo")) <> 1 Then
                    linha_destino("estrutura_total_final") = (somaEstrutura + If(IsDBNull(linha_origem("total")), 0, CDbl(linha_origem("total"))))
                Else
                    linha_destino("estrutura_total_final") = (somaEstrutura - If(IsDBNull(linha_origem("total")), 0, CDbl(linha_origem("total"))))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns the 1-based column for the item description: the slot already holding it, or
    ''' else the first empty slot. Matching is by description text, not by id.
    ''' quantColunasEventos keeps the highest column used, so later loops cover only filled
    ''' columns.
    ''' </summary>
    Private Function RetornaNumeroColuna(ByVal evento As String) As Integer

        ' After TrataEventosOmitidos at most four distinct items remain, so a matching or
        ' empty slot is always found.
        Dim indexColuna As Integer = QUANT_MAXIMA_COLUNAS_EVENTOS

        'Iterar o laço até encontrar a posição onde a descrição seja vazia ('String.empty') ou a descrição
        'seja igual ao evento informado.
        For posicao = 0 To QUANT_MAXIMA_COLUNAS_EVENTOS - 1
            'Array com os dados da descriçao de cada evento / nivela linha com a coluna
            If eventosDescricao(posicao) = String.Empty OrElse evento = eventosDescricao(posicao) Then

                'Recebe o valor da número da coluna na posição onde encontrar a correspondência 
                indexColuna = posicao + 1
                Exit For
            End If
        Next

        'Sempre acrecenta o numero da coluna para utilizar quando todos os dados estiverem acumulados
        If indexColuna > quantColunasEventos Then
            quantColunasEventos = indexColuna
        End If

        Return indexColuna

    End Function

    ''' <summary>
    ''' Quantity columns are already filled by FormataValoresQuantidades when this runs. Null
    ''' totals become "0,00".
    ''' </summary>
    Private Sub FormataValoresNulos()

        'Função que formata os valores nulos da coluna como Zero, de acordo com tipoDeValor do Evento (Horas ou Dinheiro)
        'Função chamada na função: 'RetornaDadosRelatorio(...)'

        For Each linha As DataRow In tabelaRelatorio.Rows
            For indexColuna = 1 To quantColunasEventos  'Formata apenas os eventos de interesse de exibição

                If IsDBNull("evento" & indexColuna & "_quantidade") Then
                    If eventosTipoValor(indexColuna - 1) = Eventos.TipoValor.Horas Then
                        linha("evento" & indexColuna & "_quantidade") = "00:00"
                    Else
                        linha("evento" & indexColuna & "_quantidade") = "0,00"
                    End If
                End If

                If IsDBNull(linha("evento" & indexColuna & "_total")) Then
                    linha("evento" & indexColuna & "_total") = "0,00"
                End If

            Next
        Next

    End Sub

    ''' <summary>
    ''' Walks each event column from the last row up, summing sibling rows at the same level.
    ''' When the level drops, the sum is added to the nearest row above at that level. Example:
    ''' A(level 1)=0, B(2)=10, C(2)=5 gives 5+10=15, which is added to A. A's new value then
    ''' becomes the running sum for its own parent.
    ''' </summary>
    Private Sub CalculaValoresEstruturasSuperiores()

        'Variáveis auxiliares para os cálculos
        Dim somaEvento As Double = 0
        Dim somaValor As Double = 0 'A partir da estrutura indicada pela flag nivelAtual, a soma é feito até o termino da estrutura
        Dim nomeColunaEvento As String
        Dim nomeColunaTotal As String
        Dim nivelAtual As Integer = 0  'ZERO para indicar 'não iniciado'

        'Iteração por coluna de eventos
        For indexEvento = 0 To quantColunasEventos - 1
            somaEvento = 0
            somaValor = 0
            nomeColunaEvento = "evento" & (indexEvento + 1).ToString & "_quantidade"
            nomeColunaTotal = "evento" & (indexEvento + 1).ToString & "_total"

            'Iteração de linha por coluna de evento, vai do laço mais interno para o mais externo
            'Inicia com o valor da última estrutura especificada para ir recupernado os níveis inferiores

            'o 'tabelaRelatorio.Rows.Count - 1' retorna sempre a 'última linha', este valor é setado sempre que mudar o índice do nível,
            'referência para próxima estrutura superior, onde os valores da linha inferior já foram acumulados 
            nivelAtual = CInt(tabelaRelatorio.Rows(tabelaRelatorio.Rows.Count - 1)("estrutura_nivel"))


            For indexLinha = tabelaRelatorio.Rows.Count - 1 To 0 Step -1

                Dim nivel As Integer = CInt(tabelaRelatorio.Rows(indexLinha)("estrutura_nivel"))

                Select Case nivel
                    Case Is = nivelAtual
                        'Adiciona os valores do nível à variável até encontra um nível superior. Lembrando que o cálculo
                        'só é setado com a coluna está incrementada, quando segundo teste se nível é menor
                        If Not IsDBNull(tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento)) Then
                            somaEvento += CDbl(tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento))
                        Else
                            tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento) = "0"
                        End If

                        If Not IsDBNull(tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal)) Then
                            somaValor += CDbl(tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal))
                        Else
                            tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal) = "0"
                        End If

                    Case Is < nivelAtual
                        'Esta condição significa que a linha corrente agora pertence a uma estrutura superior,
                        'então é necessário gravar a soma da mesma na respectiva linha
                        AdicionaValorEstruturaSuperior(indexEvento, indexLinha, nivel, somaEvento, somaValor)

                    ' The row is deeper than the rows just summed, so the scan has finished a
                    ' sibling subtree. Its sum goes to the nearest row above at one level
                    ' higher than those rows, and the sum restarts from this row.
                    Case Is > nivelAtual
                        'Acrecentar na linha da estrutura superior. Isso só ocorre
                        'quando já foram percorridos todos as estruturas inferiores e existe um evento de
                        'estrutura superior nas posições subsequentes, também inferiores  

                        AdicionaValorEstruturaSuperior(indexEvento, indexLinha, nivelAtual - 1, somaEvento, somaValor)

                End Select

                ' Restarts the running sums from the row just reached. For a parent, the row
                ' already holds its own value plus the children added above, so the total
                ' keeps carrying upward.
                If Not nivel = nivelAtual Then
                    'Atribui o valor do evento corrente à variável para ser utilizado nas próximas iterações,
                    'porém um novo valor é adicionado à variável se ocorre na mesma estrutura 

                    If Not IsDBNull(tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento)) Then
                        somaEvento = CDbl(tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento))
                    Else
                        somaEvento = 0
                    End If

                    If Not IsDBNull(tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal)) Then
                        somaValor = CDbl(tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal))
                    Else
                        somaValor = 0
                    End If

                End If

                nivelAtual = nivel
            Next

        Next

        SomaTotaisLinhas()

    End Sub

    ''' <summary>
    ''' Searches upward from linhaAtual, itself included, for the first row at the given level,
    ''' which is the parent in code order. It adds the sums there and writes them back as
    ''' AcertaSeparador text. If no such row exists, nothing changes.
    ''' </summary>
    Private Sub AdicionaValorEstruturaSuperior(ByVal indiceEvento As Integer, ByVal linhaAtual As Integer, ByVal nivelAtual As Integer, ByVal somaQuantidade As Double, ByVal somaTotal As Double)

        Dim numeroColunaEvento As Integer = indiceEvento + 1
        Dim nomeColunaEvento As String = "evento" & numeroColunaEvento.ToString & "_quantidade"
        Dim nomeColunaTotal As String = "evento" & numeroColunaEvento.ToString & "_total"
        Dim quantidade As Double, total As Double

        For indexLinha = linhaAtual To 0 Step -1
            If CInt(tabelaRelatorio.Rows(indexLinha)("estrutura_nivel")) = nivelAtual Then

                If IsDBNull(tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento)) Then
                    quantidade = somaQuantidade
                Else
                    quantidade = CDbl(tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento)) + somaQuantidade
                End If

                If IsDBNull(tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal)) Then
                    total = somaTotal
                Else
                    total = CDbl(tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal)) + somaTotal
                End If

                tabelaRelatorio.Rows(indexLinha)(nomeColunaEvento) = modPUBLICO.AcertaSeparador(quantidade)
                tabelaRelatorio.Rows(indexLinha)(nomeColunaTotal) = modPUBLICO.AcertaSeparador(total)
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Adds somaEstrutura to the nearest row at or above linhaAtual with the given level. Only
    ''' the first match is changed.
    ''' </summary>
    Private Sub AdicionaValorTotaisLinhas(ByVal linhaAtual As Integer, ByVal nivelAtual As Integer, ByVal somaEstrutura As Double)
        Dim total As Double = 0

        For indexLinha = linhaAtual To 0 Step -1
            If CInt(tabelaRelatorio.Rows(indexLinha)("estrutura_nivel")) = nivelAtual Then

                total = CDbl(tabelaRelatorio.Rows(indexLinha)("estrutura_total_final")) + somaEstrutura
                tabelaRelatorio.Rows(indexLinha)("estrutura_total_final") = modPUBLICO.AcertaSeparador(total)
                somaEstrutura = CDbl(modPUBLICO.AcertaSeparador(total))
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same bottom-up walk as CalculaValoresEstruturasSuperiores, applied to the net total. It
    ''' runs once after all columns because the net total belongs to the row, not to a column.
    ''' </summary>
    Private Sub SomaTotaisLinhas()

        Dim somaValor As Double = 0
        Dim nivelAtual As Integer = 0
        Dim nivel As Integer = 0 'ZERO para indicar 'não iniciado'

        nivelAtual = CInt(tabelaRelatorio.Rows(tabelaRelatorio.Rows.Count - 1)("estrutura_nivel"))

        For indexLinha = tabelaRelatorio.Rows.Count - 1 To 0 Step -1

            nivel = CInt(tabelaRelatorio.Rows(indexLinha)("estrutura_nivel"))

            Select Case CInt(nivel)

                Case Is = nivelAtual
                    somaValor += CDbl(tabelaRelatorio.Rows(indexLinha)("estrutura_total_final"))

                Case Is < nivelAtual
                    AdicionaValorTotaisLinhas(indexLinha, nivel, somaValor)

                Case Is > nivelAtual
                    AdicionaValorTotaisLinhas(indexLinha, nivelAtual - 1, somaValor)

            End Select

            'Atribui o valor do evento corrente à variável para ser utilizado nas próximas iterações
            If Not nivel = nivelAtual Then
                somaValor = CDbl(tabelaRelatorio.Rows(indexLinha)("estrutura_total_final"))
                nivelAtual = nivel
            End If

        Next

    End Sub

    ''' <summary>
    ''' Indents 4 spaces per level below 1. Level 1 gets none and level 3 gets 8 spaces. The
    ''' roll-up reads estrutura_nivel, not the description, so indenting before it does not
    ''' affect the sums.
    ''' </summary>
    Private Sub FormataTabulacaoNomeEstrutura()

        'Função que tabula o nome da estrutura para efeito visual na visualização do relatório. Para cada nível
        'da estrutura é adicionado uma pequena margem do texto

        For Each linha As DataRow In tabelaRelatorio.Rows
            linha("estrutura_descricao") = StrDup((CInt(linha("estrutura_nivel")) - 1) * 4, " ") & linha("estrutura_descricao").ToString

        Next

    End Sub

    ''' <summary>
    ''' With roll-up, only level-1 rows are summed because they already include their
    ''' descendants; otherwise every row is summed. The net grand total is recalculated in each
    ''' column pass and comes out the same each time.
    ''' </summary>
    Private Sub CalculaTotais(ByVal somarEstruturas As Boolean)

        Dim quantColunasEventos = Me.quantColunasEventos - 1

        'Iterar as colunas da tabela para cálcular os totais
        For indexColuna = 0 To quantColunasEventos

            Dim totalQuantidade As Double = 0
            Dim totalItem As Double = 0
            Dim totalTotalFinal As Double = 0

            For Each linha As DataRow In tabelaRelatorio.Rows
                If somarEstruturas Then
                    If CInt(linha("estrutura_nivel")) = 1 Then
                        totalQuantidade += CDbl(linha("evento" & (indexColuna + 1) & "_quantidade"))
                        totalItem += CDbl(linha("evento" & (indexColuna + 1) & "_total"))
                        totalTotalFinal += CDbl(linha("estrutura_total_final"))
                    End If
                Else
                    If Not IsDBNull(linha("evento" & (indexColuna + 1) & "_quantidade")) Then
                        totalQuantidade += CDbl(linha("evento" & (indexColuna + 1) & "_quantidade"))
                    End If

                    If Not IsDBNull(linha("evento" & (indexColuna + 1) & "_total")) Then
                        totalItem += CDbl(linha("evento" & (indexColuna + 1) & "_total"))
                    End If

                    totalTotalFinal += CDbl(linha("estrutura_total_final"))
                End If
            Next

            'Atribui os totais à matriz para ser acessada pelo relatório:
            Me.eventosQuantidadeTotal(indexColuna) = totalQuantidade
            Me.eventosTotal(indexColuna) = totalItem
            Me.totalFinalTodasEstruturas = CDbl(modPUBLICO.AcertaSeparador(totalTotalFinal))

        Next

    End Sub

    ''' <summary>
    ''' Hours quantities are floored before HoraMinutos, so 90.9 is passed as 90. Other
    ''' quantities go through AcertaSeparador. Nulls become 0 first.
    ''' </summary>
    Private Sub FormataValoresQuantidades()

        'Função para formatar os valores das quantidades na hora de apresentar na tabela
        'Os valores todos finais são canvertidos para String 

        'Iterar as linhas e colunas da tabela
        For Each linha As DataRow In tabelaRelatorio.Rows
            For indexColuna = 0 To quantColunasEventos - 1

                Dim valEvento As String

                valEvento = "evento" & (indexColuna + 1).ToString & "_quantidade"

                If IsDBNull(linha(valEvento)) = True Then
                    linha(valEvento) = "0"
                End If

                'Formatando a saída de acordo com o tipo de evento: Horas ou Dinheiro
                If eventosTipoValor(indexColuna) = Eventos.TipoValor.Horas Then
                    linha(valEvento) = modPUBLICO.HoraMinutos(CInt(Math.Floor(CDbl(linha(valEvento)))))
                Else
                    linha(valEvento) = modPUBLICO.AcertaSeparador(CDbl(linha(valEvento)))
                End If

            Next
        Next

    End Sub

#End Region

End Class
