Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports Xunit

Public Class PlantillaYCorreoTests

    <Fact>
    Public Sub AgregaLosNodosQueFaltan()
        Dim doc As New XmlDocument
        doc.LoadXml("<Impresion><DTE><Documento><Encabezado><IdDoc><Folio>5</Folio></IdDoc></Encabezado>" &
                    "<Detalle><NmbItem>A</NmbItem></Detalle><Detalle><NmbItem>B</NmbItem><CdgItem><VlrCodigo>X1</VlrCodigo></CdgItem></Detalle></Documento></DTE></Impresion>")
        ' The document is filled in place and returned, False is used here for a Documento, and
        ' True is used below for Exportaciones.
        Dim resultado As XmlDocument = Funciones.StrAgregarNodosFaltantes(doc, AppDomain.CurrentDomain.BaseDirectory, False)
        Assert.Same(doc, resultado)
        Const Raiz As String = "/Impresion/DTE/Documento/"
        ' Values already present are kept.
        Assert.Equal("5", doc.SelectSingleNode(Raiz & "Encabezado/IdDoc/Folio").InnerText)
        ' Missing branches are created at every depth, down to leaves several levels under
        ' Encabezado, and each new leaf is empty.
        For Each ruta As String In {"Encabezado/IdDoc/MntPagos/MntPago", "Encabezado/Emisor/GuiaExport/FchAut", "Encabezado/Receptor/Extranjero/NumId",
                                    "Encabezado/Totales/ImptoReten/MontoImp", "Encabezado/Totales/Comisiones/ValComIVA", "Encabezado/Transporte/Aduana/TipoBultos/Marcas",
                                    "Encabezado/Transporte/Chofer/RUTChofer", "Encabezado/OtraMoneda/ImpRetOtrMnda/VlrImpOtrMnda", "DscRcgGlobal/ValorDR", "Referencia/FolioRef"}
            Assert.Equal("", doc.SelectSingleNode(Raiz & ruta).InnerText)
        Next
        ' No Detalle is added or removed, and their order stays the same.
        Dim lineas As XmlNodeList = doc.SelectNodes(Raiz & "Detalle")
        Assert.Equal(2, lineas.Count)
        ' An existing CdgItem keeps its value while the missing siblings are added beside it.
        Assert.Equal("X1", lineas(1).SelectSingleNode("CdgItem/VlrCodigo").InnerText)
        ' Every Detalle gets the full set of children, including the one that already had a
        ' CdgItem.
        For Each linea As XmlNode In lineas
            For Each ruta As String In {"MontoItem", "CdgItem/TpoCodigo", "Subcantidad/SubQty", "OtrMnda/Moneda", "SubDscto/ValorDscto", "SubRecargo/ValorRecargo"}
                Assert.NotNull(linea.SelectSingleNode(ruta))
            Next
        Next
        Assert.Equal({"A", "B"}, doc.SelectNodes(Raiz & "Detalle/NmbItem").Cast(Of XmlNode).Select(Function(n) n.InnerText))

        Dim exportacion As New XmlDocument
        exportacion.LoadXml("<Impresion><DTE><Exportaciones><Encabezado /></Exportaciones></DTE></Impresion>")
        ' With True, an Exportaciones section gains export nodes such as Aduana/CodPaisDestin, and
        ' it gains a Detalle even though it had none.
        Funciones.StrAgregarNodosFaltantes(exportacion, AppDomain.CurrentDomain.BaseDirectory, True)
        Assert.NotNull(exportacion.SelectSingleNode("/Impresion/DTE/Exportaciones/Encabezado/Transporte/Aduana/CodPaisDestin"))
        Assert.NotNull(exportacion.SelectSingleNode("/Impresion/DTE/Exportaciones/Detalle/OtrMnda/PrcOtrMon"))
    End Sub

    <Fact>
    Public Sub EnviaElCorreoConSusAdjuntos()
        ' A fresh temporary folder holds the attachments and the mailbox, so runs never read each
        ' other's messages.
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(carpeta)
        Dim xml As String = Path.Combine(carpeta, "F1001T33.xml")
        Dim pdf As String = Path.Combine(carpeta, "F1001T33.pdf")
        File.WriteAllText(xml, "<DTE/>")
        File.WriteAllText(pdf, "%PDF-1.4")
        Dim buzon As String = Path.Combine(carpeta, "buzon")
        ' A local Python SMTP server on port 25 stores each message it receives as a file under
        ' buzon/new.
        Dim smtp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox """ & buzon & """") With {.UseShellExecute = False})
        Try
            ' SendEmail is called only after the port accepts connections.
            Servidor.Esperar(25, "The SMTP server")
            ' Arguments: recipient, sender, body, subject, XML path, PDF path, attachment choice,
            ' server, then two empty strings.
            Assert.True(Funciones.SendEmail("cliente@example.com", "facturas@example.com", "Adjuntamos su factura.", "Factura 1001", xml, pdf, "XML - PDF", "127.0.0.1", "", ""))
            Assert.True(Funciones.SendEmail("cliente@example.com", "facturas@example.com", "Adjuntamos su factura.", "Factura PDF 1001", xml, pdf, "PDF", "127.0.0.1", "", ""))
        Finally
            ' Kill runs in Finally so that the server stops even when an assertion fails, and
            ' waiting for exit comes before the mailbox is read.
            smtp.Kill()
            smtp.WaitForExit()
        End Try
        Dim mensajes As String() = Directory.GetFiles(Path.Combine(buzon, "new")).Select(Function(f) File.ReadAllText(f)).ToArray()
        Assert.Equal(2, mensajes.Length)
        ' Messages are told apart by subject, because the order of files in the folder is not
        ' fixed.
        Dim ambos As String = mensajes.Single(Function(m) m.Contains("Subject: Factura 1001"))
        Dim soloPdf As String = mensajes.Single(Function(m) m.Contains("Subject: Factura PDF 1001"))
        For Each m As String In mensajes
            Assert.Contains("To: cliente@example.com", m)
            Assert.Contains("From: facturas@example.com", m)
            Assert.Contains("F1001T33.pdf", m)
        Next
        ' Only the XML - PDF choice attaches the XML, and the PDF choice sends the PDF alone.
        Assert.Contains("F1001T33.xml", ambos)
        Assert.DoesNotContain("F1001T33.xml", soloPdf)
        Directory.Delete(carpeta, True)
    End Sub

End Class
