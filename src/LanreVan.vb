' Completes a DTE XML document in place with data read from SQL Server for the document identified
' by TEmpresa, TTipodocto and ICorrelativo. The caller sets those properties, plus
' StringSqlConnection and the numeric ITipoDocto, then calls CompletarXmlPE, which runs
' AgregarReferencia and turns any exception into False. AgregarReferencia fills header payment and
' date fields, adds an Adicional/NodosA block, appends lot text for company E11, rewrites line
' prices and adds ImptoReten totals when ITipoDocto is 39, and can collapse all lines into one.
' The Is* methods read per-company switches from gen_tabcod, and LetValueRef copies one query
' value into one node. Queries go through two channels: the shared OBD helper and a raw
' SqlConnection that AgregarReferencia opens for its own commands.
Imports System.Linq
Imports System.Collections.Generic
Imports System.Xml.XPath
Imports System.Xml
Imports System.Web
Imports System.Data.SqlClient


Public Class LanreVan
    Implements ILanreVan.IServicesPE
    ''' <summary>
    ''' Shared by AgregarReferencia and the five Is* readers, each of which calls Open and Close on
    ''' it; LetValueRef declares a local of the same name, so this field is not used there.
    ''' </summary>
    Private OBD As New SQL
    ''' <summary>
    ''' Queries in AgregarReferencia send this as "" when it is Nothing, but the Is* readers pass
    ''' TEmpresa straight through; it is also compared with "E11" to enable the lot text and the A2
    ''' value.
    ''' </summary>
    Private mTEmpresa As String
    Private mTTipodocto As String
    Private mICorrelativo As String
    Private mStringSqlConnection As String
    Private mITipoDocto As Long
    Private mINroDocto As String
    Private mIdSetPruebas As String
    Private mOnDebug As Boolean

    Public Property ICorrelativo() As String Implements ILanreVan.IServicesPE.ICorrelativo
        Get
            Return mICorrelativo
        End Get
        Set(ByVal Value As String)
            mICorrelativo = Value
        End Set
    End Property
    Public Property IdSetPruebas() As String Implements ILanreVan.IServicesPE.IdSetPruebas
        Get
            Return mIdSetPruebas
        End Get
        Set(ByVal Value As String)
            mIdSetPruebas = Value
        End Set
    End Property
    Public Property INroDocto() As String Implements ILanreVan.IServicesPE.INroDocto
        Get
            Return mINroDocto
        End Get
        Set(ByVal Value As String)
            mINroDocto = Value
        End Set
    End Property
    Public Property ITipoDocto() As Long Implements ILanreVan.IServicesPE.ITipoDocto
        Get
            Return mITipoDocto
        End Get
        Set(ByVal Value As Long)
            mITipoDocto = Value
        End Set
    End Property
    Public Property OnDebug() As Boolean Implements ILanreVan.IServicesPE.OnDebug
        Get
            Return mOnDebug
        End Get
        Set(ByVal Value As Boolean)
            mOnDebug = Value
        End Set
    End Property

    Public Property StringSqlConnection() As String Implements ILanreVan.IServicesPE.StringSqlConnection
        Get
            Return mStringSqlConnection
        End Get
        Set(ByVal Value As String)
            mStringSqlConnection = Value
        End Set
    End Property

    Public Property TEmpresa() As String Implements ILanreVan.IServicesPE.TEmpresa
        Get
            Return mTEmpresa
        End Get
        Set(ByVal Value As String)
            mTEmpresa = Value
        End Set
    End Property

    Public Property TTipodocto() As String Implements ILanreVan.IServicesPE.TTipodocto
        Get
            Return mTTipodocto
        End Get
        Set(ByVal Value As String)
            mTTipodocto = Value
        End Set
    End Property

    ''' <summary>
    ''' Reset from gen_tabcod on every AgregarReferencia call; each reader yields False when the row
    ''' is missing or the query fails.
    ''' </summary>
    Private AgrupaDetalle As Boolean = False
    Private NoAgrupaSerieLote As Boolean = False
    Private CodigoporDesc As Boolean = False
    Private EmisorAcepta As Boolean = False
    Private EmisorAceptaBoleta As Boolean = False

    ''' <summary>
    ''' Edits xmldte in place and returns the same instance. Each SelectSingleNode target written
    ''' below must already exist in the template, because a missing node raises
    ''' NullReferenceException, which leaves the document partly edited.
    ''' </summary>
    Public Function AgregarReferencia(ByRef xmldte As XmlDocument) As XmlDocument

        Dim i As Integer
        Dim strSQL As New System.Text.StringBuilder
        Dim montoTotal As Double = 0

        Dim Dr As SqlClient.SqlDataReader
        Dim Com As SqlClient.SqlCommand
        ' This connection stays open for the whole method and serves every SqlCommand built below,
        ' independently of OBD.
        Dim Sqlcn As New SqlConnection(StringSqlConnection)
        Sqlcn.Open()


        ' Sin Agrupar Detalle
        Dim xDetalles As XmlNodeList = xmldte.SelectNodes("/DTE/Documento/Detalle")

        'Exportaciones
        Dim xDetallesExport As XmlNodeList = xmldte.SelectNodes("/DTE/Exportaciones/Detalle")

        Dim sSql As String = ""
        Dim GlosaRef As Boolean = False
        Dim Texto As String = ""

        ' Each reader opens and closes OBD on its own, so they run here before OBD is opened for
        ' this method's header and lot queries.
        AgrupaDetalle = IsAgrupaDetalle()
        NoAgrupaSerieLote = IsNoAgrupaSerieLote()
        CodigoporDesc = IsProdCodxDesc()
        EmisorAcepta = IsEmisorAcepta()
        EmisorAceptaBoleta = IsEmisorAceptaBoleta()

        Call Funciones.CargarCaracEspeciales(StringSqlConnection, TEmpresa)

        strSQL.Remove(0, strSQL.Length)
        OBD.Open(StringSqlConnection)
        OBD.ClearParameter()

        'Nodos para Datos Adicionales
        Dim NodoAdicional As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "Adicional", String.Empty)
        ' A1 to A6 are always appended in that order, even when empty; A3, A4 and A5 are never
        ' filled here, so NodosA always carries six children.
        Dim NodosASubi As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "NodosA", String.Empty)
        Dim NodoA1 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A1", String.Empty)
        Dim NodoA2 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A2", String.Empty)
        Dim NodoA3 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A3", String.Empty)
        Dim NodoA4 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A4", String.Empty)
        Dim NodoA5 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A5", String.Empty)
        Dim NodoA6 As XmlNode = xmldte.CreateNode(XmlNodeType.Element, "A6", String.Empty)

        'Se agregan los nodos a los tres nodos de las cabeceras
        Dim nDocumento As XmlElement = xmldte.SelectSingleNode("/DTE/Documento")
        Dim nExportaciones As XmlElement = xmldte.SelectSingleNode("/DTE/Exportaciones")

        ' Only the first row returned by the procedure is read; with no row, the header fields
        ' stay as they were and A1 and A2 stay empty.
        strSQL.Append("Exec SP_PE_Get_DatoAdj_FE @Empresa, @TipoDocto, @Correlativo ")
        OBD.tSql = strSQL.ToString
        OBD.AddParameter("@Empresa", If(mTEmpresa, ""))
        OBD.AddParameter("@TipoDocto", If(mTTipodocto, ""))
        OBD.AddParameter("@Correlativo", If(mICorrelativo, ""))
        Dr = OBD.ExecuteSql
        Dim strmonto As String
        Dim mMonto As Double
        If Dr.Read Then
            'Escribe cabeceras xml
            NodoA1.InnerText = Dr("DPfechavto").ToString
            If TEmpresa = "E11" Then
                NodoA2.InnerText = Dr("PRemolque").ToString
            End If


            ' Types 110, 111 and 112 write to the Exportaciones header instead of Documento, and
            ' there only GlosaPagos, FchVenc and Contacto are set, with no FchPago or MntPago.
            If Not ((ITipoDocto = 110) Or (ITipoDocto = 111) Or (ITipoDocto = 112)) Then
                ' Worked example: "1234,5" becomes "1234.5", parses with the invariant culture to
                ' 1234.5 and is written back as "1234.5"; if TryParse fails, the comma-replaced
                ' text is written unchanged.
                strmonto = Dr("montoPago").ToString.Replace(",", ".")
                If Double.TryParse(strmonto, System.Globalization.NumberStyles.Any, System.Globalization.CultureInfo.InvariantCulture, mMonto) Then
                    strmonto = mMonto.ToString("G", System.Globalization.CultureInfo.InvariantCulture)
                End If

                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/MntPagos/FchPago").InnerText = Dr("DPfechavto").ToString

                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/MntPagos/MntPago").InnerText = strmonto
                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/MntPagos/GlosaPagos").InnerText = Dr("CodPago").ToString

                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/IdDoc/FchVenc").InnerText = Dr("Dfechavto").ToString
                xmldte.SelectSingleNode("/DTE/Documento/Encabezado/Receptor/Contacto").InnerText = Dr("Telefono").ToString
            Else
                xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/IdDoc/MntPagos/GlosaPagos").InnerText = Dr("CodPago").ToString

                xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/IdDoc/FchVenc").InnerText = Dr("Dfechavto").ToString
                xmldte.SelectSingleNode("/DTE/Exportaciones/Encabezado/Receptor/Contacto").InnerText = Dr("Telefono").ToString
            End If

            ' Types 39 and 41 also get the printer value, and only under Documento/Referencia,
            ' which must exist for these types.
            If ITipoDocto = 39 Or ITipoDocto = 41 Then
                'Referencia-Impresora
                xmldte.SelectSingleNode("/DTE/Documento/Referencia/Impresora").InnerText = Dr("impresora").ToString
            End If
        End If
        Dr.Close()

        'Agregar Glosa de Los Adicionales
        Try
            ' Runs on Sqlcn rather than OBD; A6 gets the GLOSA of the first matching documento
            ' row. On failure a message box is shown and a new exception carrying only the message
            ' goes to the caller, where CompletarXmlPE turns it into False.
            OBD.ClearParameter()
            sSql = "SELECT GLOSA FROM DOCUMENTO WHERE EMPRESA = @Empresa AND " & _
                   "TIPODOCTO = @TipoDocto AND CORRELATIVO = @Correlativo"
            Com = New SqlClient.SqlCommand(sSql, Sqlcn)
            Com.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
            Com.Parameters.AddWithValue("@Correlativo", If(ICorrelativo, ""))
            Com.Parameters.AddWithValue("@TipoDocto", If(TTipodocto, ""))
            Dr = Com.ExecuteReader()
            If Dr.Read Then
                NodoA6.InnerText = Dr("GLOSA").ToString
            End If
            Dr.Close()

        Catch ex As Exception
            MsgBox(ex.Message)
            Throw New System.Exception(ex.Message)
        End Try

        ' Se agrego el nodo opcional para poder ingresar los datos adicionales
        NodosASubi.AppendChild(NodoA1)
        NodosASubi.AppendChild(NodoA2)
        NodosASubi.AppendChild(NodoA3)
        NodosASubi.AppendChild(NodoA4)
        NodosASubi.AppendChild(NodoA5)
        NodosASubi.AppendChild(NodoA6)
        NodoAdicional.AppendChild(NodosASubi)

        ' The same 110 to 112 test as the header decides whether Adicional goes under Documento or
        ' Exportaciones.
        If Not ((ITipoDocto = 110) Or (ITipoDocto = 111) Or (ITipoDocto = 112)) Then
            nDocumento.AppendChild(NodoAdicional)
        Else
            'Export
            nExportaciones.AppendChild(NodoAdicional)
        End If
        'CodigoProducto+LOTE para la empresa E11

        If TEmpresa = "E11" Then
            ' For E11 each line's NmbItem gets " - Lote: " plus documentod.analisis1 of the row
            ' whose linea equals NroLinDet; because of coalesce, a null analisis1 still appends
            ' the suffix with nothing after it, e.g. "Vino" becomes "Vino - Lote: " or "Vino -
            ' Lote: A12".
            If Not ((ITipoDocto = 110) Or (ITipoDocto = 111) Or (ITipoDocto = 112)) Then
                For Each xDetalle As Xml.XmlNode In xDetalles
                    strSQL.Remove(0, strSQL.Length)
                    OBD.ClearParameter()
                    strSQL.Append("select coalesce(analisis1,'') Analisis1 from documentod where empresa=@Empresa and tipodocto=@TipoDocto and correlativo=@Correlativo and linea=@Linea ")
                    OBD.tSql = strSQL.ToString
                    OBD.AddParameter("@Empresa", If(mTEmpresa, ""))
                    OBD.AddParameter("@TipoDocto", If(mTTipodocto, ""))
                    OBD.AddParameter("@Correlativo", If(mICorrelativo, ""))
                    OBD.AddParameter("@Linea", xDetalle.SelectSingleNode("NroLinDet").InnerText)
                    Dr = OBD.ExecuteSql
                    If Dr.Read Then
                        xDetalle.SelectSingleNode("NmbItem").InnerText = String.Concat(xDetalle.SelectSingleNode("NmbItem").InnerText, " - Lote: ", Dr(0).ToString)
                    End If
                    Dr.Close()
                Next
            Else
                ' Same lot suffix for export lines, taken from the list selected under
                ' /DTE/Exportaciones before any edits.
                For Each xDetalle As Xml.XmlNode In xDetallesExport
                    strSQL.Remove(0, strSQL.Length)
                    OBD.ClearParameter()
                    strSQL.Append("select coalesce(analisis1,'') Analisis1 from documentod where empresa=@Empresa and tipodocto=@TipoDocto and correlativo=@Correlativo and linea=@Linea ")
                    OBD.tSql = strSQL.ToString
                    OBD.AddParameter("@Empresa", If(mTEmpresa, ""))
                    OBD.AddParameter("@TipoDocto", If(mTTipodocto, ""))
                    OBD.AddParameter("@Correlativo", If(mICorrelativo, ""))
                    OBD.AddParameter("@Linea", xDetalle.SelectSingleNode("NroLinDet").InnerText)
                    Dr = OBD.ExecuteSql
                    If Dr.Read Then
                        xDetalle.SelectSingleNode("NmbItem").InnerText = String.Concat(xDetalle.SelectSingleNode("NmbItem").InnerText, " - Lote: ", Dr(0).ToString)
                    End If
                    Dr.Close()
                Next
            End If

        End If
        ' From here on every query runs through Sqlcn.
        OBD.Close()

        'Precio unitario para el caso de boleta
        If ITipoDocto = 39 Then
            ' Each Detalle node is matched to its documentod row by NroLinDet, as for the lot.
            For Each xDetalle As Xml.XmlNode In xDetalles

                ' Rounding is done in SQL. Precio 1190.6 and subtotal 2381.2 become PrcItem "1191"
                ' and MontoItem "2381"; a rounded Precio of 0 leaves both XML values as they were.
                ' If several rows share the linea, each non-zero row overwrites the previous one,
                ' so the last wins.
                sSql = "select round(Precio,0) Precio, round(subtotal,0) subtotal from documentod where empresa=@Empresa and " & _
                    "tipodocto=@TipoDocto and correlativo=@Correlativo and linea=@Linea"
                Com = New SqlClient.SqlCommand(sSql, Sqlcn)
                Com.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                Com.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                Com.Parameters.AddWithValue("@Correlativo", If(mICorrelativo, ""))
                Com.Parameters.AddWithValue("@Linea", xDetalle.SelectSingleNode("NroLinDet").InnerText)
                Dr = Com.ExecuteReader()
                While Dr.Read
                    Dim prUni As Double = 0
                    Dim total As Double = 0

                    If CDbl(Dr(0).ToString) <> 0 Then
                        prUni = CDbl(Dr(0).ToString)
                        total = CDbl(Dr(1).ToString)
                    End If

                    If prUni <> 0 Then
                        xDetalle.SelectSingleNode("PrcItem").InnerText = prUni
                        xDetalle.SelectSingleNode("MontoItem").InnerText = total

                    End If
                End While
                Dr.Close()
            Next

        End If

        'Obtención de datos para llenar la glosa de adicionales 
        sSql = "select coalesce(gt.descripcion,'') Descripcion, " & _
                "coalesce(comentario1,'')+coalesce(comentario2,'')+coalesce(comentario3,'')+coalesce(comentario4,'') " & _
                "'Comentario' " & _
                "from documento d left join gen_tabcod gt on gt.tipo='cambio_comentario' and d.empresa=gt.empresa and " & _
                "d.tipodocto=gt.descripcion where d.empresa=@Empresa and d.tipodocto=@TipoDocto and d.correlativo=@Correlativo"
        ' The left join gives a non-empty Descripcion only when gen_tabcod holds a
        ' cambio_comentario row for the company whose descripcion equals the document's tipodocto;
        ' Comentario joins comentario1 to comentario4 with nulls read as empty.
        Com = New SqlClient.SqlCommand(sSql, Sqlcn)
        Com.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
        Com.Parameters.AddWithValue("@Correlativo", If(mICorrelativo, ""))
        Com.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
        Dr = Com.ExecuteReader()

        ' GlosaRef, which triggers the line collapse at the end, is set only from the first row;
        ' Texto may still be empty when GlosaRef is True.
        If Dr.Read Then
            If Dr(0).ToString <> "" Then
                GlosaRef = True
                Texto = Dr(1).ToString
            End If

        End If

        Dr.Close()

        ' ============================================================
        ' Agregar nodo ImptoReten para TipoDTE = 39
        ' ============================================================
        Try
            If ITipoDocto = 39 Then
                ' When the template has no Totales node, the whole tax step is skipped without
                ' error.
                Dim nTotales As XmlNode = xmldte.SelectSingleNode("/DTE/Documento/Encabezado/Totales")

                If Not nTotales Is Nothing Then
                    Dim totalFactor7 As Double = 0
                    Dim totalFactor9 As Double = 0
                    Dim porcentajeILA15 As Double = 0
                    Dim porcentajeILA31 As Double = 0
                    Dim tieneCodigo15 As Boolean = False
                    Dim tieneCodigo31 As Boolean = False

                    ' Obtener todos los productos del documento
                    Dim sSqlProductos As String = "SELECT dd.Producto, dd.Total " & _
                                                   "FROM documentod dd " & _
                                                   "WHERE dd.correlativo=@Correlativo " & _
                                                   "AND dd.empresa=@Empresa " & _
                                                   "AND dd.tipodocto=@TipoDocto"

                    ' All product rows are read and this reader is closed before the per-product
                    ' lookups, since a SqlConnection without MARS cannot have a second reader
                    ' open; rows with a null Producto or Total are skipped.
                    Com = New SqlClient.SqlCommand(sSqlProductos, Sqlcn)
                    Com.Parameters.AddWithValue("@Correlativo", If(mICorrelativo, ""))
                    Com.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                    Com.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                    Dr = Com.ExecuteReader()

                    ' Parallel lists: listaProductos(i) pairs with listaTotales(i), and a product
                    ' on several lines is looked up once per line, with each line total counted.
                    Dim listaProductos As New ArrayList
                    Dim listaTotales As New ArrayList

                    While Dr.Read
                        If Not IsDBNull(Dr("Producto")) AndAlso Not IsDBNull(Dr("Total")) Then
                            listaProductos.Add(Dr("Producto").ToString)
                            listaTotales.Add(CDbl(Dr("Total")))
                        End If
                    End While
                    Dr.Close()

                    ' Para cada producto, consultar Factor7 y Factor9 en la tabla producto
                    For indice As Integer = 0 To listaProductos.Count - 1
                        Dim codProducto As String = listaProductos(indice).ToString
                        Dim valorTotal As Double = CDbl(listaTotales(indice))

                        ' Consultar el producto en la tabla producto
                        Dim sSqlProd As String = "SELECT Factor7, Factor9 " & _
                                                 "FROM producto " & _
                                                 "WHERE producto=@Producto " & _
                                                 "AND empresa=@Empresa"

                        ' Factor7 = 1 adds the line total to totalFactor7 and Factor9 = 1 adds it
                        ' to totalFactor9, so one product can count for both; a missing product or
                        ' any other factor value adds nothing. Example: lines of 5000 (Factor7 =
                        ' 1) and 3000 (Factor9 = 1) give totals of 5000 and 3000.
                        Com = New SqlClient.SqlCommand(sSqlProd, Sqlcn)
                        Com.Parameters.AddWithValue("@Producto", codProducto)
                        Com.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                        Dr = Com.ExecuteReader()

                        If Dr.Read Then
                            ' Verificar Factor7
                            If Not IsDBNull(Dr("Factor7")) Then
                                Dim factor7 As Double = CDbl(Dr("Factor7"))
                                If factor7 = 1 Then
                                    totalFactor7 += valorTotal
                                    tieneCodigo15 = True
                                End If
                            End If

                            ' Verificar Factor9
                            If Not IsDBNull(Dr("Factor9")) Then
                                Dim factor9 As Double = CDbl(Dr("Factor9"))
                                If factor9 = 1 Then
                                    totalFactor9 += valorTotal
                                    tieneCodigo31 = True
                                End If
                            End If
                        End If
                        Dr.Close()
                    Next

                    ' Crear nodo ImptoReten ILA15
                    If tieneCodigo15 AndAlso totalFactor7 > 0 Then
                        ' Consultar el porcentaje del impuesto desde tipodocumentoformula
                        Dim sSqlPct As String = "SELECT Porcentaje FROM tipodocumentoformula " & _
                                                "WHERE empresa=@Empresa " & _
                                                "AND tipodocto=@TipoDocto " & _
                                                "AND Nombre='ILA15'"
                        ' A missing or null ILA15 percentage leaves porcentajeILA15 at 0, so no
                        ' node is created for it.
                        Com = New SqlClient.SqlCommand(sSqlPct, Sqlcn)
                        Com.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                        Com.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                        Dr = Com.ExecuteReader()
                        If Dr.Read AndAlso Not IsDBNull(Dr("Porcentaje")) Then
                            porcentajeILA15 = CDbl(Dr("Porcentaje"))
                        End If
                        Dr.Close()

                        ' Solo crear el nodo si tenemos porcentaje válido
                        If porcentajeILA15 > 0 Then
                            Dim nodoImptoReten1 As XmlElement = xmldte.CreateElement("ImptoReten")

                            Dim nodoTipoImp1 As XmlElement = xmldte.CreateElement("TipoImp")
                            nodoTipoImp1.InnerText = "25"
                            nodoImptoReten1.AppendChild(nodoTipoImp1)

                            Dim nodoTasaImp1 As XmlElement = xmldte.CreateElement("TasaImp")
                            ' ToString follows the current culture, so a value shown as "20,5" is
                            ' rewritten as "20.5".
                            nodoTasaImp1.InnerText = porcentajeILA15.ToString.Replace(",", ".")
                            nodoImptoReten1.AppendChild(nodoTasaImp1)

                            ' Calcular MontoImp: Total * (Porcentaje / 100)
                            Dim montoImp1 As Double = Math.Round(totalFactor7 * (porcentajeILA15 / 100), 0, MidpointRounding.AwayFromZero)

                            ' Worked example: 12345 × 20.5 / 100 = 2530.725, rounded to 2531; with
                            ' AwayFromZero a midpoint such as 500.5 becomes 501, not the banker's
                            ' 500.
                            Dim nodoMontoImp1 As XmlElement = xmldte.CreateElement("MontoImp")
                            nodoMontoImp1.InnerText = CInt(montoImp1).ToString
                            nodoImptoReten1.AppendChild(nodoMontoImp1)

                            ' Each ImptoReten is appended after the existing Totales children, so
                            ' when both apply ILA15 comes before ILA31.
                            nTotales.AppendChild(nodoImptoReten1)
                        End If
                    End If

                    ' Crear nodo ImptoReten ILA31
                    If tieneCodigo31 AndAlso totalFactor9 > 0 Then
                        Dim sSqlPct2 As String = "SELECT Porcentaje FROM tipodocumentoformula " & _
                                                 "WHERE empresa=@Empresa " & _
                                                 "AND tipodocto=@TipoDocto " & _
                                                 "AND Nombre='ILA31'"
                        ' Unlike ILA15, a missing or null ILA31 percentage falls back to 31.5, so
                        ' the node is still created; e.g. totalFactor9 3000 gives TasaImp "31.5"
                        ' and MontoImp 945.
                        Com = New SqlClient.SqlCommand(sSqlPct2, Sqlcn)
                        Com.Parameters.AddWithValue("@Empresa", If(mTEmpresa, ""))
                        Com.Parameters.AddWithValue("@TipoDocto", If(mTTipodocto, ""))
                        Dr = Com.ExecuteReader()
                        If Dr.Read AndAlso Not IsDBNull(Dr("Porcentaje")) Then
                            porcentajeILA31 = CDbl(Dr("Porcentaje"))
                        Else
                            porcentajeILA31 = 31.5
                        End If
                        Dr.Close()

                        ' Solo crear el nodo si tenemos porcentaje válido
                        If porcentajeILA31 > 0 Then
                            Dim nodoImptoReten2 As XmlElement = xmldte.CreateElement("ImptoReten")

                            Dim nodoTipoImp2 As XmlElement = xmldte.CreateElement("TipoImp")
                            nodoTipoImp2.InnerText = "24"
                            nodoImptoReten2.AppendChild(nodoTipoImp2)

                            Dim nodoTasaImp2 As XmlElement = xmldte.CreateElement("TasaImp")
                            nodoTasaImp2.InnerText = porcentajeILA31.ToString.Replace(",", ".")
                            nodoImptoReten2.AppendChild(nodoTasaImp2)

                            ' Calcular MontoImp: Total * (Porcentaje / 100)
                            Dim montoImp2 As Double = Math.Round(totalFactor9 * (porcentajeILA31 / 100), 0, MidpointRounding.AwayFromZero)

                            Dim nodoMontoImp2 As XmlElement = xmldte.CreateElement("MontoImp")
                            nodoMontoImp2.InnerText = CInt(montoImp2).ToString
                            nodoImptoReten2.AppendChild(nodoMontoImp2)

                            nTotales.AppendChild(nodoImptoReten2)
                        End If
                    End If


                End If
            End If
        Catch ex As Exception
            ' Any failure in this block is written to the console and passed on, so CompletarXmlPE
            ' returns False instead of issuing the document without its ImptoReten nodes.
            Console.WriteLine(String.Concat("Error al agregar nodo ImptoReten: ", ex.Message))
            Throw
        End Try
        ' ============================================================

        Sqlcn.Close()

        ' The Documento lines are selected again after the price rewrite, and their MontoItem
        ' texts are summed through implicit string-to-Double conversion. The first line takes
        ' Texto when it is non-empty, quantity 1 and the sum as price and amount; all other lines
        ' are removed. Example: 1000, 2500 and 500 collapse into one line with QtyItem 1, PrcItem
        ' 4000 and MontoItem 4000. Export lines and the ImptoReten amounts are not touched.
        If GlosaRef = True Then
            xDetalles = xmldte.SelectNodes("/DTE/Documento/Detalle")
            For Each xDetalle As Xml.XmlNode In xDetalles
                montoTotal += xDetalle.SelectSingleNode("MontoItem").InnerText
            Next

            '=======Lleva datos al primer nodo y elimina los demas ====
            Dim esPrimera As Boolean = True

            For Each xDetalle As Xml.XmlNode In xDetalles
                If esPrimera = True Then
                    If Texto <> "" Then
                        xDetalle.SelectSingleNode("DscItem").InnerText = Texto
                    End If
                    xDetalle.SelectSingleNode("QtyItem").InnerText = "1"
                    xDetalle.SelectSingleNode("PrcItem").InnerText = montoTotal
                    xDetalle.SelectSingleNode("MontoItem").InnerText = montoTotal
                    esPrimera = False
                End If

            Next
            ' Every later Detalle is removed from Documento.
            i = 0
            For Each xDetalle As Xml.XmlNode In xDetalles
                If i > 0 Then
                    xDetalle.ParentNode.RemoveChild(xDetalle)
                End If
                i = i + 1
            Next

            Return xmldte

        Else
            Return xmldte

        End If


    End Function
    ''' <summary>
    ''' True means AgregarReferencia ran to the end; its return value is ignored because it edits
    ''' this same document. Any exception gives False, and because the edits happen in place, the
    ''' document may by then hold some changes, such as header fields without the Adicional block.
    ''' </summary>
    Public Function CompletarXmlPE(ByRef XMLDOCUMENTO As XmlDocument) As Boolean _
        Implements ILanreVan.IServicesPE.CompletarXmlPE
        Try
            AgregarReferencia(XMLDOCUMENTO)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads the FE_AgrDetalle switch for the company; it is True only when texto equals "S" in any
    ''' case, and a missing row, other text or any error gives False, with the reader and OBD closed
    ''' on both paths.
    ''' </summary>
    Public Function IsAgrupaDetalle() As Boolean Implements ILanreVan.IServicesPE.IsAgrupaDetalle
        Dim Dr As SqlClient.SqlDataReader = Nothing

        Try
            OBD.Open(StringSqlConnection)
            OBD.ClearParameter()
            OBD.tSql = "select texto from gen_tabcod where empresa=@Empresa and tipo='config.fe' and codigo='FE_AgrDetalle'"
            OBD.AddParameter("@Empresa", TEmpresa)
            Dr = OBD.ExecuteSql
            Dim bReturn As Boolean = If(Dr.Read, Dr("texto").ToString.ToUpper = "S", False)
            Dr.Close()
            OBD.Close()
            Return bReturn
        Catch ex As Exception
            If Not IsNothing(Dr) Then Dr.Close()
            If Not IsNothing(OBD) Then OBD.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as IsAgrupaDetalle, for the FE_NoAgrSerieLote code.
    ''' </summary>
    Public Function IsNoAgrupaSerieLote() As Boolean Implements ILanreVan.IServicesPE.IsNoAgrupaSerieLote
        Dim Dr As SqlClient.SqlDataReader = Nothing
        Try


            OBD.Open(StringSqlConnection)
            OBD.ClearParameter()
            OBD.tSql = "select texto from gen_tabcod where empresa=@Empresa and tipo='config.fe' and codigo='FE_NoAgrSerieLote'"
            OBD.AddParameter("@Empresa", TEmpresa)
            Dr = OBD.ExecuteSql
            Dim bReturn As Boolean = If(Dr.Read, Dr("texto").ToString.ToUpper = "S", False)
            Dr.Close()
            OBD.Close()
            Return bReturn
        Catch ex As Exception
            If Not IsNothing(Dr) Then Dr.Close()
            If Not IsNothing(OBD) Then OBD.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as IsAgrupaDetalle, for the DTE_CambiaProdxDesc code.
    ''' </summary>
    Public Function IsProdCodxDesc() As Boolean Implements ILanreVan.IServicesPE.IsProdCodxDesc
        Dim Dr As SqlClient.SqlDataReader = Nothing
        Try


            OBD.Open(StringSqlConnection)
            OBD.ClearParameter()
            OBD.tSql = "select texto from gen_tabcod where empresa=@Empresa and tipo='config.fe' and codigo='DTE_CambiaProdxDesc'"
            OBD.AddParameter("@Empresa", TEmpresa)
            Dr = OBD.ExecuteSql
            Dim bReturn As Boolean = If(Dr.Read, Dr("texto").ToString.ToUpper = "S", False)
            Dr.Close()
            OBD.Close()
            Return bReturn
        Catch ex As Exception
            If Not IsNothing(Dr) Then Dr.Close()
            If Not IsNothing(OBD) Then OBD.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True only when texto for FE.EMISORFE equals "ACEPTA" in any case; no row or any error gives
    ''' False.
    ''' </summary>
    Public Function IsEmisorAcepta() As Boolean Implements ILanreVan.IServicesPE.IsEmisorAcepta
        Dim Dr As SqlClient.SqlDataReader = Nothing
        Try
            OBD.Open(StringSqlConnection)
            OBD.ClearParameter()
            OBD.tSql = "SELECT texto FROM gen_tabcod WHERE empresa=@Empresa AND tipo='CONFIG.FE' AND codigo='FE.EMISORFE'"
            OBD.AddParameter("@Empresa", TEmpresa)
            Dr = OBD.ExecuteSql
            Dim bReturn As Boolean = If(Dr.Read, Dr("texto").ToString.ToUpper = "ACEPTA", False)
            Dr.Close()
            OBD.Close()
            Return bReturn
        Catch ex As Exception
            If Not IsNothing(Dr) Then Dr.Close()
            If Not IsNothing(OBD) Then OBD.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same test as IsEmisorAcepta, for the FE.EMISORFEBOLETA code.
    ''' </summary>
    Public Function IsEmisorAceptaBoleta() As Boolean Implements ILanreVan.IServicesPE.IsEmisorAceptaBoleta
        Dim Dr As SqlClient.SqlDataReader = Nothing
        Try
            OBD.Open(StringSqlConnection)
            OBD.ClearParameter()
            OBD.tSql = "SELECT texto FROM gen_tabcod WHERE empresa=@Empresa AND tipo='CONFIG.FE' AND codigo='FE.EMISORFEBOLETA'"
            OBD.AddParameter("@Empresa", TEmpresa)
            Dr = OBD.ExecuteSql
            Dim bReturn As Boolean = If(Dr.Read, Dr("texto").ToString.ToUpper = "ACEPTA", False)
            Dr.Close()
            OBD.Close()
            Return bReturn
        Catch ex As Exception
            If Not IsNothing(Dr) Then Dr.Close()
            If Not IsNothing(OBD) Then OBD.Close()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes one value into one node: it comes from the first column of Sqlt when Sqlt is given,
    ''' otherwise from the value argument. Returns True when nothing is written or the written text
    ''' is empty, and False when a non-empty value lands in the node. Cabecera is accepted but not
    ''' read.
    ''' </summary>
    Public Function LetValueRef(ByVal xmldte As XmlDocument, ByVal NodeERP As XmlNode, ByVal Sqlt As String, ByVal KeyXml As String, Optional ByVal value As String = "", _
                                Optional ByVal iteracion As Integer = 1, Optional ByVal Cabecera As String = "/Detalle") As Boolean
        Try
            ' Obtiene Valor
            If (Len(Sqlt) > 0) Then
                Dim Dr As SqlClient.SqlDataReader
                Dim strSQL As New System.Text.StringBuilder
                Dim OBD As New SQL
                OBD.Open(StringSqlConnection)
                OBD.ClearParameter()
                strSQL.Remove(0, strSQL.Length)
                strSQL.Append(Sqlt)
                OBD.tSql = strSQL.ToString
                OBD.AddParameter("@empresa", TEmpresa)
                OBD.AddParameter("@tipo", TTipodocto)
                OBD.AddParameter("@Corr", ICorrelativo)
                Dr = OBD.ExecuteSql
                ' With no row, or a first column that is blank after Trim, it returns True and
                ' leaves the XML untouched.
                If Dr.Read Then
                    value = Funciones.Sql2Vb(Dr(0), VariantType.String)
                    Dr.Close()
                    If Trim(value) = "" Then
                        OBD.Close()
                        Return True
                    End If
                    LetValueRef = False
                Else
                    OBD.Close()
                    Return True
                End If
                OBD.Close()
            End If
            Dim xElement As XmlElement
            ' On the first iteration KeyXml is an absolute path in xmldte; otherwise its first 26
            ' characters are cut and the rest is looked up from NodeERP, so
            ' "/DTE/Exportaciones/Detalle/QtyItem" is searched as "/QtyItem".
            If iteracion = 1 Then
                xElement = xmldte.SelectSingleNode(KeyXml)
            Else
                xElement = NodeERP.SelectSingleNode(Microsoft.VisualBasic.Right(KeyXml, Len(KeyXml) - 26))
            End If
            ' When no element matches, the result stays as assigned so far, which is False either
            ' way.
            If Not xElement Is Nothing Then
                xElement.InnerText = Funciones.Sql2Vb(value, VariantType.String)
                If xElement.InnerText = "" Then
                    LetValueRef = True
                Else
                    LetValueRef = False
                End If
            End If

        Catch ex As Exception
            ' Errors are shown in a message box and not rethrown, so the caller gets whatever
            ' result was assigned so far, False by default.
            System.Windows.Forms.MessageBox.Show(ex.Message)
        End Try
    End Function

End Class
