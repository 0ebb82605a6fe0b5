Imports Xunit

<Collection("BaseDeDatos")>
Public Class SQLTests

    Private Const Tabla As String = "CREATE TABLE t (id int, nombre varchar(20))"

    <Fact>
    Public Sub ConsultaConParametros()
        Servidor.Cargar("sql1", Tabla, "INSERT INTO t VALUES (1, 'uno'); INSERT INTO t VALUES (2, 'dos')")
        Dim OBD As New SQL
        OBD.Open(Servidor.Conexion("sql1"))
        OBD.tSql = "SELECT nombre FROM t WHERE id = @Id"
        OBD.AddParameter("@Id", 2)
        Dim dr = OBD.ExecuteSql()
        Assert.True(dr.Read())
        Assert.Equal("dos", dr("nombre"))
        Assert.False(dr.Read())
        ' The reader is closed before the same connection runs another command, since SqlClient
        ' allows only one open reader per connection by default.
        dr.Close()

        ' Clears @Id so it is not sent with the next statement, and GetDataSet names its table
        ' Resultado.
        OBD.ClearParameter()
        OBD.tSql = "SELECT id, nombre FROM t ORDER BY id"
        Dim ds = OBD.GetDataSet()
        Assert.Equal(2, ds.Tables("Resultado").Rows.Count)
        Assert.Equal("uno", ds.Tables("Resultado").Rows(0)("nombre"))
        OBD.Close()
    End Sub

    <Fact>
    Public Sub TransaccionConfirmadaYDeshecha()
        Servidor.Cargar("sql2", Tabla)
        Dim OBD As New SQL(Servidor.Conexion("sql2"))
        ' Each GetTrans starts a transaction, and the first insert is committed while the second
        ' is rolled back, so only queda remains when read on another connection.
        OBD.GetTrans()
        OBD.tSql = "INSERT INTO t VALUES (1, 'queda')"
        Assert.Equal(1, OBD.ExecuteTrans())
        OBD.CommitTrans()
        OBD.GetTrans()
        OBD.tSql = "INSERT INTO t VALUES (2, 'se va')"
        Assert.Equal(1, OBD.ExecuteTrans())
        OBD.RollbackTrans()
        OBD.Close()
        Assert.Equal("queda", Servidor.Valor("sql2", "SELECT group_concat(nombre) FROM t"))
    End Sub

    <Fact>
    Public Sub ErroresQuedanEnOError()
        ' sql3 is never loaded, so the insert fails and ExecuteTrans returns 0 with a new
        ' exception in oError instead of throwing, while Open with an empty string throws.
        Dim OBD As New SQL(Servidor.Conexion("sql3"))
        Dim antes As Exception = OBD.oError
        OBD.tSql = "INSERT INTO no_existe VALUES (1)"
        Assert.Equal(0, OBD.ExecuteTrans())
        Assert.NotSame(antes, OBD.oError)
        Assert.Contains("no_existe", OBD.oError.Message)
        Assert.Throws(Of Exception)(Sub() OBD.Open(""))
        OBD.Close()
    End Sub

End Class
