' Stores and reads an event's equivalence ranges in the eventos_equivalencia table, where each row
' maps an imported value of a given value type to an equivalent value. Each method opens its own
' connection through Cria_Database. Rows are added one at a time, removed all together per event,
' and read back sorted by imported value, so changing an event's ranges with these methods means
' deleting its rows and inserting the new set.
Imports System.Text

Public Class EventosImportacaoEquivalenciaFaixa
    ''' <summary>
    ''' One table row. As a structure it is copied by value, which is why LoadData takes it ByRef.
    ''' </summary>
    Public Structure stEventoEquivalenciaFaixa
        Dim EventoId As Integer
        Dim Importado As Decimal
        Dim TipoImportado As Eventos.TipoValor
        Dim Equivalente As Decimal
    End Structure

    Private _sessao As Sessao
    Public Sub New(DLLSessao As Sessao)
        _sessao = DLLSessao
    End Sub
    Public Sub IncluirLinhaTabelaEquivalencia(dados As stEventoEquivalenciaFaixa)
        Dim BD As Galnelia.DBA.IDBConnection = Cria_Database(_sessao)
        BD.Inicia_Insert("eventos_equivalencia")
        BD.Insere_Campo("evento_id", dados.EventoId, Galnelia.DBA.TiposCampos.Inteiro)
        ' The value type is stored as its byte value.
        BD.Insere_Campo("tipo_importado", CType(dados.TipoImportado, Byte), Galnelia.DBA.TiposCampos.Inteiro)
        BD.Insere_Campo("importado", dados.Importado, Galnelia.DBA.TiposCampos.Decimal)
        BD.Insere_Campo("equivalente", dados.Equivalente, Galnelia.DBA.TiposCampos.Decimal)
        BD.Atualiza()
    End Sub
    ''' <summary>
    ''' Removes every range of the event in one delete.
    ''' </summary>
    Public Sub ExcluirEquivalenciaFaixas(EventoId As Integer)
        Dim BD As Galnelia.DBA.IDBConnection = Cria_Database(_sessao)
        BD.Inicia_Delete("eventos_equivalencia")
        BD.Insere_Where("evento_id", EventoId, Galnelia.DBA.TiposCampos.Inteiro, "=")
        BD.Atualiza()
    End Sub

    ''' <summary>
    ''' Sorted ascending by importado unless Decrescente is True; for example, imported values 10,
    ''' 50 and 100 come back as 100, 50, 10. An event with no rows yields an empty array.
    ''' </summary>
    Public Function RetornaFaixasEventoEquivalencia(EventoId As Integer, Optional Decrescente As Boolean = False) As stEventoEquivalenciaFaixa()
        Dim BD As Galnelia.DBA.IDBConnection = Cria_Database(_sessao)
        Dim sSQL = New StringBuilder
        Dim valores = New List(Of stEventoEquivalenciaFaixa)

        sSQL.Append("select * from eventos_equivalencia ")
        sSQL.Append("where evento_id = @evento_id ")
        sSQL.Append("order by importado")

        If Decrescente Then
            sSQL.Append(" desc")
        End If

        BD.PreparaSelectComando(sSQL.ToString(), 0)
        BD.Insere_Parametro("@evento_id", EventoId, Galnelia.DBA.TiposCampos.Inteiro)

        Using Tabela As DataTable = BD.RetornaSelectComando()
            Dim obj As stEventoEquivalenciaFaixa

            For Each linha As DataRow In Tabela.Rows
                obj = New stEventoEquivalenciaFaixa()
                LoadData(linha, obj)
                valores.Add(obj)
            Next
        End Using

        Return valores.ToArray()
    End Function

    ''' <summary>
    ''' Fills the caller's structure in place, relying on implicit conversion of each column to the
    ''' field's type.
    ''' </summary>
    Private Sub LoadData(linha As DataRow, ByRef dados As stEventoEquivalenciaFaixa)
        dados.EventoId = linha("evento_id")
        dados.TipoImportado = linha("tipo_importado")
        dados.Importado = linha("importado")
        dados.Equivalente = linha("equivalente")
    End Sub
End Class
