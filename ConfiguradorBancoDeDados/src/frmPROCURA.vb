''' <summary>
''' Localiza um texto nas células da grade de resultados, a partir da célula atual.
''' </summary>
Public Class frmPROCURA

    Private _dgv As DataGridView

    Public Sub New(ByVal dgv As DataGridView)
        InitializeComponent()
        _dgv = dgv
    End Sub

    Private Sub frmPROCURA_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Sessao.TraduzTela(Me)
    End Sub

    Private Sub btnPROCURAR_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPROCURAR.Click
        Dim colunas As Integer = _dgv.ColumnCount
        Dim total As Integer = _dgv.RowCount * colunas
        Dim inicio As Integer = -1

        If txtPROCURA.Text = "" Or total = 0 Then Exit Sub
        If _dgv.CurrentCell IsNot Nothing Then inicio = _dgv.CurrentCell.RowIndex * colunas + _dgv.CurrentCell.ColumnIndex

        ' Percorre as células linha a linha depois da atual e volta ao começo.
        For i As Integer = 1 To total
            Dim pos As Integer = (inicio + i) Mod total
            Dim celula As DataGridViewCell = _dgv.Rows(pos \ colunas).Cells(pos Mod colunas)
            If celula.Visible AndAlso Convert.ToString(celula.FormattedValue).IndexOf(txtPROCURA.Text, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                _dgv.CurrentCell = celula
                Exit Sub
            End If
        Next

        MsgBox(Sessao.TraduzPalavra("Texto não encontrado"), MsgBoxStyle.Information)
    End Sub

End Class
