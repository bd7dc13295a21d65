Imports System.Text

' Lógica comum a todos os motores: cada cls<MOTOR> fornece só o provedor e o dialeto.
' A conexão é aberta a cada comando e fechada em seguida (o pool do ADO.NET a reaproveita).
Public MustInherit Class clsBASE_DBA
    Implements IDBConnection

    Public Event Mensagem(ByVal Comando As String, ByVal Descricao As String, ByVal Erro As Boolean) Implements IDBConnection.Mensagem
    Public Event RecebeTabela(ByVal xDT As DataTable) Implements IDBConnection.RecebeTabela

    ''' <summary>
    ''' Holds a value and its declared type until CriaParametro converts the value when the command
    ''' is built.
    ''' </summary>
    Private Class Parametro
        Public Valor As Object
        Public Tipo As TiposCampos
    End Class

    Protected ReadOnly ConnectionString As String

    ''' <summary>
    ''' acao, tabela and the three lists below are the builder state shared by Inicia, Insere_Campo,
    ''' Insere_Where and Atualiza. Atualiza does not reset them, so calling it twice runs the same
    ''' command again.
    ''' </summary>
    Private acao As String, tabela As String
    Private ReadOnly campos As New List(Of String), valores As New List(Of String), condicoes As New List(Of String)
    Private ReadOnly parametrosComando As New Dictionary(Of String, Parametro)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' A separate dictionary lets a half-built Insert or Update and a prepared select coexist
    ''' without clearing each other's parameters.
    ''' </summary>
    Private ReadOnly parametrosSelect As New Dictionary(Of String, Parametro)(StringComparer.OrdinalIgnoreCase)
    Private sqlSelect As String
    ''' <summary>
    ''' cancelado and comandoAtual are shared with CancelaExecucaoScript, which can be called while
    ''' ExecutaScript is looping.
    ''' </summary>
    Private cancelado As Boolean
    Private comandoAtual As DbCommand

    Protected Sub New(ByVal ConnectionString As String, ByVal AbrirConexao As Boolean)
        Me.ConnectionString = ConnectionString
        ' Opening and disposing right away only checks that the connection works; an exception
        ' from Abre propagates out of the constructor.
        If AbrirConexao Then Abre().Dispose()
    End Sub

#Region "Provedor e dialeto de cada motor"

    Protected MustOverride Function CriaConexao() As DbConnection
    Protected MustOverride Function CriaAdaptador() As DbDataAdapter
    Public MustOverride Sub LimparPoolDeConexoes() Implements IDBConnection.LimparPoolDeConexoes

    ' Funções do SQL genérico (ucase, len, day, month) no dialeto do motor: nome da função
    ' seguido de "(", que substitui o início da chamada. Sem mapa, o SQL vai como veio (Access).
    Protected Overridable Function FuncoesSQL() As Dictionary(Of String, String)
        ' Mapa with no pairs returns an empty dictionary, so Traduz leaves every function call
        ' unchanged unless a subclass overrides this.
        Return Mapa()
    End Function

    Protected Overridable Function LimitaRegistros(ByVal ComandoSQL As String, ByVal TopRegs As Integer) As String
        ' "TOP n " is inserted right after a leading SELECT or SELECT DISTINCT, at the start of
        ' the text only. With n = 5, "select distinct a from t" becomes "select distinct TOP 5 a
        ' from t".
        Return New Regex("^\s*select\s+(distinct\s+)?", RegexOptions.IgnoreCase).Replace(ComandoSQL, "$0TOP " & TopRegs & " ", 1)
    End Function

    ' Marcador de parâmetro no texto do comando; "?" indica parâmetros por posição.
    Protected Overridable Function MarcaParametro(ByVal Nome As String) As String
        Return "@" & Nome
    End Function

    ' Marcador de um parâmetro Decimal, que o motor pode converter no servidor.
    Protected Overridable Function MarcaDecimal(ByVal Marca As String) As String
        Return Marca
    End Function

    Protected Overridable Function ValorBooleano(ByVal Valor As Boolean) As Object
        Return Valor
    End Function

    Public Overridable Function DataSQL(ByVal Data As Date) As String Implements IDBConnection.DataSQL
        ' A date with any nonzero time gets a TIMESTAMP literal to the second; otherwise only the
        ' quoted date is written. Invariant culture keeps the digits and separators fixed.
        If Data.TimeOfDay.Ticks <> 0 Then Return "TIMESTAMP '" & Data.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        Return "'" & Data.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
    End Function

    Public Overridable Function BooleanSQL(ByVal Valor As Boolean) As String Implements IDBConnection.BooleanSQL
        Return If(Valor, "1", "0")
    End Function

    ' Motores de banco em arquivo criam o arquivo aqui; devolve True quando o criou.
    Protected Overridable Function CriaBancoDeDados(ByVal Nome As String) As Boolean
        ' The default creates nothing and returns False, so ExecutaScript raises no creation
        ' message for server engines.
        Return False
    End Function

    Protected Shared Function Mapa(ParamArray Pares() As String) As Dictionary(Of String, String)
        Dim m As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Arguments are read in pairs: Mapa("ucase", "UPPER(") maps ucase to "UPPER(". An odd
        ' count throws at Pares(i + 1), and a repeated name keeps its last value.
        For i As Integer = 0 To Pares.Length - 1 Step 2
            m(Pares(i)) = Pares(i + 1)
        Next
        Return m
    End Function

#End Region

    ''' <summary>
    ''' CommandTimeout is in seconds, so every command waits at most 30 seconds by default.
    ''' </summary>
    Public Property TimeOutResposta As Integer = 30 Implements IDBConnection.TimeOutResposta

