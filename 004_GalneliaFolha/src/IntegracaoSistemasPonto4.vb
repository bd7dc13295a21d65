Partial Public Class IntegracaoSistemas

    ''' <summary>
    ''' Preenche os itens do funcionário na folha cujo evento tem coluna do Ponto Galnelia 4 com os
    ''' valores do Ponto4 no período da folha e recalcula o desconto condicional do plano de saúde.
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
                If ProcuraValoresEventosP4(listaEventos(stEvento.TipoColunaP4), stEvento.ColunaP4, stFolhaItem) Then
                    clsItens.AlteraFolhaItem(stFolhaItem, stFolhaItem.ID)
                Else
                    ColunasNaoEncontradas.Add(stEvento.ColunaP4)
                End If
            End If
        Next

        CalculaDescontoCondicional(FolhaID, FuncionarioID, ColunasNaoEncontradas)

        If ColunasNaoEncontradas.Count = 0 Then Return ""
        Return minhaSessao.TraduzPalavra("Colunas não encontradas no Ponto Galnelia 4", False, False) & ": " & String.Join(", ", ColunasNaoEncontradas) & "."
    End Function

End Class
