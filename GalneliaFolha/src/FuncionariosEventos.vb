' Links employees to payroll events in funcionarios_eventos. Each link is either filled in by the
' payroll run or carries a fixed value on a given day of the month. ChecaDados validates a
' stFuncionariosEventos, and IncluirFuncionariosEventos calls it before inserting, clearing Valor
' and Dia for payroll-filled links. ExcluirFuncionariosEventos drops every link of one employee.
' Two lookups read links back: by event, returning only employee ids, or by employee, returning
' full records.
Option Explicit On
Imports Galnelia.DBA
Imports Galnelia.Folha.modPUBLICO

Public Class FuncionariosEventos
    Private minhaSessao As Sessao
    Public Sub New(DLLSessao As Sessao)
        minhaSessao = DLLSessao
    End Sub
    ''' <summary>
    ''' Returns the first rule that fails. Valor and Dia are checked only for ValorFixo, so a
    ''' PreenchidoFolhaPagamento link passes with, for example, Dia = 40. For ValorFixo with Valor
    ''' Nothing and Dia 0 the result is ValorInvalido, because the value is checked before the day.
    ''' </summary>
    Public Function ChecaDados(dados As stFuncionariosEventos) As ResultadoGravacaoFuncionarioEvento
        If dados.FuncionarioID <= 0 Then Return ResultadoGravacaoFuncionarioEvento.FuncionarioVazio
        If dados.EventoID <= 0 Then Return ResultadoGravacaoFuncionarioEvento.EventoVazio
        If dados.Lancamento = TipoFuncionarioEventoLancamento.ValorFixo AndAlso (Not dados.Valor.HasValue OrElse dados.Valor <= 0) Then Return ResultadoGravacaoFuncionarioEvento.ValorInvalido
        ' The day must lie in 1–31 inclusive; it is not compared with any month's length.
        If dados.Lancamento = TipoFuncionarioEventoLancamento.ValorFixo AndAlso (Not dados.Dia.HasValue OrElse (dados.Dia > 31 OrElse dados.Dia < 1)) Then Return ResultadoGravacaoFuncionarioEvento.DiaInvalido
        Return ResultadoGravacaoFuncionarioEvento.OK
    End Function

    ''' <summary>
    ''' False covers both a failed validation and an insert that affected no rows; call ChecaDados
    ''' directly to learn which rule failed.
    ''' </summary>
    Public Function IncluirFuncionariosEventos(dados As stFuncionariosEventos) As Boolean
        If ChecaDados(dados) <> ResultadoGravacaoFuncionarioEvento.OK Then Return False
        Dim DB As IDBConnection = Cria_Database(minhaSessao)

        DB.Inicia_Insert("funcionarios_eventos")
        DB.Insere_Campo("funcionario_id", dados.FuncionarioID, TiposCampos.Inteiro)
        DB.Insere_Campo("evento_id", dados.EventoID, TiposCampos.Inteiro)
        DB.Insere_Campo("lancamento", CByte(dados.Lancamento), TiposCampos.Inteiro)
        ' dados is a by-value structure copy, so clearing these fields here leaves the caller's
        ' values unchanged.
        If dados.Lancamento = TipoFuncionarioEventoLancamento.PreenchidoFolhaPagamento Then
            dados.Valor = Nothing
            dados.Dia = Nothing
        End If
        ' After the block above, only fixed-value links reach these two columns with values;
        ' payroll-filled links pass Nothing for both.
        DB.Insere_Campo("valor", dados.Valor, TiposCampos.Decimal)
        DB.Insere_Campo("dia", dados.Dia, TiposCampos.Inteiro)
        Return DB.Atualiza > 0
    End Function
    ''' <summary>
    ''' Removes all event links of the employee at once; the affected row count is ignored.
    ''' </summary>
    Public Sub ExcluirFuncionariosEventos(FuncionarioID As Integer)
        Dim DB As IDBConnection = Cria_Database(minhaSessao)

        DB.Inicia_Delete("funcionarios_eventos")
        DB.Insere_Where("funcionario_id", FuncionarioID, TiposCampos.Inteiro, "=")
        DB.Atualiza()
    End Sub
    ''' <summary>
    ''' Employee ids linked to one event, one entry per row and in the order the database returns
    ''' them.
    ''' </summary>
    Public Function RetornaFuncionariosEventos(EventoID As Integer) As List(Of Integer)
        Dim funcs As New Consultas(minhaSessao)
        Dim listafuncionariosEventos As New List(Of Integer)
        Dim SQL As String = "SELECT funcionario_id from funcionarios_eventos where evento_id = " & EventoID.ToString
        Using MyDT As DataTable = funcs.RetornaTabela(SQL, 0, False)
            For i As Integer = 0 To MyDT.Rows.Count - 1
                listafuncionariosEventos.Add(CType(MyDT.Rows(i)("funcionario_id"), Integer))
            Next
        End Using
        Return listafuncionariosEventos
    End Function
    Public Function RetornaEventosFuncionarios(FuncionarioID As Integer) As stFuncionariosEventos()
        Dim MyArray As New List(Of stFuncionariosEventos)
        Dim funcs As New Consultas(minhaSessao)
        Dim SQL As String = "select * from funcionarios_eventos where funcionario_id = " & FuncionarioID.ToString
        Using MyDT As DataTable = funcs.RetornaTabela(SQL, 0, False)
            For Each MyRow As DataRow In MyDT.Rows
                Dim fucEv As stFuncionariosEventos
                fucEv = New stFuncionariosEventos
                fucEv.EventoID = CType(MyRow("evento_id"), Integer)
                fucEv.FuncionarioID = CType(MyRow("funcionario_id"), Integer)
                fucEv.Lancamento = CType(MyRow("lancamento"), TipoFuncionarioEventoLancamento)
                ' NULL columns map to empty nullables, so a payroll-filled link reads back with
                ' HasValue False for both Valor and Dia.
                If MyRow("valor") Is DBNull.Value Then
                    fucEv.Valor = Nothing
                Else
                    ' The stored value is converted to Double to match the structure's field type.
                    fucEv.Valor = CDbl(MyRow("valor"))
                End If
                If MyRow("dia") Is DBNull.Value Then
                    fucEv.Dia = Nothing
                Else
                    fucEv.Dia = CType(MyRow("dia"), Byte)
                End If
                MyArray.Add(fucEv)
            Next
        End Using
        Return MyArray.ToArray
    End Function
    Public Enum ResultadoGravacaoFuncionarioEvento
        OK
        FuncionarioVazio
        EventoVazio
        ValorInvalido
        DiaInvalido
    End Enum

    Public Structure stFuncionariosEventos
        Public FuncionarioID As Integer
        Public EventoID As Integer
        Public Lancamento As TipoFuncionarioEventoLancamento
        Public Valor As System.Nullable(Of Double)
        Public Dia As System.Nullable(Of Byte)
    End Structure
    ''' <summary>
    ''' Stored in the lancamento column as byte 0 or 1.
    ''' </summary>
    Public Enum TipoFuncionarioEventoLancamento As Byte
        PreenchidoFolhaPagamento
        ValorFixo
    End Enum
End Class
