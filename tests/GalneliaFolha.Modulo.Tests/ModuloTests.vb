Imports System.Globalization
Imports Galnelia.Folha
Imports Xunit

Public Class ModuloTests

    <Fact>
    Public Sub DigitosVerificadoresDeCNPJEPIS()
        ' "11222333000182" differs from the valid CNPJ only in the last check digit, and
        ' "1122233300018" has only 13 digits.
        Assert.True(ValidaCNPJ("11.222.333/0001-81"))
        Assert.False(ValidaCNPJ("11222333000182"))
        Assert.False(ValidaCNPJ("1122233300018"))
        ' Punctuation is ignored: "120.45678.90-5" passes, while the same digits ending in 4 fail.
        Assert.True(ValidaPIS("120.45678.90-5"))
        Assert.False(ValidaPIS("12045678904"))
        ' Resto menor que 2 dá dígito 0.
        Assert.True(ValidaPIS("10000000040"))
    End Sub

    <Fact>
    Public Sub AcertaSeparadorUsaAVirgulaEmPtBR()
        ' Sets pt-BR on the thread so the comma is the separator. AcertaSeparador accepts both a
        ' string and a Double.
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        Assert.Equal("12,5", AcertaSeparador("12.5"))
        Assert.Equal("12,5", AcertaSeparador(12.5))
        Assert.Equal(12.5, CDbl(AcertaSeparador("12,5")))
    End Sub

    <Fact>
    Public Sub HorasEMinutos()
        ' 65 minutes give "01:05", and a negative count keeps a leading minus. Minutos parses
        ' "02:15" back to 135.
        Assert.Equal("01:05", HoraMinutos(65))
        Assert.Equal("-01:30", HoraMinutos(-90))
        Assert.Equal(135.0, Minutos("02:15"))
    End Sub

    <Fact>
    Public Sub InteiroECentavos()
        ' True returns the integer part, 1234; False returns the two decimal digits, 56.
        Assert.Equal(1234, RetornaInteiroDecimal(1234.56, True))
        Assert.Equal(56, RetornaInteiroDecimal(1234.56, False))
    End Sub

    <Fact>
    Public Sub DescricaoDeEnumeradoNosDoisSentidos()
        ' Description lookup is exact: "Funcao" without the accent throws ArgumentException.
        Assert.Equal("Função", RetornaDescricaoValorEnum(ImportacaoFuncionariosLayout.CampoImportacao.Funcao))
        Assert.Equal("Horista", RetornaDescricaoValorEnum(TipoContrato.Horista))
        Assert.Equal(ImportacaoFuncionariosLayout.CampoImportacao.Funcao, RetornarValorEnumDescricao(Of ImportacaoFuncionariosLayout.CampoImportacao)("Função"))
        Assert.Throws(Of ArgumentException)(Function() RetornarValorEnumDescricao(Of ImportacaoFuncionariosLayout.CampoImportacao)("Funcao"))
    End Sub

    <Fact>
    Public Sub LimitesDoSmallDateTime()
        ' Both bounds are inclusive: midnight 1/1/1900 and 6/6/2079 23:59 pass, while one second
        ' earlier and the following day fail.
        Assert.True(TestaPeriodoSmallDate(#1/1/1900#))
        Assert.False(TestaPeriodoSmallDate(#12/31/1899 11:59:59 PM#))
        Assert.True(TestaPeriodoSmallDate(#6/6/2079 11:59:00 PM#))
        Assert.False(TestaPeriodoSmallDate(#6/7/2079#))
    End Sub

End Class
