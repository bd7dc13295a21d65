Partial Public Class IntegracaoSistemas

    ''' <summary>
    ''' Preenche os itens do funcionário na folha cujo evento tem coluna do Ponto Galnelia 4 com os
    ''' valores do Ponto4 no período da folha e recalcula o desconto condicional do plano de saúde.
    ''' A quantidade de um evento em horas fica em minutos; o evento na tabela de equivalência recebe
    ''' o valor da sua faixa e o multiplicador vale sobre a quantidade. O item de salário base do
    ''' mensalista fica como a folha o preencheu.
    ''' Retorna "" ou a mensagem; AbortarTudo indica que nenhum funcionário poderá ser importado.
    ''' </summary>
    Private Function _ImportaEventosPonto4(ByVal FolhaID As Integer, ByVal FuncionarioID As Integer, ByRef AbortarTudo As Boolean) As String
        Dim stConfigP4 As stConfigP4 = RetornaConfigIntegracaoP4()
        Dim stFolha As New Folha.stFolha
        Dim stFuncionario As New Funcionarios.stuFuncionario
        Dim stEvento As New Eventos.stEvento
        Dim stFolhaItem As New FolhaItens.stuFolhaItens
        Dim clsFolha As New Folha(minhaSessao)
        Dim clsFunc As New Funcionarios(minhaSessao)
        Dim clsEvento As New Eventos(minhaSessao)
        Dim clsItens As New FolhaItens(minhaSessao)
        Dim ColunasNaoEncontradas As New List(Of String)
        Dim ItensImportados As New List(Of FolhaItens.stuFolhaItens)
        Dim TotaisDecimais As Boolean
        'Valores do funcionário por tipo de coluna (Eventos.TipoColunaP4): linhas de nome, unitário, quantidade e total
        Dim listaEventos(1)(,) As String

        If Not stConfigP4.Ativar Then
            AbortarTudo = True
            Return minhaSessao.TraduzPalavra("A integração com o Ponto Galnelia 4 está desativada", False, False) & "."
        End If
        If Not clsFolha.LocalizarFolha(FolhaID, stFolha) Then
            AbortarTudo = True
            Return minhaSessao.TraduzPalavra("Folha não encontrada", False, False) & "."
        End If
        If Not clsFunc.LocalizarFuncionario(FuncionarioID, stFuncionario) Then
            Return minhaSessao.TraduzPalavra("Funcionário não encontrado", False, False) & "."
        End If

        Dim Ponto4 As New Ponto4DLL.clsP4_PRINCIPAL
        Ponto4.CaminhoAplicacao = stConfigP4.Caminho
        Dim varOK As Boolean = False
        Dim Inicializado As Boolean = Ponto4.Inicializar(varOK)
        If Inicializado Then
            Dim Calculos As New Ponto4DLL.clsCALCULOS
            TotaisDecimais = Calculos.TotaisDecimaisMiniFolha
            listaEventos(Eventos.TipoColunaP4.Calculos) = Calculos.RetornaValoresMiniFolhaNet(stFuncionario.NFolha, stFolha.PeriodoInicio, stFolha.PeriodoFim, Eventos.TipoColunaP4.Calculos)
            listaEventos(Eventos.TipoColunaP4.Eventos) = Calculos.RetornaValoresMiniFolhaNet(stFuncionario.NFolha, stFolha.PeriodoInicio, stFolha.PeriodoFim, Eventos.TipoColunaP4.Eventos)
        End If
        Ponto4.Finalizar()
        Ponto4 = Nothing
        GC.Collect()

        If Not Inicializado Then
            AbortarTudo = True
            Return minhaSessao.TraduzPalavra("Não foi possível abrir o Ponto Galnelia 4", False, False) & "."
        End If

        For Each EventoID As Integer In clsEvento.RetornaEventosFuncionario(FuncionarioID)
            If clsEvento.LocalizarEvento(EventoID, stEvento) AndAlso Not String.IsNullOrEmpty(stEvento.ColunaP4) AndAlso
               clsItens.LocalizaFolhaItemPorEventoID(FolhaID, EventoID, FuncionarioID, stFolhaItem) Then
                'Mesma regra da inclusão do funcionário na folha (Folha.InsereFuncionarioFolha)
                If stEvento.ImportUsoMensalista = Eventos.TipoUsoMensalista.SalarioBase AndAlso stFuncionario.TipoContrato = TipoContrato.Mensalista AndAlso
                   stEvento.TipoColunaP4 = Eventos.TipoColunaP4.Calculos Then Continue For
                If ProcuraValoresEventosP4(If(stEvento.TipoValor = Eventos.TipoValor.Horas, QuantidadesEmMinutos(listaEventos(stEvento.TipoColunaP4), TotaisDecimais), listaEventos(stEvento.TipoColunaP4)), stEvento.ColunaP4, stFolhaItem) Then
                    If stEvento.ImportModoCalculo = Eventos.ModoCalculoImportacao.TabelaEquivalencia Then stFolhaItem.Quantidade = ValorEquivalente(EventoID, stFolhaItem.Quantidade)
                    If stEvento.UsaImportMultiplicador Then stFolhaItem.Quantidade *= stEvento.ImportMultiplicador
                    ItensImportados.Add(stFolhaItem)
                Else
                    ColunasNaoEncontradas.Add(stEvento.ColunaP4)
                End If
            End If
        Next
        For Each Item As FolhaItens.stuFolhaItens In ItensImportados
            clsItens.AlteraFolhaItem(Item, Item.ID)
        Next

        CalculaDescontoCondicional(FolhaID, FuncionarioID, ColunasNaoEncontradas)

        If ColunasNaoEncontradas.Count = 0 Then Return ""
        Return minhaSessao.TraduzPalavra("Colunas não encontradas no Ponto Galnelia 4", False, False) & ": " & String.Join(", ", ColunasNaoEncontradas) & "."
    End Function

    ''' <summary>
    ''' Cópia dos valores com a quantidade em minutos: horas decimais × 60 ou HH:MM, conforme os
    ''' totais do Ponto4 (TotaisDecimaisP4).
    ''' </summary>
    Private Function QuantidadesEmMinutos(ByVal listaEventos(,) As String, ByVal TotaisDecimais As Boolean) As String(,)
        Dim Retorno(,) As String = CType(listaEventos.Clone, String(,))
        For index As Integer = 0 To Retorno.GetUpperBound(0)
            If Not String.IsNullOrEmpty(Retorno(index, 2)) Then
                Retorno(index, 2) = If(TotaisDecimais, CDbl(AcertaSeparador(Retorno(index, 2))) * 60, Minutos(Retorno(index, 2))).ToString
            End If
        Next
        Return Retorno
    End Function

    ''' <summary>
    ''' Equivalente da faixa de maior valor importado que não passa do valor; abaixo de todas as
    ''' faixas o valor fica como veio.
    ''' </summary>
    Private Function ValorEquivalente(ByVal EventoID As Integer, ByVal Importado As Double) As Double
        For Each Faixa As EventosImportacaoEquivalenciaFaixa.stEventoEquivalenciaFaixa In New EventosImportacaoEquivalenciaFaixa(minhaSessao).RetornaFaixasEventoEquivalencia(EventoID, True)
            If Importado >= Faixa.Importado Then Return Faixa.Equivalente
        Next
        Return Importado
    End Function

End Class