#Region "Montagem de Insert, Update e Delete"

    Public Sub Inicia_Insert(ByVal Tabela As String) Implements IDBConnection.Inicia_Insert
        Inicia("INSERT", Tabela)
    End Sub

    Public Sub Inicia_Update(ByVal Tabela As String) Implements IDBConnection.Inicia_Update
        Inicia("UPDATE", Tabela)
    End Sub

    Public Sub Inicia_Delete(ByVal Tabela As String) Implements IDBConnection.Inicia_Delete
        Inicia("DELETE", Tabela)
    End Sub

    Private Sub Inicia(ByVal Acao As String, ByVal Tabela As String)
        Me.acao = Acao
        Me.tabela = Tabela
        campos.Clear()
        valores.Clear()
        condicoes.Clear()
        parametrosComando.Clear()
    End Sub

    Public Sub Insere_Campo(ByVal Campo As String, ByVal Valor As Object, Optional ByVal Tipo As TiposCampos = TiposCampos.Texto) Implements IDBConnection.Insere_Campo
        ' Fields and placeholders are kept aligned by index: the Nth field pairs with the Nth
        ' placeholder in both INSERT and UPDATE.
        campos.Add(Campo)
        valores.Add(NovoParametro(Valor, Tipo))
    End Sub

    ' O operador "in" recebe a lista de ids já entre parênteses, que entra no comando como veio.
    Public Sub Insere_Where(ByVal Campo As String, ByVal Valor As Object, Optional ByVal Tipo As TiposCampos = TiposCampos.Inteiro, Optional ByVal Operador As String = "=") Implements IDBConnection.Insere_Where
        If Operador.Trim.Equals("in", StringComparison.OrdinalIgnoreCase) Then
            ' The value is concatenated as given: Insere_Where("id", "(1, 2)", , "in") adds "id IN
            ' (1, 2)" with no parameter.
            condicoes.Add(Campo & " IN " & CStr(Valor))
        Else
            ' Other operators get a placeholder, for example "valor >= @p1" when one parameter
            ' already exists.
            condicoes.Add(Campo & " " & Operador.Trim & " " & NovoParametro(Valor, Tipo))
        End If
    End Sub

    Private Function NovoParametro(ByVal Valor As Object, ByVal Tipo As TiposCampos) As String
        ' The name is taken from the current count, so names run @p0, @p1 and so on and never
        ' collide within one command.
        Dim nome As String = "@p" & parametrosComando.Count
        parametrosComando(nome) = New Parametro With {.Valor = Valor, .Tipo = Tipo}
        Return nome
    End Function

    ' Sem Insere_Where, Update e Delete valem para todas as linhas da tabela.
    Public Function Atualiza() As Integer Implements IDBConnection.Atualiza
        Dim sql As New StringBuilder
        Select Case acao
            Case "INSERT"
                ' Inicia_Insert("t"), then fields a and b, gives "INSERT INTO t (a, b) VALUES
                ' (@p0, @p1)"; the same fields in UPDATE give "UPDATE t SET a = @p0, b = @p1".
                sql.Append("INSERT INTO " & tabela & " (" & String.Join(", ", campos) & ") VALUES (" & String.Join(", ", valores) & ")")
            Case "UPDATE"
                sql.Append("UPDATE " & tabela & " SET " & String.Join(", ", campos.Zip(valores, Function(c, v) c & " = " & v)))
            Case Else
                sql.Append("DELETE FROM " & tabela)
        End Select
        If condicoes.Count > 0 Then sql.Append(" WHERE " & String.Join(" AND ", condicoes))
        ' Traduz rewrites function names first; NovoComando then swaps each @pN for the engine's
        ' marker and binds its value.
        Return Executa(Traduz(sql.ToString), parametrosComando, Function(cmd) cmd.ExecuteNonQuery())
    End Function

