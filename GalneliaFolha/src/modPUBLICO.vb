Imports System.ComponentModel
Imports System.IO
Imports Galnelia.DBA

Public Module modPUBLICO

#Region "Variáveis globais"

    ' Configurações especiais de clientes, lidas de Config_Especial por Sessao.IniciaEspeciais
    Public ESPECIAL_MILLENIUM_PHD As Boolean
    Public ESPECIAL_WELLELIX_PHD As Boolean

    Public ReadOnly Property ENCODING_WINDOWS_1252 As System.Text.Encoding
        Get
            Return System.Text.Encoding.GetEncoding(1252)
        End Get
    End Property

    Private Const CODIGO_SISTEMA As String = "MiniFolhaNet"

    ''' <summary>
    ''' Ações gravadas em logs.acao_id: os valores são os ids de logs_acoes inseridos por
    ''' Sessao.InsereValoresIniciais.
    ''' </summary>
    Public Enum TiposLogs As Integer
        Logout = 2
        AlteraTabelaConfig = 3
        InclusaoFuncionario = 13
        AlteracaoFuncionario = 14
        ExclusaoFuncionario = 15
        InclusaoDepartamento = 19
        AlteracaoDepartamento = 20
        ExclusaoDepartamento = 21
        InclusaoFeriado = 22
        AlteracaoFeriado = 23
        ExclusaoFeriado = 24
        InclusaoFiltro1 = 36
        AlteracaoFiltro1 = 37
        ExclusaoFiltro1 = 38
        InclusaoFiltro2 = 39
        AlteracaoFiltro2 = 40
        ExclusaoFiltro2 = 41
        InclusaoFiltro3 = 42
        AlteracaoFiltro3 = 43
        ExclusaoFiltro3 = 44
        InclusaoFiltro4 = 45
        AlteracaoFiltro4 = 46
        ExclusaoFiltro4 = 47
        InclusaoFiltro5 = 48
        AlteracaoFiltro5 = 49
        ExclusaoFiltro5 = 50
        InclusaoBanco = 51
        AlteracaoBanco = 52
        ExclusaoBanco = 53
        RestricoesCadastros = 54
        InclusaoTributacao = 56
        AlteracaoTributacao = 57
        ExclusaoTributacao = 58
        InclusaoEvento = 59
        AlteracaoEvento = 60
        ExclusaoEvento = 61
        InclusaoFolhaItem = 65
        AlteracaoFolhaItem = 66
        ExclusaoFolhaItem = 67
        InclusaoLayoutHolerite = 71
        AlteracaoLayoutHolerite = 72
        ExclusaoLayoutHolerite = 73
        InclusaoContaCorrente = 75
        AlteracaoContaCorrente = 76
        ExclusaoContaCorrente = 77
    End Enum

#End Region

