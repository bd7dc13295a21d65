Imports System.IO
Imports System.Text

Public Enum Idiomas
    Portugues
    Ingles
    Espanhol
End Enum

''' <summary>
''' Tradutor da Sessao. O sistema é escrito em português: uma palavra sem entrada no arquivo de
''' idioma volta como veio. O arquivo "Idioma.txt" (UTF-8) da pasta do aplicativo tem uma linha por
''' palavra, "Palavra=Português|English|Español"; uma parte vazia mantém a palavra.
''' </summary>
Public Class Traducao
    Dim meuDicionario As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)

    Public Property Idioma As Idiomas
    Public Property CaminhoApp As String

    Public Sub LerArquivoIdioma()
        meuDicionario.Clear()
        If Not File.Exists(CaminhoApp & "Idioma.txt") Then Exit Sub

        For Each linha As String In File.ReadAllLines(CaminhoApp & "Idioma.txt", Encoding.UTF8)
            Dim pos As Integer = linha.IndexOf("="c)
            If pos > 0 Then meuDicionario(linha.Substring(0, pos)) = linha.Substring(pos + 1).Split("|"c)
        Next
    End Sub

    ''' <param name="PrimeiraLetraMaiuscula">a primeira letra do resultado em maiúscula</param>
    ''' <param name="xCASE">o resultado todo em maiúsculas</param>
    Public Function TraduzPalavra(Palavra As String, Optional PrimeiraLetraMaiuscula As Boolean = False, Optional xCASE As Boolean = False) As String
        Dim textos As String() = Nothing
        If Palavra Is Nothing Then Return Palavra
        If meuDicionario.TryGetValue(Palavra, textos) AndAlso textos.Length > Idioma AndAlso textos(Idioma) <> "" Then
            Palavra = textos(Idioma)
        End If
        If xCASE Then Palavra = Palavra.ToUpper()
        If PrimeiraLetraMaiuscula AndAlso Palavra <> "" Then Palavra = Char.ToUpper(Palavra(0)) & Palavra.Substring(1)
        Return Palavra
    End Function

    ''' <summary>Traduz a tela, seus controles (em qualquer nível), menus e dicas. Textos iniciados
    ''' por "#" não são traduzidos.</summary>
    Public Sub TraduzTela(ByRef Form As Form, ByRef ToolTip As ToolTip, Optional PrimeiraLetraMaiuscula As Boolean = False, Optional xCASE As Boolean = False)
        Form.Text = TraduzTexto(Form.Text, PrimeiraLetraMaiuscula, xCASE)
        TraduzControles(Form, ToolTip, PrimeiraLetraMaiuscula, xCASE)
    End Sub

    Public Sub TraduzGrid(dgv As DataGridView, Optional PrimeiraLetraMaiuscula As Boolean = False)
        For Each coluna As DataGridViewColumn In dgv.Columns
            coluna.HeaderText = TraduzTexto(coluna.HeaderText, PrimeiraLetraMaiuscula, False)
        Next
    End Sub

    Private Function TraduzTexto(Texto As String, PrimeiraLetraMaiuscula As Boolean, xCASE As Boolean) As String
        If String.IsNullOrEmpty(Texto) OrElse Texto.StartsWith("#") Then Return Texto
        Return TraduzPalavra(Texto, PrimeiraLetraMaiuscula, xCASE)
    End Function

    Private Sub TraduzControles(Pai As Control, ToolTip As ToolTip, PrimeiraLetraMaiuscula As Boolean, xCASE As Boolean)
        For Each c As Control In Pai.Controls
            ' O texto de caixas de texto e combos é dado, não rótulo
            If Not (TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox) Then
                Dim texto As String = TraduzTexto(c.Text, PrimeiraLetraMaiuscula, xCASE)
                If texto <> c.Text Then c.Text = texto
            End If
            If ToolTip IsNot Nothing AndAlso ToolTip.GetToolTip(c) <> "" Then
                ToolTip.SetToolTip(c, TraduzTexto(ToolTip.GetToolTip(c), PrimeiraLetraMaiuscula, xCASE))
            End If
            If TypeOf c Is ToolStrip Then TraduzItens(DirectCast(c, ToolStrip).Items, PrimeiraLetraMaiuscula, xCASE)
            If c.ContextMenuStrip IsNot Nothing Then TraduzItens(c.ContextMenuStrip.Items, PrimeiraLetraMaiuscula, xCASE)
            If TypeOf c Is DataGridView Then TraduzGrid(DirectCast(c, DataGridView), PrimeiraLetraMaiuscula)
            TraduzControles(c, ToolTip, PrimeiraLetraMaiuscula, xCASE)
        Next
    End Sub

    Private Sub TraduzItens(Itens As ToolStripItemCollection, PrimeiraLetraMaiuscula As Boolean, xCASE As Boolean)
        For Each item As ToolStripItem In Itens
            item.ToolTipText = TraduzTexto(item.ToolTipText, PrimeiraLetraMaiuscula, xCASE)
            item.Text = TraduzTexto(item.Text, PrimeiraLetraMaiuscula, xCASE)
            If TypeOf item Is ToolStripDropDownItem Then TraduzItens(DirectCast(item, ToolStripDropDownItem).DropDownItems, PrimeiraLetraMaiuscula, xCASE)
        Next
    End Sub
End Class
