''' <summary>
''' Lista as instâncias de SQL Server da rede (serviço SQL Browser). NomeServidor e NomeInstancia
''' nunca são Nothing.
''' </summary>
Public Class frmLISTA_DB

    ''' <summary>
    ''' Both fields start as "", so a caller that reads them after Cancel gets empty strings.
    ''' </summary>
    Private _nomeServidor As String = ""
    Private _nomeInstancia As String = ""

    ReadOnly Property NomeServidor() As String
        Get
            Return _nomeServidor
        End Get
    End Property

    ReadOnly Property NomeInstancia() As String
        Get
            Return _nomeInstancia
        End Get
    End Property

    Private Sub frmLISTA_DB_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Sessao.TraduzTela(Me)
    End Sub

    Private Sub frmLISTA_DB_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        ' The wait cursor is set and DoEvents is called before the enumeration so the form is
        ' painted, because GetDataSources waits on network replies and can take several seconds.
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()
        Try
            Dim dt As DataTable = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources()
            dgvSERVIDORES.DataSource = dt
            For Each coluna As DataGridViewColumn In dgvSERVIDORES.Columns
                ' Only the server and instance columns stay visible; every other column the
                ' enumerator returns is hidden.
                coluna.Visible = coluna.Name = "ServerName" Or coluna.Name = "InstanceName"
            Next
        Catch ex As Exception
            ' If enumeration fails, the grid stays empty and the dialog remains open.
            MsgBox(Sessao.TraduzPalavra("Não foi possível listar os servidores da rede"), MsgBoxStyle.Exclamation)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' With no row selected, OK does nothing and the dialog stays open.
        If dgvSERVIDORES.CurrentRow Is Nothing Then Exit Sub
        Dim linha As DataRowView = CType(dgvSERVIDORES.CurrentRow.DataBoundItem, DataRowView)
        _nomeServidor = linha("ServerName").ToString
        ' An empty instance cell, which is DBNull, gives "" through ToString, so this property
        ' never becomes Nothing.
        _nomeInstancia = linha("InstanceName").ToString
        ' Setting DialogResult closes the modal dialog and reports OK to the caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