#End Region

#Region "Consultas"

    ' SinalMaisNumero: o SQL genérico só usa "+" como soma, que todos os motores entendem igual.
    Public Function RetornaTabela(ByVal ComandoSQL As String, Optional ByVal TopRegs As Integer = 0, Optional ByVal SinalMaisNumero As Boolean = False) As DataTable Implements IDBConnection.RetornaTabela
        ' SinalMaisNumero is not used. No parameters are passed, so any @name in the text stays as
        ' written.
        Return Executa(Prepara(ComandoSQL, TopRegs), Nothing, AddressOf Preenche)
    End Function

    Public Function TemRegistros(ByVal ComandoSQL As String, Optional ByVal TopRegs As Integer = 0) As Boolean Implements IDBConnection.TemRegistros
        ' TopRegs can limit how many rows are fetched just to answer the yes or no question. The
        ' table is disposed after counting.
        Using dt As DataTable = RetornaTabela(ComandoSQL, TopRegs)
            Return dt.Rows.Count > 0
        End Using
    End Function

    Public Sub PreparaSelectComando(ByVal ComandoSQL As String, Optional ByVal TopRegs As Integer = 0) Implements IDBConnection.PreparaSelectComando
        ' Parameters from the previous select are cleared here, so Insere_Parametro must come
        ' after this call.
        parametrosSelect.Clear()
        sqlSelect = Prepara(ComandoSQL, TopRegs)
    End Sub

    Public Sub PreparaSelectComando(ByVal ComandoSQL As String, ByVal Tipo As TiposComando) Implements IDBConnection.PreparaSelectComando
        ' The Tipo argument is ignored; the call prepares the same text with no row limit.
        PreparaSelectComando(ComandoSQL, 0)
    End Sub

    Public Sub Insere_Parametro(ByVal Nome As String, ByVal Valor As Object, ByVal Tipo As TiposCampos) Implements IDBConnection.Insere_Parametro
        ' Nome must match the marker in the SQL including "@", such as "@cod", because NovoComando
        ' looks up the whole matched text. Adding the same name again replaces its value.
        parametrosSelect(Nome) = New Parametro With {.Valor = Valor, .Tipo = Tipo}
    End Sub

    Public Function RetornaSelectComando() As DataTable Implements IDBConnection.RetornaSelectComando
        ' sqlSelect and its parameters persist, so the same select can be run again after changing
        ' values with Insere_Parametro.
        Return Executa(sqlSelect, parametrosSelect, AddressOf Preenche)
    End Function

    Public Sub ExecutarComando(ByVal Comando As String) Implements IDBConnection.ExecutarComando
        Executa(Comando, Nothing, Function(cmd) cmd.ExecuteNonQuery())
    End Sub

    Public Function RetornaUltimoID(ByVal Tabela As String, ByVal CampoID As String) As Integer Implements IDBConnection.RetornaUltimoID
        ' An empty table makes MAX return NULL, which becomes 0.
        If CampoID = "" Then CampoID = "id"
        Dim id As Object = Executa("SELECT MAX(" & CampoID & ") FROM " & Tabela, Nothing, Function(cmd) cmd.ExecuteScalar())
        Return If(IsDBNull(id) OrElse id Is Nothing, 0, CInt(id))
    End Function

    Public Function ValorSQL(ByVal Valor As String) As String Implements IDBConnection.ValorSQL
        ' CDec parses with the current culture, while the output uses a dot: under a comma-decimal
        ' culture, "1,5" becomes "1.5". Text that is not a number throws.
        Return CDec(Valor).ToString(CultureInfo.InvariantCulture)
    End Function

    Public Function AntiSQLIn(ByVal Texto As String) As Boolean Implements IDBConnection.AntiSQLIn
        If Texto Is Nothing Then Return False
        ' Keywords must be whole words because of \b, so "update" returns True but "updated"
        ' returns False. ";", "--" and comment markers anywhere match.
        Return Regex.IsMatch(Texto, ";|--|/\*|\*/|\bxp_|\b(select|insert|update|delete|drop|alter|truncate|exec|execute|union)\b", RegexOptions.IgnoreCase)
    End Function

    Private Function Prepara(ByVal ComandoSQL As String, ByVal TopRegs As Integer) As String
        ComandoSQL = Traduz(ComandoSQL)
        ' The translation runs first; the TOP clause is added only when TopRegs is greater than 0.
        Return If(TopRegs > 0, LimitaRegistros(ComandoSQL, TopRegs), ComandoSQL)
    End Function

    Private Function Preenche(ByVal cmd As DbCommand) As DataTable
        Dim dt As New DataTable
        ' Only the adapter is disposed here; the command belongs to Executa's Using.
        Using da As DbDataAdapter = CriaAdaptador()
            da.SelectCommand = cmd
            da.Fill(dt)
        End Using
        Return dt
    End Function

