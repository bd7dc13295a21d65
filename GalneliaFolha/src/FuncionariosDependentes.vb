' Adds, deletes and lists an employee's dependents in the funcionarios_dependentes table. Every
' query helper and database connection is built from the session given to the constructor.
' InsereDependente checks the signed-in user, the name and that the employee row exists, then
' builds an insert field by field and commits it with Atualiza. ExcluiDependentes removes all
' dependent rows of one employee. RetornaDependentes reads them back, ordered by name, into
' stuDependente values.
Option Explicit On
Option Strict On
Imports Galnelia.DBA
Imports Galnelia.Folha.modPUBLICO

Public Class FuncionariosDependentes
    Private minhaSessao As Sessao
    ''' <summary>
    ''' Keeps only the session; each method creates its own Consultas or connection from it when
    ''' called.
    ''' </summary>
    Public Sub New(DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub
    ''' <summary>
    ''' Checks run in a fixed order and the first one that fails decides the result, so a blank name
    ''' from a user with ID 0 reports UsuarioNaoEncontrado.
    ''' </summary>
    Public Function InsereDependente(Dados As stuDependente) As ResultadoGravacaoDependente
        If minhaSessao.DadosUsuario.ID <= 0 Then Return ResultadoGravacaoDependente.UsuarioNaoEncontrado
        Dim Funcs As New Consultas(minhaSessao)

        If Funcs.TestaAntiSQLInjection(Dados.Nome) Then
            Return ResultadoGravacaoDependente.NomeCaracteresInvalidos
        End If
        ' A name made only of spaces, such as "   ", counts as empty after Trim.
        If String.IsNullOrEmpty(Dados.Nome) OrElse Dados.Nome.Trim() = String.Empty Then Return ResultadoGravacaoDependente.NomeVazio

        ' The employee must already exist as a row in funcionarios before a dependent can point to
        ' it.
        If Not Funcs.TemRegistros("select id from funcionarios where id = " & Dados.FuncionarioID, 0) Then
            Return ResultadoGravacaoDependente.FuncionarioNaoEncontrado
        End If

        Dim DB As IDBConnection = Cria_Database(minhaSessao)

        DB.Inicia_Insert("funcionarios_dependentes")
        DB.Insere_Campo("funcionario_id", Dados.FuncionarioID, TiposCampos.Inteiro)
        DB.Insere_Campo("nascimento", Dados.Nascimento, TiposCampos.Data)
        ' The enum is stored as its byte value: Esposo 0, Filho 1, Outro 2.
        DB.Insere_Campo("grau_parentesco", CByte(Dados.GrauParentesco), TiposCampos.Inteiro)
        DB.Insere_Campo("nome", Dados.Nome, TiposCampos.Texto)
        ' Zero affected rows from Atualiza is reported as RegistroNaoEncontrado; the new row's ID
        ' is not returned.
        If (DB.Atualiza() = 0) Then Return ResultadoGravacaoDependente.RegistroNaoEncontrado

        Return ResultadoGravacaoDependente.OK
    End Function
    ''' <summary>
    ''' Deletes every dependent of the employee in one statement; Atualiza's row count is discarded,
    ''' so an employee with no dependents ends quietly.
    ''' </summary>
    Public Sub ExcluiDependentes(FuncionarioID As Integer)
        Dim DB As IDBConnection = Cria_Database(minhaSessao)

        DB.Inicia_Delete("funcionarios_dependentes")
        DB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
        DB.Atualiza()
    End Sub
    Public Function RetornaDependentes(FuncionarioID As Integer) As List(Of stuDependente)
        Dim listaDependentes As New List(Of stuDependente)
        Dim funcs As New Consultas(minhaSessao)
        Dim UmDependente As stuDependente
        ' FuncionarioID is copied from the argument rather than read from the row, and rows arrive
        ' sorted by nome.
        Using MyDT As DataTable = funcs.RetornaTabela("select * from funcionarios_dependentes where funcionario_id = " & FuncionarioID & " order by nome", 0, False)
            For Each MyRow As DataRow In MyDT.Rows
                UmDependente = New stuDependente
                UmDependente.ID = CInt(MyRow("id"))
                UmDependente.FuncionarioID = FuncionarioID
                UmDependente.GrauParentesco = CType(MyRow("grau_parentesco"), TipoGrauParentesco)
                ' A NULL birth date leaves Nascimento at Date's default value, #1/1/0001#.
                If Not MyRow("nascimento") Is DBNull.Value Then
                    UmDependente.Nascimento = CDate(MyRow("nascimento"))
                End If
                UmDependente.Nome = MyRow("nome").ToString
                listaDependentes.Add(UmDependente)
            Next
        End Using
        Return listaDependentes
    End Function
    Public Enum ResultadoGravacaoDependente
        OK
        FuncionarioNaoEncontrado
        NomeVazio
        NomeCaracteresInvalidos
        RegistroNaoEncontrado
        UsuarioNaoEncontrado
    End Enum
    ''' <summary>
    ''' Byte-backed so the CByte on insert and the CType on read map the same numbers.
    ''' </summary>
    Public Enum TipoGrauParentesco As Byte
        Esposo
        Filho
        Outro
    End Enum
    Public Structure stuDependente
        Public ID As Integer
        Public Nome As String
        Public FuncionarioID As Integer
        Public Nascimento As Date
        Public GrauParentesco As TipoGrauParentesco
    End Structure
End Class
