Imports Xunit

<Collection("BaseDeDatos")>
Public Class FuncionesBaseDeDatosTests

    ''' <summary>An ERP database with the schema, company E01's SAP database (loaded with the SAP stand-in
    ''' tables) and its DOCUMENTO table; the tax-book mapping and document types are set up too.</summary>
    Private Shared Function Preparar(ByVal db As String) As String
        Dim encv As String = String.Join(", ", Enumerable.Range(1, 20).Select(Function(n) "U_FLEX_ENCV" & n.ToString("00") & " int DEFAULT 0"))
        Servidor.Cargar(db, "src/LanreVan.sql",
            "CREATE TABLE DOCUMENTO" & db & "SAP (empresa varchar(10), tipodocto varchar(60), correlativo int, numero int, u_flex_calimp varchar(1), ctacte varchar(20), " &
            "docSubtype varchar(2), periodolibro varchar(6), vigencia varchar(1), U_Flex_AnulaDocto varchar(1), " & encv & ")",
            "INSERT INTO tipodocumento VALUES ('E01', 'FACTURA ELECTRONICA DE VENTA', 2, 6, 'VENTAS', '033'); INSERT INTO tipodocumento VALUES ('E01', 'FACTURA DE VENTA', 0, 8, 'VENTAS', '030'); " &
            "INSERT INTO tipodocumento VALUES ('E01', 'FACTURA DE COMPRA', 0, 8, 'COMPRAS', '030'); INSERT INTO tipodocumento VALUES ('E01', 'FACTURA RESERVA DE VENTA', 0, 8, 'VENTAS', '030')",
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto1, texto3, valor1) VALUES ('E01', 'facelec_libroventas', 'MONTO EXENTO', 'U_FLEX_ENCV01', 'EXE', 1); " &
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto1, texto3, valor1) VALUES ('E01', 'facelec_libroventas', 'MONTO IVA', 'U_FLEX_ENCV02', 'IVA', 2); " &
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto1, texto3, valor1) VALUES ('E01', 'facelec_libroventas', 'MONTO AFECTO', 'U_FLEX_ENCV03', NULL, 3); " &
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto1, texto3, valor1) VALUES ('E01', 'facelec_libroventas', 'MONTO NETO', 'U_FLEX_ENCV04', NULL, 4)")
        Servidor.Valor(db, "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto) VALUES ('E01', 'CONFIG.EMPRESA', 'BD_SAPB1', @p0)", db & "sap")
        Servidor.Cargar(db & "sap", "stubs/SAPB1.sql")
        Return Servidor.Conexion(db)
    End Function

    ''' <summary>A row of the ERP's DOCUMENTO table of the SAP database.</summary>
    Private Shared Sub Doc(ByVal db As String, ByVal tipo As String, ByVal corr As Integer, ByVal numero As Object, ByVal calimp As String,
                           ByVal periodo As String, Optional ByVal encv01 As Integer = 0, Optional ByVal vigencia As String = "V")
        Servidor.Valor(db, "INSERT INTO DOCUMENTO" & db & "SAP (empresa, tipodocto, correlativo, numero, u_flex_calimp, ctacte, docSubtype, periodolibro, vigencia, U_Flex_AnulaDocto, U_FLEX_ENCV01) " &
                       "VALUES ('E01', @p0, @p1, @p2, @p3, @p4, '--', @p5, @p6, 'N', @p7)", tipo, corr, numero, calimp, "C" & corr, periodo, vigencia, encv01)
    End Sub

    ''' <summary>A SAP Business One invoice: an IVA line of 1000 + 190 and an exempt line of 200.</summary>
    Private Shared Sub Factura(ByVal db As String, ByVal entry As Integer, ByVal docNum As Integer, ByVal dte As String, Optional ByVal encv As Integer = 0)
        Servidor.Valor(db, "INSERT INTO OINV (DocEntry, DocNum, DocSubType, ObjType, U_Flex_Dte, U_FLEX_ENCV01, U_FLEX_ENCV05, DocTotal, DiscPrcnt, DiscSum, VatSum) " &
                       "VALUES (@p0, @p1, '--', '13', @p2, @p3, @p3, 1390, 0, 0, 190)", entry, docNum, dte, encv)
        Servidor.Valor(db, "INSERT INTO INV1 VALUES (@p0, 'CLP', 1000, 19, 1190, 190, 'IVA', 1190)", entry)
        Servidor.Valor(db, "INSERT INTO INV1 VALUES (@p0, 'CLP', 200, 0, 200, 0, 'EXE', 200)", entry)
        Servidor.Valor(db, "INSERT INTO INV4 VALUES (@p0, 'IVA', 19, 190, 1000)", entry)
    End Sub

    Private Shared Function Libro(ByVal db As String, ByVal docNum As Integer) As String
        Return Servidor.Valor(db & "sap", "SELECT coalesce(U_FLEX_CALIMP, '-') || ' ' || U_FLEX_ENCV01 || ' ' || U_FLEX_ENCV02 || ' ' || U_FLEX_ENCP02 || ' ' || " &
                              "U_FLEX_ENCV03 || ' ' || U_FLEX_ENCV04 || ' ' || U_FLEX_ENCV05 FROM OINV WHERE DocNum = @p0", docNum)
    End Function

    <Fact>
    Public Sub ObtenerNumeroYBaseSAP()
        Dim cn As String = Preparar("num")
        Dim OBD As New SQL(cn)
        Assert.Equal("XX000123", Funciones.obtenerNumero(OBD, Nothing, "FACTURA ELECTRONICA DE VENTA", 123, "E01"))
        OBD.Close()
        Assert.Equal("NUMSAP", Funciones.ValidaConexionConSAP(cn, "E01"))
        Assert.Equal("", Funciones.ValidaConexionConSAP(cn, "E02"))
    End Sub

    <Fact>
    Public Sub CargaCaracteresEspecialesEnOrdenDeCodigo()
        Servidor.Cargar("carac", "src/LanreVan.sql",
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto, texto1) VALUES ('E01', 'FACELEC_CESPECIALES', '02', 'x126', '-')",
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto, texto1) VALUES ('E01', 'FACELEC_CESPECIALES', '01', 'x241', 'n~')")
        Try
            Funciones.CargarCaracEspeciales(Servidor.Conexion("carac"), "E01")
            Assert.Equal("An-o", Funciones.StrCaracEspeciales("Año"))
        Finally
            Funciones._ARRECaractEspeciales = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub GrabaElLogYLeeElTipoDeProductos()
        Servidor.Cargar("log", "src/LanreVan.sql",
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto1) VALUES ('E01', 'CONFIG.FE', 'FE_TipoProdServ', 'S')",
            "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto1) VALUES ('E02', 'CONFIG.FE', 'FE_TipoProdServ', 'N')")
        Funciones.GrabarLogFE("dbo", Servidor.Conexion("log"), "E01", "jperez", "FE", "Folio", "Folio 1001 enviado", #12/16/2026 10:30:15 AM#)
        Assert.Equal("E01|jperez|FE|Folio|Folio 1001 enviado|2026-12-16 10:30:15",
                     Servidor.Valor("log", "SELECT empresa || '|' || usuario || '|' || aplicacion || '|' || campo || '|' || texto || '|' || fechamodif FROM aud_logFe"))
        Assert.Equal("True", Funciones.ValidaTipoProdServ(Servidor.Conexion("log"), "E01"))
        Assert.Equal("False", Funciones.ValidaTipoProdServ(Servidor.Conexion("log"), "E02"))
        Assert.Equal("False", Funciones.ValidaTipoProdServ(Servidor.Conexion("log"), "E03"))
    End Sub

    <Fact>
    Public Sub ValidaFoliosDeCompraSinNumero()
        Const Compra As String = "FACTURA DE COMPRA"
        Dim cn As String = Preparar("folios")
        Doc("folios", Compra, 1, Nothing, Nothing, "202611")
        Doc("folios", Compra, 2, 0, Nothing, "202612")
        Doc("folios", Compra, 3, 555, Nothing, "202612")
        Doc("folios", Compra, 4, Nothing, Nothing, "202612", vigencia:="A")
        Dim sap As String = Funciones.ValidaConexionConSAP(cn, "E01")
        Const Uno As String = "### DOCUMENTO: FACTURA DE COMPRA    NUMERO: 1    CTACTE: C1"
        Const Dos As String = "### DOCUMENTO: FACTURA DE COMPRA    NUMERO: 2    CTACTE: C2"
        Assert.Equal(Dos, Funciones.ValidarFoliosCompraSAP(cn, "E01", sap, "COMPRA", "MENSUAL", "2026-12", "2026-12", False, Nothing))
        Assert.Equal(Uno & Dos, Funciones.ValidarFoliosCompraSAP(cn, "E01", sap, "COMPRA", "ESPECIAL", "2026-11", "2026-12", False, Nothing))
        Dim grilla(2, 1) As String
        grilla(1, 0) = Compra
        grilla(2, 0) = "1"
        Assert.Equal(Uno, Funciones.ValidarFoliosCompraSAP(cn, "E01", sap, "COMPRA", "ESPECIAL", "2026-11", "2026-12", True, grilla))
    End Sub

    <Fact>
    Public Sub ActualizaLosDocumentosSinCalcular()
        Const Venta As String = "FACTURA ELECTRONICA DE VENTA"
        Dim cn As String = Preparar("act")
        Doc("act", Venta, 1001, 1001, Nothing, "202612")
        Doc("act", Venta, 1002, 1002, Nothing, "202612", encv01:=500)
        Doc("act", Venta, 1003, 1003, "1", "202612")
        For n As Integer = 1 To 3
            Factura("actsap", n, 1000 + n, "Y")
        Next
        Funciones.ActualizaDoctosSAP(cn, "E01", Funciones.ValidaConexionConSAP(cn, "E01"), "VENTA", "MENSUAL", "2026-12", "2026-12", False, Nothing)
        Assert.Equal("1 200 190 19 1000 1390 0", Libro("act", 1001))
        Assert.Equal("1 0 0 0 0 0 0", Libro("act", 1002))
        Assert.Equal("- 0 0 0 0 0 0", Libro("act", 1003))
    End Sub

    <Fact>
    Public Sub RecalculaTodosMenosLosElectronicos()
        Dim cn As String = Preparar("todo")
        Doc("todo", "FACTURA DE VENTA", 2001, 2001, "1", "202612", encv01:=999)
        Doc("todo", "FACTURA ELECTRONICA DE VENTA", 2002, 2002, "1", "202612", encv01:=999)
        Doc("todo", "FACTURA RESERVA DE VENTA", 2003, 2003, "1", "202612", encv01:=999)
        Factura("todosap", 1, 2001, Nothing, 999)
        Factura("todosap", 2, 2002, "Y", 777)
        Factura("todosap", 3, 2003, Nothing, 999)
        Funciones.ActualizaDoctosSAPTODO(cn, "E01", Funciones.ValidaConexionConSAP(cn, "E01"), "VENTA", "MENSUAL", "2026-12", "2026-12", False, Nothing)
        Assert.Equal("1 200 190 19 1000 1390 0", Libro("todo", 2001))
        Assert.Equal("- 777 0 0 0 0 777", Libro("todo", 2002))
        Assert.Equal("1 200 190 19 1000 1390 0", Libro("todo", 2003))
    End Sub

End Class
