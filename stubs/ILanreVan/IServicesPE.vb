' Stand-in for the host program's interface assembly ILanreVan: the contract through which the
' ERP's e-invoicing program loads this plug-in. It holds only the members LanreVan implements.
Imports System.Xml

Namespace ILanreVan
    Public Interface IServicesPE
        Property ICorrelativo() As String
        Property IdSetPruebas() As String
        Property INroDocto() As String
        Property ITipoDocto() As Long
        Property OnDebug() As Boolean
        Property StringSqlConnection() As String
        Property TEmpresa() As String
        Property TTipodocto() As String
        Function CompletarXmlPE(ByRef XMLDOCUMENTO As XmlDocument) As Boolean
        Function IsAgrupaDetalle() As Boolean
        Function IsNoAgrupaSerieLote() As Boolean
        Function IsProdCodxDesc() As Boolean
        Function IsEmisorAcepta() As Boolean
        Function IsEmisorAceptaBoleta() As Boolean
    End Interface
End Namespace
