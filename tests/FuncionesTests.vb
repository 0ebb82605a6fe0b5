Imports System.Xml
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Some tests here assign the Shared field Funciones._ARRECaractEspeciales, so the assembly
''' attribute above turns off parallel runs; tests running at once would see each other's table.
''' </summary>
Public Class FuncionesTests

    <Fact>
    Public Sub Vb2SqlWritesEachTypeAsSqlText()
        ' Each assertion covers one case of Vb2Sql: a single quote is doubled, a Double uses a
        ' dot, a Date becomes day/month/year without its time, 30/12/1899 becomes empty, Booleans
        ' become S or N, and a VariantType argument chooses the conversion.
        Assert.Equal("it''s", Funciones.Vb2Sql("it's"))
        Assert.Equal("1234.5", Funciones.Vb2Sql(1234.5))
        Assert.Equal("42", Funciones.Vb2Sql(CByte(42)))
        Assert.Equal("16/12/2026", Funciones.Vb2Sql(#12/16/2026 10:35:00 AM#))
        Assert.Equal("", Funciones.Vb2Sql(#12/30/1899#))
        Assert.Equal("S", Funciones.Vb2Sql(True))
        Assert.Equal("N", Funciones.Vb2Sql(False))
        Assert.Equal("7", Funciones.Vb2Sql("7", VariantType.Integer))
    End Sub

    <Fact>
    Public Sub Sql2VbGivesDefaultsForDBNull()
        ' DBNull gives a default for each type, and for a Date that default is the text 01-01-1900
        ' rather than a Date value.
        Assert.Equal("", Funciones.Sql2Vb(DBNull.Value, VariantType.String))
        Assert.Equal(0.0, Funciones.Sql2Vb(DBNull.Value, VariantType.Double))
        Assert.Equal(0L, Funciones.Sql2Vb(DBNull.Value, VariantType.Long))
        Assert.Equal("01-01-1900", Funciones.Sql2Vb(DBNull.Value, VariantType.Date))
        Assert.Equal(False, Funciones.Sql2Vb(DBNull.Value, VariantType.Boolean))
    End Sub

    <Fact>
    Public Sub Sql2VbConvertsValues()
        Assert.Equal(12.5, Funciones.Sql2Vb(12.5D, VariantType.Double))
        ' A Decimal 2.5 asked for as Integer comes back as the Long 2, not 3.
        Assert.Equal(2L, Funciones.Sql2Vb(2.5D, VariantType.Integer))
        Assert.Equal(True, Funciones.Sql2Vb("S", VariantType.Boolean))
        Assert.Equal(False, Funciones.Sql2Vb("N", VariantType.Boolean))
        Assert.Equal("01-01-1900", Funciones.Sql2Vb(#1/1/1900#, VariantType.Date))
        Assert.Equal(#5/4/2024#, Funciones.Sql2Vb(#5/4/2024#, VariantType.Date))
    End Sub

    <Fact>
    Public Sub BuscarValorYAtributoNodo()
        Dim plain As New XmlDocument
        plain.LoadXml("<DTE><Documento ID=""F1"" n=""2""><Folio>5</Folio></Documento></DTE>")
        Assert.Equal("5", Funciones.BuscarValorNodo(plain, "/DTE/Documento/Folio"))
        Assert.Equal("2", Funciones.BuscarAtributoNodo(plain, "/DTE/Documento", 1))

        Dim ns As New XmlDocument
        ns.LoadXml("<DTE xmlns=""http://www.sii.cl/SiiDte""><Documento ID=""F9""><Folio>7</Folio></Documento></DTE>")
        ' With a default namespace, the XPath needs a prefix, passed with its URI as the last two
        ' arguments, and the unprefixed path is expected to throw.
        Assert.Equal("7", Funciones.BuscarValorNodo(ns, "/s:DTE/s:Documento/s:Folio", "s", "http://www.sii.cl/SiiDte"))
        Assert.Equal("F9", Funciones.BuscarAtributoNodo(ns, "/s:DTE/s:Documento", 0, "s", "http://www.sii.cl/SiiDte"))
        Assert.ThrowsAny(Of Exception)(Function() Funciones.BuscarValorNodo(ns, "/DTE/Documento/Folio"))
    End Sub

    <Fact>
    Public Sub FormatoFecha()
        ' A yyyy-MM-dd string and a Date both give dd/MM/yyyy, a late time does not move the day,
        ' and a string with no day part throws.
        Assert.Equal("16/12/2026", Funciones.FormatoFecha("2026-12-16"))
        Assert.Equal("16/12/2026", Funciones.FormatoFecha(#12/16/2026 11:59:00 PM#))
        Assert.ThrowsAny(Of Exception)(Function() Funciones.FormatoFecha("2026-12"))
    End Sub

    <Fact>
    Public Sub CaracteresEspeciales()
        ' Clearing the shared table first keeps the result free of earlier tests, and with no
        ' table the text comes back unchanged.
        Funciones._ARRECaractEspeciales = Nothing
        Assert.Equal("Año & Co", Funciones.StrCaracEspeciales("Año & Co"))
        Assert.Equal("a&amp;b", Funciones.StrCambiarCaracEspeciales("a&amp;b") & "")
        Funciones._ARRECaractEspeciales = Nothing

        ' Row 0 holds a key and row 1 its replacement text, with one column per entry.
        Dim tabla(2, 1) As String
        tabla(0, 0) = "x241" : tabla(1, 0) = "&#241;"
        tabla(0, 1) = "x60" : tabla(1, 1) = "&lt;"
        Funciones._ARRECaractEspeciales = tabla
        Try
            ' The ñ becomes the table's &#241;, then every ampersand, including that one, is
            ' written as &amp;.
            Assert.Equal("A&amp;#241;o &amp; Co", Funciones.StrCaracEspeciales("Año & Co"))
            Assert.Equal("Año &amp; Co", Funciones.StrCambiarCaracEspeciales("A&amp;#241;o &amp; Co"))
            Assert.Equal("a&amp;lt;b", Funciones.StrCambiarCaracEspeciales("a&lt;b"))
            ' A limit never cuts an entity: A plus &amp; needs 6 characters, so a limit of 3 keeps
            ' only A, while AB&amp; fits 7 exactly.
            Assert.Equal("A", Funciones.StrCaracEspeciales("A&B", 3))
            Assert.Equal("AB&amp;", Funciones.StrCaracEspeciales("AB&CD", 7))
            Assert.Equal("ABCD", Funciones.StrCaracEspeciales("ABCDEF", 4))
            Assert.Equal("", Funciones.StrCaracEspeciales(""))
        Finally
            ' This reset is in Finally so that a failed assertion cannot leave the table behind
            ' for other tests.
            Funciones._ARRECaractEspeciales = Nothing
        End Try
    End Sub

End Class
