' Builds a JPK_MAG warehouse XML file from a DataSet of named tables and returns its path. On
' failure it raises XmlCreationFailed and returns "". The root JPK gets Naglowek, Podmiot1 and
' Magazyn first. It then gets a PZ, WZ, RW or MM container only for each document kind whose
' Wartosc or Wiersz table has rows. The later sections find their parents by unprefixed paths such
' as "JPK/PZ", so this skeleton must exist before they run. Each section has its own Try block, so
' the first failing section ends the method before anything is saved. When all sections succeed,
' the file is saved and checked with ValidateJpkVAT2Xml.
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
Imports System.IO.IsolatedStorage
Imports System.Data.OleDb
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Partial Public Class Functions

    ''' <summary>
    ''' Every table the method reads must exist in xIn, because a missing name yields Nothing. The
    ''' Rows.Count checks that decide the PZ, WZ, RW and MM containers run outside any Try, so a
    ''' missing table there throws to the caller instead of raising XmlCreationFailed.
    ''' bCreateIncorrect only changes what happens after validation; it does not relax any section.
    ''' </summary>
    Public Function GenerateJPK_MAG(xIn As DataSet, Optional sTargetFile As String = "", Optional bCreateIncorrect As Boolean = False) As String

        ' i is reused by every section. It counts the Wartosc rows written, which becomes the
        ' LiczbaXX control value, and it names the position in error messages. Each section resets
        ' it to 0.
        Dim i As Integer
        Dim sErr As String
        Dim sFile As String
        ' An empty sTargetFile means the caller supplied no path; any other value is used as given
        ' and its file is overwritten on save.
        If sTargetFile <> "" Then
            sFile = sTargetFile
        Else
            ' Builds a unique name in the user's temp folder, such as <temp>\<new guid>.xml, so
            ' repeated calls without a target never collide. The caller receives this path and is
            ' left to remove the file.
            sFile = Path.GetTempPath() & Guid.NewGuid().ToString() & ".xml"
        End If
        Dim xmlDoc As New XmlDocument
        ' The declaration is added first so that Save writes it at the top of the file. Setting
        ' its Encoding to UTF-8 makes Save encode the text as UTF-8.
        Dim xmlDec As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        xmlDec.Encoding = "UTF-8"
        xmlDoc.AppendChild(xmlDec)
        ' With PreserveWhitespace off, XmlDocument.Save writes indented output and does not keep
        ' whitespace-only text nodes.
        xmlDoc.PreserveWhitespace = False
        Dim xmlNode As XmlNode
        Dim xmlNode1 As XmlNode
        Dim xmlNode2 As XmlNode
        Dim xmlEl As XmlElement

        ' The root is created with an empty namespace URI, and the default namespace is only added
        ' as an attribute. The in-memory elements therefore stay in no namespace, which is why the
        ' unprefixed XPath paths used later still find them.
        xmlNode = xmlDoc.CreateNode(XmlNodeType.Element, "JPK", "")
        ' An element node from CreateNode is an XmlElement, so this cast only gives access to
        ' SetAttribute.
        Dim xmlAttr As XmlElement = xmlNode

        xmlAttr.SetAttribute("xmlns", sMAG_NameSpace)
        ' Declaring the etd prefix on the root lets the subject and address elements created later
        ' serialize as etd:Name without repeating the declaration.
        xmlAttr.SetAttribute("xmlns:etd", sEtdNameSpace)

        xmlDoc.AppendChild(xmlNode)

        ' Naglowek and Podmiot1 are appended as empty placeholders now, to fix their position as
        ' the first children of JPK. They are filled later through their paths.
        xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        xmlNode.AppendChild(xmlNode1)

        xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        xmlNode.AppendChild(xmlNode1)

        'Ident JPK
        Try
            ' Magazyn comes from the first row of tbl_MAG_Magazyn. An empty table throws on
            ' Rows(0), and a DBNull value cannot be converted to the String InnerText; both end in
            ' the Catch below.
            xmlNode = xmlDoc.SelectSingleNode("JPK")
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Magazyn", "")
            xmlNode1.InnerText = xIn.Tables("tbl_MAG_Magazyn").Rows(0).Item("Magazyn")
            xmlNode.AppendChild(xmlNode1)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
            Return ""
        End Try

        ' The container is created when either the header table or the line table has rows, so a
        ' kind with only lines still gets one. When neither has rows, the container is absent, but
        ' the section below then loops over nothing and skips its control block, so its missing
        ' node is never used.
        If (xIn.Tables("tbl_MAG_PZWartosc").Rows.Count > 0) Or (xIn.Tables("tbl_MAG_PZWiersz").Rows.Count > 0) Then
            xmlNode = xmlDoc.SelectSingleNode("JPK")
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "PZ", "")
            xmlNode.AppendChild(xmlNode1)
        End If

        ' The containers are appended in the fixed order PZ, WZ, RW, MM, which sets their order in
        ' the output regardless of the order in which the tables are filled.
        If (xIn.Tables("tbl_MAG_WZWartosc").Rows.Count > 0) Or (xIn.Tables("tbl_MAG_WZWiersz").Rows.Count > 0) Then
            xmlNode = xmlDoc.SelectSingleNode("JPK")
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WZ", "")
            xmlNode.AppendChild(xmlNode1)
        End If

        If (xIn.Tables("tbl_MAG_RWWartosc").Rows.Count > 0) Or (xIn.Tables("tbl_MAG_RWWiersz").Rows.Count > 0) Then
            xmlNode = xmlDoc.SelectSingleNode("JPK")
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "RW", "")
            xmlNode.AppendChild(xmlNode1)
        End If

        If (xIn.Tables("tbl_MAG_MMWartosc").Rows.Count > 0) Or (xIn.Tables("tbl_MAG_MMWiersz").Rows.Count > 0) Then
            xmlNode = xmlDoc.SelectSingleNode("JPK")
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "MM", "")
            xmlNode.AppendChild(xmlNode1)
        End If

        'Ident Pods
        xmlNode = xmlDoc.SelectSingleNode("JPK/Podmiot1")
        ' IdentyfikatorPodmiotu and AdresPodmiotu are created empty under Podmiot1 so that the
        ' subject and address blocks below can find them by path.
        xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
        xmlNode.AppendChild(xmlNode1)

        'Adres
        xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "AdresPodmiotu", "")
        xmlNode.AppendChild(xmlNode1)

        'Naglowek JPK
        Try
            ' All header values come from row 0 of tbl_NaglowekJPK_VAT and are appended in this
            ' fixed order, which is the element order in the file.
            xmlNode = xmlDoc.SelectSingleNode("JPK/Naglowek")
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            xmlEl = xmlNode1
            ' The schema version and system code attributes are fixed in code; only the
            ' KodFormularza text comes from the data.
            xmlEl.SetAttribute("wersjaSchemy", "1-0")
            xmlEl.SetAttribute("kodSystemowy", "JPK_MAG (1)")
            xmlNode1.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            xmlNode1.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            xmlNode1.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' The creation stamp keeps the time of day, with a literal T between date and time.
            ' For example, 1 February 2017 14:05:09 becomes 2017-02-01T14:05:09.
            xmlNode1.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataOd", "")
            ' Written as yyyy-MM-dd, whether the column holds a date or text such as
            ' 2017-01-31T00:00:00. A value that is not a date throws and aborts the header.
            xmlNode1.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataOd")).ToString("yyyy-MM-dd")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataDo", "")
            ' DataDo is formatted the same way as DataOd, so any time part is dropped.
            xmlNode1.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataDo")).ToString("yyyy-MM-dd")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DomyslnyKodWaluty", "")
            ' The currency code is copied as stored, without trimming; only KodUrzedu below is
            ' trimmed.
            xmlNode1.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DomyslnyKodWaluty")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            ' ToString turns a DBNull office code into "" instead of throwing, and Trim removes
            ' padding from fixed-width columns.
            xmlNode1.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodUrzedu").ToString.Trim
            xmlNode.AppendChild(xmlNode1)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            Return ""
        End Try

        'Podmiot
        Try
            xmlNode = xmlDoc.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")
            ' Subject elements are created with the etd prefix and namespace, so they serialize as
            ' etd:NIP and so on, bound by the declaration on the root.
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace)

            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "REGON", sEtdNameSpace)
            ' REGON is optional. ToString maps DBNull to "", and the element is appended only when
            ' the text is not empty. NIP and PelnaNazwa have no such check, so a DBNull there ends
            ' the section with the event.
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("REGON").ToString
            If xmlNode1.InnerText <> "" Then
                xmlNode.AppendChild(xmlNode1)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
            Return ""
        End Try

        'Adres
        Try
            ' The address fields come from the same first row of tbl_PodmiotJPK_VAT as the subject
            ' fields, and are appended in schema order.
            xmlNode = xmlDoc.SelectSingleNode("JPK/Podmiot1/AdresPodmiotu")
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "KodKraju", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodKraju")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "Wojewodztwo", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Wojewodztwo")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "Powiat", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Powiat")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "Gmina", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Gmina")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "Ulica", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Ulica")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "NrDomu", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NrDomu")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "Miejscowosc", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "KodPocztowy", sEtdNameSpace)
            xmlNode1.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodPocztowy")
            xmlNode.AppendChild(xmlNode1)
            xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "Poczta", sEtdNameSpace)
            ' Poczta falls back to Miejscowosc when Poczta is DBNull or empty, and the chosen
            ' value is trimmed. For example, Poczta "" and Miejscowosc "Lublin " give "Lublin".
            xmlNode1.InnerText = IIf(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Poczta").ToString() = "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc"), xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Poczta")).ToString().Trim
            xmlNode.AppendChild(xmlNode1)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " & ex.Message)
            Return ""
        End Try
        'sekcja PZ wartość
        Try
            xmlNode = xmlDoc.SelectSingleNode("JPK")
            i = 0
            ' Each section declares its own dSW inside its Try block, so the sums never carry over
            ' from one document kind to the next.
            Dim dSW As Double = 0
            ' Each row of tbl_MAG_PZWartosc becomes one PZWartosc element, and i counts them for
            ' LiczbaPZ and for the error message.
            For Each t As DataRow In xIn.Tables("tbl_MAG_PZWartosc").Rows
                i += 1
                ' The PZ container is looked up again on every pass because xmlNode is moved to
                ' the new PZWartosc, so that the fields below are appended inside it.
                xmlNode = xmlDoc.SelectSingleNode("JPK/PZ")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "PZWartosc", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                ' A field is written only when its column is neither DBNull nor empty text, so
                ' missing values are left out rather than written as empty elements.
                ' DBNull.ToString returns "", so evaluating the second test on a null does not
                ' throw.
                If Not IsDBNull(t.Item("NumerPZ")) And t.Item("NumerPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NumerPZ", "")
                    xmlNode1.InnerText = t.Item("NumerPZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataPZ")) And t.Item("DataPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataPZ", "")
                    ' Dates are reduced to yyyy-MM-dd, so a time part in the column is dropped. A
                    ' value that is not a date throws and ends the PZ section.
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataPZ")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("WartoscPZ")) And t.Item("WartoscPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscPZ", "")
                    ' The amount is copied as text, with any comma turned into a dot and no
                    ' rounding. For example, a Polish-culture "1234,5" is written as 1234.5.
                    xmlNode1.InnerText = t.Item("WartoscPZ").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataOtrzymaniaPZ")) And t.Item("DataOtrzymaniaPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataOtrzymaniaPZ", "")
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataOtrzymaniaPZ")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("Dostawca")) And t.Item("Dostawca").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Dostawca", "")
                    ' Text columns such as Dostawca are assigned directly; the guard above has
                    ' already excluded DBNull.
                    xmlNode1.InnerText = t.Item("Dostawca")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("NumerFaPZ")) And t.Item("NumerFaPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NumerFaPZ", "")
                    xmlNode1.InnerText = t.Item("NumerFaPZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataFaPZ")) And t.Item("DataFaPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataFaPZ", "")
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataFaPZ")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If

            Next

            ' Line rows are appended after all PZWartosc elements. The PZWiersz rows are not
            ' matched or nested under a header, so their order follows the table only.
            For Each t As DataRow In xIn.Tables("tbl_MAG_PZWiersz").Rows
                xmlNode = xmlDoc.SelectSingleNode("JPK/PZ")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "PZWiersz", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                If Not IsDBNull(t.Item("Numer2PZ")) And t.Item("Numer2PZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Numer2PZ", "")
                    xmlNode1.InnerText = t.Item("Numer2PZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("KodTowaruPZ")) And t.Item("KodTowaruPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "KodTowaruPZ", "")
                    xmlNode1.InnerText = t.Item("KodTowaruPZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("NazwaTowaruPZ")) And t.Item("NazwaTowaruPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NazwaTowaruPZ", "")
                    xmlNode1.InnerText = t.Item("NazwaTowaruPZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("IloscPrzyjetaPZ")) And t.Item("IloscPrzyjetaPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "IloscPrzyjetaPZ", "")
                    ' Quantities are written like amounts: as the stored text with comma replaced
                    ' by dot.
                    xmlNode1.InnerText = t.Item("IloscPrzyjetaPZ").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("JednostkaMiaryPZ")) And t.Item("JednostkaMiaryPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "JednostkaMiaryPZ", "")
                    xmlNode1.InnerText = t.Item("JednostkaMiaryPZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("CenaJednPZ")) And t.Item("CenaJednPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "CenaJednPZ", "")
                    ' Unit prices go through Kwota rather than the plain comma replacement used
                    ' for the other numbers in the row.
                    xmlNode1.InnerText = Kwota(t.Item("CenaJednPZ").ToString)
                    xmlNode.AppendChild(xmlNode1)
                End If
                ' Only WartoscPozycjiPZ feeds the control sum; header values in WartoscPZ are
                ' never added.
                If Not IsDBNull(t.Item("WartoscPozycjiPZ")) And t.Item("WartoscPozycjiPZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscPozycjiPZ", "")
                    xmlNode1.InnerText = t.Item("WartoscPozycjiPZ").ToString().Replace(",", ".")
                    t.Item("WartoscPozycjiPZ").ToString.Replace(",", ".")
                    ' The sum reads the same dot-decimal text that is written, whatever the
                    ' current culture: "12,50" and "12.50" both add 12.5.
                    dSW += Convert.ToDouble(t.Item("WartoscPozycjiPZ").ToString.Replace(",", "."), CultureInfo.InvariantCulture)
                    xmlNode.AppendChild(xmlNode1)
                End If
            Next
            'kontrolne
            xmlNode = xmlDoc.SelectSingleNode("JPK/PZ")
            ' PZCtrl is written only when the line table has rows. LiczbaPZ is i, the number of
            ' PZWartosc rows, and SumaPZ is the total of the line values. For example, 2 header
            ' rows with lines of 10,00 and 5,5 give LiczbaPZ 2 and SumaPZ 15.50.
            If xIn.Tables("tbl_MAG_PZWiersz").Rows.Count() <> 0 Then
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "PZCtrl", "")
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "LiczbaPZ", "")
                xmlNode2.InnerText = i.ToString
                xmlNode1.AppendChild(xmlNode2)
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "SumaPZ", "")
                ' The format gives at least one integer digit, exactly two decimals and no group
                ' separator, using the current culture's decimal mark. The replacement makes it a
                ' dot: 15.5 becomes "15,50" under Polish culture, then "15.50".
                xmlNode2.InnerText = dSW.ToString("#############0.00").Replace(",", ".")
                xmlNode1.AppendChild(xmlNode2)
                xmlNode.AppendChild(xmlNode1)
            End If
        Catch ex As Exception
            ' During the line loop i no longer advances, so a failure there reports the number of
            ' header rows, followed by the exception text and stack trace.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji PZ pozycja " & i.ToString & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try
        'sekcja WZ wartość
        Try
            ' The WZ section repeats the PZ pattern with its own counter and sum: headers first,
            ' then lines, then WZCtrl.
            i = 0
            Dim dSW As Double = 0
            For Each t As DataRow In xIn.Tables("tbl_MAG_WZWartosc").Rows
                i += 1
                xmlNode = xmlDoc.SelectSingleNode("JPK/WZ")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WZWartosc", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                If Not IsDBNull(t.Item("NumerWZ")) And t.Item("NumerWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NumerWZ", "")
                    xmlNode1.InnerText = t.Item("NumerWZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataWZ")) And t.Item("DataWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataWZ", "")
                    ' Issue dates are cut to yyyy-MM-dd like every other document date.
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataWZ")).ToString("yyyy-MM-dd")
                    If Not IsDBNull(xmlNode1.InnerText) Then
                        xmlNode.AppendChild(xmlNode1)
                    End If
                End If
                If Not IsDBNull(t.Item("WartoscWZ")) And t.Item("WartoscWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscWZ", "")
                    ' WartoscWZ is the header amount. It is written as dot-decimal text but is not
                    ' part of SumaWZ.
                    xmlNode1.InnerText = t.Item("WartoscWZ").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataWydaniaWZ")) And t.Item("DataWydaniaWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataWydaniaWZ", "")
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataWydaniaWZ")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("OdbiorcaWZ")) And t.Item("OdbiorcaWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "OdbiorcaWZ", "")
                    xmlNode1.InnerText = t.Item("OdbiorcaWZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("NumerFaWZ")) And t.Item("NumerFaWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NumerFaWZ", "")
                    ' The null-conditional calls give the same text as the direct assignments
                    ' elsewhere, because DBNull and empty values are already excluded by the
                    ' guard.
                    xmlNode1.InnerText = t?.Item("NumerFaWZ")?.ToString()
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataFaWZ")) And t.Item("DataFaWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataFaWZ", "")
                    xmlNode1.InnerText = Convert.ToDateTime(t?.Item("DataFaWZ")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                '`NumerFaWZ`(String),`DataFaWZ`(Date)
            Next
            ' WZ lines are appended after all WZWartosc elements, in table order.
            For Each t As DataRow In xIn.Tables("tbl_MAG_WZWiersz").Rows
                xmlNode = xmlDoc.SelectSingleNode("JPK/WZ")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WZWiersz", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                If Not IsDBNull(t.Item("Numer2WZ")) And t.Item("Numer2WZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Numer2WZ", "")
                    xmlNode1.InnerText = t.Item("Numer2WZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("KodTowaruWZ")) And t.Item("KodTowaruWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "KodTowaruWZ", "")
                    xmlNode1.InnerText = t.Item("KodTowaruWZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("NazwaTowaruWZ")) And t.Item("NazwaTowaruWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NazwaTowaruWZ", "")
                    xmlNode1.InnerText = t.Item("NazwaTowaruWZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("IloscWydanaWZ")) And t.Item("IloscWydanaWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "IloscWydanaWZ", "")
                    ' The issued quantity is written with a dot as its decimal mark, like the PZ
                    ' quantity.
                    xmlNode1.InnerText = t.Item("IloscWydanaWZ").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("JednostkaMiaryWZ")) And t.Item("JednostkaMiaryWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "JednostkaMiaryWZ", "")
                    xmlNode1.InnerText = t.Item("JednostkaMiaryWZ")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("CenaJednWZ")) And t.Item("CenaJednWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "CenaJednWZ", "")
                    ' WZ unit prices are formatted by Kwota, like the PZ prices.
                    xmlNode1.InnerText = Kwota(t.Item("CenaJednWZ").ToString)
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("WartoscPozycjiWZ")) And t.Item("WartoscPozycjiWZ").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscPozycjiWZ", "")
                    xmlNode1.InnerText = t.Item("WartoscPozycjiWZ").ToString().Replace(",", ".")
                    ' This sum reads the written text as the PZ sum does.
                    dSW += Convert.ToDouble(t.Item("WartoscPozycjiWZ").ToString.Replace(",", "."), CultureInfo.InvariantCulture)
                    xmlNode.AppendChild(xmlNode1)
                End If

            Next
            xmlNode = xmlDoc.SelectSingleNode("JPK/WZ")
            ' WZCtrl follows the PZCtrl rule. LiczbaWZ counts WZWartosc rows, and SumaWZ totals
            ' WartoscPozycjiWZ from the line rows.
            If xIn.Tables("tbl_MAG_WZWiersz").Rows.Count() <> 0 Then
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WZCtrl", "")
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "LiczbaWZ", "")
                xmlNode2.InnerText = i.ToString
                xmlNode1.AppendChild(xmlNode2)
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "SumaWZ", "")
                ' The sum is formatted with two decimals and a dot, as for SumaPZ.
                xmlNode2.InnerText = dSW.ToString("#############0.00").Replace(",", ".")
                xmlNode1.AppendChild(xmlNode2)
                xmlNode.AppendChild(xmlNode1)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji WZ " & i.ToString & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try
        'sekcja RW wartość
        Try
            ' The RW section repeats the pattern. Its headers carry SkadRW and DokadRW instead of
            ' the supplier and invoice fields.
            i = 0
            Dim dSW As Double = 0
            For Each t As DataRow In xIn.Tables("tbl_MAG_RWWartosc").Rows
                i += 1
                xmlNode = xmlDoc.SelectSingleNode("JPK/RW")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "RWWartosc", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                If Not IsDBNull(t.Item("NumerRW")) And t.Item("NumerRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NumerRW", "")
                    xmlNode1.InnerText = t.Item("NumerRW")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataRW")) And t.Item("DataRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataRW", "")
                    ' Dates in RW headers are written as yyyy-MM-dd, and a non-date value aborts
                    ' the section.
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataRW")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("WartoscRW")) And t.Item("WartoscRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscRW", "")
                    ' Header amounts are copied as dot-decimal text and are not summed.
                    xmlNode1.InnerText = t.Item("WartoscRW").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataWydaniaRW")) And t.Item("DataWydaniaRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataWydaniaRW", "")
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataWydaniaRW")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("SkadRW")) And t.Item("SkadRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "SkadRW", "")
                    xmlNode1.InnerText = t.Item("SkadRW")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DokadRW")) And t.Item("DokadRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DokadRW", "")
                    xmlNode1.InnerText = t.Item("DokadRW")
                    xmlNode.AppendChild(xmlNode1)
                End If

            Next
            ' RW lines are appended after all RWWartosc elements, in table order.
            For Each t As DataRow In xIn.Tables("tbl_MAG_RWWiersz").Rows
                xmlNode = xmlDoc.SelectSingleNode("JPK/RW")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "RWWiersz", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                If Not IsDBNull(t.Item("Numer2RW")) And t.Item("Numer2RW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Numer2RW", "")
                    xmlNode1.InnerText = t.Item("Numer2RW")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("KodTowaruRW")) And t.Item("KodTowaruRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "KodTowaruRW", "")
                    xmlNode1.InnerText = t.Item("KodTowaruRW")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("NazwaTowaruRW")) And t.Item("NazwaTowaruRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NazwaTowaruRW", "")
                    xmlNode1.InnerText = t.Item("NazwaTowaruRW")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("IloscWydanaRW")) And t.Item("IloscWydanaRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "IloscWydanaRW", "")
                    xmlNode1.InnerText = t.Item("IloscWydanaRW").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("JednostkaMiaryRW")) And t.Item("JednostkaMiaryRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "JednostkaMiaryRW", "")
                    xmlNode1.InnerText = t.Item("JednostkaMiaryRW")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("CenaJednRW")) And t.Item("CenaJednRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "CenaJednRW", "")
                    ' RW unit prices use Kwota, like the other kinds.
                    xmlNode1.InnerText = Kwota(t.Item("CenaJednRW").ToString)
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("WartoscPozycjiRW")) And t.Item("WartoscPozycjiRW").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscPozycjiRW", "")
                    xmlNode1.InnerText = t.Item("WartoscPozycjiRW").ToString().Replace(",", ".")
                    ' This sum reads the written text as the PZ sum does.
                    dSW += Convert.ToDouble(t.Item("WartoscPozycjiRW").ToString.Replace(",", "."), CultureInfo.InvariantCulture)
                    xmlNode.AppendChild(xmlNode1)
                End If

            Next
            xmlNode = xmlDoc.SelectSingleNode("JPK/RW")
            ' RWCtrl is added only when RW lines exist. It carries the header count i and the
            ' line-value sum.
            If xIn.Tables("tbl_MAG_RWWiersz").Rows.Count() <> 0 Then
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "RWCtrl", "")
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "LiczbaRW", "")
                xmlNode2.InnerText = i.ToString
                xmlNode1.AppendChild(xmlNode2)
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "SumaRW", "")
                xmlNode2.InnerText = dSW.ToString("#############0.00").Replace(",", ".")
                xmlNode1.AppendChild(xmlNode2)
                xmlNode.AppendChild(xmlNode1)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & i.ToString & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try
        'sekcja MM wartość
        Try
            ' The MM section repeats the pattern with SkadMM and DokadMM headers. Only its sum
            ' parsing differs, accepting either decimal mark.
            i = 0
            Dim dSW As Double = 0
            For Each t As DataRow In xIn.Tables("tbl_MAG_MMWartosc").Rows
                i += 1
                xmlNode = xmlDoc.SelectSingleNode("JPK/MM")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "MMWartosc", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                If Not IsDBNull(t.Item("NumerMM")) And t.Item("NumerMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NumerMM", "")
                    xmlNode1.InnerText = t.Item("NumerMM")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataMM")) And t.Item("DataMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataMM", "")
                    ' MM dates follow the same yyyy-MM-dd rule as the other kinds.
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataMM")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("WartoscMM")) And t.Item("WartoscMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscMM", "")
                    xmlNode1.InnerText = t.Item("WartoscMM").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DataWydaniaMM")) And t.Item("DataWydaniaMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DataWydaniaMM", "")
                    xmlNode1.InnerText = Convert.ToDateTime(t.Item("DataWydaniaMM")).ToString("yyyy-MM-dd")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("SkadMM")) And t.Item("SkadMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "SkadMM", "")
                    xmlNode1.InnerText = t.Item("SkadMM")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("DokadMM")) And t.Item("DokadMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "DokadMM", "")
                    xmlNode1.InnerText = t.Item("DokadMM")
                    xmlNode.AppendChild(xmlNode1)
                End If

            Next
            ' MM lines are appended after all MMWartosc elements, in table order.
            For Each t As DataRow In xIn.Tables("tbl_MAG_MMWiersz").Rows
                xmlNode = xmlDoc.SelectSingleNode("JPK/MM")
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "MMWiersz", "")
                xmlNode.AppendChild(xmlNode1)
                xmlNode = xmlNode1
                If Not IsDBNull(t.Item("Numer2MM")) And t.Item("Numer2MM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "Numer2MM", "")
                    xmlNode1.InnerText = t.Item("Numer2MM")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("KodTowaruMM")) And t.Item("KodTowaruMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "KodTowaruMM", "")
                    xmlNode1.InnerText = t.Item("KodTowaruMM")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("NazwaTowaruMM")) And t.Item("NazwaTowaruMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "NazwaTowaruMM", "")
                    xmlNode1.InnerText = t.Item("NazwaTowaruMM")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("IloscWydanaMM")) And t.Item("IloscWydanaMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "IloscWydanaMM", "")
                    xmlNode1.InnerText = t.Item("IloscWydanaMM").ToString().Replace(",", ".")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("JednostkaMiaryMM")) And t.Item("JednostkaMiaryMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "JednostkaMiaryMM", "")
                    xmlNode1.InnerText = t.Item("JednostkaMiaryMM")
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("CenaJednMM")) And t.Item("CenaJednMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "CenaJednMM", "")
                    ' CType turns the price into a String before Kwota. DBNull cannot reach here
                    ' because of the guard above.
                    xmlNode1.InnerText = Kwota(CType(t.Item("CenaJednMM"), String))
                    xmlNode.AppendChild(xmlNode1)
                End If
                If Not IsDBNull(t.Item("WartoscPozycjiMM")) And t.Item("WartoscPozycjiMM").ToString <> "" Then
                    xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "WartoscPozycjiMM", "")
                    xmlNode1.InnerText = t.Item("WartoscPozycjiMM").ToString().Replace(",", ".")
                    ' The dot form is tried first and the Polish comma form second, whatever the
                    ' current culture, so "12,5" and "12.5" both add 12.5. If both parses fail,
                    ' the event is raised and "" returned.
                    Try
                        dSW += Convert.ToDouble(t.Item("WartoscPozycjiMM").ToString().Replace(",", "."), CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        Try
                            dSW += Convert.ToDouble(t.Item("WartoscPozycjiMM").ToString().Replace(".", ","), CultureInfo.GetCultureInfo("pl-PL"))
                        Catch ex1 As Exception
                            ' This Return leaves the method from inside the nested Try, so the MM
                            ' section's outer Catch does not run and no file is saved.
                            RaiseEvent XmlCreationFailed("Błąd PZ pozycja " & i.ToString & ": " & ex.Message & ex.StackTrace)
                            Return ""
                        End Try

                    End Try
                    xmlNode.AppendChild(xmlNode1)
                End If
            Next
            xmlNode = xmlDoc.SelectSingleNode("JPK/MM")
            ' MMCtrl follows the same rule: written only when MM lines exist, with the header
            ' count and the two-decimal, dot-decimal line sum.
            If xIn.Tables("tbl_MAG_MMWiersz").Rows.Count() <> 0 Then
                xmlNode1 = xmlDoc.CreateNode(XmlNodeType.Element, "MMCtrl", "")
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "LiczbaMM", "")
                xmlNode2.InnerText = i.ToString
                xmlNode1.AppendChild(xmlNode2)
                xmlNode2 = xmlDoc.CreateNode(XmlNodeType.Element, "SumaMM", "")
                xmlNode2.InnerText = dSW.ToString("#############0.00").Replace(",", ".")
                xmlNode1.AppendChild(xmlNode2)
                xmlNode.AppendChild(xmlNode1)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji MM pozycja " & i.ToString & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try

        'Write xml file
        Try
            ' Saving happens only after every section succeeded, so an earlier failure leaves no
            ' new file, and an existing file at sFile is left as it was. A successful save
            ' overwrites any existing file.
            xmlDoc.Save(sFile)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            Return ""
        End Try
        'Validate
        sErr = ValidateJpkVAT2Xml(sFile)
        ' With bCreateIncorrect set, the path is returned even when validation reported errors,
        ' and no event is raised. Otherwise any validation text raises the event and "" is
        ' returned.
        If sErr = "" Or bCreateIncorrect = True Then
            Return sFile
        Else
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sErr)
            Return ""
        End If
    End Function

End Class
