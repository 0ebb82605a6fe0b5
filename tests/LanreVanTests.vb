Imports System.Xml
Imports Xunit

''' <summary>
''' The collection shares one database server across these classes and runs their tests one after
''' another, and each test names its own database so that rows never mix.
''' </summary>
<Collection("BaseDeDatos")>
Public Class LanreVanTests

    Private Const Venta As String = "FACTURA ELECTRONICA DE VENTA"

    Private Shared Sub Linea(ByVal db As String, ByVal empresa As String, ByVal n As Integer, ByVal precio As Double, ByVal subtotal As Double, Optional ByVal producto As String = "P")
        Servidor.Valor(db, "INSERT INTO documentod VALUES (@p0, 'FACTURA ELECTRONICA DE VENTA', 1001, @p1, @p2, @p3, @p4, @p5, @p4)", empresa, n, "LOTE-" & n, precio, subtotal, producto)
    End Sub

    ''' <summary>The plug-in as the host creates it, on a database of its own with the schema and, unless told
    ''' otherwise, the company's document 1001.</summary>
    Private Shared Function Servicio(ByVal db As String, ByVal empresa As String, ByVal tipoDte As Long, Optional ByVal conDocumento As Boolean = True) As Global.LanreVan.LanreVan
        ' Loads the schema script into this test's own database before any row is inserted.
        Servidor.Cargar(db, "src/LanreVan.sql")
        ' The header row holds the values the completion tests read back, among them a payment
        ' amount stored with a decimal comma and two dates.
        If conDocumento Then
            Servidor.Valor(db, "INSERT INTO documento (empresa, tipodocto, correlativo, glosa, comentario1, comentario2, DPfechavto, PRemolque, montoPago, CodPago, Dfechavto, Telefono, impresora) " &
                           "VALUES (@p0, 'FACTURA ELECTRONICA DE VENTA', 1001, 'Glosa del documento', 'Primer ', 'comentario', '2027-01-15', 'RM-1234', '1234,5', 'Credito 30 dias', '2027-02-14', '+56 2 2345 6789', 'EPSON-01')", empresa)
        End If
        ' The company, document type name and number set below must match the rows above, or the
        ' plug-in finds none of them.
        Dim s As ILanreVan.IServicesPE = New Global.LanreVan.LanreVan()
        s.StringSqlConnection = Servidor.Conexion(db)
        s.TEmpresa = empresa
        s.TTipodocto = Venta
        s.ICorrelativo = "1001"
        ' The numeric DTE type decides which nodes are filled, as the tests below show by
        ' comparing 33, 39 and 110.
        s.ITipoDocto = tipoDte
        Return s
    End Function

    ''' <summary>
    ''' Builds a skeleton whose target nodes are empty, with one Detalle per amount numbered from 1,
    ''' named Item1, Item2 and so on, with quantity 2 and price 0.
    ''' </summary>
    Private Shared Function Dte(ByVal seccion As String, ByVal ParamArray montos As String()) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml("<DTE><" & seccion & "><Encabezado><IdDoc><MntPagos><FchPago/><MntPago/><GlosaPagos/></MntPagos><FchVenc/></IdDoc>" &
                    "<Receptor><Contacto/></Receptor><Totales><MntTotal>0</MntTotal></Totales></Encabezado>" &
                    String.Concat(montos.Select(Function(m, i) "<Detalle><NroLinDet>" & (i + 1) & "</NroLinDet><NmbItem>Item" & (i + 1) &
                        "</NmbItem><DscItem>d</DscItem><QtyItem>2</QtyItem><PrcItem>0</PrcItem><MontoItem>" & m & "</MontoItem></Detalle>")) &
                    "<Referencia><Impresora/></Referencia></" & seccion & "></DTE>")
        Return doc
    End Function

    Private Shared Function Texto(ByVal doc As XmlDocument, ByVal ruta As String) As String
        ' SelectSingleNode returns Nothing when the path matches nothing, so a missing node makes
        ' the test fail.
        Return doc.SelectSingleNode(ruta).InnerText
    End Function

    <Fact>
    Public Sub CompletaFacturaConPagoYAdicionales()
        Dim s As ILanreVan.IServicesPE = Servicio("lv33", "E01", 33)
        Linea("lv33", "E01", 1, 1000, 2000)
        Dim doc As XmlDocument = Dte("Documento", "2000")
        Assert.True(s.CompletarXmlPE(doc))
        Const Pagos As String = "/DTE/Documento/Encabezado/IdDoc/MntPagos/"
        Assert.Equal("2027-01-15", Texto(doc, Pagos & "FchPago"))
        ' The amount stored as 1234,5 comes out with a dot as 1234.5.
        Assert.Equal("1234.5", Texto(doc, Pagos & "MntPago"))
        Assert.Equal("Credito 30 dias", Texto(doc, Pagos & "GlosaPagos"))
        Assert.Equal("2027-02-14", Texto(doc, "/DTE/Documento/Encabezado/IdDoc/FchVenc"))
        Assert.Equal("+56 2 2345 6789", Texto(doc, "/DTE/Documento/Encabezado/Receptor/Contacto"))
        ' For company E01, A2 stays empty, item names get no lot suffix, and type 33 leaves the
        ' printer node empty.
        Assert.Equal("2027-01-15", Texto(doc, "/DTE/Documento/Adicional/NodosA/A1"))
        Assert.Equal("", Texto(doc, "/DTE/Documento/Adicional/NodosA/A2"))
        Assert.Equal("Glosa del documento", Texto(doc, "/DTE/Documento/Adicional/NodosA/A6"))
        Assert.Equal("Item1", Texto(doc, "/DTE/Documento/Detalle/NmbItem"))
        Assert.Equal("", Texto(doc, "/DTE/Documento/Referencia/Impresora"))
    End Sub

    <Fact>
    Public Sub CompletaExportacionConLote()
        Dim s = Servicio("lv110", "E11", 110)
        Linea("lv110", "E11", 1, 1000, 2000)
        Dim doc As XmlDocument = Dte("Exportaciones", "2000")
        Assert.True(s.CompletarXmlPE(doc))
        ' For type 110 the payment amount stays empty, while the payment description and the due
        ' date are still filled.
        Assert.Equal("", Texto(doc, "/DTE/Exportaciones/Encabezado/IdDoc/MntPagos/MntPago"))
        Assert.Equal("Credito 30 dias", Texto(doc, "/DTE/Exportaciones/Encabezado/IdDoc/MntPagos/GlosaPagos"))
        Assert.Equal("2027-02-14", Texto(doc, "/DTE/Exportaciones/Encabezado/IdDoc/FchVenc"))
        Assert.Equal("+56 2 2345 6789", Texto(doc, "/DTE/Exportaciones/Encabezado/Receptor/Contacto"))
        ' Company E11 gets the header's PRemolque value in A2 and has the lot appended to each
        ' item name.
        Assert.Equal("RM-1234", Texto(doc, "/DTE/Exportaciones/Adicional/NodosA/A2"))
        Assert.Equal("Item1 - Lote: LOTE-1", Texto(doc, "/DTE/Exportaciones/Detalle/NmbItem"))
    End Sub

    <Fact>
    Public Sub AgregaLoteParaE11()
        ' Type 33 with company E11 still appends lots, so the suffix depends on the company and
        ' not on the type.
        Dim s = Servicio("lvE11", "E11", 33)
        Linea("lvE11", "E11", 1, 1000, 2000)
        Linea("lvE11", "E11", 2, 500, 500)
        Dim doc As XmlDocument = Dte("Documento", "2000", "500")
        Assert.True(s.CompletarXmlPE(doc))
        Dim nombres = doc.SelectNodes("/DTE/Documento/Detalle/NmbItem").Cast(Of XmlNode).Select(Function(n) n.InnerText)
        ' Lots follow line order, so row 1 goes to Item1 and row 2 to Item2.
        Assert.Equal({"Item1 - Lote: LOTE-1", "Item2 - Lote: LOTE-2"}, nombres)
        Assert.Equal("RM-1234", Texto(doc, "/DTE/Documento/Adicional/NodosA/A2"))
    End Sub

    <Fact>
    Public Sub BoletaConPreciosEImpuestosAdicionales()
        Dim s = Servicio("lv39", "E01", 39)
        ' The XML amounts are 0, so the assertions below pass only if prices and amounts are taken
        ' from the detail rows.
        Linea("lv39", "E01", 1, 1190.4, 2380.8, "CERVEZA")
        Linea("lv39", "E01", 2, 2000, 2000, "PISCO")
        Linea("lv39", "E01", 3, 800, 800, "PAN")
        ' The document type gets ILA15 at a rate of 20.5, and the products carry different flags,
        ' with PAN producing no entry, which gives two ImptoReten nodes.
        Servidor.Cargar("lv39", "INSERT INTO producto VALUES ('E01', 'CERVEZA', 1, 0); INSERT INTO producto VALUES ('E01', 'PISCO', 0, 1); INSERT INTO producto VALUES ('E01', 'PAN', 2, 0)",
                        "INSERT INTO tipodocumentoformula VALUES ('E01', 'FACTURA ELECTRONICA DE VENTA', 'ILA15', 20.5)")
        Dim doc As XmlDocument = Dte("Documento", "0", "0", "0")
        Assert.True(s.CompletarXmlPE(doc))
        Dim lineas = doc.SelectNodes("/DTE/Documento/Detalle")
        ' Prices and amounts are rounded to whole numbers, so 1190.4 gives 1190 and 2380.8 gives
        ' 2381.
        Assert.Equal("1190", lineas(0)("PrcItem").InnerText)
        Assert.Equal("2381", lineas(0)("MontoItem").InnerText)
        Assert.Equal("2000", lineas(1)("MontoItem").InnerText)
        Assert.Equal("EPSON-01", Texto(doc, "/DTE/Documento/Referencia/Impresora"))
        Dim impuestos = doc.SelectNodes("/DTE/Documento/Encabezado/Totales/ImptoReten")
        Assert.Equal(2, impuestos.Count)
        ' The amounts match subtotal times rate: 2380.8 × 20.5% = 488.06, shown as 488, and 2000 ×
        ' 31.5% = 630.
        Assert.Equal("25|20.5|488", impuestos(0).ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText).Aggregate(Function(a, b) a & "|" & b))
        Assert.Equal("24|31.5|630", impuestos(1).ChildNodes.Cast(Of XmlNode).Select(Function(n) n.InnerText).Aggregate(Function(a, b) a & "|" & b))
    End Sub

    <Fact>
    Public Sub UneLineasCuandoHayCambioDeComentario()
        Dim s = Servicio("lvcc", "E01", 33)
        ' This gen_tabcod row turns on line merging for the document type named in descripcion.
        Servidor.Cargar("lvcc", "INSERT INTO gen_tabcod (empresa, tipo, codigo, descripcion) VALUES ('E01', 'cambio_comentario', '1', 'FACTURA ELECTRONICA DE VENTA')")
        Dim doc As XmlDocument = Dte("Documento", "1000", "2500", "500")
        Assert.True(s.CompletarXmlPE(doc))
        Dim lineas = doc.SelectNodes("/DTE/Documento/Detalle")
        Assert.Equal(1, lineas.Count)
        Assert.Equal("Primer comentario", lineas(0)("DscItem").InnerText)
        Assert.Equal("1", lineas(0)("QtyItem").InnerText)
        Assert.Equal("4000", lineas(0)("PrcItem").InnerText)
        Assert.Equal("4000", lineas(0)("MontoItem").InnerText)
    End Sub

    <Fact>
    Public Sub DevuelveFalsoSiFaltaUnNodo()
        Dim s = Servicio("lvmal", "E01", 33)
        Dim doc As XmlDocument = Dte("Documento", "1000")
        ' Without MntPagos the call has to report failure through its result instead of throwing.
        doc.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc").RemoveChild(doc.SelectSingleNode("//MntPagos"))
        Assert.False(s.CompletarXmlPE(doc))
    End Sub

    <Fact>
    Public Sub LeeLaConfiguracionDeLaEmpresa()
        ' No header row is inserted here, because these reads use only gen_tabcod.
        Dim s = Servicio("lvcfg", "E01", 33, False)
        Servidor.Cargar("lvcfg", "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto) VALUES ('E01', 'CONFIG.FE', 'FE_AgrDetalle', 's'); " &
                         "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto) VALUES ('E01', 'CONFIG.FE', 'FE_NoAgrSerieLote', 'N'); " &
                         "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto) VALUES ('E01', 'config.fe', 'FE.EMISORFE', 'Acepta'); " &
                         "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto) VALUES ('E01', 'config.fe', 'FE.EMISORFEBOLETA', 'S'); " &
                         "INSERT INTO gen_tabcod (empresa, tipo, codigo, texto) VALUES ('E02', 'CONFIG.FE', 'DTE_CambiaProdxDesc', 'S')")
        ' The flag reads true although it is stored as a lowercase s, and rows filed under
        ' CONFIG.FE and under config.fe are both read.
        Assert.True(s.IsAgrupaDetalle())
        Assert.False(s.IsNoAgrupaSerieLote())
        ' The only DTE_CambiaProdxDesc row belongs to E02, so E01 reads false.
        Assert.False(s.IsProdCodxDesc())
        Assert.True(s.IsEmisorAcepta())
        Assert.False(s.IsEmisorAceptaBoleta())
    End Sub

    <Fact>
    Public Sub LetValueRefEscribeElValorDeLaConsulta()
        Dim s = Servicio("lvref", "E01", 33)
        Dim doc As XmlDocument = Dte("Documento", "1000")
        ' The test expects @empresa, @tipo and @Corr to be bound from the service's company, type
        ' name and number, and the query's value to replace the text of the target node.
        s.LetValueRef(doc, Nothing, "select glosa from documento where empresa=@empresa and tipodocto=@tipo and correlativo=@Corr", "/DTE/Documento/Detalle/DscItem")
        Assert.Equal("Glosa del documento", Texto(doc, "/DTE/Documento/Detalle/DscItem"))
    End Sub

End Class
