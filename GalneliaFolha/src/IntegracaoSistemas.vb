' Wraps the Ponto4DLL interop so the rest of the code can read the P4 column list, event list and
' decimal-totals flag, import P4 events and keep the P4 integration settings. The settings live in
' the session as two config keys and come back as stConfigP4. The constructor and
' SalvarConfigIntegracaoP4 both pass them to TestaInteropPonto4, which copies
' Interop.Ponto4DLL.dll from the configured folder into the application folder, at most once per
' process. Each public query first checks that this file exists in CaminhoApp and then calls a
' private underscore counterpart. That counterpart rereads the config, starts clsP4_PRINCIPAL,
' queries clsCALCULOS and calls Finalizar in a Finally block.
Imports Galnelia.DBA

Partial Public Class IntegracaoSistemas

    ''' <summary>
    ''' Novo nome do parâmetro de configuração das integrações - Ativar integração com Ponto Galnelia 4
    ''' </summary>
    Private Const CONFIG_ATIVAR_P4 As String = "IntegraAtivarP4"

    ''' <summary>
    ''' Novo nome do parâmetro de configuração das integrações - Identifica o diretório do Ponto Galnelia 4
    ''' </summary>
    Private Const CONFIG_CAMINHO_P4 As String = "IntegraCaminhoP4"

    ''' <summary>
    ''' Variável que controlar numa mesma execução se a interopp4 já verificada e copiada para o diretório da aplicação
    ''' </summary>
    Private Shared JaCopiou As Boolean = False

    ''' <summary>
    ''' Caminho is the folder that TestaInteropPonto4 looks in for Interop.Ponto4DLL.dll and that is
    ''' handed to clsP4_PRINCIPAL.CaminhoAplicacao.
    ''' </summary>
    Public Structure stConfigP4
        Dim Ativar As Boolean                      'True ou False
        Dim Caminho As String
    End Structure

    ''' <summary>
    ''' Session supplies config storage, CaminhoApp, translation and error logging for every method
    ''' here.
    ''' </summary>
    Private minhaSessao As Sessao
    Public Sub New(ByVal DLLSessao As Sessao)
        minhaSessao = DLLSessao
        ' Runs on every construction, but the copy happens only while the shared JaCopiou flag is
        ' still False.
        TestaInteropPonto4(RetornaConfigIntegracaoP4())
    End Sub
    ''' <summary>
    ''' Salva a configuração de Integração do Ponto Galnelia 4
    ''' </summary>    
    Public Sub SalvarConfigIntegracaoP4(ByVal Config As stConfigP4)
        ' Boolean.ToString writes "True" or "False", exactly the two strings
        ' RetornaConfigIntegracaoP4 tests for, so a saved setting always reads back in one of the
        ' first two branches.
        minhaSessao.SalvarConfig(CONFIG_ATIVAR_P4, Config.Ativar.ToString)
        minhaSessao.SalvarConfig(CONFIG_CAMINHO_P4, Config.Caminho)
        ' Once JaCopiou is set, saving a new folder does not copy the interop again within this
        ' process.
        TestaInteropPonto4(Config)
    End Sub
    ''' <summary>
    ''' Retorna as configurações de Integração do Ponto Galnelia 4
    ''' </summary>    
    Public Function RetornaConfigIntegracaoP4() As stConfigP4
        Dim stCFG As New stConfigP4
        Dim ValorIntegraP4 = minhaSessao.LerConfig(CONFIG_ATIVAR_P4)

        ' A value that is neither "True" nor "False", such as a key never saved, falls to the Else
        ' branch and yields an active integration with a default folder.
        If ValorIntegraP4.Equals("True") Then
            stCFG.Ativar = True
            stCFG.Caminho = minhaSessao.LerConfig(CONFIG_CAMINHO_P4)
        ElseIf ValorIntegraP4.Equals("False") Then
            stCFG.Ativar = False
            stCFG.Caminho = String.Empty
        Else
            stCFG.Ativar = True
            ' Example: a ProgramFiles path of C:\Program Files becomes C:\Program Files\Ponto4\
            ' after the two appends below.
            stCFG.Caminho = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            If Not stCFG.Caminho.EndsWith("\") Then stCFG.Caminho &= "\"
            stCFG.Caminho &= "Ponto4\"
        End If

        Return stCFG
    End Function

    Public Function RetornaColunasP4() As String()
        Dim Retorno() As String = Nothing

        ' Ponto4DLL types are used only inside _RetornaColunasP4, so this method can run and
        ' return Nothing when the interop file is absent.
        If IO.File.Exists(minhaSessao.CaminhoApp + "Interop.Ponto4DLL.dll") = False Then Return Retorno

        Try
            Retorno = _RetornaColunasP4()
        Catch ex As Exception
            Return Nothing
        End Try

        Return Retorno
    End Function


    Public Function RetornaEventosP4() As String()
        Dim Retorno() As String = Nothing

        ' Same guard as RetornaColunasP4; Nothing means either no interop file or a failure in the
        ' call.
        If IO.File.Exists(minhaSessao.CaminhoApp + "Interop.Ponto4DLL.dll") = False Then Return Retorno

        Try
            Retorno = _RetornaEventosP4()
        Catch ex As Exception
            Return Nothing
        End Try

        Return Retorno
    End Function

    Public Function TotaisDecimaisP4() As Boolean?
        ' Three states: True or False from P4, or Nothing when the interop is missing, the
        ' integration is off or the call failed.
        Dim Retorno As Boolean? = Nothing

        If IO.File.Exists(minhaSessao.CaminhoApp + "Interop.Ponto4DLL.dll") = False Then Return Retorno

        Try
            Retorno = _TotaisDecimaisP4()
        Catch ex As Exception
            Return Nothing
        End Try

        Return Retorno
    End Function

    Public Function ImportaEventosPonto4(ByVal FolhaID As Integer, ByVal FuncionarioID As Integer, ByRef AbortarTudo As Boolean) As String
        If IO.File.Exists(minhaSessao.CaminhoApp + "Interop.Ponto4DLL.dll") = False Then
            ' AbortarTudo is ByRef, so the caller learns to stop the whole import, not just this
            ' employee.
            AbortarTudo = True
            Return minhaSessao.TraduzPalavra("Não foi possível encontrar os arquivos de integração com o Ponto Galnelia 4. Verifique as configurações de integração", False, False) & "."
        End If

        Try
            Return _ImportaEventosPonto4(FolhaID, FuncionarioID, AbortarTudo)
        Catch ex As Exception
            GravaErro(minhaSessao, ex)
            ' Here AbortarTudo keeps whatever _ImportaEventosPonto4 set before it threw.
            Return minhaSessao.TraduzPalavra("Não foi possível encontrar os arquivos de integração com o Ponto Galnelia 4. Verifique as configurações de integração", False, False) & "."
        End Try
    End Function

#Region "Privados"

    Private Function _RetornaColunasP4() As String()
        Dim Retorno() As String = Nothing
        Try
            ' The config is reread on each call, so a change saved by SalvarConfigIntegracaoP4
            ' applies to the next query.
            Dim stConfigP4 As stConfigP4 = RetornaConfigIntegracaoP4()
            Dim Ponto4 As New Ponto4DLL.clsP4_PRINCIPAL
            If stConfigP4.Ativar Then
                'Para aparecer a classe clsP4_PRINCIPAL tem que adicionar no projeto o Interop
                Ponto4.CaminhoAplicacao = stConfigP4.Caminho
                Dim varOK As Boolean = False
                Try
                    ' Inicializar receives varOK by reference; only its return value decides
                    ' whether the columns are read.
                    If Ponto4.Inicializar(varOK) Then
                        Dim RetornoColuna As String = New Ponto4DLL.clsCALCULOS().RetornaColunasMiniFolhaNet
                        If Not String.IsNullOrEmpty(RetornoColuna) Then
                            Dim listColunas() As String = RetornoColuna.Split("|")
                            ' The P4 answer is pipe-delimited; empty pieces are dropped, so
                            ' "A|B||C|" becomes {"A","B","C"}, while an empty answer leaves
                            ' Retorno as Nothing.
                            Retorno = Array.FindAll(Of String)(listColunas, New Predicate(Of String)(Function(x) (Not String.IsNullOrEmpty(x))))
                        End If
                    End If
                Finally
                    ' Finally ensures Finalizar runs even if RetornaColunasMiniFolhaNet throws,
                    ' but only when the integration is active.
                    Ponto4.Finalizar()
                End Try
            End If
            Ponto4 = Nothing
            ' Drops the interop object and forces a collection so the COM wrapper is not held
            ' until a later collection.
            GC.Collect()
            Return Retorno
        Catch Exp As Exception
            GravaErro(minhaSessao, Exp)
            Return Nothing
        End Try
    End Function

    Private Function _RetornaEventosP4() As String()
        Dim Retorno() As String = Nothing
        Try
            Dim stConfigP4 As stConfigP4 = RetornaConfigIntegracaoP4()
            Dim Ponto4 As New Ponto4DLL.clsP4_PRINCIPAL
            If stConfigP4.Ativar Then
                'Para aparecer a classe clsP4_PRINCIPAL tem que adicionar no projeto o Interop
                Ponto4.CaminhoAplicacao = stConfigP4.Caminho
                Dim varOK As Boolean = False
                Try
                    If Ponto4.Inicializar(varOK) Then
                        Dim RetornoEvento As String = New Ponto4DLL.clsCALCULOS().RetornaEventosMiniFolhaNet
                        If Not String.IsNullOrEmpty(RetornoEvento) Then
                            Dim listEventos() As String = RetornoEvento.Split("|")
                            Retorno = Array.FindAll(Of String)(listEventos, New Predicate(Of String)(Function(x) (Not String.IsNullOrEmpty(x))))
                        End If
                    End If
                Finally
                    Ponto4.Finalizar()
                End Try
            End If
        Catch Exp As Exception
            ' Errors are logged and Retorno is returned as it stood, which is Nothing unless the
            ' split had already finished.
            GravaErro(minhaSessao, Exp)
        End Try
        Return Retorno
    End Function

    ''' <summary>
    ''' Recomputes the employee's health-plan item in the folha when a conditional-discount rule
    ''' applies; events listed in ColunasNaoEcontradas are skipped.
    ''' </summary>
    Private Sub CalculaDescontoCondicional(ByVal FolhaID As Integer, ByVal FuncionarioID As Integer, ByVal ColunasNaoEcontradas As List(Of String))
        Dim SomaDependentes As Double
        Dim stEvento As New Eventos.stEvento
        Dim clsEvento As New Eventos(minhaSessao)
        Dim clsFunc As New Funcionarios(minhaSessao)
        Dim clsPS As New PlanoSaude(minhaSessao)
        Dim stDescontoCondicional As New PlanoSaude.stuDADOS_DESCONTO_CONDICIONAL
        Dim stuDadosPlano As New PlanoSaude.stuDADOS_PLANO_SAUDE
        Dim Idade As Integer
        Dim ValorFaixa As Single
        Dim clsItens As New FolhaItens(minhaSessao)
        Dim stFolhaItem As New FolhaItens.stuFolhaItens
        Dim stFolhaItemFuncionario As New FolhaItens.stuFolhaItens

        'Verifica se o funcionário tem o cálculo automático do plano de saúde buscando o evento no seu cadastro.
        If clsFunc.RetornaCalculoAutomaticoPlanoSaude(FuncionarioID) AndAlso clsPS.LozalizaDescontoCondicional(stDescontoCondicional) Then
            ' The event's ColunaP4 is matched against the list of P4 columns that were not found.
            clsEvento.LocalizarEvento(stDescontoCondicional.EventoID, stEvento)
            'Se o evento de desconto condicional não estiver nas colunas não encontradas, procura ele na folha de itens
            If ColunasNaoEcontradas.Contains(stEvento.ColunaP4) = False AndAlso clsItens.LocalizaFolhaItemPorEventoID(FolhaID, stDescontoCondicional.EventoID, FuncionarioID, stFolhaItem) Then
                'Sabendo que o evento de desconto condicional é válido, procura os eventos das faixas para calcular o desconto.
                stuDadosPlano = clsPS.RetornarDadosPlanoSaude(FuncionarioID)
                'Se existir algum erro na busca dos dados do plano de saúde não realiza o calculo do desconto condicional
                If stuDadosPlano.ResultadoValidacaoCalculo <> PlanoSaude.ResultadoValidacaoCalculoPlanoSaude.DataNascimentoVazia Then
                    'Verifica se o evento de religação existe na folha
                    If clsItens.LocalizaFolhaItemPorEventoID(FolhaID, stuDadosPlano.ListaFaixas(0).EventoID, FuncionarioID, stFolhaItemFuncionario) Then
                        'Calcula a faixa do desconto do funcionário
                        Idade = RetornaIdade(clsFunc.RetornaNascimento(FuncionarioID))
                        ValorFaixa = clsPS.BuscaCustoFaixa(Idade, stuDadosPlano.ListaFaixas)
                        ' The employee's own share is always discounted once the rule applies; the
                        ' dependents' shares depend on the absence count below.
                        SomaDependentes += ValorFaixa * stDescontoCondicional.PercentualDesconto

                        'Calcula as faixas dos dependentes do funcionário caso o limite de falta do desconto condicional seja maior que a quantidade de faltas da folha
                        If Not stFolhaItem.Quantidade.HasValue OrElse stFolhaItem.Quantidade <= stDescontoCondicional.LimiteFaltas Then
                            For Each dependente In stuDadosPlano.ListaDependentes
                                Idade = RetornaIdade(dependente.Nascimento)
                                ValorFaixa = clsPS.BuscaCustoFaixa(Idade, stuDadosPlano.ListaFaixas)
                                SomaDependentes += ValorFaixa * stDescontoCondicional.PercentualDesconto
                            Next
                        End If

                        ' Unitario and Total get the same value, so the item is stored as one unit
                        ' of the net plan cost.
                        stFolhaItemFuncionario.Unitario = stuDadosPlano.ValorTotalPlano - SomaDependentes
                        stFolhaItemFuncionario.Total = stuDadosPlano.ValorTotalPlano - SomaDependentes
                        clsItens.AlteraFolhaItem(stFolhaItemFuncionario, stFolhaItemFuncionario.ID)
                    End If
                End If
            End If
        End If
    End Sub

    Private Function _TotaisDecimaisP4() As Boolean?
        Dim Retorno As Boolean?
        Try
            Dim stConfigP4 As stConfigP4 = RetornaConfigIntegracaoP4()
            Dim Ponto4 As New Ponto4DLL.clsP4_PRINCIPAL
            If stConfigP4.Ativar Then
                'Para aparecer a classe clsP4_PRINCIPAL tem que adicionar no projeto o Interop
                Ponto4.CaminhoAplicacao = stConfigP4.Caminho
                Dim varOK As Boolean = False
                Try
                    If Ponto4.Inicializar(varOK) Then
                        Retorno = New Ponto4DLL.clsCALCULOS().TotaisDecimaisMiniFolha
                    End If
                Finally
                    Ponto4.Finalizar()
                End Try
            End If
            Ponto4 = Nothing
            GC.Collect()
            Return Retorno
        Catch Exp As Exception
            GravaErro(minhaSessao, Exp)
            Return Nothing
        End Try
    End Function

    Private Sub TestaInteropPonto4(ByVal stCFG As stConfigP4)
        ' A fast check outside the lock; the flag is set inside the lock after a successful copy.
        If IntegracaoSistemas.JaCopiou Then Exit Sub

        Try
            ' stCFG is a structure passed ByVal, so appending "\" changes only this copy, not the
            ' caller's config.
            If Not stCFG.Caminho.EndsWith("\") Then stCFG.Caminho &= "\"

            SyncLock GetType(IntegracaoSistemas)
                If stCFG.Ativar AndAlso IO.File.Exists(stCFG.Caminho & "Interop.Ponto4DLL.dll") Then
                    ' Overwrite is True, so an older interop in the application folder is
                    ' replaced.
                    IO.File.Copy(stCFG.Caminho & "Interop.Ponto4DLL.dll", minhaSessao.CaminhoApp & "\Interop.Ponto4DLL.dll", True)
                    IntegracaoSistemas.JaCopiou = True
                End If
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each row of listaEventos holds name, unitário, quantidade and total in columns 0 to 3; the
    ''' first row whose name matches case-insensitively fills folhaItem.
    ''' </summary>
    Private Function ProcuraValoresEventosP4(ByVal listaEventos(,) As String, ByVal nomeEvento As String, ByRef folhaItem As FolhaItens.stuFolhaItens) As Boolean
        ' With zero rows GetUpperBound(0) is -1, the loop does not run and the result is False.
        For index As Integer = 0 To listaEventos.GetUpperBound(0)
            If listaEventos(index, 0).ToUpper = nomeEvento.ToUpper Then
                'atribui os valores caso estejam disponiveis
                If String.IsNullOrEmpty(listaEventos(index, 1)) Then
                    folhaItem.Unitario = 0
                Else
                    folhaItem.Unitario = AcertaSeparador(listaEventos(index, 1))
                End If

                If String.IsNullOrEmpty(listaEventos(index, 2)) Then
                    folhaItem.Quantidade = 0
                Else
                    folhaItem.Quantidade = AcertaSeparador(listaEventos(index, 2))
                End If

                If String.IsNullOrEmpty(listaEventos(index, 3)) Then
                    folhaItem.Total = 0
                Else
                    folhaItem.Total = AcertaSeparador(listaEventos(index, 3))
                End If

                ProcuraValoresEventosP4 = True
                Exit Function
            End If
        Next

        ' When no row matches, folhaItem is left unchanged.
        ProcuraValoresEventosP4 = False
    End Function

#End Region
End Class
