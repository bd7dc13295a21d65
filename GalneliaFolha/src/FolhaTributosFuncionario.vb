' Inserts and deletes an employee's tax lines for a payroll in folha_tributos_func, and each call
' opens its own connection from the session given to the constructor. Neither method catches
' exceptions, so database errors reach the caller.
Imports Galnelia.DBA

Public Class FolhaTributosFuncionario


    ''' <summary>
    ''' OK is 0 and RegistroNaoEncontrado is 1 by implicit numbering.
    ''' </summary>
    Public Enum ResultadoGravacaoFolhaTributoFuncionario As Integer
        OK
        RegistroNaoEncontrado
    End Enum

    ''' <summary>
    ''' One row: the tax base, rate and total for one employee tax on one payroll, stored exactly as
    ''' given, with nothing recalculated here.
    ''' </summary>
    Public Structure stFolhaTributosFuncionario
        Public FolhaId As Integer
        Public FuncionarioId As Integer
        Public TributoFuncionarioId As Integer
        Public Base As Decimal
        Public Aliquota As Decimal
        Public Total As Decimal
    End Structure

    Public Function IncluirFolhaTributacaoFuncionario(ByVal dados As stFolhaTributosFuncionario) As ResultadoGravacaoFolhaTributoFuncionario
        Dim bancoDados As IDBConnection = modPUBLICO.Cria_Database(_sessao)
        bancoDados.Inicia_Insert("folha_tributos_func")
        bancoDados.Insere_Campo("folha_id", dados.FolhaId, TiposCampos.Inteiro)
        bancoDados.Insere_Campo("funcionario_id", dados.FuncionarioId, TiposCampos.Inteiro)
        bancoDados.Insere_Campo("tributo_func_id", dados.TributoFuncionarioId, TiposCampos.Inteiro)
        bancoDados.Insere_Campo("base", dados.Base, TiposCampos.Decimal)
        bancoDados.Insere_Campo("aliquota", dados.Aliquota, TiposCampos.Decimal)
        bancoDados.Insere_Campo("total", dados.Total, TiposCampos.Decimal)

        ' When Atualiza returns 0, the method reports RegistroNaoEncontrado instead of raising an
        ' error.
        If (bancoDados.Atualiza() = 0) Then Return ResultadoGravacaoFolhaTributoFuncionario.RegistroNaoEncontrado

        Return ResultadoGravacaoFolhaTributoFuncionario.OK
    End Function

    ''' <summary>
    ''' Removes every tax line of the payroll for all its employees at once, since there is no
    ''' employee filter.
    ''' </summary>
    Public Sub ExcluirFolhaTributacaoFuncionario(ByVal folhaId As Integer)
        Dim bancoDados As IDBConnection = modPUBLICO.Cria_Database(_sessao)
        bancoDados.Inicia_Delete("folha_tributos_func")
        bancoDados.Insere_Where("folha_id", folhaId, TiposCampos.Inteiro, "=")
        bancoDados.Atualiza()
    End Sub

#Region "Ponto.net"
    ''' <summary>
    ''' Set by the constructor, and both methods pass it to Cria_Database.
    ''' </summary>
    Private _sessao As Sessao

    Public Sub New(ByVal sessao As Sessao)
        Me._sessao = sessao
    End Sub

#End Region

End Class
