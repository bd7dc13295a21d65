Imports System.Collections.Generic
Imports Galnelia.DBA
Imports Xunit

' Roda contra um banco Firebird novo em /tmp, criado pelo próprio ExecutaScript.
Public Class FirebirdTests

    ''' <summary>
    ''' xunit builds a new instance per test, so each test gets its own database file.
    ''' </summary>
    Private ReadOnly arquivo As String = "/tmp/dba_" & Guid.NewGuid.ToString("N") & ".fdb"
    Private ReadOnly db As clsFIREBIRD
    Private ReadOnly msgs As New List(Of String)
    Private ReadOnly tabelas As New List(Of DataTable)

    Public Sub New()
        db = New clsFIREBIRD("DataSource=localhost;Database=" & arquivo & ";User=SYSDBA;Password=masterkey;Charset=WIN1252", False)
        ' Errors get an ERRO prefix so assertions can spot them.
        AddHandler db.Mensagem, Sub(c, d, e) msgs.Add(If(e, "ERRO ", "") & c & ": " & d)
        AddHandler db.RecebeTabela, Sub(t) tabelas.Add(t)
        ' Semicolons inside a line comment, a block comment and a string literal must not split
        ' commands. Passing arquivo lets ExecutaScript create the database first.
        db.ExecutaScript("CREATE TABLE t (id INTEGER, txt VARCHAR(50), v NUMERIC(15,2), d DATE, dh TIMESTAMP, b BOOLEAN, s SMALLINT, bin BLOB SUB_TYPE 0); -- comentário; com ponto e vírgula" & vbLf &
                         "/* bloco; */ INSERT INTO t (id, txt) VALUES (9, 'a;b');", arquivo)
        Assert.True(msgs.TrueForAll(Function(m) Not m.StartsWith("ERRO")), String.Join(vbLf, msgs))
    End Sub

    ''' <summary>
    ''' Inserts one row filling every column and returns the rows affected. The SMALLINT gets a Byte
    ''' typed Booleano and the blob gets a byte array typed Texto, and both are read back unchanged.
    ''' </summary>
    Private Function Insere(id As Integer, txt As String, d As Date) As Integer
        db.Inicia_Insert("t")
        db.Insere_Campo("id", id, TiposCampos.Inteiro)
        db.Insere_Campo("txt", txt)
        db.Insere_Campo("v", 12.25, TiposCampos.Decimal)
        db.Insere_Campo("d", d, TiposCampos.Data)
        db.Insere_Campo("dh", New Date(2024, 3, 5, 10, 20, 30), TiposCampos.DataHora)
        db.Insere_Campo("b", True, TiposCampos.Booleano)
        db.Insere_Campo("s", CByte(2), TiposCampos.Booleano)
        db.Insere_Campo("bin", New Byte() {1, 2, 3}, TiposCampos.Texto)
        Return db.Atualiza()
    End Function

    <Fact>
    Public Sub Construtor_cria_banco_e_separa_comandos()
        Assert.Equal(3, msgs.Count)
        Assert.Equal("a;b", db.RetornaTabela("select txt from t where id = 9").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub Builder_grava_cada_tipo_e_conta_linhas()
        Assert.Equal(1, Insere(1, "Ana", New Date(2024, 3, 5)))
        ' Date.MinValue is stored as NULL, as checked below.
        Assert.Equal(1, Insere(2, "Bia", Date.MinValue))
        Dim r As DataRow = db.RetornaTabela("select * from t where id = 1").Rows(0)
        Assert.Equal(12.25D, r("v"))
        Assert.Equal(New Date(2024, 3, 5, 10, 20, 30), r("dh"))
        Assert.Equal(True, r("b"))
        Assert.Equal(2S, r("s"))
        Assert.Equal(New Byte() {1, 2, 3}, r("bin"))
        Assert.True(IsDBNull(db.RetornaTabela("select d from t where id = 2").Rows(0)(0)))

        db.Inicia_Update("t")
        db.Insere_Campo("txt", DBNull.Value)
        ' The in operator takes the literal list (1, 2) as its value, so both rows are updated.
        db.Insere_Where("id", "(1, 2)", TiposCampos.Inteiro, "in")
        Assert.Equal(2, db.Atualiza())
        db.Inicia_Delete("t")
        ' Row 1 has that date; rows 2 and 9 have NULL d, which <= never matches, so one row is
        ' deleted.
        db.Insere_Where("d", New Date(2024, 3, 5), TiposCampos.Data, "<=")
        Assert.Equal(1, db.Atualiza())
        ' Rows 2 and 9 remain, and 9 is expected.
        Assert.Equal(9, db.RetornaUltimoID("t", ""))
    End Sub

    <Fact>
    Public Sub Consultas_traduzem_funcoes_limitam_linhas_e_usam_parametros()
        Insere(1, "Ana", New Date(2024, 3, 5))
        Insere(2, "Bia", New Date(2024, 3, 5))
        ' Two distinct ids qualify, but the row limit of 1 keeps one.
        Assert.Single(db.RetornaTabela("select distinct id from t where id < 3", 1).Rows)
        Assert.True(db.TemRegistros("select id from t where b = " & db.BooleanSQL(True) & " and d = " & db.DataSQL(New Date(2024, 3, 5)), 1))
        ' The functions are translated for Firebird: day 5 plus 100 times month 3 gives 305.
        Dim r As DataRow = db.RetornaTabela("select ucase(txt) u, len(txt) l, day(d) + (100 * month(d)) dm from t where txt = 'Ana'").Rows(0)
        Assert.Equal({"ANA", "3", "305"}, {r("u"), r("l").ToString, r("dm").ToString})

        ' Only the unquoted @nome is a parameter; the quoted one stays literal. So txt <> '@nome'
        ' holds, and ucase(txt) = 'BIA' picks id 2.
        db.PreparaSelectComando("select id from t where ucase(txt) = @nome and txt <> '@nome'", TiposComando.Texto)
        db.Insere_Parametro("@nome", "BIA", TiposCampos.Texto)
        Assert.Equal(2, db.RetornaSelectComando().Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DataSQL_com_hora_mantem_a_hora_em_cada_motor()
        Insere(1, "Ana", New Date(2024, 3, 5))
        ' fim is 23:59 on the same day. dh at 10:20:30 falls between the two values only if
        ' DataSQL keeps the time, since a date alone would mean midnight.
        Dim dia As New Date(2024, 3, 5), fim As Date = dia.AddMinutes(1439)
        Assert.True(db.TemRegistros("select id from t where dh between " & db.DataSQL(dia) & " and " & db.DataSQL(fim)))
        ' Built with empty connection strings; only their date formatting is checked.
        Assert.Equal({"'20240305 23:59:00'", "TIMESTAMP '2024-03-05 23:59:00'"}, {New clsSQLSERVER("").DataSQL(fim), New clsMS_ORACLE("").DataSQL(fim)})
    End Sub

    <Fact>
    Public Sub Script_informa_erro_e_segue_ou_para_quando_cancelado()
        msgs.Clear()
        ' The failing insert does not stop the script. The select delivers a count of 1 (only id
        ' 9) through RecebeTabela, and the delete reports one row.
        db.ExecutaScript("insert into naoexiste values (1); select count(*) from t; delete from t")
        Assert.StartsWith("ERRO insert", msgs(0))
        Assert.Equal(1, tabelas(0).Rows(0)(0))
        Assert.Contains("(1 " & TEXTODBA_linhas_afetadas, msgs(2))

        msgs.Clear()
        ' Added after the recording handler, so the first message is stored before this handler
        ' cancels. The rest are reported as two missing commands, and id 6 is never inserted.
        AddHandler db.Mensagem, Sub(c, d, e) db.CancelaExecucaoScript()
        db.ExecutaScript("insert into t (id) values (5); insert into t (id) values (6); insert into t (id) values (7)")
        Assert.Equal(2, msgs.Count)
        Assert.Equal("ERRO " & TEXTODBA_Cancelado_pelo_usuario & ": " & TEXTODBA_Faltaram_comandos & ": 2", msgs(1))
        Assert.False(db.TemRegistros("select id from t where id = 6"))
    End Sub

End Class