#End Region

#Region "Execução"

    Private Function Abre() As DbConnection
        Dim conn As DbConnection = CriaConexao()
        Try
            conn.Open()
        Catch
            conn.Dispose()
            Throw
        End Try
        Return conn
    End Function

    Private Function Executa(Of T)(ByVal ComandoSQL As String, ByVal Parametros As Dictionary(Of String, Parametro), ByVal Acao As Func(Of DbCommand, T)) As T
        ' The connection and command are disposed as soon as Acao returns, so Acao must read
        ' everything it needs, such as a filled table or a scalar, before returning.
        Using conn As DbConnection = Abre(), cmd As DbCommand = NovoComando(conn, ComandoSQL, Parametros)
            Return Acao(cmd)
        End Using
    End Function

    ' Troca cada @nome registrado pelo marcador do motor e associa o valor ao comando.
    Private Function NovoComando(ByVal conn As DbConnection, ByVal ComandoSQL As String, ByVal Parametros As Dictionary(Of String, Parametro)) As DbCommand
        Dim cmd As DbCommand = conn.CreateCommand()
        cmd.CommandTimeout = TimeOutResposta
        ' Quoted literals are matched first and returned unchanged, so "@x" inside quotes is never
        ' treated as a parameter; @@ variables are matched but are not in the dictionary.
        cmd.CommandText = Regex.Replace(ComandoSQL, "'[^']*'|""[^""]*""|@@?\w+",
            Function(m)
                Dim p As Parametro = Nothing
                If Parametros Is Nothing OrElse Not Parametros.TryGetValue(m.Value, p) Then Return m.Value
                ' The marker is built from the name without "@", and a leading ":" is removed for
                ' ParameterName, so a marker ":p0" gets a parameter named p0.
                Dim marca As String = MarcaParametro(m.Value.Substring(1)), nome As String = marca.TrimStart(":"c)
                ' Named markers add one parameter per name even when it appears twice; "?" adds
                ' one per occurrence so that positions line up.
                If marca = "?" OrElse Not cmd.Parameters.Contains(nome) Then cmd.Parameters.Add(CriaParametro(cmd, nome, p))
                Return If(p.Tipo = TiposCampos.Decimal, MarcaDecimal(marca), marca)
            End Function)
        Return cmd
    End Function

    ' Date.MinValue, Integer.MinValue (o "nenhum" das classes), Nothing e DBNull gravam NULL;
    ' Byte() vai como binário qualquer que seja o tipo; Booleano com valor não Boolean (um Byte
    ' numa coluna SMALLINT) vai como veio.
    Private Function CriaParametro(ByVal cmd As DbCommand, ByVal Nome As String, ByVal p As Parametro) As DbParameter
        Dim par As DbParameter = cmd.CreateParameter()
        par.ParameterName = Nome
        Dim v As Object = p.Valor
        ' Nothing, DBNull, Date.MinValue and Integer.MinValue are all stored as NULL.
        If v Is Nothing OrElse IsDBNull(v) OrElse (TypeOf v Is Date AndAlso CDate(v) = Date.MinValue) OrElse
           (TypeOf v Is Integer AndAlso CInt(v) = Integer.MinValue) Then
            par.Value = DBNull.Value
        ElseIf TypeOf v Is Byte() Then
            par.DbType = DbType.Binary
            par.Value = v
        Else
            Select Case p.Tipo
                Case TiposCampos.Texto : v = CStr(v)
                ' Non-numeric values for Inteiro or Decimal are passed unconverted; a value CDate
                ' cannot parse throws here.
                Case TiposCampos.Inteiro : If IsNumeric(v) Then v = CInt(v)
                Case TiposCampos.Decimal : If IsNumeric(v) Then v = CDec(v)
                Case TiposCampos.Data, TiposCampos.DataHora : v = CDate(v)
                Case TiposCampos.Booleano : If TypeOf v Is Boolean Then v = ValorBooleano(CBool(v))
            End Select
            par.Value = v
        End If
        Return par
    End Function

    ' Troca, fora de literais, o nome e o "(" de cada função do mapa pelo texto do motor.
    Private Function Traduz(ByVal ComandoSQL As String) As String
        Dim funcoes As Dictionary(Of String, String) = FuncoesSQL()
        ' Only a name not preceded by a word character, "." or "@" is matched, and the mapped
        ' value includes "(". With ucase mapped to "UPPER(", "ucase (nome)" becomes "UPPER(nome)",
        ' while "t.ucase(" is untouched.
        Return Regex.Replace(ComandoSQL, "'[^']*'|""[^""]*""|(?<![\w.@])(\w+)\s*\(",
            Function(m) If(m.Groups(1).Success AndAlso funcoes.ContainsKey(m.Groups(1).Value), funcoes(m.Groups(1).Value), m.Value))
    End Function

