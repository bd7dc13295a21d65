Imports System.IO
Imports System.Windows.Forms
Imports Galnelia.Traducao
Imports Xunit

Public Class TraducaoTests
    ''' <summary>
    ''' Writes the lines to Idioma.txt in a new temp folder, then sets CaminhoApp with a trailing
    ''' backslash before LerArquivoIdioma, which reads from that path.
    ''' </summary>
    Private Function TradutorComArquivo(ParamArray linhas As String()) As Traducao
        Dim pasta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(pasta)
        File.WriteAllLines(Path.Combine(pasta, "Idioma.txt"), linhas, Text.Encoding.UTF8)
        Dim t As New Traducao With {.CaminhoApp = pasta & "\"}
        t.LerArquivoIdioma()
        Return t
    End Function

    <Fact>
    Public Sub PalavraSemEntradaVoltaComoVeioComAsMaiusculasPedidas()
        ' Loading from a missing folder does not throw; words pass through unchanged, the second
        ' argument capitalises the first letter and the third upper-cases everything.
        Dim t As New Traducao With {.CaminhoApp = Path.GetTempPath() & "nao-existe\"}
        t.LerArquivoIdioma()
        Assert.Equal("horas extras", t.TraduzPalavra("horas extras"))
        Assert.Equal("Horas extras", t.TraduzPalavra("horas extras", True))
        Assert.Equal("HORAS EXTRAS", t.TraduzPalavra("horas extras", False, True))
    End Sub

    <Fact>
    Public Sub PalavraComEntradaUsaOIdiomaAtual()
        ' Each line is "word=default|English|Spanish"; an empty field leaves the word as it was
        ' passed, so "Salário" stays in the default language and "MiniFolhaNet" stays in English.
        Dim t = TradutorComArquivo("MiniFolhaNet=FolhaTeste||", "salário=|salary|salario")
        Assert.Equal("FolhaTeste", t.TraduzPalavra("MiniFolhaNet"))
        Assert.Equal("Salário", t.TraduzPalavra("Salário"))
        t.Idioma = Idiomas.Ingles
        ' The key lookup ignores case, so "Salário" and "SALÁRIO" both find "salário", and the
        ' requested capitalisation is applied to the translation.
        Assert.Equal("Salary", t.TraduzPalavra("Salário", True))
        Assert.Equal("MiniFolhaNet", t.TraduzPalavra("MiniFolhaNet"))
        t.Idioma = Idiomas.Espanhol
        Assert.Equal("SALARIO", t.TraduzPalavra("SALÁRIO", False, True))
    End Sub

    <Fact>
    Public Sub TraduzTelaPercorreControlesMenusEDicas()
        Dim t = TradutorComArquivo("Cadastro=|Register|", "Nome=|Name|", "Salvar=|Save|", "Grava os dados=|Saves the data|", "Arquivo=|File|", "Sair=|Exit|", "Valor=|Value|")
        t.Idioma = Idiomas.Ingles
        Using frm As New Form With {.Text = "Cadastro"}, dica As New ToolTip()
            Dim grupo As New GroupBox With {.Text = "#Cadastro"}
            Dim painel As New Panel()
            Dim rotulo As New Label With {.Text = "Nome"}
            Dim caixa As New TextBox With {.Text = "Nome"}
            Dim botao As New Button With {.Text = "Salvar"}
            Dim grade As New DataGridView()
            grade.Columns.Add("c", "Valor")
            dica.SetToolTip(botao, "Grava os dados")
            painel.Controls.AddRange({rotulo, caixa, botao, grade})
            grupo.Controls.Add(painel)
            Dim menu As New MenuStrip()
            Dim arquivo As New ToolStripMenuItem("Arquivo")
            arquivo.DropDownItems.Add("Sair")
            menu.Items.Add(arquivo)
            frm.Controls.AddRange({grupo, menu})

            ' TraduzTela walks the form text, nested containers, grid column headers, menu and
            ' dropdown items, and the tooltip; a text starting with "#" and the contents of a
            ' TextBox stay unchanged.
            t.TraduzTela(frm, dica)

            Assert.Equal({"Register", "#Cadastro", "Name", "Nome", "Save", "Saves the data", "Value", "File", "Exit"},
                         {frm.Text, grupo.Text, rotulo.Text, caixa.Text, botao.Text, dica.GetToolTip(botao), grade.Columns(0).HeaderText, arquivo.Text, arquivo.DropDownItems(0).Text})
            rotulo.Text = "Nome"
            ' Passing Nothing for the tooltip is accepted and the controls are still translated.
            t.TraduzTela(frm, Nothing)
            Assert.Equal("Name", rotulo.Text)
        End Using
    End Sub
End Class
