''' <summary>
''' Carries the import's result type together with the rejected employee rows.
''' </summary>
Public Class RespostaImportacaoFuncionario
    Public Property Resposta As ImportacaoFuncionarios.TipoResposta

    Public Property FuncionariosRejeitados As DataTable

End Class
