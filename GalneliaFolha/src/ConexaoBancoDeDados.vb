Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.Xml

''' <summary>
''' Reads and writes a colon-separated key/value file that says which database to connect to. It
''' builds a connection string from that data and keeps the Oracle.DataAccess binding redirect in
''' application .exe.config files. CarregaArquivo parses the file into stuCONFIG_BANCO and decrypts
''' the password, and SalvaArquivo writes the same keys back with the password encrypted.
''' RetornaStringConexao turns the structure into a connection string. GerarArquivoConfig asks
''' RetornarVersaoDataAccessOracle for the Oracle.DataAccess version, which also sets
''' CaminhoOracleDataAccess, and then creates, edits or strips the redirect in each listed config
''' file. The session given to the constructor supplies the application folder and is passed to
''' error logging.
''' </summary>
Public Class ConexaoBancoDeDados

    ''' <summary>
    ''' Text that is MD5-hashed into the 16-byte Triple DES key shared by EncryptData and
    ''' DecryptData; changing it makes every SENHA already stored in a file undecryptable.
    ''' </summary>
    Private Const CHAVE As String = "SecDB"

    ''' <summary>
    ''' In-memory form of one configuration file; each field maps to one key read by CarregaArquivo
    ''' and written by SalvaArquivo.
    ''' </summary>
    Structure stuCONFIG_BANCO
        Dim TipoBancoDados As TiposBancoDeDados
        Dim NomeServidor As String
        Dim CaminhoNBackup As String
        Dim SQLServerAutenticacaoWindows As Boolean
        Dim Usuario As String
        ''' <summary>
        ''' Holds the password in plain text; only the copy written to the file is encrypted.
        ''' </summary>
        Dim Senha As String
        Dim NomeBanco As String
        Dim VersaoDataAccess As String
    End Structure

    Private _sessao As Sessao
    ''' <summary>
    ''' Set only as a side effect of RetornarVersaoDataAccessOracle when it finds the DLL in a GAC
    ''' folder; otherwise it stays Nothing.
    ''' </summary>
    Private _caminhoOracleDataAccess As String
    ''' <summary>
    ''' GerarArquivoConfig treats this version, like an empty one, as needing no binding redirect
    ''' and removes any existing redirect.
    ''' </summary>
    Public ReadOnly Property VersaoPadraoDataAccess As String
        Get
            Return "10.2.0.100"
        End Get
    End Property

    Public ReadOnly Property CaminhoOracleDataAccess As String
        Get
            Return _caminhoOracleDataAccess
        End Get
    End Property

    Private Const DATA_ACCESS As String = "Oracle.DataAccess.dll"

    ''' <summary>
    ''' When the file is missing or unreadable, the result keeps the defaults below (SQL Server,
    ''' Windows authentication, other fields Nothing); a read error is logged, and fields parsed
    ''' before it are kept.
    ''' </summary>
    Public Function CarregaArquivo(ByVal NomeArquivo As String) As stuCONFIG_BANCO
        Dim xDADOS As stuCONFIG_BANCO
        Dim xVET() As String

        xDADOS = New stuCONFIG_BANCO

        xDADOS.TipoBancoDados = TiposBancoDeDados.SQLServer
        xDADOS.SQLServerAutenticacaoWindows = True

        If File.Exists(NomeArquivo) = True Then
            Try
                Using SW As StreamReader = New StreamReader(NomeArquivo)

                    While SW.EndOfStream = False
                        ' Each line is key:value, and only the first colon separates the key.
                        xVET = SW.ReadLine().Split(":")

                        ' Rejoins everything after the first colon so values containing colons
                        ' survive, e.g. "SERVIDOR: C:\x" splits into "SERVIDOR", " C", "\x" and is
                        ' rebuilt as " C:\x".
                        For i = 2 To xVET.Length - 1 Step 1
                            xVET(1) += ":" & xVET(i)
                        Next

                        ' Keys match after trimming and upper-casing; unknown keys are ignored,
                        ' and a repeated key overwrites the earlier value.
                        Select Case xVET(0).Trim.ToUpper()
                            Case "TIPO_BANCO"
                                ' An unrecognised type name leaves the previous value, which is
                                ' SQL Server by default.
                                Select Case xVET(1).Trim.ToUpper()
                                    Case "SQL SERVER"
                                        xDADOS.TipoBancoDados = TiposBancoDeDados.SQLServer
                                    Case "ORACLE CLIENT"
                                        xDADOS.TipoBancoDados = TiposBancoDeDados.NativeOracle10
                                    Case "ORACLE MS"
                                        xDADOS.TipoBancoDados = TiposBancoDeDados.OracleMS
                                    Case "FIREBIRD SERVER"
                                        xDADOS.TipoBancoDados = TiposBancoDeDados.FirebirdServer
                                    Case "SQL SERVER CE"
                                        xDADOS.TipoBancoDados = TiposBancoDeDados.SQLServerCE
                                End Select

                            Case "SERVIDOR"
                                xDADOS.NomeServidor = xVET(1).Trim()

                            Case "CAMINHO_NBACKUP"
                                xDADOS.CaminhoNBackup = xVET(1).Trim()

                            Case "SQLSERVER_AUTENTICACAO_WINDOWS"
                                ' Any value other than SIM, in any case, turns Windows
                                ' authentication off.
                                If (xVET(1).Trim.ToUpper() = "SIM") Then
                                    xDADOS.SQLServerAutenticacaoWindows = True
                                Else
                                    xDADOS.SQLServerAutenticacaoWindows = False
                                End If

                            Case "USUARIO"
                                xDADOS.Usuario = xVET(1).Trim()

                            Case "SENHA"
                                ' The stored value is Base64 of Triple DES output; a malformed
                                ' value throws, is caught below and ends the read.
                                xDADOS.Senha = DecryptData(xVET(1).Trim())

                            Case "NOME_BANCO"
                                xDADOS.NomeBanco = xVET(1).Trim()

                            Case "VERSAO_DATAACCESS"
                                xDADOS.VersaoDataAccess = xVET(1).Trim()


                        End Select

                    End While
                End Using

            Catch ex As Exception
                GravaErro(_sessao, ex)
            End Try
        End If

        ' For SQL Server CE the database file name is moved into NomeServidor, because
        ' RetornaStringConexao uses NomeServidor as the Data Source.
        If xDADOS.TipoBancoDados = TiposBancoDeDados.SQLServerCE Then
            xDADOS.NomeServidor = xDADOS.NomeBanco
            xDADOS.NomeBanco = ""
        End If

        CarregaArquivo = xDADOS
    End Function


    'Grava os dados no arquivo de configuração
    Public Function SalvaArquivo(ByVal DadosArquivo As stuCONFIG_BANCO, ByVal NomeArquivo As String) As Boolean
        ' The file is overwritten in full with keys in a fixed order; CAMINHO_NBACKUP is written
        ' only for Firebird and VERSAO_DATAACCESS only for native Oracle.
        Try
            Using SW As StreamWriter = New StreamWriter(NomeArquivo)

                ' The labels match the ones CarregaArquivo recognises, so a saved type reloads as
                ' the same type.
                Select Case DadosArquivo.TipoBancoDados
                    Case TiposBancoDeDados.SQLServer
                        SW.WriteLine("TIPO_BANCO: SQL SERVER")
                    Case TiposBancoDeDados.NativeOracle10
                        SW.WriteLine("TIPO_BANCO: ORACLE CLIENT")
                    Case TiposBancoDeDados.OracleMS
                        SW.WriteLine("TIPO_BANCO: ORACLE MS")
                    Case TiposBancoDeDados.FirebirdServer
                        SW.WriteLine("TIPO_BANCO: FIREBIRD SERVER")
                    Case TiposBancoDeDados.SQLServerCE
                        SW.WriteLine("TIPO_BANCO: SQL SERVER CE")
                End Select

                SW.WriteLine("SERVIDOR: " & DadosArquivo.NomeServidor)
                If DadosArquivo.TipoBancoDados = TiposBancoDeDados.FirebirdServer Then
                    SW.WriteLine("CAMINHO_NBACKUP: " & DadosArquivo.CaminhoNBackup)
                End If


                If DadosArquivo.SQLServerAutenticacaoWindows = True Then
                    SW.WriteLine("SQLSERVER_AUTENTICACAO_WINDOWS: SIM")
                Else
                    SW.WriteLine("SQLSERVER_AUTENTICACAO_WINDOWS: NAO")
                End If

                SW.WriteLine("USUARIO: " & DadosArquivo.Usuario)
                ' EncryptData returns "" for an empty password, so this line then ends after the
                ' colon and reloads as "".
                SW.WriteLine("SENHA: " & EncryptData(DadosArquivo.Senha))
                SW.WriteLine("NOME_BANCO: " & DadosArquivo.NomeBanco)
                If DadosArquivo.TipoBancoDados = TiposBancoDeDados.NativeOracle10 Then
                    SW.WriteLine("VERSAO_DATAACCESS: " & DadosArquivo.VersaoDataAccess)
                End If
            End Using
            ' Tells the caller the file was written; a failure is only logged.
            Return True

        Catch ex As Exception
            ' After logging, the function ends without a Return, so Visual Basic yields the
            ' Boolean default False.
            GravaErro(_sessao, ex)
        End Try
    End Function


    'Cria a string de conexao com o banco de dados
    Public Function RetornaStringConexao(ByVal DadosConfig As stuCONFIG_BANCO, Optional ByVal SemBancoDefinido As Boolean = False) As String
        ' Firebird gets its own Database/Datasource/User/Password/Charset format; every other type
        ' uses the Data Source form.
        Dim StrDados As New StringBuilder

        If DadosConfig.TipoBancoDados = TiposBancoDeDados.NativeOracle10 OrElse
           DadosConfig.TipoBancoDados = TiposBancoDeDados.OracleMS Then

            ' Oracle connection strings never get an Initial Catalog, whatever the caller passes.
            SemBancoDefinido = True
        End If

        If DadosConfig.TipoBancoDados = TiposBancoDeDados.FirebirdServer Then
            StrDados.Append("Database=")
            StrDados.Append(DadosConfig.NomeBanco)
            StrDados.Append(";Datasource=")
            StrDados.Append(DadosConfig.NomeServidor)
            StrDados.Append(";User=")
            StrDados.Append(DadosConfig.Usuario)
            StrDados.Append(";Password=")
            StrDados.Append(DadosConfig.Senha)
            StrDados.Append(";Charset=WIN1252")
        Else
            StrDados.Append("Data Source=")

            If DadosConfig.TipoBancoDados = TiposBancoDeDados.SQLServerCE Then
                ' For CE the Data Source is the application folder joined directly to the file
                ' name, with no separator inserted.
                StrDados.Append(Me._sessao.CaminhoApp)
            End If

            StrDados.Append(DadosConfig.NomeServidor)

            ' CE strings carry no credentials; other types get either integrated security or the
            ' stored user and plain-text password.
            If DadosConfig.SQLServerAutenticacaoWindows = True AndAlso
                     DadosConfig.TipoBancoDados <> TiposBancoDeDados.SQLServerCE Then

                StrDados.Append(";Integrated Security=True")
            ElseIf DadosConfig.TipoBancoDados <> TiposBancoDeDados.SQLServerCE Then
                StrDados.Append(";User ID=")
                StrDados.Append(DadosConfig.Usuario)
                StrDados.Append(";Password=")
                StrDados.Append(DadosConfig.Senha)
            End If

            ' E.g. SQL Server with Windows authentication, server SRV and database FOLHA gives
            ' "Data Source=SRV;Integrated Security=True;Initial Catalog=FOLHA"; with
            ' SemBancoDefinido True the catalog part is dropped.
            If SemBancoDefinido = False AndAlso DadosConfig.TipoBancoDados <> TiposBancoDeDados.SQLServerCE Then
                StrDados.Append(";Initial Catalog=")
                StrDados.Append(DadosConfig.NomeBanco)
            End If

        End If

        Return StrDados.ToString()
    End Function

    Public Sub New(sessao As Sessao)
        _sessao = sessao
    End Sub

    ''' <summary>
    ''' A version written in the configuration takes priority; only when it is blank is the GAC
    ''' searched.
    ''' </summary>
    Public Function RetornarVersaoDataAccessOracle(dados As stuCONFIG_BANCO) As String
        If Not String.IsNullOrWhiteSpace(dados.VersaoDataAccess) Then
            Return dados.VersaoDataAccess
        End If

        Dim arquivosEncontrados As IEnumerable(Of String) = Nothing
        ' The GAC folder is checked first, and GAC_32 only when the first folder does not exist.
        If Directory.Exists("C:\windows\assembly\GAC\Oracle.DataAccess\") Then
            arquivosEncontrados = Directory.EnumerateFiles("C:\windows\assembly\GAC\Oracle.DataAccess\", "*", searchOption:=SearchOption.AllDirectories)
        ElseIf Directory.Exists("C:\windows\assembly\GAC_32\Oracle.DataAccess\") Then
            arquivosEncontrados = Directory.EnumerateFiles("C:\windows\assembly\GAC_32\Oracle.DataAccess\", "*", searchOption:=SearchOption.AllDirectories)
        End If

        If arquivosEncontrados Is Nothing Then
            Return String.Empty
        End If

        ' Returns an empty string when neither folder tree holds an Oracle.DataAccess.dll.
        If arquivosEncontrados.Where(Function(x) x.EndsWith(DATA_ACCESS, StringComparison.InvariantCultureIgnoreCase)).Count = 0 Then
            Return String.Empty
        End If

        ' If several copies are present, the first one the enumeration yields is used, and its
        ' path is kept for CaminhoOracleDataAccess.
        _caminhoOracleDataAccess = arquivosEncontrados.Where(Function(x) x.EndsWith(DATA_ACCESS, StringComparison.InvariantCultureIgnoreCase)).First()
        Dim versao = FileVersionInfo.GetVersionInfo(_caminhoOracleDataAccess).FileVersion
        Return versao
    End Function

    ''' <summary>
    ''' For each target file: with the default or an empty version any redirect is removed; an
    ''' existing file is edited in place; a missing file is created with the redirect and a .NET 4
    ''' startup section.
    ''' </summary>
    Public Sub GerarArquivoConfig(dados As stuCONFIG_BANCO)
        Dim versao = RetornarVersaoDataAccessOracle(dados)
        ' These settings are used only when a new file is created.
        Dim xmlSettings = New XmlWriterSettings
        xmlSettings.Indent = True

        Dim listaArquivos = RetornarListaExecutaveis()
        For Each arquivo In listaArquivos
            If versao = VersaoPadraoDataAccess OrElse String.IsNullOrEmpty(versao) Then
                RemoverDependentAssembly(arquivo)
            ElseIf File.Exists(_sessao.CaminhoApp & arquivo) Then
                AlterarArquivoXml(arquivo, versao)
            Else
                ' Reached only when the file does not exist, so nothing existing is overwritten
                ' here.
                Using xml = XmlWriter.Create(_sessao.CaminhoApp & arquivo, xmlSettings)
                    xml.WriteStartDocument()
                    xml.WriteStartElement("configuration")
                    xml.WriteStartElement("runtime")
                    ' The runtime reads binding redirects only from the
                    ' urn:schemas-microsoft-com:asm.v1 namespace.
                    xml.WriteStartElement("assemblyBinding", "urn:schemas-microsoft-com:asm.v1")
                    xml.WriteStartElement("dependentAssembly")
                    xml.WriteStartElement("assemblyIdentity")
                    xml.WriteAttributeString("name", "Oracle.DataAccess")
                    xml.WriteAttributeString("publicKeyToken", "89b483f429c47342")
                    xml.WriteEndElement()
                    xml.WriteStartElement("bindingRedirect")
                    ' Redirects every possible earlier version to the version that was found.
                    xml.WriteAttributeString("oldVersion", "0.0.0.0-65535.65535.65535.65535")
                    xml.WriteAttributeString("newVersion", versao)
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteStartElement("startup")
                    xml.WriteStartElement("supportedRuntime")
                    xml.WriteAttributeString("version", " v4.0")
                    xml.WriteAttributeString("sku", ".NETFramework,Version=v4.0")
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndElement()
                    xml.WriteEndDocument()
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes sure configuration/runtime and its first child exist, then sets newVersion on each
    ''' Oracle.DataAccess dependentAssembly, or appends a new one when none is present.
    ''' </summary>
    Private Sub AlterarArquivoXml(arquivo As String, versao As String)
        Dim doc = New XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities.
        doc.XmlResolver = Nothing
        doc.Load(_sessao.CaminhoApp & arquivo)

        If doc.SelectSingleNode("configuration/runtime") Is Nothing Then
            Dim runtime = doc.CreateElement("runtime")
            Dim assemblyBinding = doc.CreateElement("assemblyBinding", "urn:schemas-microsoft-com:asm.v1")
            runtime.AppendChild(assemblyBinding)
            doc.DocumentElement.AppendChild(runtime)

            Dim dependent = RetornarNodoDependentAssembly(doc, versao)
            ' Appended under the first child of runtime, which is the assemblyBinding just
            ' created.
            doc.DocumentElement("runtime").FirstChild.AppendChild(dependent)
        Else
            Dim nodo As XmlNode = doc.SelectSingleNode("configuration/runtime").FirstChild
            ' A runtime element with no children gets an assemblyBinding, so the loop below has a
            ' parent to search.
            If nodo Is Nothing Then
                doc.DocumentElement("runtime").AppendChild(doc.CreateElement("assemblyBinding", "urn:schemas-microsoft-com:asm.v1"))
            End If
            nodo = doc.SelectSingleNode("configuration/runtime").FirstChild

            Dim encontrado = False
            ' Expects each entry to hold assemblyIdentity first and bindingRedirect second, the
            ' shape RetornarNodoDependentAssembly builds.
            For Each node As XmlNode In nodo.ChildNodes
                If node.ChildNodes.Item(0).Attributes("name").Value = "Oracle.DataAccess" Then
                    node.ChildNodes.Item(1).Attributes("newVersion").Value = versao
                    encontrado = True
                End If
            Next

            If Not encontrado Then
                Dim dependent = RetornarNodoDependentAssembly(doc, versao)
                doc.DocumentElement("runtime").FirstChild.AppendChild(dependent)
            End If
        End If

        ' Only the save is guarded; errors from Load or from reading the structure propagate to
        ' GerarArquivoConfig's caller.
        Try
            doc.Save(_sessao.CaminhoApp & arquivo)
        Catch ex As Exception
            GravaErro(_sessao, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a detached element for the caller to append; all three elements use the asm.v1
    ''' namespace to match the assemblyBinding parent.
    ''' </summary>
    Private Function RetornarNodoDependentAssembly(xml As XmlDocument, versao As String) As XmlElement
        Dim dependent = xml.CreateElement("dependentAssembly", "urn:schemas-microsoft-com:asm.v1")
        Dim identy = xml.CreateElement("assemblyIdentity", "urn:schemas-microsoft-com:asm.v1")
        identy.SetAttribute("name", "Oracle.DataAccess")
        identy.SetAttribute("publicKeyToken", "89b483f429c47342")
        dependent.AppendChild(identy)

        Dim redirect = xml.CreateElement("bindingRedirect", "urn:schemas-microsoft-com:asm.v1")
        redirect.SetAttribute("oldVersion", "0.0.0.0-65535.65535.65535.65535")
        redirect.SetAttribute("newVersion", versao)
        dependent.AppendChild(redirect)

        Return dependent
    End Function

    ''' <summary>
    ''' Does nothing if the file or its runtime section is missing; otherwise the file is saved
    ''' again even when nothing was removed.
    ''' </summary>
    Private Sub RemoverDependentAssembly(arquivo As String)
        If Not File.Exists(_sessao.CaminhoApp & arquivo) Then
            Return
        End If

        Dim doc = New XmlDocument
        doc.XmlResolver = Nothing
        doc.Load(_sessao.CaminhoApp & arquivo)

        Dim runtime = doc.SelectSingleNode("configuration/runtime")
        If runtime Is Nothing Then
            Return
        End If

        For Each node As XmlNode In runtime.FirstChild.ChildNodes
            If node.ChildNodes.Item(0).Attributes("name").Value = "Oracle.DataAccess" Then
                runtime.FirstChild.RemoveChild(node)
            End If
        Next

        doc.Save(_sessao.CaminhoApp & arquivo)
    End Sub

    ''' <summary>
    ''' File names are relative to the session's CaminhoApp.
    ''' </summary>
    Private Function RetornarListaExecutaveis() As List(Of String)
        Dim lista = New List(Of String) From {
                                            "MiniFolhaNet.exe.config",
                                            "MiniFolhaNetGerTarefas.exe.config",
                                            "ConfiguradorBancoDeDados.exe.config"}
        Return lista
    End Function


    'Encrypt do Password
    Private Function EncryptData(ByVal xDATA As String) As String
        If xDATA = "" Then
            EncryptData = ""
        Else
            Dim objDesCrypto As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
            Dim objHashMD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()

            objDesCrypto.Key = objHashMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(CHAVE))
            ' ECB uses no IV, so the same password always gives the same stored text, and
            ' DecryptData needs only the key.
            objDesCrypto.Mode = CipherMode.ECB

            Dim DesEncrypt As ICryptoTransform = objDesCrypto.CreateEncryptor()
            Dim objEncoding As ASCIIEncoding = New ASCIIEncoding()
            Dim byteBuff() As Byte = System.Text.Encoding.ASCII.GetBytes(xDATA)

            EncryptData = Convert.ToBase64String(DesEncrypt.TransformFinalBlock(byteBuff, 0, byteBuff.Length))
        End If
    End Function

    'Decrypt do Password
    Private Function DecryptData(ByVal xDATA As String) As String
        If xDATA = "" Then
            DecryptData = ""
        Else
            Dim objDesCrypto As TripleDESCryptoServiceProvider = New TripleDESCryptoServiceProvider()
            Dim objHashMD5 As MD5CryptoServiceProvider = New MD5CryptoServiceProvider()

            objDesCrypto.Key = objHashMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(CHAVE))
            objDesCrypto.Mode = CipherMode.ECB

            Dim DesDecrypt As ICryptoTransform = objDesCrypto.CreateDecryptor()
            Dim byteBuff() As Byte = Convert.FromBase64String(xDATA)

            DecryptData = System.Text.Encoding.ASCII.GetString(DesDecrypt.TransformFinalBlock(byteBuff, 0, byteBuff.Length))
        End If
    End Function

End Class
