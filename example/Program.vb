' Does what the host (the ERP's e-invoicing program) does with this plug-in: creates LanreVan as
' an ILanreVan.IServicesPE, sets the document's keys, loads the DTE XML, calls CompletarXmlPE and
' prints what it returned and the completed document.
Imports System.Xml

Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 6 Then
            Console.Error.WriteLine("Example.exe <connection string> <empresa> <tipodocto> <correlativo> <DTE type> <DTE file>")
            Return 2
        End If
        Dim servicio As ILanreVan.IServicesPE = New LanreVan.LanreVan()
        servicio.StringSqlConnection = args(0)
        servicio.TEmpresa = args(1)
        servicio.TTipodocto = args(2)
        servicio.ICorrelativo = args(3)
        servicio.ITipoDocto = CLng(args(4))
        Dim dte As New XmlDocument()
        dte.Load(args(5))
        Console.WriteLine(servicio.CompletarXmlPE(dte))
        dte.Save(Console.Out)
        Console.WriteLine()
        Return 0
    End Function
End Module