#Region "Banco de dados e logs"

    ''' <summary>
    ''' Nova conexão do tipo de banco da sessão. AbrirConexaoAoCriar = False adia a abertura.
    ''' </summary>
    Public Function Cria_Database(Sessao As Sessao, Optional AbrirConexaoAoCriar As Boolean = True) As Galnelia.DBA.IDBConnection
        Select Case Sessao.TipoBancoDeDados
            Case TiposBancoDeDados.SQLServer
                Return New clsSQLSERVER(Sessao.ConexaoBancoDeDados, AbrirConexaoAoCriar)
            Case TiposBancoDeDados.NativeOracle10
                Return New clsORACLE(Sessao.ConexaoBancoDeDados, AbrirConexaoAoCriar)
            Case TiposBancoDeDados.OracleMS
                Return New clsMS_ORACLE(Sessao.ConexaoBancoDeDados, AbrirConexaoAoCriar)
            Case TiposBancoDeDados.FirebirdServer
                Return New clsFIREBIRD(Sessao.ConexaoBancoDeDados, AbrirConexaoAoCriar)
            Case TiposBancoDeDados.SQLServerCE
                Return New clsSQLCE(Sessao.ConexaoBancoDeDados, AbrirConexaoAoCriar)
            Case Else ' ADONet
                Return New clsACCESS(Sessao.ConexaoBancoDeDados, AbrirConexaoAoCriar)
        End Select
    End Function

    ''' <summary>
    ''' Grava uma linha na tabela logs para o usuário da sessão. Acao é o id de logs_acoes.
    ''' </summary>
    Public Sub GeraLog(Sessao As Sessao, Acao As Integer, Optional Obs As String = "")
        Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(Sessao)
        xDB.Inicia_Insert("logs")
        xDB.Insere_Campo("usuario_id", Sessao.DadosUsuario.ID, TiposCampos.Inteiro)
        xDB.Insere_Campo("acao_id", Acao, TiposCampos.Inteiro)
        xDB.Insere_Campo("obs", Obs, TiposCampos.Texto)
        xDB.Insere_Campo("data_hora", Now, TiposCampos.DataHora)
        xDB.Atualiza()
    End Sub

    ''' <summary>
    ''' Acrescenta o erro ao arquivo Log-Erros.txt da pasta do sistema. Nunca gera exceção.
    ''' </summary>
    Public Sub GravaErro(Sessao As Sessao, ex As Exception)
        Try
            Dim texto As New System.Text.StringBuilder
            texto.Append("-"c, 30)
            texto.AppendLine()
            texto.AppendLine(Now.ToString)
            texto.AppendLine(ex.Message)
            If IsNothing(ex.InnerException) Then
                texto.AppendLine("")
            Else
                texto.AppendLine(ex.InnerException.ToString)
            End If
            texto.AppendLine(ex.Source)
            texto.AppendLine(ex.StackTrace)

            Using stWriter As New StreamWriter(Sessao.CaminhoApp & "Log-" & Sessao.TraduzPalavra("Erros") & ".txt", True)
                stWriter.WriteLine(texto)
            End Using
        Catch
            ' O registro do erro não pode gerar outro erro
        End Try
    End Sub

#End Region

#Region "Textos e números"

    Public Function Somente_Numeros(Texto As String) As String
        If Texto Is Nothing Then Return ""
        Return New String(Texto.Where(Function(c) Char.IsDigit(c)).ToArray)
    End Function

    Public Function TiraZerosEsquerda(Texto As String) As String
        If Texto Is Nothing Then Return ""
        Return Texto.TrimStart("0"c)
    End Function

    Public Function Tira_Acentos(Texto As String) As String
        Dim sb As New System.Text.StringBuilder
        For Each c As Char In Texto.Normalize(System.Text.NormalizationForm.FormD)
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(c)
        Next
        Return sb.ToString.Normalize(System.Text.NormalizationForm.FormC)
    End Function

    ''' <summary>
    ''' Devolve o número como texto com o separador decimal da cultura atual, aceitando ponto ou
    ''' vírgula no texto recebido.
    ''' </summary>
    Public Function AcertaSeparador(Valor As Object) As String
        Dim separador As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Return CStr(Valor).Replace(".", separador).Replace(",", separador)
    End Function

    ''' <summary>
    ''' Quantidade de minutos no formato HH:MM (90 = "01:30").
    ''' </summary>
    Public Function HoraMinutos(Minutos As Integer) As String
        Dim sinal As String = If(Minutos < 0, "-", "")
        Minutos = Math.Abs(Minutos)
        Return sinal & (Minutos \ 60).ToString("00") & ":" & (Minutos Mod 60).ToString("00")
    End Function

    ''' <summary>
    ''' Texto HH:MM em minutos ("01:00" = 60).
    ''' </summary>
    Public Function Minutos(HoraMinuto As String) As Double
        Dim partes() As String = HoraMinuto.Split(":"c)
        Return CDbl(partes(0)) * 60 + CDbl(partes(1))
    End Function

    Public Function CentralizaTexto(Texto As String, Tamanho As Integer) As String
        Return Texto.PadLeft((Tamanho + Texto.Length) \ 2).PadRight(Tamanho)
    End Function

    ''' <summary>
    ''' Inteiro = True devolve a parte inteira; False devolve os centavos (1234,56 = 56).
    ''' </summary>
    Public Function RetornaInteiroDecimal(Valor As Double, Inteiro As Boolean) As Integer
        If Inteiro Then Return CInt(Math.Truncate(Valor))
        Return CInt(Math.Round((Valor - Math.Truncate(Valor)) * 100))
    End Function

    Public Function ValidaCNPJ(CNPJ As String) As Boolean
        CNPJ = Somente_Numeros(CNPJ)
        If CNPJ.Length <> 14 Then Return False
        Return DigitoModulo11(CNPJ.Substring(0, 12), {5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}) = CNPJ.Substring(12, 1) AndAlso
               DigitoModulo11(CNPJ.Substring(0, 13), {6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}) = CNPJ.Substring(13, 1)
    End Function

    Public Function ValidaPIS(PIS As String) As Boolean
        PIS = Somente_Numeros(PIS)
        If PIS.Length <> 11 Then Return False
        Return DigitoModulo11(PIS.Substring(0, 10), {3, 2, 9, 8, 7, 6, 5, 4, 3, 2}) = PIS.Substring(10, 1)
    End Function

    ''' <summary>
    ''' Dígito verificador módulo 11: resto menor que 2 dá 0, senão 11 - resto.
    ''' </summary>
    Private Function DigitoModulo11(Numero As String, Pesos() As Integer) As String
        Dim soma As Integer
        For i As Integer = 0 To Pesos.Length - 1
            soma += CInt(Numero.Substring(i, 1)) * Pesos(i)
        Next
        Dim resto As Integer = soma Mod 11
        Return If(resto < 2, 0, 11 - resto).ToString
    End Function

    Public Function RetornaIdade(Nascimento As Date) As Integer
        Dim idade As Integer = Today.Year - Nascimento.Year
        If Nascimento.Date > Today.AddYears(-idade) Then idade -= 1
        Return idade
    End Function

    ''' <summary>
    ''' True quando a data cabe num smalldatetime (1900-01-01 a 2079-06-06).
    ''' </summary>
    Public Function TestaPeriodoSmallDate(Data As Date) As Boolean
        Return Data >= #1/1/1900# AndAlso Data < #6/7/2079#
    End Function

    ''' <summary>
    ''' Texto do atributo Description do valor, ou o nome do valor quando não houver.
    ''' </summary>
    Public Function RetornaDescricaoValorEnum(Valor As [Enum]) As String
        Dim campo As Reflection.FieldInfo = Valor.GetType.GetField(Valor.ToString)
        If campo IsNot Nothing Then
            Dim atributo = CType(Attribute.GetCustomAttribute(campo, GetType(DescriptionAttribute)), DescriptionAttribute)
            If atributo IsNot Nothing Then Return atributo.Description
        End If
        Return Valor.ToString
    End Function

    ''' <summary>
    ''' Valor do enumerado cuja descrição é o texto; um texto desconhecido gera ArgumentException.
    ''' </summary>
    Public Function RetornarValorEnumDescricao(Of T)(Descricao As String) As T
        For Each valor As [Enum] In [Enum].GetValues(GetType(T))
            If RetornaDescricaoValorEnum(valor) = Descricao Then Return DirectCast(CObj(valor), T)
        Next
        Throw New ArgumentException(Descricao)
    End Function

