' Builds an invoice report as XML from a DataSet, saves it to a file, checks it against a schema,
' and returns the file path, or an empty string on failure. One function fills the sections in a
' fixed order. The header comes from the first row of tbl_NaglowekJPK_VAT, and the subject's
' identity and address come from the first row of tbl_PodmiotJPK_VAT. Then come one Faktura per
' row of tbl_fa_faktura, one StawkiPodatku per row of tbl_fa_StawkiPodatku and one FakturaWiersz
' per row of tbl_fa_FakturaWiersz, and the invoice and line lists are each followed by a control
' element holding a count and a sum. Each section has its own Try block: an exception raises
' XmlCreationFailed with a Polish message naming the section and makes the function return "".
' After saving, ValidateJpkVAT2Xml decides the result, unless bCreateIncorrect asks for the path
' anyway.
Imports System.IO
Imports System.Xml
Imports System.Text.RegularExpressions

Partial Public Class Functions
#Region "Generate JPK"

    ''' <summary>
    ''' Returns the path of the written file. A caller gets "" either from an XmlCreationFailed
    ''' event or from a schema error when bCreateIncorrect is False. The file is saved before
    ''' validation and is not deleted afterwards, so a rejected file stays at xmlOutFile.
    ''' </summary>
    Public Function GenerateJpk_FA(ByVal xIn As DataSet, Optional ByVal sTargetFile As String = "", Optional ByVal bCreateIncorrect As Boolean = False) As String
        ' Row counter, reset before each of the three row loops and incremented before a row is
        ' processed. It therefore names the failing row, 1-based, in error messages and ends as
        ' the row count for the control elements.
        Dim iPoz As Integer
        ' Running sum of P_15 over all invoice rows, written to FakturaCtrl/WartoscFaktur.
        Dim dpFaWartosc As Double
        ' Running sum of P_11 over the invoice line rows that have one, written to
        ' FakturaWierszCtrl/WartoscWierszyFaktur.
        Dim dpPoz As Double

        Dim xmlOutFile As String
        Dim sSchemaError As String

        ' An empty target means the caller wants a throwaway file, so a unique name is made in the
        ' temp folder.
        If sTargetFile <> "" Then
            xmlOutFile = sTargetFile
        Else
            ' GetTempPath ends with a directory separator, so plain concatenation yields a valid
            ' path such as <temp>\<guid>.xml.
            xmlOutFile = System.IO.Path.GetTempPath() & System.Guid.NewGuid.ToString() & ".xml"
        End If
        Dim xd As New Xml.XmlDocument
        Dim xmlnode As Xml.XmlNode
        Dim elemNode As Xml.XmlNode
        Dim xmldecl As Xml.XmlDeclaration

        ' The declaration is added first, so it heads the document ahead of the root element.
        xmldecl = xd.CreateXmlDeclaration("1.0", Nothing, Nothing)
        ' XmlDocument.Save to a file path writes using the encoding named in the declaration, so
        ' the output file is UTF-8.
        xmldecl.Encoding = "UTF-8"
        xd.AppendChild(xmldecl)

        xd.PreserveWhitespace = False

        'Create root node
        Dim xmlelem As XmlElement
        ' The root and every unprefixed child are created with an empty namespace URI, and the
        ' default namespace is only added as an xmlns attribute. In memory they therefore stay in
        ' no namespace, which is what lets the unprefixed XPath lookups below find them.
        Dim root As Xml.XmlNode = xd.CreateNode(XmlNodeType.Element, "JPK", "")
        xmlelem = root
        ' The default namespace and the etd prefix are declared once on the root so that the etd:*
        ' elements created below can use the prefix throughout the document.
        xmlelem.SetAttribute("xmlns", sFA_NameSpace)
        xmlelem.SetAttribute("xmlns:etd", sEtdNameSpace)
        xd.AppendChild(root)

        'add empty elements
        xmlnode = xd.CreateNode(XmlNodeType.Element, "Naglowek", "")
        ' Naglowek and Podmiot1 are appended empty here to fix their order under JPK, ahead of the
        ' invoice lists appended later. They are filled afterwards through SelectSingleNode.
        root.AppendChild(xmlnode)
        xmlnode = xd.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        root.AppendChild(xmlnode)

        'fill Podmiot1
        root = xmlnode
        ' IdentyfikatorPodmiotu is appended before AdresPodmiotu, so identity precedes address
        ' inside Podmiot1.
        xmlnode = xd.CreateNode(XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
        root.AppendChild(xmlnode)

        xmlnode = xd.CreateNode(XmlNodeType.Element, "AdresPodmiotu", "")
        root.AppendChild(xmlnode)

        'fill Naglowek
        Try
            ' This XPath has no prefix and matches only because Naglowek was created in no
            ' namespace. If the earlier CreateNode calls were given a namespace, this would return
            ' Nothing, the AppendChild that follows would throw, and the header section would
            ' fail.
            root = xd.SelectSingleNode("JPK/Naglowek")
            xmlnode = xd.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            xmlelem = xmlnode
            ' Both attribute values are fixed text and do not come from the DataSet.
            xmlelem.SetAttribute("wersjaSchemy", "1-0")
            xmlelem.SetAttribute("kodSystemowy", "JPK_FA (1)")
            ' Only row 0 is read, so extra header rows are ignored. An empty or missing table
            ' throws, and the Catch turns that into the header error and a "" result.
            xmlnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            xmlnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            xmlnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' In the custom format, T is not a format specifier and is copied literally, and HH is
            ' the 24-hour clock. For example, 5 Feb 2017 2:03:09 PM becomes 2017-02-05T14:03:09.
            xmlnode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "DataOd", "")
            ' Written as yyyy-MM-dd, whether the column holds a date or text such as
            ' 2017-01-31T00:00:00. A value that is not a date throws and aborts the header.
            xmlnode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataOd")).ToString("yyyy-MM-dd")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "DataDo", "")
            xmlnode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataDo")).ToString("yyyy-MM-dd")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "DomyslnyKodWaluty", "")
            xmlnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DomyslnyKodWaluty")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            ' Of the header fields, only the office code is trimmed, so surrounding spaces stored
            ' with it do not reach the XML.
            xmlnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodUrzedu").ToString.Trim
            root.AppendChild(xmlnode)
        Catch ex As Exception
            ' The event carries the reason. The empty return tells the caller that no file was
            ' produced, since nothing has been saved at this point.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            Return ""
        End Try

        Try
            root = xd.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")
            ' The four-argument CreateNode gives prefix etd, local name NIP and the etd namespace,
            ' producing etd:NIP under the prefix declared on the root.
            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
            root.AppendChild(xmlnode)
            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
            root.AppendChild(xmlnode)
            ' DBNull.ToString yields "", so both a null and an empty REGON leave the element out,
            ' while NIP and PelnaNazwa are always written.
            If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("REGON").ToString <> "" Then
                xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "REGON", sEtdNameSpace)
                xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("REGON")
                root.AppendChild(xmlnode)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
            Return ""
        End Try

        Try
            ' The same lookup-by-path approach as the header. It relies on AdresPodmiotu having
            ' been created in no namespace.
            root = xd.SelectSingleNode("JPK/Podmiot1/AdresPodmiotu")
            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "KodKraju", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodKraju")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "Wojewodztwo", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Wojewodztwo")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "Powiat", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Powiat")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "Gmina", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Gmina")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "Ulica", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Ulica")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "NrDomu", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NrDomu")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "Miejscowosc", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "KodPocztowy", sEtdNameSpace)
            xmlnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodPocztowy")
            root.AppendChild(xmlnode)

            xmlnode = xd.CreateNode(XmlNodeType.Element, "etd", "Poczta", sEtdNameSpace)
            ' An empty or null Poczta falls back to Miejscowosc, and the chosen value is trimmed.
            ' For example, Poczta DBNull with Miejscowosc "Kraków " gives
            ' <etd:Poczta>Kraków</etd:Poczta>.
            xmlnode.InnerText = IIf(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Poczta").ToString() = "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc"), xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Poczta")).ToString.Trim
            root.AppendChild(xmlnode)

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " & ex.Message)
            Return ""
        End Try

        ' From here on, every element is appended straight under JPK in this order: all Faktura,
        ' FakturaCtrl, all StawkiPodatku, then all FakturaWiersz and FakturaWierszCtrl.
        root = xd.SelectSingleNode("JPK")
        ''''sprzedaż

        Try
            iPoz = 0
            dpFaWartosc = 0.0
            ' Rows are emitted in table order. A missing table makes the Tables indexer return
            ' Nothing, and the resulting exception is reported as a sales-section error at row 0.
            For Each drFA As DataRow In xIn.Tables("tbl_fa_faktura").Rows
                iPoz += 1
                elemNode = xd.CreateNode(XmlNodeType.Element, "Faktura", "")
                xmlelem = elemNode
                ' Every invoice element gets the same fixed typ="G" attribute.
                xmlelem.SetAttribute("typ", "G")
                root.AppendChild(elemNode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_1", "")
                ' Fields written this way are always emitted, with DBNull becoming an empty
                ' element. Fields wrapped in an If further down are left out entirely when null or
                ' empty.
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_1")), "", drFA.Item("P_1"))
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_2A", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_2A")), "", drFA.Item("P_2A"))
                elemNode.AppendChild(xmlnode)
                ' And evaluates both sides. That still works for DBNull, because its ToString is
                ' "", so the element appears only for a non-null, non-blank value.
                If Not IsDBNull(drFA.Item("P_3A")) And drFA.Item("P_3A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_3A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_3A")), "", drFA.Item("P_3A"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_3B")) And drFA.Item("P_3B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_3B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_3B")), "", drFA.Item("P_3B"))
                    elemNode.AppendChild(xmlnode)
                End If
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_3C", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_3C")), "", drFA.Item("P_3C"))
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_3D", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_3D")), "", drFA.Item("P_3D"))
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_4A", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_4A")), "", drFA.Item("P_4A"))
                ' A missing or empty P_4A is written as PL, so the element never goes out empty.
                If xmlnode.InnerText = "" Then
                    xmlnode.InnerText = "PL"
                End If
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_4B", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_4B")), "", drFA.Item("P_4B"))
                elemNode.AppendChild(xmlnode)
                If Not IsDBNull(drFA.Item("P_5A")) And drFA.Item("P_5A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_5A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_5A")), "", drFA.Item("P_5A"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_5B")) And drFA.Item("P_5B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_5B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_5B")), "", drFA.Item("P_5B"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_6")) And drFA.Item("P_6").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_6", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_6")), "", drFA.Item("P_6"))
                    elemNode.AppendChild(xmlnode)
                End If

                ' Amounts are turned into text with the current culture and then any comma is
                ' swapped for a dot. For example, 123,45 under a decimal-comma culture becomes
                ' 123.45.
                If Not IsDBNull(drFA.Item("P_13_1")) And drFA.Item("P_13_1").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_13_1", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_13_1")), "", drFA.Item("P_13_1").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_14_1")) And drFA.Item("P_14_1").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_14_1", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_14_1")), "", drFA.Item("P_14_1").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If

                If Not IsDBNull(drFA.Item("P_13_2")) And drFA.Item("P_13_2").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_13_2", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_13_2")), "", drFA.Item("P_13_2").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_14_2")) And drFA.Item("P_14_2").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_14_2", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_14_2")), "", drFA.Item("P_14_2").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If

                If Not IsDBNull(drFA.Item("P_13_3")) And drFA.Item("P_13_3").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_13_3", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_13_3")), "", drFA.Item("P_13_3").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_14_3")) And drFA.Item("P_14_3").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_14_3", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_14_3")), "", drFA.Item("P_14_3").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                ' Unlike pairs 1 to 3, where each element stands alone, P_13_4 and P_14_4 are
                ' written only together. If either one is null or empty, both are omitted.
                If Not IsDBNull(drFA.Item("P_13_4")) And drFA.Item("P_13_4").ToString <> "" And Not IsDBNull(drFA.Item("P_14_4")) And drFA.Item("P_14_4").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_13_4", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_13_4")), "", drFA.Item("P_13_4").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_14_4", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_14_4")), "", drFA.Item("P_14_4").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If

                ' The same all-or-nothing rule applies to the P_13_5 and P_14_5 pair.
                If Not IsDBNull(drFA.Item("P_13_5")) And drFA.Item("P_13_5").ToString <> "" And Not IsDBNull(drFA.Item("P_14_5")) And drFA.Item("P_14_5").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_13_5", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_13_5")), "", drFA.Item("P_13_5").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_14_5", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_14_5")), "", drFA.Item("P_14_5").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If

                ' P_13_6 and P_13_7 have no P_14 partner and are emitted on their own.
                If Not IsDBNull(drFA.Item("P_13_6")) And drFA.Item("P_13_6").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_13_6", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_13_6")), "", drFA.Item("P_13_6").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_13_7")) And drFA.Item("P_13_7").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_13_7", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_13_7")), "", drFA.Item("P_13_7").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If

                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_15", "")
                ' P_15 is always written, as an empty element when null, with the same
                ' comma-to-dot swap as the other amounts.
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_15")), "", drFA.Item("P_15").ToString.Replace(",", "."))
                elemNode.AppendChild(xmlnode)
                ' The raw column value is added, not the dot-formatted text, and a null counts as
                ' 0. For example, P_15 values 100.5 and 23 give a total of 123.5, written later as
                ' 123.50.
                dpFaWartosc = dpFaWartosc + IIf(IsDBNull(drFA.Item("P_15")), 0, drFA.Item("P_15"))

                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_16", "")
                ' Lower-casing turns a Boolean column's True/False text into true/false, the
                ' lexical form of an XML boolean. Empty stays empty.
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_16")), "", drFA.Item("P_16")).ToString().ToLower
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_17", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_17")), "", drFA.Item("P_17")).ToString().ToLower
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_18", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_18")), "", drFA.Item("P_18")).ToString().ToLower
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_19", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_19")), "", drFA.Item("P_19")).ToString().ToLower
                elemNode.AppendChild(xmlnode)

                ' The P_19A to P_19C details are optional and are written unchanged, without
                ' lower-casing.
                If Not IsDBNull(drFA.Item("P_19A")) And drFA.Item("P_19A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_19A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_19A")), "", drFA.Item("P_19A"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_19B")) And drFA.Item("P_19B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_19B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_19B")), "", drFA.Item("P_19B"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_19C")) And drFA.Item("P_19C").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_19C", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_19C")), "", drFA.Item("P_19C"))
                    elemNode.AppendChild(xmlnode)
                End If

                ' P_20 is always emitted and lower-cased like the other flag fields.
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_20", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_20")), "", drFA.Item("P_20")).ToString().ToLower
                elemNode.AppendChild(xmlnode)

                If Not IsDBNull(drFA.Item("P_20A")) And drFA.Item("P_20A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_20A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_20A")), "", drFA.Item("P_20A"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_20B")) And drFA.Item("P_20B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_20B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_20B")), "", drFA.Item("P_20B"))
                    elemNode.AppendChild(xmlnode)
                End If

                ' P_21 is the only optional flag that is lower-cased. Its A to C details are
                ' written as stored.
                If Not IsDBNull(drFA.Item("P_21")) And drFA.Item("P_21").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_21", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_21")), "", drFA.Item("P_21")).ToString.ToLower
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_21A")) And drFA.Item("P_21A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_21A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_21A")), "", drFA.Item("P_21A"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_21B")) And drFA.Item("P_21B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_21B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_21B")), "", drFA.Item("P_21B"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_21C")) And drFA.Item("P_21C").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_21C", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_21C")), "", drFA.Item("P_21C"))
                    elemNode.AppendChild(xmlnode)
                End If

                If Not IsDBNull(drFA.Item("P_22A")) And drFA.Item("P_22A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_22A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_22A")), "", drFA.Item("P_22A"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_22B")) And drFA.Item("P_22B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_22B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_22B")), "", drFA.Item("P_22B"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_22C")) And drFA.Item("P_22C").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_22C", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_22C")), "", drFA.Item("P_22C"))
                    elemNode.AppendChild(xmlnode)
                End If
                ' P_23 and P_106E_2 are always written and lower-cased. P_106E_3 is lower-cased
                ' only when present, and P_106E_3A is written as stored.
                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_23", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_23")), "", drFA.Item("P_23")).ToString.ToLower
                elemNode.AppendChild(xmlnode)

                xmlnode = xd.CreateNode(XmlNodeType.Element, "P_106E_2", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_106E_2")), "", drFA.Item("P_106E_2")).ToString.ToLower
                elemNode.AppendChild(xmlnode)
                If Not IsDBNull(drFA.Item("P_106E_3")) And drFA.Item("P_106E_3").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_106E_3", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_106E_3")), "", drFA.Item("P_106E_3")).ToString.ToLower
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drFA.Item("P_106E_3A")) And drFA.Item("P_106E_3A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_106E_3A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("P_106E_3A")), "", drFA.Item("P_106E_3A"))
                    elemNode.AppendChild(xmlnode)
                End If

                ' RodzajFaktury is always written, empty when null. The same value decides below
                ' whether correction fields follow.
                xmlnode = xd.CreateNode(XmlNodeType.Element, "RodzajFaktury", "")
                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("RodzajFaktury")), "", drFA.Item("RodzajFaktury"))
                elemNode.AppendChild(xmlnode)
                ' The correction and ZAL fields are added only when the type equals KOREKTA. Other
                ' types get none of them.
                If IIf(IsDBNull(drFA.Item("RodzajFaktury")), "", drFA.Item("RodzajFaktury")) = "KOREKTA" Then
                    ' The correction fields are nested: the corrected invoice number needs a
                    ' reason, and the corrected period needs both a reason and a number. A row
                    ' with only a number therefore gets none of the three.
                    If Not IsDBNull(drFA.Item("PrzyczynaKorekty")) And drFA.Item("PrzyczynaKorekty").ToString.Length >= 1 Then
                        xmlnode = xd.CreateNode(XmlNodeType.Element, "PrzyczynaKorekty", "")
                        xmlnode.InnerText = IIf(IsDBNull(drFA.Item("PrzyczynaKorekty")), "", drFA.Item("PrzyczynaKorekty"))
                        elemNode.AppendChild(xmlnode)

                        If Not IsDBNull(drFA.Item("NrFaKorygowanej")) And drFA.Item("NrFaKorygowanej").ToString.Length >= 1 Then
                            xmlnode = xd.CreateNode(XmlNodeType.Element, "NrFaKorygowanej", "")
                            xmlnode.InnerText = IIf(IsDBNull(drFA.Item("NrFaKorygowanej")), "", drFA.Item("NrFaKorygowanej"))
                            elemNode.AppendChild(xmlnode)
                            If Not IsDBNull(drFA.Item("OkresFaKorygowanej")) And drFA.Item("OkresFaKorygowanej").ToString.Length >= 1 Then
                                xmlnode = xd.CreateNode(XmlNodeType.Element, "OkresFaKorygowanej", "")
                                xmlnode.InnerText = IIf(IsDBNull(drFA.Item("OkresFaKorygowanej")), "", drFA.Item("OkresFaKorygowanej"))
                                elemNode.AppendChild(xmlnode)
                            End If
                        End If
                    End If

                    ' For every KOREKTA row, ZALZaplata and ZALPodatek are written whether or not
                    ' the correction fields were, and as empty elements when null.
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "ZALZaplata", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("ZALZaplata")), "", drFA.Item("ZALZaplata").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "ZALPodatek", "")
                    xmlnode.InnerText = IIf(IsDBNull(drFA.Item("ZALPodatek")), "", drFA.Item("ZALPodatek").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If

            Next

            ' The control block is skipped when there are no invoice rows, so an empty table
            ' yields no FakturaCtrl at all, not a count of 0.
            If xIn.Tables("tbl_fa_faktura").Rows.Count <> 0 Then
                'Add kontrolki sprzedaży
                xmlnode = xd.CreateNode(XmlNodeType.Element, "FakturaCtrl", "")

                elemNode = xd.CreateNode(XmlNodeType.Element, "LiczbaFaktur", "")
                ' iPoz has counted each row of the loop, so it equals the row count here.
                elemNode.InnerText = iPoz.ToString
                xmlnode.AppendChild(elemNode)

                elemNode = xd.CreateNode(XmlNodeType.Element, "WartoscFaktur", "")
                ' The format keeps exactly two decimals with at least one integer digit: 123.5
                ' gives 123.50 and 0 gives 0.00. The Replace then forces a dot under decimal-comma
                ' cultures.
                elemNode.InnerText = dpFaWartosc.ToString("#############0.00").Replace(",", ".")
                xmlnode.AppendChild(elemNode)
                root.AppendChild(xmlnode)
            End If
        Catch ex As Exception
            ' iPoz points to the 1-based invoice row that failed, or to the last row if the
            ' control block failed. Only this section appends the stack trace to the message.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & iPoz.ToString() & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try

        Try
            iPoz = 0
            dpPoz = 0.0
            ' Each tax-rate row becomes its own StawkiPodatku element with all five rates always
            ' present. No control element follows this list.
            For Each drSTP As DataRow In xIn.Tables("tbl_fa_StawkiPodatku").Rows
                iPoz += 1
                elemNode = xd.CreateNode(XmlNodeType.Element, "StawkiPodatku", "")
                root.AppendChild(elemNode)

                xmlnode = xd.CreateNode(XmlNodeType.Element, "Stawka1", "")
                xmlnode.InnerText = IIf(IsDBNull(drSTP.Item("Stawka1")), "", drSTP.Item("Stawka1").ToString.Replace(",", "."))
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "Stawka2", "")
                xmlnode.InnerText = IIf(IsDBNull(drSTP.Item("Stawka2")), "", drSTP.Item("Stawka2").ToString.Replace(",", "."))
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "Stawka3", "")
                xmlnode.InnerText = IIf(IsDBNull(drSTP.Item("Stawka3")), "", drSTP.Item("Stawka3").ToString.Replace(",", "."))
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "Stawka4", "")
                xmlnode.InnerText = IIf(IsDBNull(drSTP.Item("Stawka4")), "", drSTP.Item("Stawka4").ToString.Replace(",", "."))
                elemNode.AppendChild(xmlnode)
                xmlnode = xd.CreateNode(XmlNodeType.Element, "Stawka5", "")
                xmlnode.InnerText = IIf(IsDBNull(drSTP.Item("Stawka5")), "", drSTP.Item("Stawka5").ToString.Replace(",", "."))
                elemNode.AppendChild(xmlnode)


            Next
        Catch ex As Exception
            ' iPoz names the 1-based tax-rate row whose processing threw.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & iPoz.ToString() & ": " & ex.Message)
            Return ""
        End Try

        Try
            iPoz = 0
            dpPoz = 0.0
            ' Each line row becomes a FakturaWiersz with typ="G". Every child is optional and is
            ' omitted when null or empty, so a row with all fields empty gives an empty element.
            For Each drZK As DataRow In xIn.Tables("tbl_fa_FakturaWiersz").Rows
                iPoz += 1
                elemNode = xd.CreateNode(XmlNodeType.Element, "FakturaWiersz", "")
                xmlelem = elemNode
                xmlelem.SetAttribute("typ", "G")
                root.AppendChild(elemNode)

                If Not IsDBNull(drZK.Item("P_2B")) And drZK.Item("P_2B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_2B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_2B")), "", drZK.Item("P_2B"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_7")) And drZK.Item("P_7").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_7", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_7")), "", drZK.Item("P_7"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_8A")) And drZK.Item("P_8A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_8A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_8A")), "", drZK.Item("P_8A"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_8B")) And drZK.Item("P_8B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_8B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_8B")), "", drZK.Item("P_8B"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_9A")) And drZK.Item("P_9A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_9A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_9A")), "", drZK.Item("P_9A").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_9B")) And drZK.Item("P_9B").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_9B", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_9B")), "", drZK.Item("P_9B").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_10")) And drZK.Item("P_10").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_10", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_10")), "", drZK.Item("P_10").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_11")) And drZK.Item("P_11").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_11", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_11")), "", drZK.Item("P_11").ToString.Replace(",", "."))
                    ' Only P_11 values that are present are summed, using the raw value. For
                    ' example, lines with P_11 10, empty and 5.25 total 15.25, while the count
                    ' still includes all three rows.
                    dpPoz = dpPoz + IIf(IsDBNull(drZK.Item("P_11")), 0, drZK.Item("P_11"))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_11A")) And drZK.Item("P_11A").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_11A", "")
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_11A")), "0", drZK.Item("P_11A").ToString.Replace(",", "."))
                    elemNode.AppendChild(xmlnode)
                End If
                If Not IsDBNull(drZK.Item("P_12")) And drZK.Item("P_12").ToString <> "" Then
                    xmlnode = xd.CreateNode(XmlNodeType.Element, "P_12", "")
                    ' P_12 is lower-cased in the same way as the invoice flag fields.
                    xmlnode.InnerText = IIf(IsDBNull(drZK.Item("P_12")), "", drZK.Item("P_12"))?.ToString.ToLower
                    elemNode.AppendChild(xmlnode)
                End If
            Next
            ' This is written only when line rows exist. The count includes every row, while the
            ' sum covers only the rows that had P_11.
            If xIn.Tables("tbl_fa_FakturaWiersz").Rows.Count <> 0 Then
                'Add kontrolki wierszy faktur
                xmlnode = xd.CreateNode(XmlNodeType.Element, "FakturaWierszCtrl", "")

                elemNode = xd.CreateNode(XmlNodeType.Element, "LiczbaWierszyFaktur", "")
                ' After the loop, iPoz equals the number of line rows.
                elemNode.InnerText = iPoz.ToString
                xmlnode.AppendChild(elemNode)

                elemNode = xd.CreateNode(XmlNodeType.Element, "WartoscWierszyFaktur", "")
                ' This uses the same two-decimal, dot-separated format as WartoscFaktur. For
                ' example, 15.25 gives 15.25 and 7 gives 7.00.
                elemNode.InnerText = dpPoz.ToString("#############0.00").Replace(",", ".")
                xmlnode.AppendChild(elemNode)
                root.AppendChild(xmlnode)
            End If

        Catch ex As Exception
            ' iPoz names the 1-based invoice line row that failed.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & iPoz.ToString() & ": " & ex.Message)
            Return ""
        End Try

        'save jpk file
        Try
            ' The whole document is saved in one call, overwriting any existing file at that path.
            ' A failure, such as a missing folder, returns "" with no file for the caller.
            xd.Save(xmlOutFile)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            Return ""
        End Try

        ' Validation reads the saved file back from disk, so it must follow the Save. An empty
        ' string is treated as valid.
        sSchemaError = Me.ValidateJpkVAT2Xml(xmlOutFile)

        ' Or evaluates both sides, and either condition returns the path. With bCreateIncorrect
        ' set, a file that failed the schema is returned without any event.
        If sSchemaError = "" Or bCreateIncorrect = True Then
            Return xmlOutFile
        Else
            ' The schema message is passed on through the event. The file stays on disk, but its
            ' path is not returned.
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sSchemaError)
            Return ""
        End If
    End Function

#End Region

End Class