#End Region

#Region "Scripts"

    ' Roda o script comando a comando numa só conexão. Um comando com erro é informado e o
    ' script segue para o próximo (o configurador conta as falhas pela mensagem).
    Public Sub ExecutaScript(ByVal Comandos As String, Optional ByVal NomeBancoCriacao As String = "") Implements IDBConnection.ExecutaScript
        ' The flag is reset on each run, so an earlier cancel does not stop a new script.
        cancelado = False
        If NomeBancoCriacao <> "" Then
            Comandos = Comandos.Replace("#NOME_BANCO#", NomeBancoCriacao)
            Try
                ' Any exception while creating the database file stops the script before a
                ' connection is opened.
                If CriaBancoDeDados(NomeBancoCriacao) Then RaiseEvent Mensagem(NomeBancoCriacao, TEXTODBA_Comando_executado_com_exito, False)
            Catch ex As Exception
                RaiseEvent Mensagem(NomeBancoCriacao, TEXTODBA_Falha_ao_inicializar_banco_de_dados & ": " & ex.Message, True)
                Exit Sub
            End Try
        End If
        Dim lista As List(Of String) = SeparaComandos(Comandos)
        Dim conn As DbConnection
        Try
            ' A failed connection is reported with an empty command text, and the whole script is
            ' dropped.
            conn = Abre()
        Catch ex As Exception
            RaiseEvent Mensagem("", TEXTODBA_Falha_ao_conectar_com_o_banco_de_dados & ": " & ex.Message, True)
            Exit Sub
        End Try
        Using conn
            For i As Integer = 0 To lista.Count - 1
                ' Cancellation is checked before each command, and the remaining count is
                ' reported: with 10 commands and the flag seen at i = 3, 7 are reported as
                ' missing.
                If cancelado Then
                    RaiseEvent Mensagem(TEXTODBA_Cancelado_pelo_usuario, TEXTODBA_Faltaram_comandos & ": " & (lista.Count - i), True)
                    Exit For
                End If
                Try
                    Using cmd As DbCommand = NovoComando(conn, lista(i), Nothing)
                        ' Exposing the running command lets CancelaExecucaoScript interrupt it
                        ' from another thread.
                        comandoAtual = cmd
                        Dim linhas As Integer, dt As DataTable = Nothing
                        ' Statements starting with select or with are filled into a table; every
                        ' other statement runs as a non-query.
                        If Regex.IsMatch(lista(i), "^\s*(select|with)\b", RegexOptions.IgnoreCase) Then
                            dt = Preenche(cmd)
                            linhas = dt.Rows.Count
                        Else
                            linhas = cmd.ExecuteNonQuery()
                        End If
                        ' A negative count, which providers return for statements without a row
                        ' count, leaves out the row suffix.
                        RaiseEvent Mensagem(lista(i), TEXTODBA_Comando_executado_com_exito & If(linhas >= 0, " (" & linhas & " " & TEXTODBA_linhas_afetadas & ")", ""), False)
                        ' A tabela vem depois da mensagem: no configurador a grade é o que fica na tela.
                        If dt IsNot Nothing Then RaiseEvent RecebeTabela(dt)
                    End Using
                Catch ex As Exception
                    ' The error is reported and the loop goes on to the next command.
                    RaiseEvent Mensagem(lista(i), ex.Message, True)
                Finally
                    comandoAtual = Nothing
                End Try
            Next
        End Using
    End Sub

    Public Sub CancelaExecucaoScript() Implements IDBConnection.CancelaExecucaoScript
        ' The flag is set first, so even with no running command, or if Cancel throws, the loop
        ' stops before the next command. Errors from Cancel are ignored.
        cancelado = True
        Try
            If comandoAtual IsNot Nothing Then comandoAtual.Cancel()
        Catch
        End Try
    End Sub

    ' Separa os comandos no ";" fora de literais e comentários; comentários são descartados.
    Protected Overridable Function SeparaComandos(ByVal Script As String) As List(Of String)
        Dim lista As New List(Of String), atual As New StringBuilder, i As Integer = 0
        While i < Script.Length
            Dim c As Char = Script(i)
            Dim f As Integer
            If c = "'"c OrElse c = """"c Then
                f = Script.IndexOf(c, i + 1)
                If f < 0 Then f = Script.Length - 1
                ' A quoted literal is copied whole with its quotes, so ";" or "--" inside it stays
                ' part of the command; an unclosed quote runs to the end.
                atual.Append(Script, i, f - i + 1)
            ElseIf c = "-"c AndAlso i + 1 < Script.Length AndAlso Script(i + 1) = "-"c Then
                ' A line comment is skipped up to and including the line feed and replaced by one
                ' space, which keeps the tokens on either side apart.
                f = Script.IndexOf(vbLf, i)
                If f < 0 Then f = Script.Length - 1
                atual.Append(" "c)
            ElseIf c = "/"c AndAlso i + 1 < Script.Length AndAlso Script(i + 1) = "*"c Then
                f = Script.IndexOf("*/", i + 2)
                f = If(f < 0, Script.Length - 1, f + 1)
                atual.Append(" "c)
            Else
                f = i
                If c = ";"c Then
                    lista.Add(atual.ToString.Trim)
                    atual.Clear()
                Else
                    atual.Append(c)
                End If
            End If
            i = f + 1
        End While
        ' The text after the last ";" is kept, and blank entries are removed, so "a;;b;" yields
        ' the two commands a and b.
        lista.Add(atual.ToString.Trim)
        lista.RemoveAll(Function(s) s = "")
        Return lista
    End Function

#End Region

End Class