#End Region

#Region "Fotos"

    Public Sub CriaDiretorioFotos(Sessao As Sessao)
        Directory.CreateDirectory(Sessao.CaminhoApp & "fotos\")
    End Sub

    ''' <summary>
    ''' Carrega a imagem sem manter o arquivo aberto; Nothing se o arquivo não existir.
    ''' </summary>
    Public Function AbrirImagem(Caminho As String) As Bitmap
        If Not File.Exists(Caminho) Then Return Nothing
        ' Lida por stream: sob o Mono o GDI+ não aplica o MONO_IOMAP aos caminhos com "\"
        Using arq As FileStream = File.OpenRead(Caminho), img As Image = Image.FromStream(arq)
            Return New Bitmap(img)
        End Using
    End Function

    ' Em arquivo_fotos a chave é o nome do arquivo da foto, sem a pasta ("l1.jpg", "5-1.jpg")
    Private Function ChaveFoto(Caminho As String) As String
        Return Caminho.Substring(Caminho.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    Public Function RetornaImagemBD(Sessao As Sessao, Chave As String) As Bitmap
        Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(Sessao)
        xDB.PreparaSelectComando("select dados from arquivo_fotos where chave = @chave", 0)
        xDB.Insere_Parametro("@chave", ChaveFoto(Chave), TiposCampos.Texto)
        Dim dt As DataTable = xDB.RetornaSelectComando
        If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return Nothing
        Using ms As New MemoryStream(DirectCast(dt.Rows(0)(0), Byte()))
            Using img As Image = Image.FromStream(ms)
                Return New Bitmap(img)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Substitui a imagem gravada com a chave; Imagem = Nothing só exclui.
    ''' </summary>
    Public Sub IncluirImagemBD(Sessao As Sessao, Chave As String, Imagem As Image, Optional Formato As Imaging.ImageFormat = Nothing)
        Dim xDB As Galnelia.DBA.IDBConnection = Cria_Database(Sessao)
        xDB.Inicia_Delete("arquivo_fotos")
        xDB.Insere_Where("chave", ChaveFoto(Chave), TiposCampos.Texto)
        xDB.Atualiza()
        If Imagem Is Nothing Then Exit Sub

        Using ms As New MemoryStream
            Imagem.Save(ms, If(Formato, Imaging.ImageFormat.Jpeg))
            xDB.Inicia_Insert("arquivo_fotos")
            xDB.Insere_Campo("chave", ChaveFoto(Chave), TiposCampos.Texto)
            xDB.Insere_Campo("dados", ms.ToArray)
            xDB.Atualiza()
        End Using
    End Sub

#End Region

#Region "Sistema"

    ''' <summary>
    ''' Pasta do Firebird que contém o nbackup, terminada pelo separador; "" se não encontrada.
    ''' No Windows vem da instância padrão registrada pelo instalador, senão das pastas do PATH.
    ''' </summary>
    Public Function RetornaCaminhoFB() As String
        Dim pastas As New List(Of String)
        Dim raiz As String = TryCast(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Firebird Project\Firebird Server\Instances", "DefaultInstance", Nothing), String)
        If Not String.IsNullOrEmpty(raiz) Then pastas.AddRange({raiz, Path.Combine(raiz, "bin")})
        pastas.AddRange(Environ("PATH").Split(Path.PathSeparator))

        For Each pasta As String In pastas.Where(Function(p) p <> "")
            If File.Exists(Path.Combine(pasta, "nbackup.exe")) OrElse File.Exists(Path.Combine(pasta, "nbackup")) Then
                Return pasta.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            End If
        Next
        Return ""
    End Function

    Public Function RetornarCodigoSistema() As String
        Return CODIGO_SISTEMA
    End Function

    ''' <summary>
    ''' País da instalação, pela região do sistema operacional.
    ''' </summary>
    Public Function RetornaPais() As String
        Return Globalization.RegionInfo.CurrentRegion.NativeName
    End Function

    ''' <summary>
    ''' True quando o site do fornecedor responde (qualquer resposta HTTP).
    ''' </summary>
    Public Function TestarConexaoInternet() As Task(Of Boolean)
        Return Task.Run(Function()
                            Try
                                Using wc As New Net.WebClient
                                    wc.DownloadString("https://www.fornecedor.example/")
                                End Using
                                Return True
                            Catch ex As Net.WebException
                                Return ex.Response IsNot Nothing
                            End Try
                        End Function)
    End Function

#End Region

End Module
