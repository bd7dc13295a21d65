''' <summary>
''' Reports a failure on one table row during an import step, keeping step, row and table; the
''' message joins table and row, e.g. "T 12".
''' </summary>
Public Class ImportacaoBancoTabelaException
    Inherits Exception

    Public Property PassoImportacao() As ImportacaoBanco.PassosImportacao

    Public Property Linha As Integer

    Public Property Tabela As String

    Public Sub New(passo As ImportacaoBanco.PassosImportacao, linha As Integer, tabela As String)
        MyBase.New(tabela & " " & linha)
        Me.Linha = linha
        Me.PassoImportacao = passo
        Me.Tabela = tabela
    End Sub
End Class
