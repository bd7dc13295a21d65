' Wraps an external registration component so the application can store its licence settings,
' check every company's saved keys against them, and accept new keys. RetornaConfigsDLL gathers
' the settings each component call needs: the licence tier, the validity date, the billing mode,
' the staff count and the last-check stamp. It draws these from the registro_sistema_config table
' and from session config entries. The public checks feed those settings to the component before
' asking it to validate. Keys live in registro_sistema, one row per product and company. The
' session config entries ConfigDB and SisConfig hold dates as one year digit followed by MMdd.
Imports Galnelia.DBA
Imports Galnelia

Public Class RegistroSistema
    Private minhaSESSAO As Sessao
    ''' <summary>
    ''' Stays Nothing when the component cannot be created. RetornaRegistrosPendentes,
    ''' RegistraSistema and PermiteRodarEmRede test for that before using it.
    ''' </summary>
    Private objREGISTRO As vhc.clsREG_SEC

    Public Sub New(ByRef SessaoAtual As Sessao)
        minhaSESSAO = SessaoAtual
        Try
            objREGISTRO = New vhc.clsREG_SEC
        Catch ex As Exception
            ' The failure is logged rather than thrown, so the session can still build this object
            ' and read or save the stored settings.
            GravaErro(minhaSESSAO, ex)
            objREGISTRO = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Values returned by RetornaRegistrosPendentes, mostly translated one-for-one from the
    ''' component's own status values.
    ''' </summary>
    Public Enum SituacoesRegistro
        OK = 0
        RegistroNaoConfigurado = 1
        LimitePessoasExcedido = 2
        LimiteEquipamentosExcedido = 3
        ErroAoConectar = 4
        ErroAoCriarDLL = 5
        DataDoWindowsAlterada = 6
        ValidadeExcedida = 7
        LimiteDeTentativasExcedido = 8
        LimiteVisitantesExcedido = 9
    End Enum

    ''' <summary>
    ''' Stored as a byte in quantidade_pessoas and passed unchanged to the component. The value 2 is
    ''' not defined.
    ''' </summary>
    Public Enum TiposQuantidadesPessoas As Byte
        Ate200 = 0
        Ate1000 = 1
        Ilimitado = 3
        Ate400 = 4
        Ate600 = 5
        Ate800 = 6
    End Enum

    Public Function PermiteSemHD() As Boolean
        ' Returns the same special-config check that RetornaConfigsDLL sends to the component as
        ' SemHD.
        Return HDX_Habilitado()
    End Function

    Public Function SalvarConfigRegistro(QuantidadePessoas As TiposQuantidadesPessoas, DataValidade As Date, TipoMensalidade As Boolean) As Boolean
        Dim sDataValidade As String = ""

        Try
            Dim bd As IDBConnection = Cria_Database(minhaSESSAO)
            bd.Inicia_Update("registro_sistema_config")
            bd.Insere_Campo("quantidade_pessoas", CByte(QuantidadePessoas), TiposCampos.Inteiro)
            ' The config table is updated, never inserted into. If it has no row, Atualiza does
            ' not return 1 and nothing further is saved.
            If bd.Atualiza() = 1 Then
                If Not IsNothing(DataValidade) And DataValidade > Date.MinValue Then
                    ' Only the last digit of the year is kept, followed by month and day. For
                    ' example, 2024-03-15 becomes "4" then "40315".
                    sDataValidade = DataValidade.Year.ToString.Substring(DataValidade.Year.ToString.Length - 1)
                    sDataValidade = sDataValidade & DataValidade.ToString("MMdd")
                End If
                ' A date not later than Date.MinValue leaves the string empty, which clears the
                ' stored validity.
                minhaSESSAO.SalvarConfig("ConfigDB", sDataValidade)
                minhaSESSAO.SalvarConfig("RegMensalidade", TipoMensalidade)
                minhaSESSAO.SalvarConfig("DataRegistroSistema", Date.Now.ToShortDateString)
                GeraLog(minhaSESSAO, 34, "")
                Return True
            End If

        Catch ex As Exception
            ' Any failure returns False without being logged, and the session configs may then be
            ' partly written.
            Return False
        End Try

        Return False
    End Function

    Public Function RetornaConfigRegistro(ByRef QuantidadePessoas As TiposQuantidadesPessoas,
                                                 ByRef DataValidade As Date, ByRef TipoMensalidade As Boolean) As Boolean
        Dim regAtual As String
        Dim bRetorno As Boolean

        Try
            Dim dt As DataTable = Cria_Database(minhaSESSAO).RetornaTabela(
                "SELECT * FROM registro_sistema_config", 0)
            ' With no config row, QuantidadePessoas keeps the caller's value and the function
            ' returns False. The remaining outputs are still filled in.
            If dt.Rows.Count = 0 Then
                bRetorno = False
            Else
                QuantidadePessoas = dt.Rows(0).Item("quantidade_pessoas")
                bRetorno = True
            End If

            dt.Dispose()

            ' Reset first so that an empty or missing ConfigDB entry yields Date.MinValue, the
            ' value SalvarConfigRegistro treats as no validity.
            DataValidade = Date.MinValue
            regAtual = minhaSESSAO.LerConfig("ConfigDB")
            If regAtual.Length <> 0 Then
                Dim sAno As String
                ' Rebuilds the decade from the single year digit: 7 to 9 map to 2017 to 2019, and
                ' 0 to 6 map to 2020 to 2026. For example, "40315" gives 2024-03-15 and "80101"
                ' gives 2018-01-01.
                If CInt(regAtual.Substring(0, 1)) >= 7 Then
                    sAno = "201" + regAtual.Substring(0, 1)
                Else
                    sAno = "202" + regAtual.Substring(0, 1)
                End If
                DataValidade = New Date(CInt(sAno), CInt(regAtual.Substring(1, 2)), CInt(regAtual.Substring(3, 2)))
            End If

            ' If the stored text does not parse, TryParse sets TipoMensalidade to False.
            Boolean.TryParse(minhaSESSAO.LerConfig("RegMensalidade"), TipoMensalidade)
        Catch ex As Exception
            bRetorno = False
        End Try

        Return bRetorno
    End Function

    ''' <summary>
    ''' Checks the stored keys of each company in id order through the component and fills
    ''' dtREGISTROS with the records it reports. Returns the first non-OK status, or OK; with no
    ''' company, RegistroNaoConfigurado.
    ''' </summary>
    Public Function RetornaRegistrosPendentes(dtREGISTROS As DataTable) As SituacoesRegistro
        Dim Situacao As vhc.SituacoesRegistro
        Dim ROBO_Situacao As SituacoesRegistro
        Dim idproduto, idempresa As Integer
        Dim nnome, nregistro As String
        Dim configDLL As vhc.stuCONFIGS_REGISTRO
        Dim bd As Consultas
        Dim dtEmpresas, dtEquips As DataTable
        Dim e, p As Integer
        Dim chave As String

        nnome = ""
        nregistro = ""

        bd = New Consultas(minhaSESSAO)

        With dtREGISTROS
            ' The columns are reset on every call, including the early returns, so callers always
            ' receive the same four-column shape.
            .Columns.Clear()
            .Columns.Add("IDProduto", GetType(Integer))
            .Columns.Add("IDEmpresa", GetType(Integer))
            .Columns.Add("Nome", GetType(String))
            .Columns.Add("Registro", GetType(String))
        End With

        If IsNothing(objREGISTRO) Then
            Return SituacoesRegistro.ErroAoCriarDLL
        End If

        configDLL = RetornaConfigsDLL()

        dtEmpresas = bd.RetornaTabela("select id,cnpj, nome from empresas order by id", 0, False)
        If dtEmpresas.Rows.Count = 0 Then Return SituacoesRegistro.RegistroNaoConfigurado
        For p = 0 To dtEmpresas.Rows.Count - 1

            configDLL.RegEmpresaCNPJ = ""
            configDLL.RegEmpresaNome = ""
            configDLL.RegEmpresaID = dtEmpresas.Rows(p).Item("id")
            If Not IsDBNull(dtEmpresas.Rows(p).Item("cnpj")) Then
                If minhaSESSAO.LerConfig("CONFIG_Desabilita_Mascara_CNPJ").Equals("True") Then
                    configDLL.RegEmpresaCNPJ = dtEmpresas.Rows(p).Item("cnpj").ToString
                Else
                    configDLL.RegEmpresaCNPJ = Somente_Numeros(dtEmpresas.Rows(p).Item("cnpj").ToString)
                End If
            End If
            If Not IsDBNull(dtEmpresas.Rows(p).Item("nome")) Then
                configDLL.RegEmpresaNome = dtEmpresas.Rows(p).Item("nome").ToString
            End If

            ' Only the first company, the lowest id, is checked with the real tier and staff
            ' count. Every later company is checked as Ate200 with zero staff.
            If p <> 0 Then
                configDLL.QuantidadePessoas = vhc.TiposQuantidadesPessoas.Ate200
                configDLL.SistemaNPessoas = 0
            End If

            objREGISTRO.IniciaConfigs(configDLL)

            dtEquips = bd.RetornaTabela("select codigo_produto, chave from registro_sistema where empresa_id = " & configDLL.RegEmpresaID.ToString, 0, False)
            ' The component's key table is rebuilt for each company. A null chave is passed as an
            ' empty string.
            objREGISTRO.PreparaTabRegistroSistema()
            For e = 0 To dtEquips.Rows.Count - 1
                If IsDBNull(dtEquips.Rows(e).Item(1)) Then
                    chave = ""
                Else
                    chave = dtEquips.Rows(e).Item(1).ToString
                End If
                objREGISTRO.InsereTabRegistroSistema(CInt(dtEquips.Rows(e).Item(0)), chave)
            Next

            Situacao = objREGISTRO.ProcessaRegistrosPendentes

            ' A component status not listed here leaves ROBO_Situacao unchanged from the previous
            ' company. On the first company that is the default, OK.
            Select Case Situacao
                Case vhc.SituacoesRegistro.LimiteEquipamentosExcedido
                    ROBO_Situacao = SituacoesRegistro.LimiteEquipamentosExcedido
                Case vhc.SituacoesRegistro.LimitePessoasExcedido
                    ROBO_Situacao = SituacoesRegistro.LimitePessoasExcedido
                Case vhc.SituacoesRegistro.RegistroNaoConfigurado
                    ROBO_Situacao = SituacoesRegistro.RegistroNaoConfigurado
                Case vhc.SituacoesRegistro.DataDoWindowsAlterada
                    ROBO_Situacao = SituacoesRegistro.DataDoWindowsAlterada
                Case vhc.SituacoesRegistro.ValidadeExcedida
                    ROBO_Situacao = SituacoesRegistro.ValidadeExcedida
                Case vhc.SituacoesRegistro.TentativasEsgotadas
                    ROBO_Situacao = SituacoesRegistro.LimiteDeTentativasExcedido
                Case vhc.SituacoesRegistro.LimiteVisitantesExcedido
                    ROBO_Situacao = SituacoesRegistro.LimiteVisitantesExcedido
                Case vhc.SituacoesRegistro.RegistroOK
                    ROBO_Situacao = SituacoesRegistro.OK
            End Select

            If IsNothing(dtREGISTROS) Then dtREGISTROS = New DataTable

            ' retira da DLL somente os registros vigentes de cada empresa verificada
            objREGISTRO.TabRegistroMovePrimeiro()
            ' TabRegistroDados fills the four ByRef variables and returns False once the
            ' component's table is exhausted.
            Do While objREGISTRO.TabRegistroDados(idproduto, idempresa, nnome, nregistro)
                dtREGISTROS.Rows.Add(idproduto, idempresa, nnome, nregistro)
            Loop

            ' Records of a failing company are already in dtREGISTROS before the loop stops.
            ' SisConfig is then not updated for that company.
            If ROBO_Situacao <> SituacoesRegistro.OK Then Exit For

            ' atualiza o config da DLL somente pelas contas de cada empresa verificada
            chave = Now.Year.ToString.Substring(Now.Year.ToString.Length - 1)
            chave = chave & Now.ToString("MMdd")
            minhaSESSAO.SalvarConfig("SisConfig", chave)

        Next

        Return ROBO_Situacao
    End Function

    Public Function RegistraSistema(IDProduto As Integer, IDEmpresa As Integer, TentativaChave As String) As Boolean
        Dim configDLL As vhc.stuCONFIGS_REGISTRO
        Dim bd As Consultas
        Dim dt As DataTable

        ' An unknown company or a missing component rejects the key without touching the database.
        If IsNothing(objREGISTRO) Then Return False

        bd = New Consultas(minhaSESSAO)
        dt = bd.RetornaTabela("select id,cnpj, nome from empresas WHERE ID = " & IDEmpresa.ToString(), 0, False)

        If dt.Rows.Count = 0 Then Return False

        configDLL = RetornaConfigsDLL()

        configDLL.RegEmpresaCNPJ = ""
        configDLL.RegEmpresaNome = ""
        configDLL.RegEmpresaID = dt.Rows(0).Item("id")
        If Not IsDBNull(dt.Rows(0).Item("cnpj")) Then
            If minhaSESSAO.LerConfig("CONFIG_Desabilita_Mascara_CNPJ").Equals("True") Then
                configDLL.RegEmpresaCNPJ = dt.Rows(0).Item("cnpj").ToString
            Else
                configDLL.RegEmpresaCNPJ = Somente_Numeros(dt.Rows(0).Item("cnpj").ToString)
            End If
        End If
        If Not IsDBNull(dt.Rows(0).Item("nome")) Then
            configDLL.RegEmpresaNome = dt.Rows(0).Item("nome").ToString
        End If

        objREGISTRO.IniciaConfigs(configDLL)
        ' The key is checked with the component configured for this company's CNPJ and name. The
        ' result therefore depends on the same company data that RetornaRegistrosPendentes uses.
        If objREGISTRO.ComparaChaveRegistro(IDProduto, TentativaChave, True) Then
            Dim bdRegSitema As IDBConnection = Cria_Database(minhaSESSAO)

            ' Deleting before inserting keeps at most one stored key per product and company
            ' through this path.
            bdRegSitema.Inicia_Delete("registro_sistema")
            bdRegSitema.Insere_Where("codigo_produto", IDProduto, TiposCampos.Inteiro, "=")
            bdRegSitema.Insere_Where("empresa_id", IDEmpresa, TiposCampos.Inteiro, "=")
            bdRegSitema.Atualiza()

            bdRegSitema.Inicia_Insert("registro_sistema")
            bdRegSitema.Insere_Campo("codigo_produto", IDProduto, TiposCampos.Inteiro)
            bdRegSitema.Insere_Campo("chave", TentativaChave, TiposCampos.Texto)
            bdRegSitema.Insere_Campo("empresa_id", IDEmpresa, TiposCampos.Inteiro)
            bdRegSitema.Atualiza()

            GeraLog(minhaSESSAO, 35, "PRD=" & IDProduto.ToString & " EMP=" & IDEmpresa.ToString)

            Return True
        Else
            Return False
        End If
    End Function

    Public Function PermiteRodarEmRede() As Boolean
        ' Without the component, network use is refused.
        If IsNothing(objREGISTRO) Then Return False

        Return objREGISTRO.PermiteRodarEmRede()
    End Function

    Public Sub LimparRegistro()
        Dim bd As IDBConnection = Cria_Database(minhaSESSAO)

        ' Removes the keys of every company, not just one. The stored tier and validity in
        ' registro_sistema_config are left as they are.
        bd.Inicia_Delete("registro_sistema")
        bd.Atualiza()
        ' Clearing the stamp means the next RetornaConfigsDLL sends an empty DataSisCfg.
        minhaSESSAO.SalvarConfig("SisConfig", "")
    End Sub

    Private Function RetornaFabricante() As String
        ' Fixed value sent as CodFabricante in every configuration built by RetornaConfigsDLL.
        Return "000"
    End Function

    Private Function HDX_Habilitado() As Boolean
        Dim Cfg, chave, hdx, Nome As String
        Dim pos, s, TotAsc As Integer
        Dim dtConsulta As DataTable
        Dim bd As Consultas

        hdx = ""
        chave = ""
        bd = New Consultas(minhaSESSAO)

        Cfg = minhaSESSAO.LerConfig("Config_Especial")
        ' The search is case-insensitive, and the six characters after "HDX=" are the expected
        ' code.
        pos = Cfg.ToUpper.IndexOf("HDX=")
        If pos <> -1 Then
            hdx = Cfg.Substring(pos + 4, 6)

            ' Only the first company by id is used for the comparison.
            dtConsulta = bd.RetornaTabela("select nome from empresas order by id", 1, False)
            If dtConsulta.Rows.Count <> 0 Then
                If Not IsDBNull(dtConsulta.Rows(0).Item(0)) Then
                    Nome = dtConsulta.Rows(0).Item(0).ToString.ToUpper
                    TotAsc = 0
                    For s = 0 To Nome.Length - 1
                        ' Each upper-cased character code is multiplied by 13 and summed. For
                        ' example, "AB" gives (65+66)*13 = 1703.
                        TotAsc = TotAsc + (Asc(Nome.Chars(s)) * 13)
                    Next
                    chave = TotAsc.ToString
                    ' Normalised to exactly six digits by keeping the last six or left-padding
                    ' with zeros, so 1703 becomes "001703".
                    If chave.Length > 6 Then
                        chave = chave.Substring(chave.Length - 6, 6)
                    Else
                        chave = chave.PadLeft(6, "0"c)
                    End If
                End If
            End If

            ' With no company or a null name, chave stays empty and cannot equal the six
            ' characters taken from the config.
            If hdx = chave Then
                Return True
            End If
        End If

        Return False

    End Function

    Private Function RetornaConfigsDLL() As vhc.stuCONFIGS_REGISTRO
        Dim bd As Consultas
        Dim configDLL As vhc.stuCONFIGS_REGISTRO
        Dim dtConsulta As DataTable

        configDLL = New vhc.stuCONFIGS_REGISTRO

        configDLL.CodFabricante = RetornaFabricante()
        configDLL.DataSisCfg = minhaSESSAO.LerConfig("SisConfig")

        ' The raw encoded ConfigDB string is passed here, not the decoded date from
        ' RetornaConfigRegistro.
        configDLL.DataValidade = minhaSESSAO.LerConfig("ConfigDB")

        Dim qtdPessoas As TiposQuantidadesPessoas
        Dim dtValidade As Date
        Dim regMensalidade As Boolean
        ' The Boolean result is ignored. With no config row, qtdPessoas stays at its default of 0,
        ' which is Ate200.
        RetornaConfigRegistro(qtdPessoas, dtValidade, regMensalidade)

        configDLL.TSistema = vhc.TipoSistema.MiniFolhaNet
        If (regMensalidade) Then
            configDLL.TipoMensalidade = vhc.ModalidadeRegistro.Mensalidade
        Else
            configDLL.TipoMensalidade = vhc.ModalidadeRegistro.RegistroNormal
        End If
        configDLL.QuantidadePessoas = qtdPessoas

        bd = New Consultas(minhaSESSAO)
        configDLL.RodandoPorRede = minhaSESSAO.ExecutandoViaRede
        configDLL.SemHD = HDX_Habilitado()

        ' Only employees not marked invisible count toward SistemaNPessoas.
        ' RetornaRegistrosPendentes overrides this count with zero for every company after the
        ' first.
        dtConsulta = bd.RetornaTabela("select count(id) from funcionarios where invisivel = " + bd.BooleanSQL(False), 0, False)
        If Not IsDBNull(dtConsulta.Rows(0).Item(0)) Then
            configDLL.SistemaNPessoas = dtConsulta.Rows(0).Item(0)
        End If
        ' Equipment and visitor figures are fixed rather than counted, so these limits are checked
        ' against one device and no visitors.
        configDLL.SistemaNEquips = 1
        configDLL.NEquipamentos = 1
        configDLL.SistemaNVisitantesAtivos = 0

        Return configDLL
    End Function

End Class
