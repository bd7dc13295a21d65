''' <summary>
''' Decides on a background task whether to show the satisfaction survey, from the date stored under
''' the DataPesquisaSatisfacao config key. With no valid stored date it saves today and returns
''' False, so the first survey comes at least 90 days later. Otherwise it returns False if fewer
''' than 90 days have passed or the system is unregistered; else it blocks on TestarConexaoInternet
''' and, on success, saves today and returns True. For example, a date stored 100 days ago yields
''' True and restarts the wait.
''' </summary>
Public Class PesquisaSatisfacao

    Public Function DeveRealizarPesquisaSatisfacao(ByVal sessao As Sessao) As Task(Of Boolean)
        Return Task.Factory.StartNew(Of Boolean)(Function()
                                                     Dim ultimaExibicao = sessao.LerConfig("DataPesquisaSatisfacao")

                                                     If IsDate(ultimaExibicao) Then
                                                         Dim dataUltimaExibicao As Date = CDate(ultimaExibicao)
                                                         Dim diasDeExibicao As Integer = CInt((Now - dataUltimaExibicao).Days)

                                                         'Só exibir a Pesquisa de Satisfação, apos 90 dias
                                                         If diasDeExibicao < 90 OrElse Not sessao.EhSistemaRegistrado() Then Return False

                                                         Dim result As Boolean = TestarConexaoInternet().Result

                                                         If result Then
                                                             sessao.SalvarConfig("DataPesquisaSatisfacao", Date.Now.ToString("dd/MM/yyyy"))
                                                         End If

                                                         Return result
                                                     Else
                                                         sessao.SalvarConfig("DataPesquisaSatisfacao", Date.Now.ToString("dd/MM/yyyy"))
                                                     End If

                                                     Return False
                                                 End Function)
    End Function

End Class
