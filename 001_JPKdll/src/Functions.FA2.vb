Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

Imports System.IO


Partial Public Class Functions


    ''' <summary>
    ''' Builds the JPK_FA (2) document from xIn and saves it to sTargetFile, or to a GUID-named .xml
    ''' file in the temp folder when no target is given. Returns the file path on success. On any
    ''' failure it raises XmlCreationFailed and returns "", and each section stops at its first
    ''' exception.
    ''' </summary>
    Public Function GenerateJpk_FA2(xIn As DataSet, Optional sTargetFile As String = "", Optional bCreateIncorrect As Boolean = False) As String
        ' lSprz and lZakupy are declared at method level rather than inside the Try blocks, so
        ' each Catch can still read the row position it had reached when the exception was thrown.
        Dim lSprz As Integer
        Dim lZakupy As Integer
        ' sFile is fixed before any XML is built and is the path that is saved, validated and
        ' returned. An existing file at sTargetFile is overwritten by the later Save.
        Dim sFile As String = ""
        If sTargetFile <> "" Then
            sFile = sTargetFile
        Else
            ' GetTempPath returns a folder path ending in a separator, so plain concatenation is
            ' enough. A new GUID per call means repeated calls without a target never share a
            ' file.
            sFile = Path.GetTempPath() & Guid.NewGuid.ToString & ".xml"
        End If

        ' The whole document is built in memory in xDom and written only once, at the end.
        Dim xDom As XmlDocument = New XmlDocument()
        Dim xDec As XmlDeclaration = xDom.CreateXmlDeclaration("1.0", Nothing, Nothing)
        ' Save to a file path uses the encoding named in the declaration, so the file is written
        ' as UTF-8 and the header says so.
        xDec.Encoding = "UTF-8"
        xDom.AppendChild(xDec)
        ' With PreserveWhitespace False, Save writes the tree indented instead of as one long
        ' line.
        xDom.PreserveWhitespace = False

        ' These three variables are scratch handles reused by every section. None of them carries
        ' meaning from one section to the next; each section re-points xRoot by path before it
        ' appends anything.
        Dim xElement As XmlNode
        Dim xElement2 As XmlNode
        Dim xNode As XmlNode

        ' The root is created with an empty namespace URI. The namespaces reach the file only
        ' through the attributes set next.
        Dim xRoot As XmlNode = xDom.CreateNode(XmlNodeType.Element, "JPK", "")


        Dim xRootEl As XmlElement = xRoot
        ' Both namespace values come from class-level fields. The etd declaration on the root is
        ' the one the prefixed identity and address elements below refer to.
        xRootEl.SetAttribute("xmlns", sFA2_NameSpace)
        xRootEl.SetAttribute("xmlns:etd", sEtdNameSpace2)

        ' The root is appended after the declaration, so the declaration stays the first node of
        ' the file.
        xDom.AppendChild(xRoot)

        ' The whole skeleton is created before any data is read. Later sections locate their
        ' parents by path, and append order fixes element order: Naglowek, Podmiot1, then
        ' invoices, rates and lines.
        xElement = xDom.CreateNode(XmlNodeType.Element, "Naglowek", "")
        xRoot.AppendChild(xElement)
        xElement = xDom.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        xRoot.AppendChild(xElement)
        ' xRoot is moved to Podmiot1 so the identity and address elements become its children
        ' rather than children of JPK.
        xRoot = xElement
        xElement = xDom.CreateNode(XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
        xRoot.AppendChild(xElement)
        xElement = xDom.CreateNode(XmlNodeType.Element, "AdresPodmiotu", "")
        xRoot.AppendChild(xElement)

        ' Header section: any exception here stops the whole method before Podmiot1 is filled.
        ' Nothing has been saved yet.
        Try

            ' The skeleton elements are created with an empty namespace URI, so these unprefixed
            ' paths find them without a namespace manager. The xmlns attribute only affects how
            ' the file is written.
            xRoot = xDom.SelectSingleNode("JPK/Naglowek")
            ' KodFormularza is the only header element that carries attributes; their values are
            ' fixed in code and not read from the data set.
            xElement = xDom.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            xRootEl = xElement
            ' The attributes are set through the XmlElement view of the same node, because XmlNode
            ' has no SetAttribute.
            xRootEl.SetAttribute("wersjaSchemy", "1-0")
            xRootEl.SetAttribute("kodSystemowy", "JPK_FA (2)")
            ' Header values are read only from the first row of tbl_NaglowekJPK_VAT. A missing
            ' table or an empty table throws, and the Catch below reports it.
            xElement.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodFormularza")
            ' Append order under Naglowek is the order the elements appear in the file, so new
            ' header elements must be inserted at the matching position.
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            xElement.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("WariantFormularza")
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            xElement.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("CelZlozenia")
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' The T in the pattern is not a format specifier and is copied literally between the
            ' date and the time parts.
            xElement.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "DataOd", "")
            ' Written as yyyy-MM-dd, whether the column holds a date or text such as
            ' 2017-01-31T00:00:00. A value that is not a date throws and aborts the header.
            xElement.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataOd")).ToString("yyyy-MM-dd")
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "DataDo", "")
            xElement.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataDo")).ToString("yyyy-MM-dd")
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "DomyslnyKodWaluty", "")
            ' DomyslnyKodWaluty is written exactly as stored, without trimming, unlike KodUrzedu.
            xElement.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DomyslnyKodWaluty")
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            ' KodUrzedu is trimmed, so padding from a fixed-width column does not reach the file.
            xElement.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodUrzedu").ToString.Trim
            xRoot.AppendChild(xElement)

        Catch ex As Exception
            ' Returning here skips every later section and the save, so a header failure leaves no
            ' file behind.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            Return ""
        End Try

        ' Identity section: NIP and PelnaNazwa are read like the header values, so a null in
        ' either throws and aborts the method.
        Try
            'Identyfikator Podmiotu

            xRoot = xDom.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")
            ' Identity elements carry the etd prefix and namespace, unlike the unprefixed JPK
            ' elements around them.
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace2)
            ' Only the first row of tbl_PodmiotJPK_VAT is used here and in the address section;
            ' any further rows are ignored.
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NIP")
            ' The order of these appends fixes the file order: NIP, then PelnaNazwa, then the
            ' optional REGON.
            xRoot.AppendChild(xElement)
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("PelnaNazwa")
            xRoot.AppendChild(xElement)
            ' REGON is optional and is written only when the column holds a non-empty value.
            If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("REGON").ToString <> "" Then
                ' REGON passed the ToString test above, so it cannot be DBNull here and the direct
                ' assignment cannot fail on null.
                xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "REGON", sEtdNameSpace2)
                xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("REGON")
                xRoot.AppendChild(xElement)
            End If

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
            Return ""
        End Try

        ' Address section: every field is read with ToString, so a DBNull column becomes "" and
        ' takes the placeholder branch instead of throwing. A missing column still throws.
        Try
            'Adres Podmiotu

            xRoot = xDom.SelectSingleNode("JPK/Podmiot1/AdresPodmiotu")
            ' Each address field that comes out empty is written as the placeholder "b.d". Every
            ' address element is therefore always present and never empty.
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "KodKraju", sEtdNameSpace2)
            ' ToString here turns DBNull into "", and InnerText is always a String. The branch
            ' therefore rests on the emptiness test alone, and both branches append the element.
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("KodKraju").ToString
            ' A value made only of spaces is not empty, so it is written as it stands. Only Poczta
            ' is trimmed before this test.
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                ' Setting InnerText again replaces the empty text, so the element keeps its place
                ' in the order whichever branch runs.
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "Wojewodztwo", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Wojewodztwo").ToString
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "Powiat", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Powiat").ToString
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "Gmina", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Gmina").ToString
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "Ulica", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Ulica").ToString
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "NrDomu", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NrDomu").ToString
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "Miejscowosc", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Miejscowosc").ToString
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "KodPocztowy", sEtdNameSpace2)
            xElement.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("KodPocztowy").ToString
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If
            xElement = xDom.CreateNode(XmlNodeType.Element, "etd", "Poczta", sEtdNameSpace2)
            ' An empty Poczta falls back to Miejscowosc. IIf evaluates both branches, so both
            ' columns must exist even when Poczta is filled.
            xElement.InnerText = IIf(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Poczta").ToString() = "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Miejscowosc"), xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Poczta")).ToString.Trim
            If Not (IsDBNull(xElement.InnerText)) And xElement.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xElement)
            Else
                xElement.InnerText = "b.d"
                xRoot.AppendChild(xElement)
            End If

        Catch ex As Exception
            ' An address failure returns before the invoice loop, so no Faktura elements are built
            ' and nothing is saved.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " & ex.Message)
            Return ""
        End Try

        ' Back to the JPK root, so Faktura, StawkiPodatku and FakturaWiersz are appended as direct
        ' children after Podmiot1.
        xRoot = xDom.SelectSingleNode("JPK")

        'Fakturowanie

        Try


            ' lSprz starts at zero, so a failure before the first row, such as a missing
            ' tbl_fa_faktura, reports position 0.
            lSprz = 0
            ' rSprz is a Double. The control total is the sum of the converted cell values, not of
            ' the strings written into the P_15 elements.
            Dim rSprz As Double = 0
            ' One Faktura per row. lSprz counts rows so the error message names the position that
            ' failed.
            For Each row As DataRow In xIn.Tables("tbl_fa_faktura").Rows
                ' The counter is raised before any field of the row is read. Position n in an
                ' error message therefore means the nth row, counted from 1.
                lSprz += 1

                ' Each Faktura is attached to the root before its children are added. Children
                ' appended to xNode afterwards still end up inside it in the saved tree.
                xNode = xDom.CreateNode(XmlNodeType.Element, "Faktura", "")
                Dim xElementNode As XmlElement = xNode
                ' Every Faktura gets typ="G"; the value is fixed and does not come from the data.
                xElementNode.SetAttribute("typ", "G")
                xRoot.AppendChild(xNode)

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_1", "")
                ' Fields written with this unguarded pattern are always present. A null produces
                ' an empty element instead of omitting it, and a missing column throws for the
                ' current row.
                xElement.InnerText = IIf(IsDBNull(row("P_1")), "", row("P_1"))
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_2A", "")
                xElement.InnerText = IIf(IsDBNull(row("P_2A")), "", row("P_2A"))
                xNode.AppendChild(xElement)

                ' Optional fields follow this pattern: they are written only when the cell is
                ' neither DBNull nor empty text. The IIf null branch inside never runs, and a
                ' blank field leaves no element at all.
                If Not (IsDBNull(row("P_3A"))) And row("P_3A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_3A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_3A")), "", row("P_3A"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_3B"))) And row("P_3B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_3B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_3B")), "", row("P_3B"))
                    xNode.AppendChild(xElement)
                End If

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_3C", "")
                ' P_3C, P_3D and P_4B are always written even when null, while P_3A and P_3B
                ' around them are skipped when empty.
                xElement.InnerText = IIf(IsDBNull(row("P_3C")), "", row("P_3C"))
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_3D", "")
                xElement.InnerText = IIf(IsDBNull(row("P_3D")), "", row("P_3D"))
                xNode.AppendChild(xElement)


                xElement = xDom.CreateNode(XmlNodeType.Element, "P_4A", "")
                xElement.InnerText = IIf(IsDBNull(row("P_4A")), "", row("P_4A"))
                ' An empty P_4A defaults to "PL".
                If xElement.InnerText = "" Then xElement.InnerText = "PL"
                ' The default applies to both a DBNull and an empty string, since either leaves
                ' InnerText empty.
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_4B", "")
                xElement.InnerText = IIf(IsDBNull(row("P_4B")), "", row("P_4B"))
                xNode.AppendChild(xElement)

                If Not (IsDBNull(row("P_5A"))) And row("P_5A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_5A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_5A")), "", row("P_5A"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_5B"))) And row("P_5B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_5B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_5B")), "", row("P_5B"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_6"))) And row("P_6").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_6", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_6")), "", row("P_6"))
                    xNode.AppendChild(xElement)
                End If

                ' The rate-bucket amounts P_13_x and P_14_x are interleaved as 13_1, 14_1, 13_2,
                ' 14_2 and so on. Keep that order when adding buckets.
                If Not (IsDBNull(row("P_13_1"))) And row("P_13_1").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_13_1", "")
                    ' Replace changes a culture decimal comma to a point, e.g. "123,45" ->
                    ' "123.45". Without it, a comma-culture machine writes amounts the schema
                    ' rejects.
                    xElement.InnerText = IIf(IsDBNull(row("P_13_1")), "", row("P_13_1").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_14_1"))) And row("P_14_1").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_14_1", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_14_1")), "", row("P_14_1").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_13_2"))) And row("P_13_2").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_13_2", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_13_2")), "", row("P_13_2").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_14_2"))) And row("P_14_2").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_14_2", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_14_2")), "", row("P_14_2").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_13_3"))) And row("P_13_3").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_13_3", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_13_3")), "", row("P_13_3").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_14_3"))) And row("P_14_3").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_14_3", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_14_3")), "", row("P_14_3").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                ' P_13_4 and P_14_4 are written only as a pair. If either one is empty, neither
                ' element appears.
                If Not (IsDBNull(row("P_13_4"))) And row("P_13_4").ToString() <> "" And Not (IsDBNull(row("P_14_4"))) And row("P_14_4").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_13_4", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_13_4")), "", row("P_13_4").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_14_4", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_14_4")), "", row("P_14_4").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                ' Example: P_13_5 = 50 with P_14_5 null writes neither P_13_5 nor P_14_5, although
                ' P_13_5 alone was filled.
                If Not (IsDBNull(row("P_13_5"))) And row("P_13_5").ToString() <> "" And Not (IsDBNull(row("P_14_5"))) And row("P_14_5").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_13_5", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_13_5")), "", row("P_13_5").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_14_5", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_14_5")), "", row("P_14_5").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                ' P_13_6 and P_13_7 have no paired P_14 value and are each written on their own
                ' emptiness test.
                If Not (IsDBNull(row("P_13_6"))) And row("P_13_6").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_13_6", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_13_6")), "", row("P_13_6").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_13_7"))) And row("P_13_7").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_13_7", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_13_7")), "", row("P_13_7").ToString().Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_15", "")
                ' P_15 is always written, even when null, so every Faktura carries a P_15 element,
                ' possibly empty.
                xElement.InnerText = IIf(IsDBNull(row("P_15")), "", row("P_15").ToString().Replace(",", "."))
                ' The summed value and the written text come from the same cell but are converted
                ' separately. A cell that cannot be read as a number throws on the next line and
                ' aborts the invoice section.
                xNode.AppendChild(xElement)
                ' rSprz accumulates P_15 across all invoices for the WartoscFaktur control total.
                rSprz += IIf(IsDBNull(row("P_15")), 0, row("P_15"))

                ' The boolean flags P_16 to P_20, P_23 and P_106E_2 are always written. A null
                ' flag becomes an empty element, not "false".
                xElement = xDom.CreateNode(XmlNodeType.Element, "P_16", "")
                ' ToLower turns a .NET Boolean's "True"/"False" into the "true"/"false" form that
                ' XML booleans require.
                xElement.InnerText = IIf(IsDBNull(row("P_16")), "", row("P_16")).ToString.ToLower
                xNode.AppendChild(xElement)

                ' Lower-casing also changes text cells, so a stored "TRUE" becomes "true"; an
                ' already lower-case value is unchanged.
                xElement = xDom.CreateNode(XmlNodeType.Element, "P_17", "")
                xElement.InnerText = IIf(IsDBNull(row("P_17")), "", row("P_17")).ToString.ToLower
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_18", "")
                xElement.InnerText = IIf(IsDBNull(row("P_18")), "", row("P_18")).ToString.ToLower
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_19", "")
                xElement.InnerText = IIf(IsDBNull(row("P_19")), "", row("P_19")).ToString.ToLower
                xNode.AppendChild(xElement)

                ' P_19A to P_19C are written only when filled and follow the P_19 flag in the
                ' file.
                If Not (IsDBNull(row("P_19A"))) And row("P_19A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_19A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_19A")), "", row("P_19A"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_19B"))) And row("P_19B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_19B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_19B")), "", row("P_19B"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_19C"))) And row("P_19C").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_19C", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_19C")), "", row("P_19C"))
                    xNode.AppendChild(xElement)
                End If

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_20", "")
                xElement.InnerText = IIf(IsDBNull(row("P_20")), "", row("P_20")).ToString.ToLower
                xNode.AppendChild(xElement)

                If Not (IsDBNull(row("P_20A"))) And row("P_20A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_20A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_20A")), "", row("P_20A"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_20B"))) And row("P_20B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_20B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_20B")), "", row("P_20B"))
                    xNode.AppendChild(xElement)
                End If

                ' P_21 is the only optional flag in this loop that is lower-cased; P_21A to P_21C
                ' and P_22A to P_22C are copied as stored.
                If Not (IsDBNull(row("P_21"))) And row("P_21").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_21", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_21")), "", row("P_21")).ToString.ToLower
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_21A"))) And row("P_21A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_21A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_21A")), "", row("P_21A"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_21B"))) And row("P_21B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_21B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_21B")), "", row("P_21B"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_21C"))) And row("P_21C").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_21C", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_21C")), "", row("P_21C"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_22A"))) And row("P_22A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_22A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_22A")), "", row("P_22A"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_22B"))) And row("P_22B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_22B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_22B")), "", row("P_22B"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_22C"))) And row("P_22C").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_22C", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_22C")), "", row("P_22C"))
                    xNode.AppendChild(xElement)
                End If

                ' P_23 and P_106E_2 are mandatory flags and, like P_16 to P_20, appear even when
                ' null.
                xElement = xDom.CreateNode(XmlNodeType.Element, "P_23", "")
                xElement.InnerText = IIf(IsDBNull(row("P_23")), "", row("P_23")).ToString.ToLower
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "P_106E_2", "")
                xElement.InnerText = IIf(IsDBNull(row("P_106E_2")), "", row("P_106E_2")).ToString.ToLower
                xNode.AppendChild(xElement)

                ' P_106E_3 is lower-cased as a flag, but P_106E_3A after it is copied as stored.
                If Not (IsDBNull(row("P_106E_3"))) And row("P_106E_3").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_106E_3", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_106E_3")), "", row("P_106E_3")).ToString.ToLower
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_106E_3A"))) And row("P_106E_3A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_106E_3A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_106E_3A")), "", row("P_106E_3A"))
                    xNode.AppendChild(xElement)
                End If

                ' RodzajFaktury is always written, and a null gives an empty element. The same
                ' converted value drives the correction check that follows.
                xElement = xDom.CreateNode(XmlNodeType.Element, "RodzajFaktury", "")
                xElement.InnerText = IIf(IsDBNull(row("RodzajFaktury")), "", row("RodzajFaktury"))
                xNode.AppendChild(xElement)

                ' Correction fields are written only when RodzajFaktury is exactly "KOREKTA"
                ' (case-sensitive). NrFaKorygowanej requires PrzyczynaKorekty, and
                ' OkresFaKorygowanej requires both, so a missing reason suppresses all three.
                If IIf(IsDBNull(row("RodzajFaktury")), "", row("RodzajFaktury")) = "KOREKTA" Then

                    ' Length >= 1 is the same emptiness test as in the other optional fields,
                    ' written another way.
                    If Not (IsDBNull(row("PrzyczynaKorekty"))) And row("PrzyczynaKorekty").ToString.Length >= 1 Then
                        xElement = xDom.CreateNode(XmlNodeType.Element, "PrzyczynaKorekty", "")
                        xElement.InnerText = IIf(IsDBNull(row("PrzyczynaKorekty")), "", row("PrzyczynaKorekty"))
                        xNode.AppendChild(xElement)
                        ' NrFaKorygowanej is checked only inside the PrzyczynaKorekty branch. A
                        ' filled number with no reason is therefore silently left out.
                        If Not (IsDBNull(row("NrFaKorygowanej"))) And row("NrFaKorygowanej").ToString.Length >= 1 Then
                            xElement = xDom.CreateNode(XmlNodeType.Element, "NrFaKorygowanej", "")
                            xElement.InnerText = IIf(IsDBNull(row("NrFaKorygowanej")), "", row("NrFaKorygowanej"))
                            xNode.AppendChild(xElement)
                            ' Example: a reason, a number and an empty OkresFaKorygowanej write
                            ' the first two correction elements and stop there.
                            If Not (IsDBNull(row("OkresFaKorygowanej"))) And row("OkresFaKorygowanej").ToString.Length >= 1 Then
                                xElement = xDom.CreateNode(XmlNodeType.Element, "OkresFaKorygowanej", "")
                                xElement.InnerText = IIf(IsDBNull(row("OkresFaKorygowanej")), "", row("OkresFaKorygowanej"))
                                xNode.AppendChild(xElement)
                            End If
                        End If
                    End If

                    ' ZALZaplata and ZALPodatek are written for every KOREKTA row, even when the
                    ' correction reason is missing.
                    xElement = xDom.CreateNode(XmlNodeType.Element, "ZALZaplata", "")
                    ' The decimal comma is replaced only for non-null values; a null amount
                    ' becomes an empty element.
                    xElement.InnerText = IIf(IsDBNull(row("ZALZaplata")), "", row("ZALZaplata").ToString.Replace(",", "."))
                    xNode.AppendChild(xElement)

                    ' ZALPodatek always follows ZALZaplata, so both elements appear together on
                    ' each correction invoice.
                    xElement = xDom.CreateNode(XmlNodeType.Element, "ZALPodatek", "")
                    xElement.InnerText = IIf(IsDBNull(row("ZALPodatek")), "", row("ZALPodatek").ToString.Replace(",", "."))
                    xNode.AppendChild(xElement)

                End If

            Next
            ' A non-zero row count converts to True. FakturaCtrl is written only when at least one
            ' invoice exists, and LiczbaFaktur then equals the number of Faktura elements.
            If xIn.Tables("tbl_fa_faktura").Rows.Count Then

                ' FakturaCtrl is built only after the loop, when both the count and the sum are
                ' final.
                xElement = xDom.CreateNode(XmlNodeType.Element, "FakturaCtrl", "")

                xElement2 = xDom.CreateNode(XmlNodeType.Element, "LiczbaFaktur", "")
                ' lSprz was raised once per row and the loop finished without an exception, so it
                ' equals Rows.Count. Example: 3 rows give "3".
                xElement2.InnerText = lSprz.ToString
                xElement.AppendChild(xElement2)

                ' Example for the total: P_15 values of 100.5 and 23 sum to 123.5, written as
                ' "123.50". A sum of -3.456 would be rounded to "-3.46".
                xElement2 = xDom.CreateNode(XmlNodeType.Element, "WartoscFaktur", "")
                ' The pattern gives at least one integer digit and exactly two decimals, e.g.
                ' 1234.5 -> "1234.50". Replace turns a culture decimal comma into the point the
                ' XML needs.
                xElement2.InnerText = rSprz.ToString("#############0.00").Replace(",", ".")
                xElement.AppendChild(xElement2)

                ' Appending now places FakturaCtrl after the last Faktura and before any
                ' StawkiPodatku.
                xRoot.AppendChild(xElement)

            End If

        Catch ex As Exception
            ' Unlike the other sections, this message also carries the stack trace. The position
            ' is the 1-based invoice row being built.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & lSprz.ToString & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try

        ' Rates section: it runs after the invoice control and appends to the same JPK root, so
        ' StawkiPodatku follows FakturaCtrl in the file.
        Try
            'Podatki

            lZakupy = 0
            ' This total is local to this Try block; the lines section below declares its own.
            Dim rZakupy As Double = 0D

            ' One StawkiPodatku element per row, each always holding all five rates in fixed
            ' order. lZakupy counts rows for the error message.
            For Each row As DataRow In xIn.Tables("tbl_fa_StawkiPodatku").Rows
                ' lZakupy counts rate rows here only for the error message. The lines section
                ' resets it before reusing it.
                lZakupy += 1

                ' No typ attribute is set on StawkiPodatku, unlike Faktura and FakturaWiersz.
                xNode = xDom.CreateNode(XmlNodeType.Element, "StawkiPodatku", "")
                xRoot.AppendChild(xNode)

                ' The five rates are always written in the order Stawka1 to Stawka5, even when
                ' null.
                xElement = xDom.CreateNode(XmlNodeType.Element, "Stawka1", "")
                ' A null rate gives an empty element; a present rate only has its decimal comma
                ' changed to a point.
                xElement.InnerText = IIf(IsDBNull(row("Stawka1")), "", row("Stawka1").ToString.Replace(",", "."))
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "Stawka2", "")
                xElement.InnerText = IIf(IsDBNull(row("Stawka2")), "", row("Stawka2").ToString.Replace(",", "."))
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "Stawka3", "")
                xElement.InnerText = IIf(IsDBNull(row("Stawka3")), "", row("Stawka3").ToString.Replace(",", "."))
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "Stawka4", "")
                xElement.InnerText = IIf(IsDBNull(row("Stawka4")), "", row("Stawka4").ToString.Replace(",", "."))
                xNode.AppendChild(xElement)

                xElement = xDom.CreateNode(XmlNodeType.Element, "Stawka5", "")
                xElement.InnerText = IIf(IsDBNull(row("Stawka5")), "", row("Stawka5").ToString.Replace(",", "."))
                xNode.AppendChild(xElement)

            Next

        Catch ex As Exception
            ' The position is the 1-based rate row being built. The message prefix is the same one
            ' the lines section uses.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & lZakupy.ToString & ": " & ex.Message)
            Return ""
        End Try

        ' Lines section: it runs last, so FakturaWiersz elements and their control follow all
        ' invoices and rates in the file.
        Try
            ' Linie 

            lZakupy = 0
            ' rZakupy starts at zero here, so the line total never includes anything from the
            ' rates section.
            Dim rZakupy As Double = 0D

            ' Each row becomes one FakturaWiersz with typ "G", appended after all invoices and
            ' rates.
            For Each row As DataRow In xIn.Tables("tbl_fa_FakturaWiersz").Rows
                ' The counter was set to zero just above, so line positions start again at 1 and
                ' the final value equals the line row count.
                lZakupy += 1

                ' Every line field below is optional, so a row whose cells are all empty still
                ' produces an empty FakturaWiersz with only its typ attribute.
                xNode = xDom.CreateNode(XmlNodeType.Element, "FakturaWiersz", "")
                Dim xElementNode As XmlElement = xNode
                xElementNode.SetAttribute("typ", "G")
                xRoot.AppendChild(xNode)

                ' P_2B, P_7, P_8A and P_8B are copied as stored. Only the numeric fields from P_9A
                ' onward get the decimal comma replaced.
                If Not (IsDBNull(row("P_2B"))) And row("P_2B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_2B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_2B")), "", row("P_2B"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_7"))) And row("P_7").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_7", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_7")), "", row("P_7"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_8A"))) And row("P_8A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_8A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_8A")), "", row("P_8A"))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_8B"))) And row("P_8B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_8B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_8B")), "", row("P_8B"))
                    xNode.AppendChild(xElement)
                End If

                ' The Replace applies only to the written text; P_9A, P_9B and P_10 add nothing to
                ' any total.
                If Not (IsDBNull(row("P_9A"))) And row("P_9A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_9A", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_9A")), "", row("P_9A").ToString.Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_9B"))) And row("P_9B").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_9B", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_9B")), "", row("P_9B").ToString.Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                If Not (IsDBNull(row("P_10"))) And row("P_10").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_10", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_10")), "", row("P_10").ToString.Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                ' P_11 is the only line field added to the line total, and only when it is
                ' written. Example: lines with P_11 of 10 and 2.5 plus one with an empty P_11 give
                ' a total of 12.5.
                If Not (IsDBNull(row("P_11"))) And row("P_11").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_11", "")
                    xElement.InnerText = IIf(IsDBNull(row("P_11")), "", row("P_11").ToString.Replace(",", "."))
                    ' rZakupy accumulates P_11 for the WartoscWierszyFaktur control total, and a
                    ' null P_11 adds 0.
                    rZakupy += IIf(IsDBNull(row("P_11")), 0, row("P_11"))
                    ' The sum is updated before the append, so a P_11 that cannot be converted
                    ' throws before its element is attached.
                    xNode.AppendChild(xElement)
                End If

                ' P_11A is written only when filled, so in practice the "0" fallback below is not
                ' reached.
                If Not (IsDBNull(row("P_11A"))) And row("P_11A").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_11A", "")
                    ' A null P_11A is written as "0" instead of an empty element.
                    xElement.InnerText = IIf(IsDBNull(row("P_11A")), "0", row("P_11A").ToString.Replace(",", "."))
                    xNode.AppendChild(xElement)
                End If

                ' P_12 is written only when non-empty, and then lower-cased.
                If Not (IsDBNull(row("P_12"))) And row("P_12").ToString() <> "" Then
                    xElement = xDom.CreateNode(XmlNodeType.Element, "P_12", "")
                    ' P_12 is lower-cased like the invoice flags.
                    xElement.InnerText = IIf(IsDBNull(row("P_12")), "", row("P_12")).ToString.ToLower
                    xNode.AppendChild(xElement)
                End If


            Next

            ' FakturaWierszCtrl is written only when at least one line exists, with the same count
            ' and two-decimal total rules as FakturaCtrl.
            If xIn.Tables("tbl_fa_FakturaWiersz").Rows.Count Then

                ' FakturaWierszCtrl is appended after the last FakturaWiersz, which makes it the
                ' final child of JPK.
                xElement = xDom.CreateNode(XmlNodeType.Element, "FakturaWierszCtrl", "")

                xElement2 = xDom.CreateNode(XmlNodeType.Element, "LiczbaWierszyFaktur", "")
                ' Example: 4 line rows give LiczbaWierszyFaktur "4", including rows that had no
                ' P_11 and added nothing to the total.
                xElement2.InnerText = lZakupy.ToString
                xElement.AppendChild(xElement2)

                xElement2 = xDom.CreateNode(XmlNodeType.Element, "WartoscWierszyFaktur", "")
                ' Example: a total of 12.5 is written as "12.50", and on a comma-decimal culture
                ' "12,50" is turned into "12.50" by the Replace.
                xElement2.InnerText = rZakupy.ToString("#############0.00").Replace(",", ".")
                xElement.AppendChild(xElement2)

                ' FakturaWierszCtrl is the last element appended before the document is saved.
                xRoot.AppendChild(xElement)

            End If

        Catch ex As Exception
            ' The position is the 1-based line row being built; 0 means the table could not be
            ' read at all.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & lZakupy.ToString & ": " & ex.Message)
            Return ""
        End Try


        ' Saving is the first step that touches the disk; every return before it leaves the target
        ' path untouched.
        Try
            ' Nothing reaches disk until every section has been built, so an earlier failure
            ' leaves no file at sFile.
            xDom.Save(sFile)
        Catch ex As Exception
            ' A target folder that does not exist or cannot be written ends here, and the method
            ' returns "" with nothing validated.
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            Return ""
        End Try

        ' Validation reads the saved file, so it checks exactly what was written.
        Dim sVal As String = ValidateJpkVAT2Xml(sFile)

        ' With bCreateIncorrect set, the path is returned even when validation reported errors,
        ' and no event is raised. Otherwise a validation message makes the function return ""
        ' while the file stays on disk.
        If sVal = "" Or bCreateIncorrect Then
            ' Returning sFile hands the caller the temp path too, which is the only way to find a
            ' GUID-named file.
            Return sFile
        Else
            ' The validator's text is appended as the event message; the invalid file is not
            ' deleted.
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sVal)
            Return ""
        End If

    End Function

End Class
