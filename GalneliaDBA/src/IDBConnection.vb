' Acesso ao banco de dados independente do motor: cada classe cls<MOTOR> implementa esta interface.
Public Interface IDBConnection

    ''' <summary>
    ''' ExecutaScript raises this once for each command. Erro is True when the command failed, and
    ''' the script goes on to the next command.
    ''' </summary>
    Event Mensagem(ByVal Comando As String, ByVal Descricao As String, ByVal Erro As Boolean)
    ''' <summary>
    ''' This carries the rows returned by a select statement inside a script, raised after that
    ''' statement's Mensagem.
    ''' </summary>
    Event RecebeTabela(ByVal xDT As DataTable)

    Property TimeOutResposta As Integer

    ''' <summary>
    ''' Inicia_Insert, Inicia_Update and Inicia_Delete each start a new command and discard the
    ''' previous one. Insere_Campo and Insere_Where then add to it, and Atualiza runs it and returns
    ''' the affected row count.
    ''' </summary>
    Sub Inicia_Insert(ByVal Tabela As String)
    Sub Inicia_Update(ByVal Tabela As String)
    Sub Inicia_Delete(ByVal Tabela As String)
    Sub Insere_Campo(ByVal Campo As String, ByVal Valor As Object, Optional ByVal Tipo As TiposCampos = TiposCampos.Texto)
    Sub Insere_Where(ByVal Campo As String, ByVal Valor As Object, Optional ByVal Tipo As TiposCampos = TiposCampos.Inteiro, Optional ByVal Operador As String = "=")
    Function Atualiza() As Integer

    Function RetornaTabela(ByVal ComandoSQL As String, Optional ByVal TopRegs As Integer = 0, Optional ByVal SinalMaisNumero As Boolean = False) As DataTable
    Function TemRegistros(ByVal ComandoSQL As String, Optional ByVal TopRegs As Integer = 0) As Boolean
    ''' <summary>
    ''' Returns True when the text contains SQL keywords or comment and statement separators.
    ''' </summary>
    Function AntiSQLIn(ByVal Texto As String) As Boolean

    ''' <summary>
    ''' PreparaSelectComando, Insere_Parametro and RetornaSelectComando form a separate sequence.
    ''' Parameters must be added after preparing, because preparing clears them.
    ''' </summary>
    Sub PreparaSelectComando(ByVal ComandoSQL As String, Optional ByVal TopRegs As Integer = 0)
    Sub PreparaSelectComando(ByVal ComandoSQL As String, ByVal Tipo As TiposComando)
    Sub Insere_Parametro(ByVal Nome As String, ByVal Valor As Object, ByVal Tipo As TiposCampos)
    Function RetornaSelectComando() As DataTable

    Function DataSQL(ByVal Data As Date) As String
    Function BooleanSQL(ByVal Valor As Boolean) As String
    Function ValorSQL(ByVal Valor As String) As String
    Function RetornaUltimoID(ByVal Tabela As String, ByVal CampoID As String) As Integer

    Sub ExecutaScript(ByVal Comandos As String, Optional ByVal NomeBancoCriacao As String = "")
    Sub CancelaExecucaoScript()
    Sub ExecutarComando(ByVal Comando As String)
    Sub LimparPoolDeConexoes()

End Interface

Public Enum TiposCampos
    Texto
    Inteiro
    [Decimal]
    Data
    DataHora
    Booleano
End Enum

''' <summary>
''' This enum has a single member, and the overload that takes it ignores the value.
''' </summary>
Public Enum TiposComando
    Texto
End Enum
