Imports System.IO
Imports System.Xml

Partial Public Class Functions

    ''' <summary>
    ''' Builds the JPK_V7 document from the data set and saves it. It returns the saved file path,
    ''' or "" after raising XmlCreationFailed. The header fields always come from row 0 of
    ''' tbl_NaglowekJPK_VAT, and the taxpayer fields come from row 0 of tbl_PodmiotJPK_VAT.
    ''' </summary>
    Public Function GenerateJpkXml_V7(ByVal xIn As DataSet, ByVal sTargetFile As String, ByVal osobaFizyczna As Boolean) As String
        ' create a XML document containing data from the input data set

        Dim pozycja As Integer
        ' Counts purchase rows separately from pozycja. It becomes each LpZakupu, then
        ' LiczbaWierszyZakupow, and it is the row number in the purchase error message. pozycja
        ' serves the declaration and sales rows.
        Dim pozycjaZakup As Integer
        ' This single path is used for the save, for the validation call and as the return value
        ' on success, so the caller gets back the same file that was checked.
        Dim XMLfinalFile As String
        ' VB string comparison treats Nothing as equal to "", so a Nothing target also takes the
        ' temporary-file branch and never reaches the save as a null path.
        If (sTargetFile = "") Then
            ' A GUID file name in the temp folder lets calls with an empty target run without
            ' overwriting each other's files.
            XMLfinalFile = Path.GetTempPath & Guid.NewGuid().ToString() & ".xml"
        Else
            ' The given path is used unchanged. A missing folder or an invalid name is not
            ' detected here and shows up only when the document is saved, through the save error
            ' event.
            XMLfinalFile = sTargetFile
        End If

        ' create XML document
        Dim XMLdoc As New XmlDocument()
        ' Save writes the bytes in the encoding named by this declaration, so the file is UTF-8.
        Dim XMLdec As XmlDeclaration = XMLdoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        XMLdec.Encoding = "UTF-8"
        ' XmlDocument accepts an XML declaration only as its first child, so it has to be appended
        ' before the JPK root element is added.
        XMLdoc.AppendChild(XMLdec)
        XMLdoc.PreserveWhitespace = False

        ' create JPK root node
        Dim root As XmlNode
        ' eOut and eElem are reused throughout the method. In the header parts, eElem is the same
        ' node as eOut, viewed as XmlElement so attributes can be set. In the declaration, sales
        ' and purchase parts, eOut holds the parent being filled (PozycjeSzczegolowe, a
        ' SprzedazWiersz or ZakupWiersz, or a Ctrl section) and eElem holds the child just
        ' created. Assigning CreateNode's XmlNode to XmlElement is an implicit narrowing
        ' conversion. Together with the late-bound Object-to-String conversions, this compiles
        ' only with Option Strict Off.
        Dim eOut As XmlNode
        Dim eElem As XmlElement
        ' Every element in the body is created with an empty namespace URI, except the etd ones
        ' under OsobaFizyczna. Setting an xmlns attribute later does not change that URI on the
        ' in-memory nodes, so the unprefixed XPath lookups further down still find them.
        Dim eJPK As XmlNode = XMLdoc.CreateNode(XmlNodeType.Element, "JPK", "")
        ' ejpk_e is the same node as eJPK, typed as XmlElement to reach SetAttribute. The header
        ' row is first read just below, before any Try block. An empty or missing
        ' tbl_NaglowekJPK_VAT, or a DBNull kodSystemowy, therefore throws to the caller instead of
        ' raising XmlCreationFailed.
        Dim ejpk_e As XmlElement = eJPK

        ' set XMLNameSpace attribute
        Dim v_kodSystemowy As String = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("kodSystemowy")
        ' If the code contains both V7M and V7K, the V7K namespace is set second and wins. If it
        ' contains neither, no default namespace is written.
        If v_kodSystemowy.Contains("V7M") = True Then ejpk_e.SetAttribute("xmlns", sV7M_NameSpace)
        If v_kodSystemowy.Contains("V7K") = True Then ejpk_e.SetAttribute("xmlns", sV7K_NameSpace)

        ' The etd prefix is declared on the root so that the etd: elements under OsobaFizyczna
        ' serialize with this prefix and are not redeclared on each one.
        ejpk_e.SetAttribute("xmlns:etd", sEtdNameSpace3)

        'create XML Naglowek section
        XMLdoc.AppendChild(eJPK)
        ' Naglowek and Podmiot1 are created empty and appended before any data is read, which
        ' fixes their order under JPK. The blocks below find them again by XPath to fill them in.
        eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        eJPK.AppendChild(eOut)

        'create XML Podmiot1 section
        eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        ' Podmiot1 follows Naglowek under JPK. It gets its rola attribute and a single child
        ' later, and which child depends on the taxpayer branch.
        eJPK.AppendChild(eOut)
        root = eOut

        ' A failure anywhere in this header block raises the event with the header message and
        ' returns "" before anything is saved, so this call writes no file.
        Try
            'fill in data for Naglowek section
            root = XMLdoc.SelectSingleNode("JPK/Naglowek")
            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            ' eElem becomes a second reference to KodFormularza so that its two attributes can be
            ' set. They are serialized in the order they are set: wersjaSchemy first, then
            ' kodSystemowy.
            eElem = eOut

            ' Attribute values are converted late-bound from Object to String. A DBNull in any of
            ' these header columns throws and ends in the catch below.
            eElem.SetAttribute("wersjaSchemy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("wersjaSchemy"))
            ' The kodSystemowy attribute reuses the value read earlier for the namespace choice.
            ' The attribute and the default namespace therefore always come from the same text.
            eElem.SetAttribute("kodSystemowy", v_kodSystemowy)
            ' The element text is also converted late-bound from the column value. A DBNull here
            ' therefore ends in the header catch rather than producing an empty element.
            eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            root.AppendChild(eOut)

            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            ' WariantFormularza is copied with no range check. An integer column value of 1
            ' becomes the text "1".
            eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")
            root.AppendChild(eOut)

            ' Convert.ToDateTime takes a DateTime value directly or parses text with the current
            ' culture. A DBNull or unparsable text throws and ends in the header catch. In the
            ' custom pattern, ':' is the culture's time separator and the '-' characters are
            ' literal.
            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' The 'T' is not a format specifier, so it is copied literally. The result is a
            ' 24-hour local timestamp with no fraction and no offset.
            eOut.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            root.AppendChild(eOut)

            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "NazwaSystemu", "")
            ' The system name is fixed text and is not read from the data set.
            eOut.InnerText = "e-JPK"
            root.AppendChild(eOut)

            ' CelZlozenia takes its text from the header row, but its poz attribute is always the
            ' fixed value P_7.
            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia")
            eElem = eOut
            eElem.SetAttribute("poz", "P_7")
            root.AppendChild(eOut)

            ' The append order of these header children is their order in the saved Naglowek:
            ' KodFormularza, WariantFormularza, DataWytworzeniaJPK, NazwaSystemu, CelZlozenia,
            ' KodUrzedu, Rok, Miesiac.
            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodUrzedu")
            root.AppendChild(eOut)

            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Rok", "")
            ' Rok and Miesiac are written through the default string conversion. An integer month
            ' of 3 becomes "3" with no leading zero, while a text column keeps whatever padding it
            ' holds.
            eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Rok")
            root.AppendChild(eOut)

            eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Miesiac", "")
            eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Miesiac")
            root.AppendChild(eOut)

        Catch ex As Exception
            ' The message carries only the exception text. The partly built document exists only
            ' in the local XmlDocument and goes out of scope with this return.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            Return ""
        End Try

        ' A failure in either taxpayer branch raises the event with the taxpayer message and
        ' returns "". A missing column, which makes the Item lookup throw, or a DBNull in a
        ' required field stops the whole generation.
        Try
            ' The branch depends only on the text of OSOBA_FIZYCZNA in row 0. Anything other than
            ' exactly "True" takes the organisation path, including DBNull (which prints as "")
            ' and lowercase "true".
            If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("OSOBA_FIZYCZNA")?.ToString() <> "True" Then
                'Organizacja niefizyczna
                root = XMLdoc.SelectSingleNode("JPK/Podmiot1")
                ' On this path OsobaNiefizyczna is the only child of Podmiot1.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "OsobaNiefizyczna", "")
                eElem = root
                ' The rola attribute goes on Podmiot1 itself, because eElem points to root here
                ' and not to the new child.
                eElem.SetAttribute("rola", "Podatnik")
                ' OsobaNiefizyczna is appended before its children exist, so the XPath lookup that
                ' follows can find it and fill it.
                root.AppendChild(eOut)

                ' fill in data for Podmiot1\OsobaNieFizyczna section
                root = XMLdoc.SelectSingleNode("JPK/Podmiot1/OsobaNiefizyczna")
                ' NIP and PelnaNazwa are required here because their text goes through a
                ' late-bound conversion, which throws on DBNull. Email and Telefon, by contrast,
                ' are checked for DBNull first.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "NIP", "")
                eOut.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
                root.AppendChild(eOut)

                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "PelnaNazwa", "")
                ' InnerText stores the value as a text node, so characters such as & or < in the
                ' name are escaped when the file is saved and do not break the markup.
                eOut.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
                root.AppendChild(eOut)

                ' Email sits after PelnaNazwa and before Telefon, and both are optional.
                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")) = False Then
                    ' A non-null Email of five characters or fewer is skipped without any message.
                    If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email").ToString.Length > 5 Then
                        eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Email", "")
                        ' IIf evaluates both branches, but DBNull is already excluded above, so
                        ' the column value is always the one taken.
                        eOut.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email"))
                        root.AppendChild(eOut)
                    End If
                End If

                ' Telefon has no length test. Any non-null value is written, so an empty string
                ' produces an empty Telefon element.
                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")) = False Then
                    eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Telefon", "")
                    ' IIf returns Object. Because DBNull is already excluded, the column value is
                    ' what gets converted late-bound into the element text.
                    eOut.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon"))
                    root.AppendChild(eOut)
                End If

            Else
                'Osoba fizyczna
                root = XMLdoc.SelectSingleNode("JPK/Podmiot1")
                ' The natural-person path follows the organisation path: the rola attribute again
                ' goes on Podmiot1, and OsobaFizyczna is its only child.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "OsobaFizyczna", "")
                eElem = root
                eElem.SetAttribute("rola", "Podatnik")
                root.AppendChild(eOut)

                'fill in data for Podmiot1\OsobaFizyczna section
                root = XMLdoc.SelectSingleNode("JPK/Podmiot1/OsobaFizyczna")
                ' For a natural person the identity fields are created in the etd namespace. The
                ' NIP under OsobaNiefizyczna has an empty namespace.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace3)
                ' This CreateNode overload takes a prefix, a local name and a namespace URI, in
                ' that order. The element is therefore etd:NIP in the sEtdNameSpace3 namespace.
                eOut.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
                root.AppendChild(eOut)

                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "etd", "ImiePierwsze", sEtdNameSpace3)
                ' The IMIE column feeds etd:ImiePierwsze and the NAZWISKO column feeds
                ' etd:Nazwisko. Both use late-bound conversion, so a DBNull in either throws and
                ' ends in the taxpayer catch.
                eOut.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("IMIE")
                root.AppendChild(eOut)

                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "etd", "Nazwisko", sEtdNameSpace3)
                eOut.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NAZWISKO")
                root.AppendChild(eOut)

                ' DataUrodzenia comes after the name and is the last etd element. The Email and
                ' Telefon elements after it are in the empty namespace, as on the organisation
                ' path.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "etd", "DataUrodzenia", sEtdNameSpace3)
                ' The text comes from the column's default string conversion. The column must
                ' therefore already hold the date in the form the schema expects, because a
                ' DateTime value would print in the current culture's format.
                eOut.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("DATAURODZENIA")
                root.AppendChild(eOut)

                ' Email and Telefon follow the same rules here as for an organisation: Email needs
                ' more than five characters, and Telefon only needs to be non-null.
                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")) = False Then
                    If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email").ToString.Length > 5 Then
                        eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Email", "")
                        eOut.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email"))
                        root.AppendChild(eOut)
                    End If
                End If

                ' Telefon is again the last child, written for any non-null value including an
                ' empty one.
                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")) = False Then
                    eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Telefon", "")
                    eOut.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon"))
                    root.AppendChild(eOut)
                End If
            End If

        Catch ex As Exception
            ' As in the header block, this returns "" before anything is saved.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Podmiotu: " & ex.Message)
            Return ""
        End Try

        'Deklaracja
        root = XMLdoc.SelectSingleNode("JPK")
        ' Any failure in the declaration block is reported with pozycja and the stack trace, and
        ' generation stops. This includes a FormatException from a non-numeric P_ value and an
        ' ArgumentException from a missing column.
        Try
            ' pozycja counts declaration rows and is used only in this block's error message.
            pozycja = 0 'deklaracja
            ' Only the P_ values come from the declaration row. KodFormularzaDekl, its attributes,
            ' WariantFormularzaDekl and Kwartal are read from row 0 of tbl_NaglowekJPK_VAT. With
            ' no declaration rows the loop body never runs and no Deklaracja element is written.
            For Each deklaracjaJPK_VAT As DataRow In xIn.Tables("tbl_DeklaracjaJPK_VAT").Rows

                pozycja = pozycja + 1
                ' On the first pass root is the JPK element, so Deklaracja becomes JPK's third
                ' child, after Naglowek and Podmiot1.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Deklaracja", "")
                root.AppendChild(eOut)

                ' This Naglowek belongs to Deklaracja and is separate from the file header
                ' Naglowek directly under JPK. The paths JPK/Naglowek and JPK/Deklaracja/Naglowek
                ' keep the two apart.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
                ' SelectSingleNode returns the first Deklaracja child of root.
                root.SelectSingleNode("Deklaracja").AppendChild(eOut)

                ' root now points at the declaration header. The optional elements below are added
                ' to it in the order KodFormularzaDekl, WariantFormularzaDekl, Kwartal.
                root = XMLdoc.SelectSingleNode("JPK/Deklaracja/Naglowek")
                ' An empty string or a DBNull skips this element.
                If String.IsNullOrEmpty(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularzaDekl").ToString) = False Then
                    ' KodFormularzaDekl is optional, but once it is written all four of its
                    ' attributes are required. A DBNull in any of the v7_ columns throws on
                    ' conversion.
                    eOut = XMLdoc.CreateNode(XmlNodeType.Element, "KodFormularzaDekl", "")
                    eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularzaDekl")
                    ' eElem is pointed at the new KodFormularzaDekl so that the attribute calls
                    ' below act on it and not on the declaration header.
                    eElem = eOut
                    ' The declaration's KodFormularzaDekl takes its attributes from the v7_
                    ' columns, which are separate from the file header's wersjaSchemy and
                    ' kodSystemowy.
                    eElem.SetAttribute("wersjaSchemy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_wersjaSchemy"))
                    eElem.SetAttribute("kodSystemowy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_kodSystemowy"))
                    eElem.SetAttribute("rodzajZobowiazania", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_RodzajZobowiazania"))
                    eElem.SetAttribute("kodPodatku", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_kodPodatku"))

                    root.AppendChild(eOut)
                End If

                root = XMLdoc.SelectSingleNode("JPK/Deklaracja/Naglowek")
                ' WariantFormularzaDekl uses the same empty-or-DBNull test on its own. It can be
                ' written even when KodFormularzaDekl was left out.
                If String.IsNullOrEmpty(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularzaDekl").ToString) = False Then
                    eOut = XMLdoc.CreateNode(XmlNodeType.Element, "WariantFormularzaDekl", "")
                    eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularzaDekl")
                    root.AppendChild(eOut)
                End If

                ' Kwartal is left out when its value prints as "". Otherwise it is written as
                ' text, so a value of 2 becomes "2".
                If String.IsNullOrEmpty(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Kwartal").ToString) = False Then
                    eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Kwartal", "")
                    eOut.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Kwartal")
                    root.AppendChild(eOut)
                End If

                ' From this point eOut is PozycjeSzczegolowe, and every P_ element below is
                ' appended to it in the order written here.
                root = XMLdoc.SelectSingleNode("JPK")
                ' PozycjeSzczegolowe is appended to the first Deklaracja after its Naglowek. It
                ' stays in eOut for all the P_ blocks below.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "PozycjeSzczegolowe", "")
                root.SelectSingleNode("Deklaracja").AppendChild(eOut)

                ' POLE holds both the column name read from the row and the element name written,
                ' so renaming an element also means renaming the column. Each block creates its
                ' element before testing the value, and an element that is never appended does not
                ' reach the document.
                POLE = "P_10"
                ' A column missing from the declaration table throws on the Item lookup below. So
                ' does non-numeric text other than "NULL", which Convert.ToDecimal rejects. Either
                ' one stops the declaration.
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")

                ' The text "NULL" and an empty value are both treated as absent.
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    ' The value is rounded to a whole number, halves up: "1234,50" gives 1235
                    ' and "1234,49" gives 1234. The text "NULL" and an empty value
                    ' (DBNull prints as "") leave the element out of PozycjeSzczegolowe
                    ' altogether.
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    ' Appending to eOut makes P_10, when present, the first child of
                    ' PozycjeSzczegolowe.
                    eOut.AppendChild(eElem)
                End If

                ' P_11 repeats the P_10 block with only POLE changed. The amount is rounded to a
                ' whole number and left out when it is "NULL" or empty.
                POLE = "P_11"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    ' AwayFromZero applies to negatives as well: "-1234,5" becomes -1235 and
                    ' "-1234,4" becomes -1234.
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_12"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then

                Else
                    ' The text comes from the column's own ToString and is parsed back by
                    ' Convert.ToDecimal, both under the current culture. A decimal 1500.4
                    ' therefore reads back as 1500.4 and is written as "1500". Text stored as
                    ' "1500,4" in a culture with a decimal dot is different: the comma is taken as
                    ' a group separator and the value parses as 15004.
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_13"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_14"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_15"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_16"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_17"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_18"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_19"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If


                POLE = "P_20"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_21"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                    eElem.InnerText = "0"
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                ' From P_22 on, the blocks keep the same whole-number rule. The element order in
                ' PozycjeSzczegolowe is simply the order of these blocks.
                POLE = "P_22"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_23"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_24"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_25"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_26"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_27"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_28"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_29"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_30"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_31"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                    eElem.InnerText = "0"
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_32"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_33"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_34"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_35"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If
                POLE = "P_36"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_37"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_38"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_39"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                ' No P_ value is computed from another one in this method. Each is read from its
                ' own column, so any sums between fields must already hold in the data set.
                POLE = "P_40"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_41"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_42"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_43"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_44"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_45"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If


                POLE = "P_46"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_47"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If


                POLE = "P_48"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If


                POLE = "P_49"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If


                POLE = "P_50"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If
                POLE = "P_51"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_52"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_53"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If
                POLE = "P_54"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If
                POLE = "P_55"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                ' This flag is written as "1" only when the value prints exactly as "1,0000",
                ' which needs a culture with a decimal comma and a four-place scale. "1", "1.0000"
                ' or True leave the element out.
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If
                ' P_56 to P_59 use the same "1,0000" test as P_55. A decimal 1 stored with four
                ' decimal places matches, while "0,0000", "NULL", a DBNull or a value such as
                ' "1,00" leave the element out.
                POLE = "P_56"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If
                POLE = "P_57"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If
                POLE = "P_58"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If

                POLE = "P_59"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If

                ' P_60 goes back to the whole-number rule and comes after the P_55 to P_59 flags.
                POLE = "P_60"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_61"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")

                ' P_61 is written verbatim, without rounding. Only the exact text "0.00" counts as
                ' absent, so other spellings of zero are written.
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "0.00" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = deklaracjaJPK_VAT.Item(POLE).ToString
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_62"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    ' A P_62 value of 0,4 rounds to 0 and is still written as "0", because only
                    ' "NULL" and empty values are excluded.
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                ' P_63 to P_67 form a second run of "1,0000" flags. They sit between P_62 and P_68
                ' in the output.
                POLE = "P_63"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")

                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If

                POLE = "P_64"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If
                POLE = "P_65"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If
                POLE = "P_66"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If
                POLE = "P_67"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "1,0000" Then
                    eElem.InnerText = "1"
                    eOut.AppendChild(eElem)
                Else
                End If

                ' P_68 and P_69 use the whole-number rule, like P_60 and P_62.
                POLE = "P_68"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                POLE = "P_69"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                Else
                    eElem.InnerText = Math.Round(Convert.ToDecimal(deklaracjaJPK_VAT.Item(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    eOut.AppendChild(eElem)
                End If

                ' P_ORDZU, when written, is the last child of PozycjeSzczegolowe. A value of
                ' "NULL" or an empty value leaves it out.
                POLE = "P_ORDZU"
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, POLE, "")
                If deklaracjaJPK_VAT.Item(POLE).ToString = "NULL" Or deklaracjaJPK_VAT.Item(POLE).ToString = "" Then
                    eElem.InnerText = ""
                Else
                    ' P_ORDZU is written verbatim, without any numeric conversion.
                    eElem.InnerText = deklaracjaJPK_VAT.Item(POLE).ToString
                    eOut.AppendChild(eElem)
                End If

                ' Pouczenia is always "1" and is appended after PozycjeSzczegolowe under the first
                ' JPK/Deklaracja.
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Pouczenia", "")
                ' root is left on the declaration after this. The code after the loop selects JPK
                ' again before adding Ewidencja.
                root = XMLdoc.SelectSingleNode("JPK/Deklaracja")
                eOut.InnerText = "1"
                ' Pouczenia follows PozycjeSzczegolowe as the last child of the declaration.
                root.AppendChild(eOut)
            Next
        Catch ex As Exception
            ' pozycja is the 1-based number of the declaration row being processed. The message
            ' includes the stack trace.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & pozycja.ToString() & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try

        ' Ewidencja is added even when the sales and purchase tables have no rows. It then holds
        ' only the two Ctrl sections, with zero counts and "0.00" totals.
        root = XMLdoc.SelectSingleNode("JPK")
        ' Ewidencja is appended after the declaration, so it comes after Deklaracja in the output.
        eOut = XMLdoc.CreateNode(XmlNodeType.Element, "Ewidencja", "")
        root.AppendChild(eOut)

        ' fill in sales data
        root = XMLdoc.SelectSingleNode("JPK/Ewidencja")
        Try
            ' root stays on Ewidencja through both loops. Every SprzedazWiersz, the SprzedazCtrl,
            ' every ZakupWiersz and the ZakupCtrl are direct children of it, in that order.
            root = XMLdoc.SelectSingleNode("JPK/Ewidencja")

            ' add a SprzedazWiersz sub-sections for each sale document
            Try
                ' pozycja is reset for the sales rows. It becomes each LpSprzedazy and, after the
                ' loop, LiczbaWierszySprzedazy.
                pozycja = 0 'sprzedaz
                ' The output tax total accumulates across all sales rows as a Double and is
                ' formatted only once, for PodatekNalezny.
                Dim sprzedazVatCtrl_Kwota_2 As Double = 0
                ' Rows are processed in table order. The Tables indexer returns Nothing for an
                ' unknown name, so a missing sales table throws here and ends in the sales catch.
                For Each sprzedazJPK_VAT As DataRow In xIn.Tables("tbl_SprzedazJPK_VAT").Rows

                    pozycja = pozycja + 1
                    ' Each SprzedazWiersz is attached to Ewidencja before its children are added.
                    ' A row that fails partway stays attached, but the catch returns "" and the
                    ' document is never saved.
                    eOut = XMLdoc.CreateNode(XmlNodeType.Element, "SprzedazWiersz", "")
                    root.AppendChild(eOut)
                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "LpSprzedazy", "")
                    ' LpSprzedazy is a 1-based sequence in data-table order, not a value taken
                    ' from the source row.
                    eElem.InnerText = pozycja.ToString
                    eOut.AppendChild(eElem)

                    ' And evaluates both operands. This still works for DBNull because its
                    ' ToString gives "", so the second test is false as well.
                    If IsDBNull(sprzedazJPK_VAT.Item("KodKrajuNadaniaTIN")) = False And sprzedazJPK_VAT.Item("KodKrajuNadaniaTIN").ToString <> "" Then
                        ' KodKrajuNadaniaTIN is optional and, when present, comes right after
                        ' LpSprzedazy.
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "KodKrajuNadaniaTIN", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("KodKrajuNadaniaTIN")), "", sprzedazJPK_VAT.Item("KodKrajuNadaniaTIN"))
                        eOut.AppendChild(eElem)
                    End If

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "NrKontrahenta", "")
                    ' The contractor number, name, document and issue date are always written, and
                    ' they are empty when the column is DBNull.
                    eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("NrKontrahenta")), "", sprzedazJPK_VAT.Item("NrKontrahenta"))
                    eOut.AppendChild(eElem)

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "NazwaKontrahenta", "")
                    eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("NazwaKontrahenta")), "", sprzedazJPK_VAT.Item("NazwaKontrahenta"))
                    eOut.AppendChild(eElem)

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "DowodSprzedazy", "")
                    ' DowodSprzedazy is copied as text, so leading zeros or spaces in the document
                    ' number are kept as they are.
                    eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("DowodSprzedazy")), "", sprzedazJPK_VAT.Item("DowodSprzedazy"))
                    eOut.AppendChild(eElem)

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "DataWystawienia", "")
                    ' Dates are written through the column's default string conversion, so the
                    ' column must already hold the text form expected in the file.
                    eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("DataWystawienia")), "", sprzedazJPK_VAT.Item("DataWystawienia"))
                    eOut.AppendChild(eElem)

                    ' DataSprzedazy is optional and follows DataWystawienia. A DBNull or empty
                    ' value leaves it out.
                    If IsDBNull(sprzedazJPK_VAT.Item("DataSprzedazy")) = False And sprzedazJPK_VAT.Item("DataSprzedazy").ToString <> "" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "DataSprzedazy", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("DataSprzedazy")), "", sprzedazJPK_VAT.Item("DataSprzedazy"))
                        eOut.AppendChild(eElem)
                    End If

                    ' TypDokumentu is optional and follows the dates. Its text is read again in
                    ' the amounts loop below, where it decides whether K_ amounts are written for
                    ' the row.
                    If IsDBNull(sprzedazJPK_VAT.Item("TypDokumentu")) = False And sprzedazJPK_VAT.Item("TypDokumentu").ToString <> "" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "TypDokumentu", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("TypDokumentu")), "", sprzedazJPK_VAT.Item("TypDokumentu"))
                        eOut.AppendChild(eElem)
                    End If

                    ' Each flag is written as "1" only when the column prints "True", and
                    ' otherwise it is left out. The blocks run in this fixed sequence, which is
                    ' the order the elements appear in the row.
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_01")) = False And sprzedazJPK_VAT.Item("GTU_01").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_01", "")
                        ' The condition already excludes DBNull, so IIf always yields "1". Each
                        ' flag element is either absent or "1", never "0".
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_01")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_02")) = False And sprzedazJPK_VAT.Item("GTU_02").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_02", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_02")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_03")) = False And sprzedazJPK_VAT.Item("GTU_03").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_03", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_03")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_04")) = False And sprzedazJPK_VAT.Item("GTU_04").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_04", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_04")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_05")) = False And sprzedazJPK_VAT.Item("GTU_05").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_05", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_05")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_06")) = False And sprzedazJPK_VAT.Item("GTU_06").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_06", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_06")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_07")) = False And sprzedazJPK_VAT.Item("GTU_07").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_07", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_07")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_08")) = False And sprzedazJPK_VAT.Item("GTU_08").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_08", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_08")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_09")) = False And sprzedazJPK_VAT.Item("GTU_09").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_09", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_09")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_10")) = False And sprzedazJPK_VAT.Item("GTU_10").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_10", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_10")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_11")) = False And sprzedazJPK_VAT.Item("GTU_11").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_11", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_11")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_12")) = False And sprzedazJPK_VAT.Item("GTU_12").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_12", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_12")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("GTU_13")) = False And sprzedazJPK_VAT.Item("GTU_13").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "GTU_13", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("GTU_13")), "", "1")
                        eOut.AppendChild(eElem)
                    End If

                    ' SW, EE, TP, TT_WNT, TT_D, MR_T, MR_UZ, I_42, I_63, B_SPV, B_SPV_DOSTAWA,
                    ' B_MPV_PROWIZJA and MPP use the same "True" test as the GTU flags. A Boolean
                    ' column prints "True" in any culture, while an integer 1 prints "1" and is
                    ' left out.
                    If IsDBNull(sprzedazJPK_VAT.Item("SW")) = False And sprzedazJPK_VAT.Item("SW").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "SW", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("SW")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("EE")) = False And sprzedazJPK_VAT.Item("EE").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "EE", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("EE")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("TP")) = False And sprzedazJPK_VAT.Item("TP").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "TP", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("TP")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("TT_WNT")) = False And sprzedazJPK_VAT.Item("TT_WNT").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "TT_WNT", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("TT_WNT")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("TT_D")) = False And sprzedazJPK_VAT.Item("TT_D").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "TT_D", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("TT_D")), "", "1")
                        eOut.AppendChild(eElem)
                    End If

                    If IsDBNull(sprzedazJPK_VAT.Item("MR_T")) = False And sprzedazJPK_VAT.Item("MR_T").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "MR_T", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("MR_T")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("MR_UZ")) = False And sprzedazJPK_VAT.Item("MR_UZ").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "MR_UZ", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("MR_UZ")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("I_42")) = False And sprzedazJPK_VAT.Item("I_42").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "I_42", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("I_42")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("I_63")) = False And sprzedazJPK_VAT.Item("I_63").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "I_63", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("I_63")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("B_SPV")) = False And sprzedazJPK_VAT.Item("B_SPV").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "B_SPV", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("B_SPV")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("B_SPV_DOSTAWA")) = False And sprzedazJPK_VAT.Item("B_SPV_DOSTAWA").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "B_SPV_DOSTAWA", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("B_SPV_DOSTAWA")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("B_MPV_PROWIZJA")) = False And sprzedazJPK_VAT.Item("B_MPV_PROWIZJA").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "B_MPV_PROWIZJA", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("B_MPV_PROWIZJA")), "", "1")
                        eOut.AppendChild(eElem)
                    End If
                    If IsDBNull(sprzedazJPK_VAT.Item("MPP")) = False And sprzedazJPK_VAT.Item("MPP").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "MPP", "")
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("MPP")), "", "1")
                        eOut.AppendChild(eElem)
                    End If


                    'Add all amounts except KSiegowaNetto K_37, Podatek, VAT i SprzedażVAT_Marża
                    For kwotaNr = 10 To 36
                        ' A K_ column that the sales table lacks is skipped without error, so the
                        ' table's schema decides which amounts can appear. A table with only K_19
                        ' and K_20, for example, yields at most those two per row.
                        If sprzedazJPK_VAT.Table.Columns.Contains("K_" + kwotaNr.ToString) Then
                            ' Rows whose TypDokumentu is FP get no new K_ amount element and add
                            ' nothing to PodatekNalezny.
                            If sprzedazJPK_VAT("TypDokumentu")?.ToString <> "FP" Then
                                ' The element name is built from the loop number: "K_" + 16 gives
                                ' "K_16", the same name used to read the column below.
                                eElem = XMLdoc.CreateNode(XmlNodeType.Element, "K_" + kwotaNr.ToString, "")
                                ' Convert.ToDecimal parses the text with the current culture, so
                                ' "1234,56" reads as 1234.56 only where the comma is the decimal
                                ' separator. Math.Round on a Decimal rounds half to even: 10,125
                                ' gives 10,12 and 10,135 gives 10,14. The comma is then swapped
                                ' for a dot, so "10,12" is written as "10.12". A DBNull value
                                ' becomes "" and fails to parse, which ends in the catch below.
                                eElem.InnerText = Math.Round(Convert.ToDecimal(sprzedazJPK_VAT("K_" + kwotaNr.ToString).ToString), 2).ToString.Replace(",", ".")

                                ' Columns that neither case lists, such as K_10 or K_19, are
                                ' written but do not change the total.
                                Select Case kwotaNr
                                    Case 16, 18, 20, 24, 26, 28, 30, 32, 33, 34
                                        ' The running total adds the raw column value, not the
                                        ' rounded text written above, and it is kept as a Double.
                                        ' For example, K_16 = 23.004 and K_18 = 8.004 are written
                                        ' as "23.00" and "8.00", but they add up to 31.008, which
                                        ' is formatted as "31.01".
                                        sprzedazVatCtrl_Kwota_2 += sprzedazJPK_VAT("K_" + kwotaNr.ToString)
                                    ' K_35 and K_36 are subtracted from the output tax total,
                                    ' while the columns in the case above are added.
                                    Case 35, 36
                                        ' For example, a row with K_16 = 100 and K_35 = 20 adds a
                                        ' net 80 to PodatekNalezny.
                                        sprzedazVatCtrl_Kwota_2 -= sprzedazJPK_VAT("K_" + kwotaNr.ToString)
                                End Select
                            End If
                            eOut.AppendChild(eElem)

                        End If
                    Next
                    'Add SprzedazVAT_Marza
                    If IsDBNull(sprzedazJPK_VAT.Item("SprzedazVAT_Marza")) = False And sprzedazJPK_VAT.Item("SprzedazVAT_Marza").ToString <> "" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "SprzedazVAT_Marza", "")
                        ' The margin amount is copied as text with the comma swapped for a dot,
                        ' without the two-place rounding used for the K_ amounts.
                        eElem.InnerText = IIf(IsDBNull(sprzedazJPK_VAT.Item("SprzedazVAT_Marza")), "", sprzedazJPK_VAT("SprzedazVAT_Marza")?.ToString.Replace(",", "."))
                        eOut.AppendChild(eElem)
                    End If

                Next

                ' add SprzedazCtrl section
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "SprzedazCtrl", "")
                ' With no sales rows, LiczbaWierszySprzedazy is "0" and PodatekNalezny is "0.00".
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, "LiczbaWierszySprzedazy", "")
                ' After the loop, pozycja equals the number of sales rows, so three rows give "3".
                eElem.InnerText = pozycja.ToString
                eOut.AppendChild(eElem)

                eElem = XMLdoc.CreateNode(XmlNodeType.Element, "PodatekNalezny", "")
                ' The custom format gives at least one integer digit, exactly two decimals and no
                ' group separators: 31.008 gives "31.01" and 0 gives "0.00". The Replace turns a
                ' culture decimal comma into the dot the file uses.
                eElem.InnerText = sprzedazVatCtrl_Kwota_2.ToString("#############0.00").Replace(",", ".")
                eOut.AppendChild(eElem)
                ' SprzedazCtrl is appended after the last SprzedazWiersz, and ZakupWiersz rows
                ' follow it under Ewidencja.
                root.AppendChild(eOut)
            Catch ex As Exception
                ' pozycja is incremented at the start of each row, so a failure in the third row
                ' reports 3. A failure while building SprzedazCtrl reports the total row count.
                RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & pozycja.ToString() & ": " & ex.Message & ex.StackTrace)
                Return ""
            End Try

            ' add a ZakupWiersz sub-sections for each purchase document
            Try
                ' Purchases use their own counter, so pozycja keeps the sales count for the outer
                ' error message.
                pozycjaZakup = 0  'zakup
                ' The input tax total starts at zero and is kept apart from the sales total.
                Dim zakupVatCtrl_Kwota_2 As Double = 0
                ' As in the sales loop, a missing purchase table throws here. In this loop it ends
                ' in the purchase catch.
                For Each zakupJPK_VAT As DataRow In xIn.Tables("tbl_ZakupJPK_VAT").Rows

                    pozycjaZakup = pozycjaZakup + 1
                    ' ZakupWiersz elements follow SprzedazCtrl under Ewidencja because root still
                    ' points at Ewidencja.
                    eOut = XMLdoc.CreateNode(XmlNodeType.Element, "ZakupWiersz", "")
                    root.AppendChild(eOut)
                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "LpZakupu", "")
                    ' LpZakupu, like LpSprzedazy, is a sequence number starting at 1 and is not
                    ' read from the row.
                    eElem.InnerText = pozycjaZakup.ToString
                    eOut.AppendChild(eElem)

                    ' KodKrajuNadaniaTIN on purchases follows the sales rule: it is optional and
                    ' comes right after LpZakupu.
                    If IsDBNull(zakupJPK_VAT.Item("KodKrajuNadaniaTIN")) = False And zakupJPK_VAT.Item("KodKrajuNadaniaTIN").ToString <> "" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "KodKrajuNadaniaTIN", "")
                        eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("KodKrajuNadaniaTIN")), "", zakupJPK_VAT.Item("KodKrajuNadaniaTIN"))
                        eOut.AppendChild(eElem)
                    End If

                    ' NrDostawcy, NazwaDostawcy, DowodZakupu, DataZakupu and DataWplywu are always
                    ' written, in that order, and each is empty when the column is DBNull.
                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "NrDostawcy", "")
                    eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("NrDostawcy")), "", zakupJPK_VAT.Item("NrDostawcy"))
                    eOut.AppendChild(eElem)

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "NazwaDostawcy", "")
                    eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("NazwaDostawcy")), "", zakupJPK_VAT.Item("NazwaDostawcy"))
                    eOut.AppendChild(eElem)

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "DowodZakupu", "")
                    eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("DowodZakupu")), "", zakupJPK_VAT.Item("DowodZakupu"))
                    eOut.AppendChild(eElem)

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "DataZakupu", "")
                    ' DataZakupu and DataWplywu go through the default string conversion, as the
                    ' sales dates do. A DateTime column would print in the current culture's
                    ' format.
                    eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("DataZakupu")), "", zakupJPK_VAT.Item("DataZakupu"))
                    eOut.AppendChild(eElem)

                    eElem = XMLdoc.CreateNode(XmlNodeType.Element, "DataWplywu", "")
                    eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("DataWplywu")), "", zakupJPK_VAT.Item("DataWplywu"))
                    eOut.AppendChild(eElem)


                    ' DokumentZakupu is optional and follows the two dates.
                    If IsDBNull(zakupJPK_VAT.Item("DokumentZakupu")) = False And zakupJPK_VAT.Item("DokumentZakupu").ToString <> "" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "DokumentZakupu", "")
                        eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("DokumentZakupu")), "", zakupJPK_VAT.Item("DokumentZakupu"))
                        eOut.AppendChild(eElem)
                    End If

                    ' MPP and IMP are the only purchase flags. Each is "1" when the column prints
                    ' "True" and is left out otherwise.
                    If IsDBNull(zakupJPK_VAT.Item("MPP")) = False And zakupJPK_VAT.Item("MPP").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "MPP", "")
                        eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("MPP")), "", "1")
                        eOut.AppendChild(eElem)
                    End If

                    If IsDBNull(zakupJPK_VAT.Item("IMP")) = False And zakupJPK_VAT.Item("IMP").ToString = "True" Then
                        eElem = XMLdoc.CreateNode(XmlNodeType.Element, "IMP", "")
                        eElem.InnerText = IIf(IsDBNull(zakupJPK_VAT.Item("IMP")), "", "1")
                        eOut.AppendChild(eElem)
                    End If

                    ' K_40 to K_48 are written when the column exists, each rounded to two places
                    ' half to even and with a dot decimal. There is no document-type filter on
                    ' this side.
                    For kwotaNr = 40 To 48
                        ' Purchase K_ columns missing from the table are skipped without error, as
                        ' on the sales side.
                        If zakupJPK_VAT.Table.Columns.Contains("K_" + kwotaNr.ToString) Then
                            eElem = XMLdoc.CreateNode(XmlNodeType.Element, "K_" + kwotaNr.ToString, "")
                            ' A DBNull or text that fails to parse throws and ends in the purchase
                            ' catch. The value 5,125 rounds half to even to 5,12 and is written as
                            ' "5.12".
                            eElem.InnerText = Math.Round(Convert.ToDecimal(zakupJPK_VAT.Item("K_" + kwotaNr.ToString).ToString), 2).ToString.Replace(",", ".")
                            Select Case kwotaNr
                                ' K_40, K_42 and K_48 are written but not summed. For example,
                                ' K_41 = 230 and K_43 = 46 add 276 to the total, which prints as
                                ' "276.00".
                                Case 41, 43, 44, 45, 46, 47
                                    ' Input tax is summed from the raw column values as a Double,
                                    ' in the same way as the sales total, so the total can differ
                                    ' from the sum of the rounded elements.
                                    zakupVatCtrl_Kwota_2 += zakupJPK_VAT.Item("K_" + kwotaNr.ToString)
                            End Select
                            ' The append sits inside the Contains test, so each K_ column present
                            ' yields exactly one element per row.
                            eOut.AppendChild(eElem)

                        End If
                    Next

                Next

                ' add ZakupCtrl section
                eOut = XMLdoc.CreateNode(XmlNodeType.Element, "ZakupCtrl", "")
                eElem = XMLdoc.CreateNode(XmlNodeType.Element, "LiczbaWierszyZakupow", "")
                ' pozycjaZakup equals the number of purchase rows, and it is "0" when the table is
                ' empty.
                eElem.InnerText = pozycjaZakup.ToString
                eOut.AppendChild(eElem)

                eElem = XMLdoc.CreateNode(XmlNodeType.Element, "PodatekNaliczony", "")
                ' The same format as PodatekNalezny is used: two decimals, no grouping, and a dot
                ' decimal after the Replace.
                eElem.InnerText = zakupVatCtrl_Kwota_2.ToString("#############0.00").Replace(",", ".")
                eOut.AppendChild(eElem)
                root.AppendChild(eOut)
            Catch ex As Exception
                ' Unlike the sales message, this one has no stack trace. pozycjaZakup gives the
                ' failing row, counted from 1 as on the sales side.
                RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & pozycjaZakup.ToString() & ": " & ex.Message)
                Return ""
            End Try


        Catch ex As Exception
            ' The inner Try blocks raise their own events and return, so this handler sees only
            ' failures outside them.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji ewidencja " & pozycja.ToString() & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try

        ' save created XML object into an XML file
        Try

            ' With PreserveWhitespace set to True, Save writes no added indentation. The False set
            ' at the start has no effect on nodes built in code, and only this setting at save
            ' time shapes the output.
            XMLdoc.PreserveWhitespace = True
            ' Save overwrites any existing file at this path.
            XMLdoc.Save(XMLfinalFile)

        Catch ex As Exception
            ' A failed save, for example to a missing folder or a locked file, raises the save
            ' message and returns "". Validation is not attempted in that case.
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            Return ""
        End Try

        ' validate created XML file
        Dim XmlValidationErrorMessage As String = ValidateJpkVAT2Xml(XMLfinalFile)
        ' An empty message from ValidateJpkVAT2Xml counts as success. The validator receives the
        ' path of the saved file, not the in-memory document.
        If XmlValidationErrorMessage = "" Then
            ' The returned path is the one that was saved and validated: either sTargetFile or the
            ' generated temp path.
            Return XMLfinalFile
        Else
            ' return error message if validation failed
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & XmlValidationErrorMessage)
            ' When validation fails, the file saved above stays at XMLfinalFile, and the caller
            ' receives only "".
            Return ""
        End If
    End Function


End Class
