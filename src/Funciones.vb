' Collects shared helpers for one program: converting values to and from SQL text, building padded
' document numbers, sending mail with attachments, reading XML nodes, escaping characters for XML
' and filling out XML documents from a template, and recalculating tax totals stored in external
' document tables. The only mutable shared state is _ARRECaractEspeciales: CargarCaracEspeciales
' must run first, and StrCaracEspeciales and StrCambiarCaracEspeciales read it and do nothing
' while it is Nothing. ActualizaDoctosSAP and ActualizaDoctosSAPTODO select documents, then call
' the private UpdateDoctoSAP_1, UpdateDoctoSAP_1TODO or UpdateDoctoSAP_2 for each row, and each of
' these opens its own SQL connection. Any database, table or column name pasted into SQL text
' passes through CitarIdentificador. Many helpers catch errors, show the message and return
' Nothing.
Imports System.Text
Imports System.Xml
Imports System.Web.Mail
Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows.Forms
Public Class Funciones    
    ''' <summary>
    ''' An item for list controls that pairs a numeric key with the text shown. The key travels with
    ''' the item while only the name is displayed.
    ''' </summary>
    Public Class LlenadorCombos
        Private _Id As Integer
        Private _Nombre As String
        Public Sub New(ByVal IId As Int32, ByVal TNombre As String)
            _Id = IId
            _Nombre = TNombre
        End Sub

        ''' <summary>
        ''' Windows Forms list controls show an item's ToString when no DisplayMember is set. That
        ''' is why the name appears and the Id does not.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _Nombre
        End Function

        ''' <summary>
        ''' Typed Object but stored in an Integer field, so the setter converts late-bound. "12"
        ''' becomes 12, Nothing becomes 0, and non-numeric text raises InvalidCastException.
        ''' </summary>
        Public Property Id() As Object
            Get
                Return _Id
            End Get
            Set(ByVal value As Object)
                _Id = value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores any value as its String form. The getter hands the String back boxed
        ''' as Object.
        ''' </summary>
        Public Property Nombre() As Object
            Get
                Return _Nombre
            End Get
            Set(ByVal value As Object)
                _Nombre = value
            End Set
        End Property
    End Class
#Region "Variables"
    ''' <summary>
    ''' Shared table of character replacements, filled only by CargarCaracEspeciales. Row 0 holds a
    ''' code whose characters after the first form a decimal character code, and row 1 holds the
    ''' replacement text. Each column is one entry. The table is Nothing until the first load and
    ''' has zero columns after a load that finds no rows.
    ''' </summary>
    Public Shared _ARRECaractEspeciales As String(,)
    ''' <summary>
    ''' Starts at 0. Within this class it is read only through Precicion, but as a public shared
    ''' field any code can assign it.
    ''' </summary>
    Public Shared _Precision As Integer = 0
#End Region

    Public Shared ReadOnly Property Precicion() As Integer
        Get
            Return _Precision
        End Get
    End Property

#Region "Funcion VB2Sql - SQL2Vb"
    ''' <summary>
    ''' Turns a value into text for pasting into a SQL statement. VbType 0 means the type is
    ''' detected from the value, and any other VbType forces that branch. Passing VariantType.Empty
    ''' explicitly is the same as passing 0, because the enum value is 0.
    ''' </summary>
    Public Shared Function Vb2Sql(ByVal VbValue As Object, Optional ByVal VbType As Integer = 0) As String
        Try

            ' Detection folds related types together: Byte takes the Integer branch, and Single,
            ' Currency and Decimal take the Double branch, so all of them leave with a period as
            ' decimal separator.
            If VbType = 0 Then
                Select Case VarType(VbValue)
                    Case VariantType.Empty
                        VbType = VariantType.String
                    Case VariantType.Byte
                        VbType = VariantType.Integer
                    Case VariantType.Single, VariantType.Currency, VariantType.Decimal
                        VbType = VariantType.Double
                    Case Else
                        VbType = VarType(VbValue)
                End Select
            End If

            Select Case VbType
                Case VariantType.String
                    ' Doubles every single quote so the text can sit inside a quoted SQL literal,
                    ' for example "it's" becomes "it''s". Start 1 and count -1 mean that every
                    ' occurrence is replaced, using a binary comparison.
                    Return Replace(VbValue, "'", "''", 1, -1, CompareMethod.Binary)

                Case VariantType.Double
                    ' Format without a style uses the current culture, so 1234.5 may come out as
                    ' "1234,5". The comma is then turned into a period so SQL reads "1234.5"
                    ' whatever the culture.
                    Return Replace(Format(VbValue), ",", ".")

                Case VariantType.Integer, VariantType.Long
                    Return Format(VbValue)
                Case VariantType.Date
                    ' DateTime's default value converts to OLE Automation date 0, so an unset Date
                    ' gives an empty string instead of a formatted date.
                    If CDate(VbValue).ToOADate = 0 Then
                        Return ""
                    Else
                        ' The backslash makes the slash literal, so the separator is "/" even
                        ' where the culture uses another date separator. The order is two-digit
                        ' day, two-digit month, four-digit year.
                        Return Format(VbValue, "dd\/MM\/yyyy")
                    End If
                Case VariantType.Boolean
                    ' Booleans are stored as "S" or "N". Sql2Vb reads "S" back as True.
                    Return IIf(VbValue, "S", "N")
                Case Else
                    ' Any other type comes back as the value itself, converted to String by the
                    ' function's return type.
                    Return VbValue
            End Select
        Catch ex As Exception

            ' On any exception the message is shown in a box and the function returns Nothing.
            ' Concatenating that Nothing with & yields empty text.
            MessageBox.Show(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Reverse of Vb2Sql for a value read from a data reader. VbType must be given and is never
    ''' detected. A database null shows up as VariantType.Null, and each branch gives that null a
    ''' neutral value before returning.
    ''' </summary>
    Public Shared Function Sql2Vb(ByVal SqlValue As Object, ByVal VbType As Integer) As Object
        Try
            Select Case VbType
                Case VariantType.String
                    ' Null becomes "". A non-null value is returned as it came and is not
                    ' converted to String.
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = ""
                    End If
                    Return SqlValue
                Case VariantType.Double
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = 0
                    End If
                    ' A Decimal is turned into text with any comma changed to a period, because
                    ' Val parses only a period. 12.5 under a comma culture goes "12,5", then
                    ' "12.5", then 12.5.
                    If VarType(SqlValue) = VariantType.Decimal Then
                        SqlValue = Replace(SqlValue, ",", ".")
                    End If
                    ' Val returns a Double and stops at the first character it cannot parse, so
                    ' "12abc" gives 12 and non-numeric text gives 0.
                    Return Val(SqlValue)
                Case VariantType.Integer, VariantType.Long
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = 0
                    End If
                    If VarType(SqlValue) = VariantType.Decimal Then
                        SqlValue = Replace(SqlValue, ",", ".")
                    End If
                    ' CLng rounds half to even, so 2.5 gives 2 and 3.5 gives 4.
                    Return CLng(Val(SqlValue))
                Case VariantType.Date
                    If VarType(SqlValue) = VariantType.Null Then
                        ' A null date comes back as the String "01-01-1900", not as a Date.
                        ' Callers must accept either type.
                        SqlValue = "01-01-1900"
                    End If

                    ' The date 1900-01-01 read from the database is turned into the same String,
                    ' so the caller gets one value for null and for that date.
                    If SqlValue = DateSerial(1900, 1, 1) Then
                        SqlValue = "01-01-1900"
                    End If
                    Return SqlValue
                Case VariantType.Boolean
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = ""
                    End If

                    ' True only when the value equals "S". Null, "N" and any other text give
                    ' False.
                    Return SqlValue = "S"
                Case Else
                    If VarType(SqlValue) = VariantType.Null Then
                        SqlValue = ""
                    End If
                    Return SqlValue
            End Select
        Catch ex As Exception
            ' Errors show a message box and return Nothing.
            MessageBox.Show(ex.Message)
        End Try
    End Function

#End Region

#Region "Funcion Repeat"
    ''' <summary>
    ''' Concatenates nro copies of text, so repeat("0", 3) gives "000". A count of 0 or less skips
    ''' the loop and returns "".
    ''' </summary>
    Public Shared Function repeat(ByVal text As String, ByVal nro As Long) As String
        Try
            Dim k As Long
            Dim s As String = ""
            For k = 0 To nro - 1
                s = s + text
            Next
            Return s
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Function

#End Region

#Region "Funcion que entrega el numero correlativo del documento"
    ''' <summary>
    ''' Builds a document number from the series and number widths stored for the document type and
    ''' company. ors is passed ByVal, so assigning the new reader here leaves the caller's variable
    ''' as it was, and this method closes the reader it opens. With no matching row, reading the
    ''' columns throws, which lands in the Catch and returns Nothing.
    ''' </summary>
    Public Shared Function obtenerNumero(ByVal OBD2 As SQL, ByVal ors As SqlDataReader, ByVal tipodocto As String, ByVal correlativo As Long, ByVal _Empresa As String) As String        
        Dim SQL As New System.Text.StringBuilder
        Try
            SQL.Remove(0, SQL.Length)
            OBD2.ClearParameter()
            SQL.Append("select largoserie,largonumero ")
            SQL.Append(" from tipodocumento ")
            SQL.Append(" where tipodocto=@tipodocto and empresa=@empresa ")

            OBD2.tSql = SQL.ToString
            OBD2.AddParameter("@Empresa", _Empresa)
            OBD2.AddParameter("@tipodocto", tipodocto)
            ors = OBD2.ExecuteSql
            ors.Read()

            Dim largoserie As Long = ors("largoserie")
            Dim largonumero As Long = ors("largonumero")

            ' With largoserie 2, largonumero 6 and correlativo 42, the result is "XX" & "0000" &
            ' "42" = "XX000042". When correlativo has more digits than largonumero, repeat gets a
            ' negative count and adds no zeros, so the number is never cut: width 2 with 12345
            ' gives "XX12345".
            Dim numero As String = repeat("X", largoserie) + repeat("0", largonumero - Len(Trim(correlativo))) & correlativo

            ors.Close()


            Return numero

        Catch ex As Exception
            ' If the failure comes before ExecuteSql returns, ors still refers to the reader the
            ' caller passed in, and that reader is the one closed. The function then returns
            ' Nothing after the message box.
            If Not IsNothing(ors) Then ors.Close()
            MessageBox.Show(ex.Message)
        End Try

    End Function
#End Region

#Region "Funcion que envia correo"

    ''' <summary>
    ''' Sends a plain-text message through System.Web.Mail with attachments chosen by TipoEnvio. It
    ''' returns True after Send completes. On any exception it writes the message to the console and
    ''' returns the Boolean default, False, without showing anything to the user.
    ''' </summary>
    Public Shared Function SendEmail(ByVal TTo As String, ByVal TFrom As String, ByVal TBody As String, ByVal TSubject As String, ByVal TPathAttach As String, ByVal TPathAttachPdf As String, ByVal TipoEnvio As String, ByVal TSMTP As String, ByVal TUsuarioAutent As String, ByVal TPwdAutent As String) As Boolean
        Dim UnMailMessage As New MailMessage

        Try
                                                
            UnMailMessage.To = TTo
            UnMailMessage.From = TFrom
            UnMailMessage.Body = TBody
            UnMailMessage.Subject = TSubject
            UnMailMessage.BodyFormat = MailFormat.Text

            UnMailMessage.Attachments.Clear()

            ' Matched exactly against "XML - PDF", "XML" and "PDF". Any other value, including a
            ' different case, attaches only TPathAttach, like "XML".
            Select Case TipoEnvio

                Case "XML - PDF"

                    Dim UnAdjunto As New MailAttachment(TPathAttach)
                    UnMailMessage.Attachments.Add(UnAdjunto)

                    Dim UnAdjunto2 As New MailAttachment(TPathAttachPdf)
                    UnMailMessage.Attachments.Add(UnAdjunto2)


                Case "XML"
                    Dim UnAdjunto As New MailAttachment(TPathAttach)
                    UnMailMessage.Attachments.Add(UnAdjunto)

                Case "PDF"
                    Dim UnAdjunto As New MailAttachment(TPathAttachPdf)
                    UnMailMessage.Attachments.Add(UnAdjunto)

                Case Else
                    Dim UnAdjunto As New MailAttachment(TPathAttach)
                    UnMailMessage.Attachments.Add(UnAdjunto)
            End Select


            ' Authentication is requested only when a user name is given. The three message fields
            ' turn authentication on and carry the user name and password. With an empty user the
            ' message goes out without credentials.
            If TUsuarioAutent <> "" Then
                UnMailMessage.Fields.Add("http://schemas.microsoft.com/cdo/configuration/smtpauthenticate", "1")
                UnMailMessage.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendusername", TUsuarioAutent)
                UnMailMessage.Fields.Add("http://schemas.microsoft.com/cdo/configuration/sendpassword", TPwdAutent)
            End If


            ' SmtpMail.SmtpServer is a shared setting, so this assignment also changes the server
            ' used by any later SmtpMail.Send in the process until something sets it again.
            SmtpMail.SmtpServer = TSMTP
            SmtpMail.Send(UnMailMessage)
            Return True

        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try

    End Function

#End Region

#Region "BuscarValorNodo"
    ''' <summary>
    ''' Returns the InnerText of the first node matching the XPath, which includes all descendant
    ''' text. A namespace manager is built only when StrUri is non-empty, so a prefixed path given
    ''' without a URI raises an XPathException. No node found gives Nothing, and reading InnerText
    ''' then throws NullReferenceException, which reaches the caller.
    ''' </summary>
    Public Shared Function BuscarValorNodo(ByVal XAux As XmlDocument, _
                                           ByVal StrPath As String, _
                                           Optional ByVal StrPrefix As String = "", _
                                           Optional ByVal StrUri As String = "") As String
        If StrUri.Length > 0 Then
            Dim RootNamespaceManager As New XmlNamespaceManager(XAux.NameTable)
            RootNamespaceManager.AddNamespace(StrPrefix, StrUri)
            ' The prefix registered here is only an alias for the XPath. It does not need to match
            ' the prefix in the document, only the URI must match. For example StrPrefix "d" with
            ' path "d:Root/d:Item".
            Return XAux.SelectSingleNode(StrPath, RootNamespaceManager).InnerText
        Else
            Return XAux.SelectSingleNode(StrPath).InnerText
        End If

    End Function
#End Region

#Region "BuscarAtributoNodo"
    ''' <summary>
    ''' Like BuscarValorNodo, but returns the value of the attribute at zero-based position
    ''' IAtributo on the matched element. Namespace declarations count as attributes in the
    ''' collection, so they shift the positions. A missing node throws NullReferenceException.
    ''' </summary>
    Public Shared Function BuscarAtributoNodo(ByVal XAux As XmlDocument, _
                                             ByVal StrPath As String, _
                                             ByVal IAtributo As Integer, _
                                             Optional ByVal StrPrefix As String = "", _
                                             Optional ByVal StrUri As String = "") As String
        If StrUri.Length > 0 Then
            Dim RootNamespaceManager As New XmlNamespaceManager(XAux.NameTable)
            RootNamespaceManager.AddNamespace(StrPrefix, StrUri)
            Return XAux.SelectSingleNode(StrPath, RootNamespaceManager).Attributes(IAtributo).Value
        Else
            Return XAux.SelectSingleNode(StrPath).Attributes(IAtributo).Value
        End If

    End Function
#End Region

#Region "Funcion Formatea Fecha"
    ''' <summary>
    ''' Expects three parts separated by '-' and returns them reversed with '/', so "aaaa-mm-dd"
    ''' becomes "dd/mm/aaaa". Fewer than three parts raise IndexOutOfRangeException, parts after the
    ''' third are ignored, and no part is checked.
    ''' </summary>
    Public Shared Function FormatoFecha(ByVal tFecha As String) As String        
        Dim ArrValores As String()
        Dim SalidaValor As New StringBuilder
        ArrValores = tFecha.Split("-")
        SalidaValor.Append(ArrValores(2))
        SalidaValor.Append("/")
        SalidaValor.Append(ArrValores(1))
        SalidaValor.Append("/")
        SalidaValor.Append(ArrValores(0))
        Return SalidaValor.ToString
    End Function

    Public Shared Function FormatoFecha(ByVal dFecha As DateTime) As String
        ' Invariant culture fixes the digits and the '-' separator, so the text overload always
        ' receives three parts. The result is day/month/year.
        Return FormatoFecha(dFecha.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
    End Function
#End Region

#Region "Funcion Valida si el texto posee caracteres especiales"
    ''' <summary>
    ''' Replaces the characters listed in the shared table with their replacement texts, escapes
    ''' '&amp;' for XML, and can shorten the result to Largo characters without leaving a broken
    ''' escape. Largo 0, the default, means no limit.
    ''' </summary>
    Public Shared Function StrCaracEspeciales(ByVal Str As String, Optional ByVal Largo As Integer = 0) As String
        Dim SCADENA1 As String
        Dim SCADENA2 As String
        Dim INT_LARGO_CADENA As Integer = 5
        Dim ARREGLO1() As String
        Dim ISect1 As Integer
        Dim ISect2 As Integer
        Dim ICorte1 As Integer
        Dim ICont As Integer
        Dim ICorte As Integer
        Dim StrCad As String
        Dim ICont1 As Integer

        ' Nothing and "" come back as they are, before any split or lookup.
        If IsNothing(Str) Then
            Return Str
        End If
        If Str = "" Then
            Return Str
        End If

        ' The input is split at each '&', and every piece except the last keeps a trailing "&amp;"
        ' marker in place of the '&'. For example, "A&B&C" becomes "A&amp;", "B&amp;" and "C".
        ' Text without '&' is one piece.
        ICorte = 0
        SCADENA1 = Str
        ICorte = SCADENA1.IndexOf("&")
        ICont = 0
        If ICorte = -1 Then
            ReDim Preserve ARREGLO1(0)
            ARREGLO1(0) = SCADENA1
        Else
            Do While ICorte <> -1
                ReDim Preserve ARREGLO1(ICont)
                ARREGLO1(ICont) = Left(SCADENA1, ICorte) & "&amp;"
                SCADENA1 = SCADENA1.Substring(ICorte + 1, SCADENA1.Length - ICorte - 1)
                ICorte = SCADENA1.IndexOf("&")
                If ICorte = -1 Then
                    ReDim Preserve ARREGLO1(ICont + 1)
                    ARREGLO1(ICont + 1) = SCADENA1
                End If
                ICont = ICont + 1
            Loop
        End If

        ' With no table loaded, the original text is returned with no escaping at all, including
        ' its '&'. After a load that found no rows the table is not Nothing, so the code goes on,
        ' and '&' is still escaped when the pieces are joined again.
        If IsNothing(_ARRECaractEspeciales) Then
            Return Str
        End If

        Dim ITam As Integer = 0
        Dim BAmp As Boolean = False
        ' Entries are the outer loop and pieces the inner one, so each entry is applied to every
        ' piece before the next entry runs. A later entry therefore also rewrites characters
        ' brought in by an earlier entry's replacement text, and the order of the table matters.
        For ICont = 0 To UBound(_ARRECaractEspeciales, 2)

            For ITam = 0 To UBound(ARREGLO1)
                BAmp = False
                ' The marker is taken off before replacing, so no table entry can alter the
                ' characters of the "&amp;" marker itself.
                If Right(ARREGLO1(ITam), INT_LARGO_CADENA) = "&amp;" Then
                    BAmp = True
                    SCADENA2 = Left(ARREGLO1(ITam), ARREGLO1(ITam).Length - INT_LARGO_CADENA)
                Else
                    SCADENA2 = ARREGLO1(ITam)
                End If


                ' The character is taken from the code after its first character: a code "x65"
                ' gives CInt("65") = 65 and Chr(65) = "A". A code whose remainder is not an
                ' integer makes CInt throw, and nothing here catches it.
                If SCADENA2.IndexOf(Chr(CInt(Mid(_ARRECaractEspeciales(0, ICont), 2)))) <> -1 Then

                    ' The replacement is trimmed, so spaces around it in the table are dropped. An
                    ' entry whose replacement is blank deletes the character.
                    SCADENA2 = SCADENA2.Replace(Chr(CInt(Mid(_ARRECaractEspeciales(0, ICont), 2))), Trim(_ARRECaractEspeciales(1, ICont)))

                    If BAmp = True Then
                        ARREGLO1(ITam) = SCADENA2 & "&amp;"
                    Else
                        ARREGLO1(ITam) = SCADENA2

                    End If
                End If
            Next
        Next


        ' Any '&' that came in through a replacement text is escaped once more, so a replacement
        ' "&lt;" is emitted as "&amp;lt;". The trailing marker stands for the original '&'.
        Str = ""
        ' The pieces in ARREGLO1 are rewritten in place as well as joined, because the cutting
        ' pass below measures and appends these escaped pieces, not the raw ones.
        For ITam = 0 To UBound(ARREGLO1)
            If Right(ARREGLO1(ITam), INT_LARGO_CADENA) = "&amp;" Then
                ARREGLO1(ITam) = Replace(Left(ARREGLO1(ITam), ARREGLO1(ITam).Length - INT_LARGO_CADENA), "&", "&amp;") & "&amp;"
                Str = Str & ARREGLO1(ITam)
            Else
                ARREGLO1(ITam) = Replace(ARREGLO1(ITam), "&", "&amp;")
                Str = Str & ARREGLO1(ITam)
            End If
        Next

        ICont1 = 0
        ICorte1 = 0
        ' The length is measured after escaping, so "A&B" counts as 7 characters, not 3. A Largo
        ' at or above that length returns the full text.
        If Largo >= Len(Str) Then
            Return Str
        End If

        If Largo = 0 Then
            Return Str
        End If

        Str = ""
        ' Whole pieces are appended while the running total still fits. The first piece that does
        ' not fit is handled by one of the two branches below, and the loop then ends.
        For ITam = 0 To UBound(ARREGLO1)
            ICorte1 = ARREGLO1(ITam).Length
            If ICont1 + ICorte1 <= Largo Then
                ICont1 = ICont1 + ICorte1
                Str = Str & ARREGLO1(ITam)
            Else
                ' A piece that fits once its marker is dropped is added without the marker, so an
                ' escaped '&' is dropped whole rather than cut. Example: "A&B" with Largo 3
                ' escapes to "A&amp;B" (7 characters) and comes back as "A".
                If ICont1 + ICorte1 - INT_LARGO_CADENA <= Largo And Right(ARREGLO1(ITam), INT_LARGO_CADENA) = "&amp;" Then
                    ICont1 = ICont1 + ICorte1 - INT_LARGO_CADENA
                    Str = Str & Left(ARREGLO1(ITam), ICorte1 - INT_LARGO_CADENA)
                    ' Setting ITam to the upper bound makes Next step past the end, so no later
                    ' piece is appended.
                    ITam = UBound(ARREGLO1)
                Else
                    ' The piece is cut to the room left. After &amp; is turned back into &, if the
                    ' last '&' of the cut comes after its last ';', the cut text is kept up to that
                    ' '&' and escaped again, so no escape is split.
                    StrCad = Left(ARREGLO1(ITam), Largo - ICont1)
                    StrCad = StrCad.Replace("&amp;", "&")
                    StrCad = StrCad.Replace("&AMP;", "&")
                    ' Worked cut: piece "x&amp;lt;y" with Largo 4 gives "x&am". It holds no full
                    ' "&amp;", the last '&' is at 1 with no ';', so only "x" is kept. A piece
                    ' "abcdef" with Largo 4 has no '&' and gives "abcd".
                    ISect1 = StrCad.LastIndexOf("&")
                    ISect2 = StrCad.LastIndexOf(";")
                    If ISect1 > ISect2 Then
                        ' Every '&' kept in front of the cut point is escaped again, since the
                        ' earlier Replace had turned "&amp;" back into '&'.
                        Str = Str & Left(StrCad, ISect1).Replace("&", "&amp;")
                    Else
                        Str = Str & StrCad
                    End If
                    ITam = UBound(ARREGLO1)
                End If
            End If
        Next
        Return Str


    End Function

#End Region

#Region "Valida conexion con SA1"

    ''' <summary>
    ''' Returns the upper-cased text stored for code "BD_SAPB1" in the company's CONFIG.EMPRESA
    ''' rows, or "" when there is none. In LIKE, '_' is a one-character wildcard, so the filter
    ''' admits any code ending in "SAPB1". The exact code is checked in the loop, and the first
    ''' match wins.
    ''' </summary>
    Public Shared Function ValidaConexionConSAP(ByVal strconexion As String, ByVal _Empresa As String) As String

        Dim SQL As New Text.StringBuilder
        Dim NewDtr As SqlClient.SqlDataReader
        Dim BaseSAPB1 As String = ""

        Dim OSQL As New SQL
        SQL.Remove(0, SQL.Length)
        OSQL.Open(strconexion)
        OSQL.ClearParameter()
        SQL.Append("SELECT codigo, texto ")
        SQL.Append(" FROM gen_tabcod ")
        SQL.Append(" WHERE empresa=@Empresa AND tipo='CONFIG.EMPRESA' AND codigo LIKE '%_SAPB1' ")
        OSQL.tSql = SQL.ToString
        OSQL.AddParameter("@Empresa", _Empresa)
        NewDtr = OSQL.ExecuteSql

        Do While NewDtr.Read()
            If Sql2Vb(NewDtr(0), VariantType.String) = "BD_SAPB1" Then
                ' Sql2Vb turns a null text into "", so a null entry gives "".
                BaseSAPB1 = UCase(Sql2Vb(NewDtr(1), VariantType.String))
                Exit Do
            End If
        Loop

        NewDtr.Close()
        OSQL.Close()

        Return BaseSAPB1

    End Function
#End Region

#Region "Carga Caracteres Especiales Conexion"
    ''' <summary>
    ''' Reloads the shared replacement table for one company and must run before StrCaracEspeciales
    ''' or StrCambiarCaracEspeciales. Rows come ordered by codigo, and that order is the order in
    ''' which those functions apply the entries.
    ''' </summary>
    Public Shared Sub CargarCaracEspeciales(ByVal strconeccion As String, ByVal _Empresa As String)

        Dim SQL As New Text.StringBuilder
        Dim ors As SqlClient.SqlDataReader
        Dim BCiclocargas As Boolean
        Dim ICont As Integer

        Dim OSQL As New SQL
        ' The table is reset before the query, so earlier entries never survive a reload. With no
        ' rows it has no columns and is not Nothing.
        ReDim _ARRECaractEspeciales(2, -1)

        SQL.Remove(0, SQL.Length)
        OSQL.Open(strconeccion)
        OSQL.ClearParameter()

        SQL.Append(" select texto,texto1 ")
        SQL.Append(" from gen_tabcod ")
        SQL.Append(" where empresa=@empresa  and tipo='FACELEC_CESPECIALES' order by codigo")

        OSQL.tSql = SQL.ToString
        OSQL.AddParameter("@Empresa", _Empresa)

        ors = OSQL.ExecuteSql()
        ' No rows: the empty table set above stays, and the reader and connection are closed
        ' before leaving.
        If Not ors.Read() Then
            ors.Close()
            OSQL.Close()
            Exit Sub
        End If
        BCiclocargas = True
        ICont = 0
        ' The first row was already read by the check above, so each pass stores the current row
        ' and then reads the next. Only the last dimension of an array can grow with ReDim
        ' Preserve, which is why each entry is a column.
        Do While BCiclocargas = True
            ReDim Preserve _ARRECaractEspeciales(2, ICont)
            ' A null texto or texto1 cannot be stored in a String element and raises
            ' InvalidCastException. There is no handler, so the table stays partly filled.
            _ARRECaractEspeciales(0, ICont) = ors("texto")
            _ARRECaractEspeciales(1, ICont) = ors("texto1")
            If ors.Read() = False Then
                BCiclocargas = False
            End If
            ICont = ICont + 1
        Loop
        ors.Close()
        OSQL.Close()

    End Sub
#End Region

#Region "Funcion que transforma Caracteres Especiales"
    ''' <summary>
    ''' Reverses StrCaracEspeciales: replacement texts from the table are turned back into their
    ''' characters, then '&amp;' is escaped once. When no table has been loaded, the text is
    ''' returned unchanged without any unescaping.
    ''' </summary>
    Public Shared Function StrCambiarCaracEspeciales(ByVal Str As String, Optional ByVal impresion As Boolean = False) As String

        Dim ITam As Integer
        Dim ICont As Integer = 0        

        If IsNothing(_ARRECaractEspeciales) Then
            Return Str
        End If

        ' Each replacement runs twice so that two levels of escaping collapse: "&amp;amp;" becomes
        ' "&amp;" and then "&". Upper-case "&AMP;" is handled the same way.
        Str = Replace(Str, "&amp;", "&")

        Str = Replace(Str, "&amp;", "&")
        Str = Replace(Str, "&AMP;", "&")
        Str = Replace(Str, "&AMP;", "&")

        ' Entries are applied in table order. A blank replacement is skipped because IndexOf("")
        ' always finds a match, which would keep the loop from ending.
        For ITam = 0 To UBound(_ARRECaractEspeciales, 2)
            Dim BCiclo As Boolean = True
            ' A single Replace pass can leave a new occurrence formed by the inserted character
            ' and its neighbours, so each entry repeats until its text is gone. With entry ("x97",
            ' "ab"), "aabb" becomes "aab" and then "aa".
            Do While BCiclo = True
                If Str.IndexOf(Trim(_ARRECaractEspeciales(1, ITam))) <> -1 And Trim(_ARRECaractEspeciales(1, ITam)) <> "" Then

                    ' "&lt;" and "&gt;" stay as they are, so '<' and '>' never come back raw into
                    ' the XML text.
                    If Trim(_ARRECaractEspeciales(1, ITam)) <> "&lt;" And Trim(_ARRECaractEspeciales(1, ITam)) <> "&gt;" Then
                        ' Example: an entry with code "x65" and text "[A]" turns "a[A]b" into
                        ' "aAb".
                        Str = Str.Replace(Trim(_ARRECaractEspeciales(1, ITam)), Chr(CInt(Mid(_ARRECaractEspeciales(0, ITam), 2))))

                    Else
                        BCiclo = False
                    End If
                Else
                    BCiclo = False
                End If
            Loop
        Next

        ' Every '&' is escaped here, including the one in a kept "&lt;", so "a&lt;b" leaves as
        ' "a&amp;lt;b".
        Str = Replace(Str, "&", "&amp;")

        Return Str

    End Function

#End Region

#Region "Funcion que Agrega Nodos Faltantes al documento XML"
    ''' <summary>
    ''' Makes every DTE in xmlFinal hold at least the elements named in a template file, adding the
    ''' missing ones as empty elements. The template's child names are read per section, then each
    ''' Impresion/DTE is walked section by section, parents before children. xmlFinal is changed in
    ''' place and the same object is returned.
    ''' </summary>
    Public Shared Function StrAgregarNodosFaltantes(ByVal xmlFinal As XmlDocument, ByVal path As String, ByVal BExportacion As Boolean) As XmlDocument

        Dim newXmlNodo As New XmlDocument
        If BExportacion Then
            ' The template path is path plus "\DteExp.xml" for exports or "\Dte.xml" otherwise, so
            ' path must not end in a backslash. The root section is Exportaciones or Documento to
            ' match.
            newXmlNodo.Load(path & "\DteExp.xml")
        Else
            newXmlNodo.Load(path & "\Dte.xml")
        End If

        Dim i As Integer
        Dim nNode As XmlNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "")

        Dim arrNodoDocumento() As String
        Dim arrNodoEncabezado() As String
        Dim arrNodoIdDoc() As String
        Dim arrNodoMntPagos() As String
        Dim arrNodoEmisor() As String
        Dim arrNodoGuiaExport() As String
        Dim arrNodoReceptor() As String
        Dim arrNodoExtranjero() As String
        Dim arrNodoTotales() As String
        Dim arrNodoImptoReten() As String
        Dim arrNodoComisiones() As String
        Dim arrNodoTransporte() As String
        Dim arrNodoAduana() As String
        Dim arrNodoTipoBultos() As String
        Dim arrNodoChofer() As String
        Dim arrNodoOtraMoneda() As String
        Dim arrNodoImpRetOtrMnda() As String
        Dim arrNodoDetalle() As String
        Dim arrNodoCdgItem() As String
        Dim arrNodoSubCantidad() As String
        Dim arrNodoOtrMnda() As String
        Dim arrNodoSubDscto() As String
        Dim arrNodoSubRecargo() As String
        Dim arrNodoDscRcgGlobal() As String
        Dim arrNodoReferencia() As String

        ' Each section listed below must exist in the template with at least one child element. A
        ' missing section leaves nNode Nothing and throws NullReferenceException. A section with
        ' no children leaves its array Nothing, and UBound on it throws later. Only child names
        ' are kept, not text or attributes.
        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoDocumento(i)
            arrNodoDocumento(i) = nNode.ChildNodes(i).Name
        Next
        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoEncabezado(i)
            arrNodoEncabezado(i) = nNode.ChildNodes(i).Name
        Next
        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/IdDoc")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoIdDoc(i)
            arrNodoIdDoc(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/IdDoc/MntPagos")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoMntPagos(i)
            arrNodoMntPagos(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Emisor")        

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoEmisor(i)
            arrNodoEmisor(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Emisor/GuiaExport")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoGuiaExport(i)
            arrNodoGuiaExport(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Receptor")        

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoReceptor(i)
            arrNodoReceptor(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Receptor/Extranjero")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoExtranjero(i)
            arrNodoExtranjero(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Totales")        

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoTotales(i)
            arrNodoTotales(i) = nNode.ChildNodes(i).Name
        Next
        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Totales/ImptoReten")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoImptoReten(i)
            arrNodoImptoReten(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Totales/Comisiones")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoComisiones(i)
            arrNodoComisiones(i) = nNode.ChildNodes(i).Name
        Next
        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoTransporte(i)
            arrNodoTransporte(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte/Aduana")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoAduana(i)
            arrNodoAduana(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte/Aduana/TipoBultos")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoTipoBultos(i)
            arrNodoTipoBultos(i) = nNode.ChildNodes(i).Name
        Next
        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/Transporte/Chofer")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoChofer(i)
            arrNodoChofer(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/OtraMoneda")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoOtraMoneda(i)
            arrNodoOtraMoneda(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado/OtraMoneda/ImpRetOtrMnda")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoImpRetOtrMnda(i)
            arrNodoImpRetOtrMnda(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoDetalle(i)
            arrNodoDetalle(i) = nNode.ChildNodes(i).Name
        Next

        ' The Detalle subsections are read from the template's first Detalle only, and every
        ' Detalle line of the document is checked against these names.
        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/CdgItem")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoCdgItem(i)
            arrNodoCdgItem(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/Subcantidad")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoSubCantidad(i)
            arrNodoSubCantidad(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/OtrMnda")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoOtrMnda(i)
            arrNodoOtrMnda(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/SubDscto")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoSubDscto(i)
            arrNodoSubDscto(i) = nNode.ChildNodes(i).Name
        Next


        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle/SubRecargo")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoSubRecargo(i)
            arrNodoSubRecargo(i) = nNode.ChildNodes(i).Name
        Next

        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/DscRcgGlobal")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoDscRcgGlobal(i)
            arrNodoDscRcgGlobal(i) = nNode.ChildNodes(i).Name
        Next
        nNode = newXmlNodo.SelectSingleNode("DTE/" & IIf(BExportacion, "Exportaciones", "Documento") & "/Referencia")

        For i = 0 To nNode.ChildNodes().Count - 1
            ReDim Preserve arrNodoReferencia(i)
            arrNodoReferencia(i) = nNode.ChildNodes(i).Name
        Next
        ' One scratch document is reused for every missing element. Its node is copied into
        ' xmlFinal by ImportNode, so the scratch document can be reloaded safely on the next
        ' element.
        Dim newXmlNodo1 As New XmlDocument

        'Buscar si existen los nodos obligatorios, si no los agrego

        Dim nNodeAux As XmlNode
        Dim nNodeAgre As XmlNode
        Dim nNodosHijos As System.Xml.XmlNodeList
        Dim nNodosHijos1 As System.Xml.XmlNodeList
        Dim Objhermano As XmlNode
        

        ' Only DTE elements directly under an Impresion root are processed. With any other root
        ' nothing matches and xmlFinal comes back unchanged.
        nNodosHijos1 = xmlFinal.SelectNodes("Impresion/DTE")

        For Each xmlNodoX As XmlNode In nNodosHijos1

            Objhermano = xmlNodoX.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "")

            ' Document-level children are added first, so a missing Encabezado, Detalle,
            ' DscRcgGlobal or Referencia exists, empty, before the deeper passes look for it.
            For i = 0 To UBound(arrNodoDocumento)
                nNodeAux = Objhermano.SelectSingleNode(Trim(arrNodoDocumento(i)))

                If IsNothing(nNodeAux) Then
                    ' The element is built from its name as an empty element and appended after
                    ' the existing children, so it lands at the end of its parent and not in the
                    ' template's position. A name listed twice is added once, because the second
                    ' lookup finds the first copy.
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoDocumento(i)) & "></" & Trim(arrNodoDocumento(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoDocumento(i)))
                    nNodeAux = xmlNodoX.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "")                    
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))

                End If

            Next

            Objhermano = xmlNodoX.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")

            ' The Encabezado pass creates any missing IdDoc, Emisor, Receptor, Totales, Transporte
            ' or OtraMoneda. Each of these is a template child of Encabezado, so the subsection
            ' passes below always find their parent.
            For i = 0 To UBound(arrNodoEncabezado)
                nNodeAux = Objhermano.SelectSingleNode(Trim(arrNodoEncabezado(i)))

                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoEncabezado(i)) & "></" & Trim(arrNodoEncabezado(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoEncabezado(i)))
                    nNodeAux = xmlNodoX.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")                   
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next


            Objhermano = xmlNodoX.SelectSingleNode("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Encabezado")

            For i = 0 To UBound(arrNodoIdDoc)
                nNodeAux = Objhermano.SelectSingleNode("IdDoc/" & Trim(arrNodoIdDoc(i)))

                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoIdDoc(i)) & "></" & Trim(arrNodoIdDoc(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoIdDoc(i)))
                    nNodeAux = Objhermano.SelectSingleNode("IdDoc")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next


            ' MntPagos is a template child of IdDoc, so the IdDoc pass above has already created
            ' it when it was absent. Only the first MntPagos is completed, because lookups use
            ' SelectSingleNode.
            For i = 0 To UBound(arrNodoMntPagos)
                nNodeAux = Objhermano.SelectSingleNode("IdDoc/MntPagos/" & Trim(arrNodoMntPagos(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoMntPagos(i)) & "></" & Trim(arrNodoMntPagos(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoMntPagos(i)))
                    nNodeAux = Objhermano.SelectSingleNode("IdDoc/MntPagos")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next


            ' The same pattern repeats for each header subsection. A missing child is added to the
            ' first matching parent, and that parent is guaranteed by the pass one level up:
            ' GuiaExport under Emisor, Extranjero under Receptor, ImptoReten and Comisiones under
            ' Totales, Aduana and Chofer under Transporte, TipoBultos under Aduana, ImpRetOtrMnda
            ' under OtraMoneda.
            For i = 0 To UBound(arrNodoEmisor)
                nNodeAux = Objhermano.SelectSingleNode("Emisor/" & Trim(arrNodoEmisor(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoEmisor(i)) & "></" & Trim(arrNodoEmisor(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoEmisor(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Emisor")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoGuiaExport)
                nNodeAux = Objhermano.SelectSingleNode("Emisor/GuiaExport/" & Trim(arrNodoGuiaExport(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoGuiaExport(i)) & "></" & Trim(arrNodoGuiaExport(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoGuiaExport(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Emisor/GuiaExport")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoReceptor)
                nNodeAux = Objhermano.SelectSingleNode("Receptor/" & Trim(arrNodoReceptor(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoReceptor(i)) & "></" & Trim(arrNodoReceptor(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoReceptor(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Receptor")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoExtranjero)                
                nNodeAux = Objhermano.SelectSingleNode("Receptor/Extranjero/" & Trim(arrNodoExtranjero(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoExtranjero(i)) & "></" & Trim(arrNodoExtranjero(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoExtranjero(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Receptor/Extranjero")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoTotales)                
                nNodeAux = Objhermano.SelectSingleNode("Totales/" & Trim(arrNodoTotales(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoTotales(i)) & "></" & Trim(arrNodoTotales(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoTotales(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Totales")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoImptoReten)
                nNodeAux = Objhermano.SelectSingleNode("Totales/ImptoReten/" & Trim(arrNodoImptoReten(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoImptoReten(i)) & "></" & Trim(arrNodoImptoReten(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoImptoReten(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Totales/ImptoReten")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next


            For i = 0 To UBound(arrNodoComisiones)                
                nNodeAux = Objhermano.SelectSingleNode("Totales/Comisiones/" & Trim(arrNodoComisiones(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoComisiones(i)) & "></" & Trim(arrNodoComisiones(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoComisiones(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Totales/Comisiones")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoTransporte)                
                nNodeAux = Objhermano.SelectSingleNode("Transporte/" & Trim(arrNodoTransporte(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoTransporte(i)) & "></" & Trim(arrNodoTransporte(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoTransporte(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Transporte")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoAduana)                
                nNodeAux = Objhermano.SelectSingleNode("Transporte/Aduana/" & Trim(arrNodoAduana(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoAduana(i)) & "></" & Trim(arrNodoAduana(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoAduana(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Transporte/Aduana")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoTipoBultos)                
                nNodeAux = Objhermano.SelectSingleNode("Transporte/Aduana/TipoBultos/" & Trim(arrNodoTipoBultos(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoTipoBultos(i)) & "></" & Trim(arrNodoTipoBultos(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoTipoBultos(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Transporte/Aduana/TipoBultos")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoChofer)                
                nNodeAux = Objhermano.SelectSingleNode("Transporte/Chofer/" & Trim(arrNodoChofer(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoChofer(i)) & "></" & Trim(arrNodoChofer(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoChofer(i)))
                    nNodeAux = Objhermano.SelectSingleNode("Transporte/Chofer")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoOtraMoneda)                
                nNodeAux = Objhermano.SelectSingleNode("OtraMoneda/" & Trim(arrNodoOtraMoneda(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoOtraMoneda(i)) & "></" & Trim(arrNodoOtraMoneda(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoOtraMoneda(i)))
                    nNodeAux = Objhermano.SelectSingleNode("OtraMoneda")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            For i = 0 To UBound(arrNodoImpRetOtrMnda)                
                nNodeAux = Objhermano.SelectSingleNode("OtraMoneda/ImpRetOtrMnda/" & Trim(arrNodoImpRetOtrMnda(i)))
                                
                If IsNothing(nNodeAux) Then
                    newXmlNodo1.LoadXml("<" & Trim(arrNodoImpRetOtrMnda(i)) & "></" & Trim(arrNodoImpRetOtrMnda(i)) & ">")
                    nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoImpRetOtrMnda(i)))
                    nNodeAux = Objhermano.SelectSingleNode("OtraMoneda/ImpRetOtrMnda")
                    nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                End If

            Next

            ' Unlike the header, every Detalle line is completed. Within a line, only the first
            ' CdgItem, Subcantidad, OtrMnda, SubDscto and SubRecargo are, and the line pass
            ' creates each of these before its own pass runs.
            nNodosHijos = xmlNodoX.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Detalle")

            For Each uNodo As XmlNode In nNodosHijos


                For i = 0 To UBound(arrNodoDetalle)                    
                    nNodeAux = uNodo.SelectSingleNode(Trim(arrNodoDetalle(i)))
                                        
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoDetalle(i)) & "></" & Trim(arrNodoDetalle(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoDetalle(i)))
                        uNodo.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If
                Next

                For i = 0 To UBound(arrNodoCdgItem)                    
                    nNodeAux = uNodo.SelectSingleNode("CdgItem/" & Trim(arrNodoCdgItem(i)))
                                        
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoCdgItem(i)) & "></" & Trim(arrNodoCdgItem(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoCdgItem(i)))
                        nNodeAux = uNodo.SelectSingleNode("CdgItem")
                        nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If

                Next


                For i = 0 To UBound(arrNodoSubCantidad)
                    nNodeAux = uNodo.SelectSingleNode("Subcantidad/" & Trim(arrNodoSubCantidad(i)))
                                        
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoSubCantidad(i)) & "></" & Trim(arrNodoSubCantidad(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoSubCantidad(i)))
                        nNodeAux = uNodo.SelectSingleNode("Subcantidad")
                        nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If

                Next


                For i = 0 To UBound(arrNodoOtrMnda)
                    nNodeAux = uNodo.SelectSingleNode("OtrMnda/" & Trim(arrNodoOtrMnda(i)))
                                        
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoOtrMnda(i)) & "></" & Trim(arrNodoOtrMnda(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoOtrMnda(i)))
                        nNodeAux = uNodo.SelectSingleNode("OtrMnda")
                        nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If

                Next

                For i = 0 To UBound(arrNodoSubDscto)                    
                    nNodeAux = uNodo.SelectSingleNode("SubDscto/" & Trim(arrNodoSubDscto(i)))
                                        
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoSubDscto(i)) & "></" & Trim(arrNodoSubDscto(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoSubDscto(i)))
                        nNodeAux = uNodo.SelectSingleNode("SubDscto")
                        nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If

                Next

                For i = 0 To UBound(arrNodoSubRecargo)                    
                    nNodeAux = uNodo.SelectSingleNode("SubRecargo/" & Trim(arrNodoSubRecargo(i)))
                                        
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoSubRecargo(i)) & "></" & Trim(arrNodoSubRecargo(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoSubRecargo(i)))
                        nNodeAux = uNodo.SelectSingleNode("SubRecargo")
                        nNodeAux.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If

                Next

            Next


            ' Every DscRcgGlobal is completed. A document without one already got a single empty
            ' one from the document-level pass, so at least one ends up filled out.
            nNodosHijos = xmlNodoX.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/DscRcgGlobal")

            For Each uNodo1 As XmlNode In nNodosHijos

                For i = 0 To UBound(arrNodoDscRcgGlobal)
                    
                    nNodeAux = uNodo1.SelectSingleNode(Trim(arrNodoDscRcgGlobal(i)))
                    
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoDscRcgGlobal(i)) & "></" & Trim(arrNodoDscRcgGlobal(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoDscRcgGlobal(i)))
                        uNodo1.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If

                Next

            Next

            ' Every Referencia is completed, with the same guarantee of at least one as for
            ' DscRcgGlobal.
            nNodosHijos = xmlNodoX.SelectNodes("" & IIf(BExportacion, "Exportaciones", "Documento") & "/Referencia")

            For Each uNodo2 As XmlNode In nNodosHijos

                For i = 0 To UBound(arrNodoReferencia)
                    
                    nNodeAux = uNodo2.SelectSingleNode(Trim(arrNodoReferencia(i)))
                    
                    If IsNothing(nNodeAux) Then
                        newXmlNodo1.LoadXml("<" & Trim(arrNodoReferencia(i)) & "></" & Trim(arrNodoReferencia(i)) & ">")
                        nNodeAgre = newXmlNodo1.SelectSingleNode(Trim(arrNodoReferencia(i)))
                        uNodo2.AppendChild(xmlFinal.ImportNode(nNodeAgre, True))
                    End If

                Next

            Next

        Next
        ' The same XmlDocument that was passed in is returned, already modified.
        Return xmlFinal

    End Function
#End Region

#Region "Funcion que Graba Log de FE"

    ''' <summary>
    ''' Inserts one audit row into aud_logFe under the owner or schema named by UsuarioBD. The owner
    ''' is bracket-quoted and every value goes in as a parameter. A failure shows a message box, and
    ''' the connection is closed after the Try either way.
    ''' </summary>
    Public Shared Sub GrabarLogFE(ByVal UsuarioBD As String, ByVal conexion As String, ByVal empresa As String, ByVal Usuario As String, ByVal Aplicacion As String, ByVal campo As String, ByVal texto As String, ByVal fecha As DateTime)
        Dim ors As SqlClient.SqlDataReader
        Dim OSQL0 As New SQL
        Dim sSql As String

        Try

            OSQL0.Open(conexion)
            OSQL0.ClearParameter()

            sSql = " insert into $usuariobd$.aud_logFe (Empresa,usuario, aplicacion, Campo, texto, fechamodif) "
            sSql += " values (@empresa,@usuario,@aplicacion,@campo, @texto, @fechamodif )"
            ' UsuarioBD "dbo" gives "insert into [dbo].aud_logFe". The placeholder is replaced
            ' before the text is handed to the SQL helper.
            sSql = Replace(sSql, "$usuariobd$", CitarIdentificador(UsuarioBD))


            OSQL0.tSql = sSql
            OSQL0.AddParameter("@Empresa", empresa)
            OSQL0.AddParameter("@usuario", Usuario)
            OSQL0.AddParameter("@aplicacion", Aplicacion)
            OSQL0.AddParameter("@texto", texto)
            OSQL0.AddParameter("@fechamodif", fecha)
            OSQL0.AddParameter("@campo", campo)
            ors = OSQL0.ExecuteSql

            ors.Close()

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        OSQL0.Close()

    End Sub

#End Region

#Region "ValidarFoliosCompraSAP"

    ''' <summary>
    ''' Lists the documents in the tax period whose numero is null or 0, as a single string. An
    ''' empty result means none were found. The filters on period, operation and grid selection are
    ''' the same as in ActualizaDoctosSAP.
    ''' </summary>
    Public Shared Function ValidarFoliosCompraSAP(ByVal strconexion As String, ByVal _Empresa As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String, ByVal _TTipoLibro As String, ByVal _DPeriodoTributarioIni As String, ByVal _DPeriodoTributarioFin As String, ByVal BSelecGrilla As Boolean, ByVal ArrSelecGrilla As String(,)) As String
        Dim ors As SqlClient.SqlDataReader
        Dim OSQL As New SQL
        Dim sSql As String = ""
        Dim i As Integer

        Dim Sal As String
        Dim xTipodocto As String
        Dim xCorrelativo As String
        Dim xCtacte As String

        OSQL.Open(strconexion)
        OSQL.ClearParameter()
        ' Dashes are removed so "aaaa-mm" becomes "aaaamm", the form compared with PERIODOLIBRO.
        _DPeriodoTributarioIni = Replace(_DPeriodoTributarioIni, "-", "")
        _DPeriodoTributarioFin = Replace(_DPeriodoTributarioFin, "-", "")

        sSql = "SELECT D.TIPODOCTO,D.CORRELATIVO,D.NUMERO,D.U_FLEX_CALIMP,ctacte,D.U_FLEX_ENCV01,D.U_FLEX_ENCV02,D.U_FLEX_ENCV03,D.U_FLEX_ENCV04,D.U_FLEX_ENCV05,D.U_FLEX_ENCV06,D.U_FLEX_ENCV07,D.U_FLEX_ENCV08,D.U_FLEX_ENCV09,D.U_FLEX_ENCV10,D.U_FLEX_ENCV11,D.U_FLEX_ENCV12,D.U_FLEX_ENCV13,D.U_FLEX_ENCV14,D.U_FLEX_ENCV15,D.U_FLEX_ENCV16,D.U_FLEX_ENCV17,D.U_FLEX_ENCV18,D.U_FLEX_ENCV19,D.U_FLEX_ENCV20,D.docSubtype "
        ' "DOCUMENTO" and _BDSAPB1 are quoted together as one name, so "X" gives "[DOCUMENTOX]".
        ' $TTipoOperacion$ is replaced later by one of two fixed literals, COMPRAS or VENTAS.
        sSql += "FROM " & CitarIdentificador("DOCUMENTO" & _BDSAPB1) & " D, TIPODOCUMENTO TD WHERE D.EMPRESA=@Empresa AND TD.EMPRESA=D.EMPRESA AND TD.TIPODOCTO=D.TIPODOCTO AND TD.SISTEMA='$TTipoOperacion$' "

        ' A book other than ESPECIAL matches only the start period. ESPECIAL matches the inclusive
        ' range from start to end.
        If _TTipoLibro <> "ESPECIAL" Then
            sSql += " AND D.PERIODOLIBRO= @DPeriodoTributarioIni "
        Else
            sSql += " AND D.PERIODOLIBRO >= @DPeriodoTributarioIni "
            sSql += " AND D.PERIODOLIBRO <= @DPeriodoTributarioFin "
        End If
        If _TTipoOperacion = "COMPRA" Then
            ' For purchases, the U_Flex_AnulaDocto='N' filter is added only when a _BDSAPB1 name
            ' is given.
            sSql += "AND D.VIGENCIA<>'A'" & IIf(_BDSAPB1 <> "", " and d.U_Flex_AnulaDocto='N'", "")
        Else
            sSql += "AND COALESCE(D.NUMERO,0)<>0 AND D.VIGENCIA<>'A'"


        End If
        If _TTipoLibro = "ESPECIAL" Then
            ' Each column of ArrSelecGrilla gives a tipodocto (row 1) and a correlativo (row 2),
            ' bound as numbered parameters. With UBound 2 the loop adds "and (
            ' (d.tipodocto=@tipodocto0 and d.correlativo=@correlativo0) or (…1))". With UBound 0
            ' it adds nothing.
            If BSelecGrilla Then
                i = 0
                Do While i < UBound(ArrSelecGrilla, 2)
                    If i = 0 Then

                        sSql += "and ("
                    End If

                    sSql += " (d.tipodocto=@tipodocto" & i

                    sSql += " and d.correlativo=@correlativo" & i & ")"

                    OSQL.AddParameter("@tipodocto" & i, ArrSelecGrilla(1, i))
                    OSQL.AddParameter("@correlativo" & i, ArrSelecGrilla(2, i))

                    i = i + 1
                    If i <> UBound(ArrSelecGrilla, 2) Then
                        sSql += " or "
                    Else
                        sSql += ")"
                    End If
                Loop
            End If
        End If

        sSql += " and coalesce(d.numero,0)=0 "

        OSQL.AddParameter("@Empresa", _Empresa)
        ' This replacement runs after all clauses are in place, so the placeholder is rewritten
        ' wherever it appears.
        sSql = Replace(sSql, "$TTipoOperacion$", IIf(_TTipoOperacion = "COMPRA", "COMPRAS", "VENTAS"))
        OSQL.AddParameter("@DPeriodoTributarioIni", _DPeriodoTributarioIni)
        OSQL.AddParameter("@DPeriodoTributarioFin", _DPeriodoTributarioFin)

        OSQL.tSql = sSql

        ors = OSQL.ExecuteSql

        Sal = ""

        ' Each row appends a block that starts with "###", and no other separator is placed
        ' between rows. The caller gets one string for all rows.
        Do While ors.Read()

            xTipodocto = ors("Tipodocto")
            xCorrelativo = ors("Correlativo")

            xCtacte = ors("ctacte")


            If Sal = "" Then
                Sal += "### DOCUMENTO: " & xTipodocto & "    NUMERO: " & xCorrelativo & "    CTACTE: " & xCtacte
            Else
                Sal += "### DOCUMENTO: " & xTipodocto & "    NUMERO: " & xCorrelativo & "    CTACTE: " & xCtacte
            End If

        Loop
        ors.Close()
        OSQL.Close()

        Return Sal


    End Function

#End Region

#Region "ActualizaDoctosSAP"

    ''' <summary>
    ''' Recalculates the documents in the period that are not yet marked calculated. Each row goes
    ''' either to UpdateDoctoSAP_1, which only sets the mark, or to UpdateDoctoSAP_2, which computes
    ''' the totals and sets the mark. The function always returns Nothing.
    ''' </summary>
    Public Shared Function ActualizaDoctosSAP(ByVal strconexion As String, ByVal _Empresa As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String, ByVal _TTipoLibro As String, ByVal _DPeriodoTributarioIni As String, ByVal _DPeriodoTributarioFin As String, ByVal BSelecGrilla As Boolean, ByVal ArrSelecGrilla As String(,)) As Object
        Dim ors As SqlClient.SqlDataReader
        Dim OSQL As New SQL
        Dim sSql As String = ""
        Dim i As Integer
        OSQL.Open(strconexion)
        OSQL.ClearParameter()
        _DPeriodoTributarioIni = Replace(_DPeriodoTributarioIni, "-", "")
        _DPeriodoTributarioFin = Replace(_DPeriodoTributarioFin, "-", "")

        sSql = "SELECT D.TIPODOCTO,D.CORRELATIVO,D.NUMERO,D.U_FLEX_CALIMP,D.U_FLEX_ENCV01,D.U_FLEX_ENCV02,D.U_FLEX_ENCV03,D.U_FLEX_ENCV04,D.U_FLEX_ENCV05,D.U_FLEX_ENCV06,D.U_FLEX_ENCV07,D.U_FLEX_ENCV08,D.U_FLEX_ENCV09,D.U_FLEX_ENCV10,D.U_FLEX_ENCV11,D.U_FLEX_ENCV12,D.U_FLEX_ENCV13,D.U_FLEX_ENCV14,D.U_FLEX_ENCV15,D.U_FLEX_ENCV16,D.U_FLEX_ENCV17,D.U_FLEX_ENCV18,D.U_FLEX_ENCV19,D.U_FLEX_ENCV20,D.docSubtype "
        sSql += "FROM " & CitarIdentificador("DOCUMENTO" & _BDSAPB1) & " D, TIPODOCUMENTO TD WHERE D.EMPRESA=@Empresa AND TD.EMPRESA=D.EMPRESA AND TD.TIPODOCTO=D.TIPODOCTO AND TD.SISTEMA='$TTipoOperacion$' "
        If _TTipoLibro <> "ESPECIAL" Then
            sSql += " AND D.PERIODOLIBRO= @DPeriodoTributarioIni "
        Else
            sSql += " AND D.PERIODOLIBRO >= @DPeriodoTributarioIni "
            sSql += " AND D.PERIODOLIBRO <= @DPeriodoTributarioFin "

        End If
        ' Only rows whose U_FLEX_CALIMP is null or empty are picked, so a document marked '1' by
        ' either update is skipped on later runs.
        sSql += "AND COALESCE(D.U_FLEX_CALIMP,'')='' "
        If _TTipoOperacion = "COMPRA" Then
            sSql += "AND D.VIGENCIA<>'A'" & IIf(_BDSAPB1 <> "", " and d.U_Flex_AnulaDocto='N'", "")
        Else
            sSql += "AND COALESCE(D.NUMERO,0)<>0 AND D.VIGENCIA<>'A'"


        End If
        If _TTipoLibro = "ESPECIAL" Then
            If BSelecGrilla Then

                i = 0
                Do While i < UBound(ArrSelecGrilla, 2)
                    If i = 0 Then

                        sSql += "and ("
                    End If

                    sSql += " (d.tipodocto=@tipodocto" & i

                    sSql += " and d.correlativo=@correlativo" & i & ")"

                    OSQL.AddParameter("@tipodocto" & i, ArrSelecGrilla(1, i))
                    OSQL.AddParameter("@correlativo" & i, ArrSelecGrilla(2, i))

                    i = i + 1
                    If i <> UBound(ArrSelecGrilla, 2) Then
                        sSql += " or "
                    Else
                        sSql += ")"
                    End If


                Loop
            End If

        End If
        OSQL.AddParameter("@Empresa", _Empresa)
        sSql = Replace(sSql, "$TTipoOperacion$", IIf(_TTipoOperacion = "COMPRA", "COMPRAS", "VENTAS"))
        OSQL.AddParameter("@DPeriodoTributarioIni", _DPeriodoTributarioIni)
        OSQL.AddParameter("@DPeriodoTributarioFin", _DPeriodoTributarioFin)
        OSQL.tSql = sSql
        ors = OSQL.ExecuteSql
        Dim xTipodocto As String
        Dim xCorrelativo As Integer
        Dim xNumero As Integer
        Dim xdocSubtype As String
        Dim xFlex_Dte As String
        Dim xtabla_enc As String
        Dim xtabla_det As String
        Dim xtabla_imp As String
        Dim BCiclo As Boolean = False

        ' The reader stays open while the update helpers run. Each helper creates its own SQL
        ' object and opens its own connection.
        Do While ors.Read()
            xTipodocto = ""
            xdocSubtype = ""
            xtabla_enc = ""
            xFlex_Dte = ""
            ' Runs exactly once per row: BCiclo starts False, and it is set True at the end of the
            ' pass, whichever branch ran.
            Do While BCiclo = False
                i = 20
                OSQL.ClearParameter()
                xTipodocto = ors("Tipodocto")
                xdocSubtype = ors("docsubtype")
                xCorrelativo = ors("Correlativo")
                xNumero = ors("Numero")

                'VENTAS
                Select Case xTipodocto
                    ' xFlex_Dte is "Y" for the electronic types and "N" for the others. It is
                    ' matched against coalesce(U_Flex_Dte,'N'). A type not listed leaves
                    ' xtabla_enc empty.
                    Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA"
                        xFlex_Dte = "Y"
                        xtabla_enc = "OINV"
                    Case "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                        xFlex_Dte = "N"
                        xtabla_enc = "OINV"
                    Case "N.C. ELECTRONICA DE VENTA"
                        xFlex_Dte = "Y"
                        xtabla_enc = "ORIN"
                    Case "N.C. DE VENTA"
                        xFlex_Dte = "N"
                        xtabla_enc = "ORIN"

                        'COMPRAS
                    Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA"
                        xFlex_Dte = "Y"
                        xtabla_enc = "OPCH"
                    Case "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA DE COMPRA"
                        xFlex_Dte = "N"
                        xtabla_enc = "OPCH"
                    Case "N.C. ELECTRONICA DE COMPRA"
                        xFlex_Dte = "Y"
                        xtabla_enc = "ORPC"
                    Case "N.C. DE COMPRA"
                        xFlex_Dte = "N"
                        xtabla_enc = "ORPC"

                        'GUIA DE DESPACHO
                    Case "GUIA DE DESPACHO ELECTRONICA DE VENTA"
                        xFlex_Dte = "Y"
                        xtabla_enc = "ODLN"
                    Case "GUIA DE DESPACHO DE VENTA"
                        xFlex_Dte = "N"
                        xtabla_enc = "ODLN"
                End Select

                ' Builds "U_FLEX_ENCV01" through "U_FLEX_ENCV20", for example i 3 gives "03". The
                ' first field not equal to "0" sends the document to UpdateDoctoSAP_1. Setting i
                ' to 21 stops the scan, and Next takes it to 22.
                For i = 1 To 20

                    Dim campo As String = "U_FLEX_ENCV" & Right("0" & CStr(i), 2)

                    If ors(campo) <> "0" Then
                        ' para generar dcto padre/hijo. actualiza doctos hijos
                        Call UpdateDoctoSAP_1(strconexion, xTipodocto, xdocSubtype, xCorrelativo, xFlex_Dte, xtabla_enc, _BDSAPB1, _TTipoOperacion)
                        BCiclo = True
                        i = 21
                    End If
                Next

                ' i is exactly 21 only when the scan went through all twenty fields without a hit.
                ' Only then are the detail and tax tables chosen and the full recalculation run.
                If BCiclo = False And i > 20 Then
                    Select Case xTipodocto
                        Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA"
                            xtabla_det = "inv1"
                            xtabla_imp = "inv4"
                        Case "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                            xtabla_det = "inv1"
                            xtabla_imp = "inv4"
                        Case "N.C. ELECTRONICA DE VENTA"
                            xtabla_det = "RIN1"
                            xtabla_imp = "RIN4"
                        Case "N.C. DE VENTA"
                            xtabla_det = "RIN1"
                            xtabla_imp = "RIN4"

                            'COMPRAS
                        Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA"
                            xtabla_det = "PCH1"
                            xtabla_imp = "PCH4"
                        Case "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA DE COMPRA"
                            xtabla_det = "PCH1"
                            xtabla_imp = "PCH4"
                        Case "N.C. ELECTRONICA DE COMPRA"
                            xtabla_det = "RPC1"
                            xtabla_imp = "RPC4"
                        Case "N.C. DE COMPRA"
                            xtabla_det = "RPC1"
                            xtabla_imp = "RPC4"

                            'GUIA DE DESPACHO
                        Case "GUIA DE DESPACHO ELECTRONICA DE VENTA"
                            xtabla_det = "DLN1"
                            xtabla_imp = "DLN4"
                        Case "GUIA DE DESPACHO DE VENTA"
                            xtabla_det = "DLN1"
                            xtabla_imp = "DLN4"
                    End Select
                    ' The header table and the flag come from the first Select Case. The detail
                    ' and tax tables are the pair that matches that header table.
                    Call UpdateDoctoSAP_2(strconexion, xTipodocto, xdocSubtype, xCorrelativo, xFlex_Dte, xtabla_enc, _BDSAPB1, xtabla_det, xtabla_imp, _Empresa, _TTipoOperacion)
                End If
                BCiclo = True
            Loop
            BCiclo = False
        Loop

        ors.Close()
        OSQL.Close()
        Return Nothing

    End Function

#End Region

#Region "ActualizaDoctosSAPTODO"

    ''' <summary>
    ''' Like ActualizaDoctosSAP, but without the U_FLEX_CALIMP filter, so every document in the
    ''' period is recalculated again. A document with any non-zero U_FLEX_ENCV field is first
    ''' cleared by UpdateDoctoSAP_1TODO, and UpdateDoctoSAP_2 then runs for every row. The function
    ''' always returns Nothing.
    ''' </summary>
    Public Shared Function ActualizaDoctosSAPTODO(ByVal strconexion As String, ByVal _Empresa As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String, ByVal _TTipoLibro As String, ByVal _DPeriodoTributarioIni As String, ByVal _DPeriodoTributarioFin As String, ByVal BSelecGrilla As Boolean, ByVal ArrSelecGrilla As String(,)) As Object
        Dim ors As SqlClient.SqlDataReader
        Dim OSQL As New SQL
        Dim sSql As String = ""
        Dim i As Integer
        OSQL.Open(strconexion)
        OSQL.ClearParameter()
        _DPeriodoTributarioIni = Replace(_DPeriodoTributarioIni, "-", "")
        _DPeriodoTributarioFin = Replace(_DPeriodoTributarioFin, "-", "")

        sSql = "SELECT D.TIPODOCTO,D.CORRELATIVO,D.NUMERO,D.U_FLEX_CALIMP,D.U_FLEX_ENCV01,D.U_FLEX_ENCV02,D.U_FLEX_ENCV03,D.U_FLEX_ENCV04,D.U_FLEX_ENCV05,D.U_FLEX_ENCV06,D.U_FLEX_ENCV07,D.U_FLEX_ENCV08,D.U_FLEX_ENCV09,D.U_FLEX_ENCV10,D.U_FLEX_ENCV11,D.U_FLEX_ENCV12,D.U_FLEX_ENCV13,D.U_FLEX_ENCV14,D.U_FLEX_ENCV15,D.U_FLEX_ENCV16,D.U_FLEX_ENCV17,D.U_FLEX_ENCV18,D.U_FLEX_ENCV19,D.U_FLEX_ENCV20,D.docSubtype "
        sSql += "FROM " & CitarIdentificador("DOCUMENTO" & _BDSAPB1) & " D, TIPODOCUMENTO TD WHERE D.EMPRESA=@Empresa AND TD.EMPRESA=D.EMPRESA AND TD.TIPODOCTO=D.TIPODOCTO AND TD.SISTEMA='$TTipoOperacion$' "


        If _TTipoLibro <> "ESPECIAL" Then
            sSql += " AND D.PERIODOLIBRO= @DPeriodoTributarioIni "
        Else
            sSql += " AND D.PERIODOLIBRO >= @DPeriodoTributarioIni "
            sSql += " AND D.PERIODOLIBRO <= @DPeriodoTributarioFin "

        End If
        If _TTipoOperacion = "COMPRA" Then
            sSql += "AND D.VIGENCIA<>'A'"
        Else
            sSql += "AND COALESCE(D.NUMERO,0)<>0 AND D.VIGENCIA<>'A'"
            ' For sales, documents whose tipodoctodte starts with one of the four listed codes are
            ' left out.
            sSql += " AND  left(tipodoctodte,3) not in ('033', '034', '056', '061')  "
        End If
        If _TTipoLibro = "ESPECIAL" Then
            If BSelecGrilla Then

                i = 0
                Do While i < UBound(ArrSelecGrilla, 2)
                    If i = 0 Then

                        sSql += "and ("
                    End If

                    sSql += " (d.tipodocto=@tipodocto" & i

                    sSql += " and d.correlativo=@correlativo" & i & ")"

                    OSQL.AddParameter("@tipodocto" & i, ArrSelecGrilla(1, i))
                    OSQL.AddParameter("@correlativo" & i, ArrSelecGrilla(2, i))

                    i = i + 1
                    If i <> UBound(ArrSelecGrilla, 2) Then
                        sSql += " or "
                    Else
                        sSql += ")"
                    End If


                Loop
            End If

        End If
        OSQL.AddParameter("@Empresa", _Empresa)
        sSql = Replace(sSql, "$TTipoOperacion$", IIf(_TTipoOperacion = "COMPRA", "COMPRAS", "VENTAS"))
        OSQL.AddParameter("@DPeriodoTributarioIni", _DPeriodoTributarioIni)
        OSQL.AddParameter("@DPeriodoTributarioFin", _DPeriodoTributarioFin)
        OSQL.tSql = sSql
        ors = OSQL.ExecuteSql
        Dim xTipodocto As String
        Dim xCorrelativo As Integer
        Dim xNumero As Integer
        Dim xdocSubtype As String
        Dim xFlex_Dte As String
        Dim xtabla_enc As String
        Dim xtabla_det As String
        Dim xtabla_imp As String
        Dim BCiclo As Boolean = False

        Do While ors.Read()
            xTipodocto = ""
            xdocSubtype = ""
            xtabla_enc = ""
            xFlex_Dte = ""

            OSQL.ClearParameter()
            xTipodocto = ors("Tipodocto")
            xdocSubtype = ors("docsubtype")
            xCorrelativo = ors("Correlativo")
            xNumero = ors("Numero")

            'VENTAS
            Select Case xTipodocto
                Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA"
                    xFlex_Dte = "Y"
                    xtabla_enc = "Oinv"
                Case "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                    xFlex_Dte = "N"
                    xtabla_enc = "Oinv"
                Case "N.C. ELECTRONICA DE VENTA"
                    xFlex_Dte = "Y"
                    xtabla_enc = "ORIN"
                Case "N.C. DE VENTA"
                    xFlex_Dte = "N"
                    xtabla_enc = "ORIN"

                    'COMPRAS
                Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA"
                    xFlex_Dte = "Y"
                    xtabla_enc = "OPCH"
                Case "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA DE COMPRA"
                    xFlex_Dte = "N"
                    xtabla_enc = "OPCH"
                Case "N.C. ELECTRONICA DE COMPRA"
                    xFlex_Dte = "Y"
                    xtabla_enc = "ORPC"
                Case "N.C. DE COMPRA"
                    xFlex_Dte = "N"
                    xtabla_enc = "ORPC"

                    'GUIA DE DESPACHO
                Case "GUIA DE DESPACHO ELECTRONICA DE VENTA"
                    xFlex_Dte = "Y"
                    xtabla_enc = "ODLN"
                Case "GUIA DE DESPACHO DE VENTA"
                    xFlex_Dte = "N"
                    xtabla_enc = "ODLN"
            End Select

            ' Clearing happens at most once per document, because i = 21 ends the scan at the
            ' first non-zero field.
            For i = 1 To 20

                Dim campo As String = "U_FLEX_ENCV" & Right("0" & CStr(i), 2)

                If ors(campo) <> "0" Then
                    Call UpdateDoctoSAP_1TODO(strconexion, xTipodocto, xdocSubtype, xCorrelativo, xFlex_Dte, xtabla_enc, _BDSAPB1, _TTipoOperacion)
                    i = 21
                End If
            Next


            Select Case xTipodocto
                Case "FACTURA ELECTRONICA DE VENTA", "FACTURA EXENTA ELECTRONICA DE VENTA", "N.D. ELECTRONICA DE VENTA"
                    xtabla_det = "inv1"
                    xtabla_imp = "inv4"
                Case "FACTURA DE VENTA", "FACTURA EXENTA DE VENTA", "N.D. DE VENTA", "FACTURA RESERVA ELECTRONICA DE VENTA", "FACTURA RESERVA DE VENTA", "BOLETA DE VENTA"
                    xtabla_det = "inv1"
                    xtabla_imp = "inv4"
                Case "N.C. ELECTRONICA DE VENTA"
                    xtabla_det = "RIN1"
                    xtabla_imp = "RIN4"
                Case "N.C. DE VENTA"
                    xtabla_det = "RIN1"
                    xtabla_imp = "RIN4"

                    'COMPRAS
                Case "FACTURA ELECTRONICA DE COMPRA", "N.D. ELECTRONICA DE COMPRA", "FACTURA RESERVA ELECTRONICA DE COMPRA"
                    xtabla_det = "PCH1"
                    xtabla_imp = "PCH4"
                Case "FACTURA DE COMPRA", "N.D. DE COMPRA", "FACTURA RESERVA DE COMPRA"
                    xtabla_det = "PCH1"
                    xtabla_imp = "PCH4"
                Case "N.C. ELECTRONICA DE COMPRA"
                    xtabla_det = "RPC1"
                    xtabla_imp = "RPC4"
                Case "N.C. DE COMPRA"
                    xtabla_det = "RPC1"
                    xtabla_imp = "RPC4"

                    'GUIA DE DESPACHO
                Case "GUIA DE DESPACHO ELECTRONICA DE VENTA"
                    xtabla_det = "DLN1"
                    xtabla_imp = "DLN4"
                Case "GUIA DE DESPACHO DE VENTA"
                    xtabla_det = "DLN1"
                    xtabla_imp = "DLN4"
            End Select
            ' Runs for every row, whether or not the clearing step ran.
            Call UpdateDoctoSAP_2(strconexion, xTipodocto, xdocSubtype, xCorrelativo, xFlex_Dte, xtabla_enc, _BDSAPB1, xtabla_det, xtabla_imp, _Empresa, _TTipoOperacion)
        Loop

        ors.Close()
        OSQL.Close()
        Return Nothing

    End Function

#End Region

#Region "UpdateDoctoSAP_1"

    ''' <summary>
    ''' Sets U_FLEX_CALIMP to '1' on the header rows matching docSubtype, docnum and the electronic
    ''' flag, with a null flag counted as 'N'. The target is "[database].dbo." plus the table. The
    ''' method opens and closes its own connection, and the reader returned for the UPDATE is closed
    ''' at once.
    ''' </summary>
    Private Shared Function UpdateDoctoSAP_1(ByVal strconexion As String, ByVal Tipodocto As String, ByVal docSubtype As String, ByVal docnum As String, ByVal Flex_Dte As String, ByVal tabla As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String) As Object
        Dim OSQL As New SQL
        Dim ors3 As SqlClient.SqlDataReader
        Dim sSql As String

        sSql = "Update $tabla$ set U_FLEX_CALIMP='1' where docSubtype=@docSubtype and docnum=@docnum and coalesce(U_Flex_Dte,'N')=@U_Flex_Dte"
        sSql = Replace(sSql, "$tabla$", CitarIdentificador(_BDSAPB1) & ".dbo." & tabla)

        OSQL.ClearParameter()
        OSQL.Open(strconexion)
        OSQL.tSql = sSql
        OSQL.AddParameter("@docSubtype", docSubtype)
        OSQL.AddParameter("@docnum", docnum)
        OSQL.AddParameter("@U_Flex_Dte", Flex_Dte)

        ors3 = OSQL.ExecuteSql
        ors3.Close()
        OSQL.Close()
        Return Nothing

    End Function

#End Region

#Region "UpdateDoctoSAP_1TODO"

    ''' <summary>
    ''' Resets a header for recalculation: U_FLEX_CALIMP becomes '' and all twenty U_FLEX_ENCV
    ''' fields become 0. The U_FLEX_ENCP rate fields are not touched here. They are rewritten by
    ''' UpdateDoctoSAP_2 for each configured column.
    ''' </summary>
    Private Shared Function UpdateDoctoSAP_1TODO(ByVal strconexion As String, ByVal Tipodocto As String, ByVal docSubtype As String, ByVal docnum As String, ByVal Flex_Dte As String, ByVal tabla As String, ByVal _BDSAPB1 As String, ByVal _TTipoOperacion As String) As Object
        Dim OSQL As New SQL
        Dim ors3 As SqlClient.SqlDataReader
        Dim sSql As String

        sSql = "Update $tabla$ set U_FLEX_CALIMP='',U_FLEX_ENCV01=0,U_FLEX_ENCV02=0,U_FLEX_ENCV03=0 "
        sSql += ",U_FLEX_ENCV04=0,U_FLEX_ENCV05=0,U_FLEX_ENCV06=0,U_FLEX_ENCV07=0,U_FLEX_ENCV08=0,U_FLEX_ENCV09=0,U_FLEX_ENCV10=0,U_FLEX_ENCV11=0,U_FLEX_ENCV12=0,U_FLEX_ENCV13=0,U_FLEX_ENCV14=0,U_FLEX_ENCV15=0,U_FLEX_ENCV16=0,U_FLEX_ENCV17=0,U_FLEX_ENCV18=0,U_FLEX_ENCV19=0,U_FLEX_ENCV20=0 "
        sSql += " where docSubtype=@docSubtype and docnum=@docnum and coalesce(U_Flex_Dte,'N')=@U_Flex_Dte"
        sSql = Replace(sSql, "$tabla$", CitarIdentificador(_BDSAPB1) & ".dbo." & tabla)

        OSQL.ClearParameter()
        OSQL.Open(strconexion)
        OSQL.tSql = sSql
        OSQL.AddParameter("@docSubtype", docSubtype)
        OSQL.AddParameter("@docnum", docnum)
        OSQL.AddParameter("@U_Flex_Dte", Flex_Dte)

        ors3 = OSQL.ExecuteSql
        ors3.Close()
        OSQL.Close()
        Return Nothing

    End Function

#End Region

#Region "UpdateDoctoSAP_2"

    ''' <summary>
    ''' Recomputes the totals of one header row and writes them to its U_FLEX_ENCV columns, with
    ''' rates in the matching U_FLEX_ENCP columns, then marks it with U_FLEX_CALIMP '1'. Detail
    ''' lines grouped by tax code give the exempt amount and per-code rates. The tax table gives
    ''' per-code tax sums and the header totals. The configuration rows in gen_tabcod decide which
    ''' column receives each value.
    ''' </summary>
    Private Shared Function UpdateDoctoSAP_2(ByVal strconexion As String, ByVal Tipodocto As String, ByVal docSubtype As String, ByVal docnum As String, ByVal Flex_Dte As String, ByVal tabla_enc As String, ByVal _BDSAPB1 As String, ByVal tabla_detalle As String, ByVal tabla_impto As String, ByVal _Empresa As String, ByVal _TTipoOperacion As String) As Object
        Dim OSQL As New SQL
        Dim ors As SqlClient.SqlDataReader
        Dim ors2 As SqlClient.SqlDataReader
        Dim ors3 As SqlClient.SqlDataReader

        Dim sSql As String
        Dim i As Integer
        Dim flag_encabezado As Boolean
        Dim MntTot As String
        Dim Desc As String
        Dim MontoDesc As String
        Dim MontoMV As String
        Dim MontoIVA As String

        OSQL.Open(strconexion)
        Dim Codigo_SII() As String
        Dim CodRelIVADTE() As String
        Dim Monto_MV() As String
        Dim TaxPor() As String
        Dim SumGTotal() As String
        Dim SumTot() As String
        Dim campo() As String
        Dim tabla2() As String
        Dim CampoCodigo() As String
        Dim CampoIVADTE() As String
        Dim campoActualiz As String

        ' Detail lines are summed per tax code, currency and VAT rate, so each result row is one
        ' tax group of the document.
        sSql = "select d.DocEntry,d.DocNum,dd.Currency,sum(dd.LineTotal) LineTotal,dd.vatPrcnt,sum(dd.PriceAfVAT) PriceAfVAT,sum(dd.VatSum) VatSum,dd.TaxCode,sum(dd.GTotal) GTotal from $tabla_enc$ d, $tabla_detalle$ dd " & _
               "where d.docSubtype=@docSubtype and d.docnum=@docnum and coalesce(d.U_Flex_Dte,'N')=@U_Flex_Dte and dd.DocEntry=d.DocEntry "

        ' The ObjType filter depends on the header table name. A name not listed adds no filter.
        Select Case tabla_enc

            Case "OINV"
                sSql += " and d.ObjType=13"
            Case "ORIN"
                sSql += " and d.ObjType=14"
            Case "OPCH"
                sSql += " and d.ObjType=18"
            Case "ORPC"
                sSql += " and d.ObjType=19"
            Case "ODLN"
                sSql += " and d.ObjType=15"

        End Select

        sSql += " group by dd.TaxCode,d.DocEntry,d.DocNum,dd.Currency,dd.vatPrcnt"
        sSql = Replace(sSql, "$tabla_enc$", CitarIdentificador(_BDSAPB1) & ".dbo." & tabla_enc)
        sSql = Replace(sSql, "$tabla_detalle$", CitarIdentificador(_BDSAPB1) & ".dbo." & tabla_detalle)

        OSQL.ClearParameter()
        OSQL.tSql = sSql
        OSQL.AddParameter("@docSubtype", docSubtype)
        OSQL.AddParameter("@docnum", docnum)
        OSQL.AddParameter("@U_Flex_Dte", Flex_Dte)
        ors = OSQL.ExecuteSql

        ' The arrays run from 0 to 20 and slot 0 is never used. Groups fill slots 1 to 20, so a
        ' 21st group raises IndexOutOfRangeException.
        ReDim Preserve Monto_MV(20)
        ReDim Preserve Codigo_SII(20)
        ReDim Preserve CodRelIVADTE(20)
        ReDim Preserve SumGTotal(20)


        i = 1
        Do While ors.Read()

            Codigo_SII(i) = ors("TaxCode")
            Monto_MV(i) = ors("VatSum")
            CodRelIVADTE(i) = ors("vatPrcnt")
            SumGTotal(i) = ors("GTotal")
            i = i + 1
        Loop
        ors.Close()

        ' Each configuration row gives a code (codigo), a column name (texto1) and the tax code it
        ' collects (texto3). Purchases take every purchase-book row, while sales take only the six
        ' listed codes. Rows are read in valor1 order into slots 1 and up.
        sSql = "select codigo,valor1,texto1,coalesce(texto3,'') texto3 from gen_tabcod where empresa=@Empresa and texto1<>'' "
        If _TTipoOperacion = "COMPRA" Then
            sSql += " and tipo='facelec_librocompras'  order by valor1 "
        Else
            sSql += " and tipo='facelec_libroventas' and codigo in ('MONTO AFECTO','MONTO NETO','RECARGO','DESCUENTO','MONTO IVA','MONTO EXENTO') order by valor1 "
        End If

        OSQL.ClearParameter()
        OSQL.tSql = sSql
        OSQL.AddParameter("@Empresa", _Empresa)
        ors = OSQL.ExecuteSql

        ReDim Preserve campo(20)
        ReDim Preserve tabla2(20)
        ReDim Preserve CampoCodigo(20)
        ReDim Preserve SumTot(20)
        ReDim Preserve TaxPor(20)
        ReDim Preserve CampoIVADTE(20)

        i = 1
        Do While ors.Read()
            CampoCodigo(i) = ors("codigo")
            campo(i) = ors("valor1")
            tabla2(i) = ors("texto1")
            CampoIVADTE(i) = ors("texto3")
            TaxPor(i) = 0
            SumTot(i) = 0
            i = i + 1
        Loop

        ors.Close()

        Dim j As Integer
        i = 1
        Dim MontoExento As Integer
        Do While i <= 20
            j = 1
            Do While j <= 20
                ' In VB string comparison an unset (Nothing) slot equals "", so slots without a
                ' configuration row are skipped. For each tax group only the first configuration
                ' slot with the same tax code is used.
                If Codigo_SII(i) = CampoIVADTE(j) And CampoIVADTE(j) <> "" Then
                    If CampoCodigo(j) = "MONTO EXENTO" Then
                        TaxPor(j) = 0
                        ' MontoExento keeps the GTotal of the last exempt group matched and stays 0
                        ' when there is none. Assigning to an Integer rounds half to even, so 1234.5
                        ' becomes 1234. MontoExento is read again when MONTO AFECTO and MONTO
                        ' EXENTO are derived.
                        MontoExento = SumGTotal(i)
                        SumTot(j) = MontoExento
                        j = 21 ' salirse del loop
                    ElseIf CampoCodigo(j) = "MONTO IVA" Or (CampoCodigo(j) = "IVA RECUPERABLE") Then
                        j = 21 ' salirse del loop
                    Else
                        ' Other matched codes take the group's VAT percentage and VAT sum.
                        TaxPor(j) = CodRelIVADTE(i)
                        SumTot(j) = Monto_MV(i)
                        j = 21 ' salirse del loop
                    End If
                End If
                j = j + 1
            Loop
            i = i + 1
        Loop

        ' One row per tax line of the document, each joined to its header, so the header columns
        ' repeat on every row.
        sSql = "select  E.DocTotal,E.DiscPrcnt,E.DiscSum,E.vatsum,I.staCode,I.taxRate,I.taxsum,I.basesum  from $tabla_impto$ I,$tabla_enc$ E where E.Docnum=@docnum and I.Docentry=E.DocEntry and E.DocSubType=@docSubtype"

        Select Case tabla_enc

            Case "OINV"
                sSql += " and E.ObjType=13"
            Case "ORIN"
                sSql += " and E.ObjType=14"
            Case "OPCH"
                sSql += " and E.ObjType=18"
            Case "ORPC"
                sSql += " and E.ObjType=19"
            Case "ODLN"
                sSql += " and E.ObjType=15"

        End Select

        sSql = Replace(sSql, "$tabla_enc$", CitarIdentificador(_BDSAPB1) & ".dbo." & tabla_enc)
        sSql = Replace(sSql, "$tabla_impto$", CitarIdentificador(_BDSAPB1) & ".dbo." & tabla_impto)
        OSQL.ClearParameter()
        OSQL.tSql = sSql
        OSQL.AddParameter("@docSubtype", docSubtype)
        OSQL.AddParameter("@docnum", docnum)
        ors2 = OSQL.ExecuteSql
        flag_encabezado = False
        i = 1

        ' SumTot is zeroed here, so only MontoExento and TaxPor carry over from the detail pass.
        Do While i <= UBound(SumTot, 1)
            SumTot(i) = 0
            i = i + 1
        Loop

        i = 1
        Do While ors2.Read()

            ' Header totals are taken from the first row only, since every row carries the same
            ' header values.
            If flag_encabezado = False Then
                MntTot = ors2("DocTotal")
                Desc = ors2("DiscPrcnt")
                MontoDesc = ors2("DiscSum")
                MontoMV = ors2("baseSum")
                MontoIVA = ors2("vatSum")
                flag_encabezado = True
            End If


            ' Each tax line goes to the first configuration slot whose texto3 equals its staCode.
            ' Tax lines with the same code add up: taxsum 190 and 50 give 240, and the rate of the
            ' last line is kept. Setting j past the bound ends the search.
            For j = 1 To UBound(CampoIVADTE)
                If CampoIVADTE(j) = ors2("staCode") Then
                    TaxPor(j) = ors2("taxRate")
                    SumTot(j) = SumTot(j) + ors2("taxsum")
                    j = UBound(CampoIVADTE) + 1
                End If
            Next

        Loop

        ' Worked example for MONTO AFECTO: DocTotal 1390, vatSum 190, MontoExento 200 and DiscPrcnt
        ' 0 give 1390 - 190 - 200 = 1000. The same document with DiscPrcnt 10 gives 1390 - 190 - 20
        ' = 1180. With MontoExento 0 the second formula applies and subtracts nothing, so 1190 -
        ' 190 = 1000.
        For i = 1 To UBound(tabla2)
            Select Case CampoCodigo(i)
                Case "MONTO NETO"
                    ' MONTO NETO takes the header's DocTotal as it is.
                    SumTot(i) = MntTot
                Case "MONTO AFECTO"
                    If Desc = 0 And MontoExento <> 0 Then
                        SumTot(i) = MntTot - MontoIVA - MontoExento
                    Else
                        SumTot(i) = MntTot - MontoIVA - (MontoExento * (Desc / 100))
                    End If
                Case "DESCUENTO"
                    ' DESCUENTO takes the discount amount, and its rate column takes the discount
                    ' percentage.
                    SumTot(i) = MontoDesc
                    TaxPor(i) = Desc
                Case "RECARGO"
                    SumTot(i) = 0
                Case "MONTO EXENTO"
                    ' MONTO EXENTO is MontoExento when there is no discount. With a discount it
                    ' becomes MontoExento times the discount rate, so 200 at 10 percent gives 20.
                    If Desc = 0 And MontoExento <> 0 Then
                        SumTot(i) = MontoExento
                    Else
                        SumTot(i) = MontoExento * (Desc / 100)
                    End If

            End Select
        Next
        ors2.Close()
            
            ' The mark is always set, and each configured U_FLEX_ENCV column adds an amount and a
            ' rate.
            sSql = "Update $tabla$ set U_FLEX_CALIMP='1' "

            For i = 1 To UBound(tabla2)
            If tabla2(i) <> "" And InStr(tabla2(i), "U_FLEX_ENCV") > 0 Then
                ' Example: texto1 "U_FLEX_ENCV03", with SumTot 1000 and TaxPor 10, adds
                ' ",[U_FLEX_ENCV03]=1000,[U_FLEX_ENCP03]=10". CLng and CInt round half to even,
                ' and the numbers go into the text as literals while the column names are
                ' bracket-quoted.
                sSql = sSql & "," & CitarIdentificador(tabla2(i)) & "=" & CLng(SumTot(i))
                campoActualiz = "U_FLEX_ENCP" & Right(tabla2(i), 2)
                sSql = sSql & "," & CitarIdentificador(campoActualiz) & "=" & CInt(TaxPor(i))
            End If
        Next

        ' Same keys as UpdateDoctoSAP_1, with no ObjType filter on the update.
        sSql = sSql & " where docSubtype=@docSubtype and docnum=@docnum and coalesce(U_Flex_Dte,'N')=@U_Flex_Dte"
        sSql = Replace(sSql, "$tabla$", CitarIdentificador(_BDSAPB1) & ".dbo." & tabla_enc)
        OSQL.ClearParameter()
        OSQL.tSql = sSql
        OSQL.AddParameter("@docSubtype", docSubtype)
        OSQL.AddParameter("@docnum", docnum)
        OSQL.AddParameter("@U_Flex_Dte", Flex_Dte)
        ors3 = OSQL.ExecuteSql
        ors3.Close()
        OSQL.Close()
        Return Nothing

    End Function

#End Region

    ''' <summary>
    ''' Wraps a name in square brackets and doubles any ']' inside it, so "a]b" becomes "[a]]b]".
    ''' Nothing or "" comes back unchanged, without brackets.
    ''' </summary>
    Private Shared Function CitarIdentificador(ByVal nombre As String) As String
        If String.IsNullOrEmpty(nombre) Then
            Return nombre
        End If
        Return "[" & nombre.Replace("]", "]]") & "]"
    End Function

#Region "ValidaTipoProdServ"

    ''' <summary>
    ''' Reads the company's FE_TipoProdServ setting from CONFIG.FE. Only texto1 equal to "S" counts
    ''' as True, and a missing row or a null gives False.
    ''' </summary>
    Public Shared Function ValidaTipoProdServ(ByVal strconexion As String, ByVal _Empresa As String) As String

        Dim SQL As New Text.StringBuilder
        Dim NewDtr As SqlClient.SqlDataReader
        Dim TipoProdServ As Boolean = False

        Dim OSQL As New SQL
        SQL.Remove(0, SQL.Length)
        OSQL.Open(strconexion)
        OSQL.ClearParameter()
        SQL.Append("SELECT texto1 ")
        SQL.Append(" FROM gen_tabcod ")
        SQL.Append(" WHERE empresa=@Empresa AND tipo='CONFIG.FE' AND codigo='FE_TipoProdServ'")

        OSQL.tSql = SQL.ToString
        OSQL.AddParameter("@Empresa", _Empresa)
        NewDtr = OSQL.ExecuteSql

        If NewDtr.Read() Then
            TipoProdServ = Sql2Vb(NewDtr("texto1"), VariantType.Boolean)
        Else
            TipoProdServ = False
        End If

        NewDtr.Close()
        OSQL.Close()

        ' The function is declared As String, so the Boolean comes back in its string form, "True"
        ' or "False".
        Return TipoProdServ

    End Function

#End Region

End Class
