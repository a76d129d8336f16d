' Builds a JPK_FA (4) XML file from a DataSet and returns the saved file's path, or an empty
' string on failure. GenerateJpk_FA4 first creates the JPK root with empty Naglowek and Podmiot1
' skeleton nodes. It fills them from row 0 of the header and entity tables, then appends invoice,
' invoice line and order sections, each followed by a control element holding a count and a summed
' value. Each section runs in its own Try block, and any exception raises XmlCreationFailed with a
' section-specific message and ends the method before anything is saved. Only a fully built
' document is written to disk and then checked by ValidateJpkVAT2Xml, whose non-empty result
' counts as a failure unless bCreateIncorrect is set.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Schema
Partial Public Class Functions

    ''' <summary>
    ''' Needs tables tbl_NaglowekJPK_VAT and tbl_PodmiotJPK_VAT with at least one row each, and only
    ''' row 0 of each is read. It also reads tbl_fa_faktura, tbl_fa_FakturaWiersz, tbl_fa_Zamowienie
    ''' and tbl_fa_ZamowienieWiersz, which may be empty but must exist with the columns used below.
    ''' The result is the path written to, either sTargetFile or a new temp name. An empty result
    ''' means a build, save or validation problem was already reported through XmlCreationFailed.
    ''' </summary>
    Public Function GenerateJpk_FA4(ByVal xIn As DataSet, Optional sTargetFile As String = "", Optional bCreateIncorrect As Boolean = False) As String
        ' Holds the 1-based position of the invoice row being built. After the loop it equals the
        ' number of invoice rows and is written as LiczbaFaktur, and on an error it names the
        ' failing row.
        Dim i As Integer
        ' Reused by two sections, first counting invoice lines and then, after a reset, counting
        ' orders. Each value goes into that section's control element and error message.
        Dim k As Integer
        Dim sValidationInfo As String 'Informacja zwrotna z funkcji weryfikującej wygenerowany plik XML
        Dim sFileName As String

        ' An empty sTargetFile, the default, selects a temp file. A non-empty one is used as
        ' given, and Save below overwrites any existing file there.
        If sTargetFile <> "" Then
            sFileName = sTargetFile
        Else
            ' GetTempPath ends with a directory separator, so plain concatenation yields a full
            ' path in the temp folder. The new GUID gives each call its own file name.
            sFileName = IO.Path.GetTempPath & Guid.NewGuid.ToString & ".xml"
        End If
        '' Inicjalizacja dokumentu xml
        Dim xDoc As New System.Xml.XmlDocument
        ' The declaration is appended before the root element so that Save writes it as the first
        ' node, with the encoding set to UTF-8.
        Dim xDecl As System.Xml.XmlDeclaration = xDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        xDecl.Encoding = "UTF-8"
        xDoc.AppendChild(xDecl)
        ' With PreserveWhitespace False, Save writes the document indented instead of keeping
        ' whitespace nodes.
        xDoc.PreserveWhitespace = False
        ' xRoot is a moving cursor that points at whichever parent is being filled. Each section
        ' reassigns it before appending, so any new section must also set it first.
        Dim xRoot As System.Xml.XmlNode
        ' xSubNode is the element currently being built (a section or record node), and xSubNode2
        ' is a field element added under it.
        Dim xSubNode As System.Xml.XmlNode
        Dim xSubNode2 As System.Xml.XmlNode
        Dim xElement As System.Xml.XmlElement

        ''
        '' Deklaracja głównych sekcji pliku xml, wspólnych dla JPK_VAT oraz JPK_FA
        ''
        xRoot = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "JPK", "")
        ' Creating JPK with an empty namespace URI keeps it and its unprefixed descendants in no
        ' namespace in the DOM. The xmlns values are plain attributes, which is why the unprefixed
        ' XPath paths used later, such as JPK/Naglowek, still find these nodes.
        xElement = xRoot
        xElement.SetAttribute("xmlns", sFA4_NameSpace)
        xElement.SetAttribute("xmlns:etd", sEtdNameSpace2)
        xDoc.AppendChild(xRoot)
        ' Naglowek and Podmiot1 are created empty first so they come before all later sections in
        ' the file. They are filled afterwards by looking them up by path.
        xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "Naglowek", "")
        xRoot.AppendChild(xSubNode)
        xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "Podmiot1", "")
        xRoot.AppendChild(xSubNode)
        ' From here xRoot points at Podmiot1, so IdentyfikatorPodmiotu and AdresPodmiotu become
        ' its children, in that order.
        xRoot = xSubNode
        xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
        xRoot.AppendChild(xSubNode)
        xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "AdresPodmiotu", "")
        xRoot.AppendChild(xSubNode)

        '' Nagłówek -> sekcja wspólna dla obu rodzajów plików xml JPK
        Try
            ' Only row 0 of the header table is used. An empty table or a missing column throws,
            ' is caught below, and aborts the whole build.
            xRoot = xDoc.SelectSingleNode("JPK/Naglowek")
            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "KodFormularza", "")
            xElement = xSubNode
            ' wersjaSchemy and kodSystemowy are fixed attribute values, whatever the data holds.
            ' Only the element text comes from the table.
            xElement.SetAttribute("wersjaSchemy", "1-0")
            xElement.SetAttribute("kodSystemowy", "JPK_FA (4)")
            ' The cell is converted to the string InnerText late-bound. A DBNull here cannot be
            ' converted, so it fails the header section.
            xSubNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            xRoot.AppendChild(xSubNode)

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "WariantFormularza", "")
            ' CStr also fails on DBNull, so WariantFormularza and CelZlozenia must both hold a
            ' value.
            xSubNode.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza"))
            xRoot.AppendChild(xSubNode)

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "CelZlozenia", "")
            xSubNode.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia"))
            xRoot.AppendChild(xSubNode)

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' The T in the format string is not a format specifier and is copied literally between
            ' date and time. HH is a 24-hour clock, so an hour of 14 stays 14. A value that cannot
            ' be read as a date throws.
            xSubNode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            xRoot.AppendChild(xSubNode)

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "DataOd", "")
            ' Written as yyyy-MM-dd, whether the column holds a date or text such as
            ' 2017-01-31T00:00:00. A value that is not a date throws and aborts the header.
            xSubNode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataOd")).ToString("yyyy-MM-dd")
            xRoot.AppendChild(xSubNode)

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "DataDo", "")
            ' DataDo follows the same conversion as DataOd, so both period bounds carry only the
            ' date part.
            xSubNode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataDo")).ToString("yyyy-MM-dd")
            xRoot.AppendChild(xSubNode)

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "KodUrzedu", "")
            ' ToString turns a DBNull into an empty element instead of an error, and Trim removes
            ' leading and trailing spaces from the office code.
            xSubNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodUrzedu").ToString().Trim()
            xRoot.AppendChild(xSubNode)
        Catch ex As Exception
            ' Each section reports its own Polish prefix plus the exception text and returns an
            ' empty string. The caller therefore never receives a path for a partly built
            ' document.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            Return ""
        End Try

        '' Podmiot1 - identyfikator
        Try
            xRoot = xDoc.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")
            ' NIP and PelnaNazwa are created with the etd prefix in the namespace declared as
            ' xmlns:etd on the root.
            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "NIP", sEtdNameSpace2)
            ' Unlike the address fields below, these two have no fallback. A DBNull fails the
            ' implicit string conversion and aborts the build with the identifier message.
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
            xRoot.AppendChild(xSubNode)

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
            xRoot.AppendChild(xSubNode)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
            Return ""
        End Try

        '' Podmiot1 - adres
        Try
            xRoot = xDoc.SelectSingleNode("JPK/Podmiot1/AdresPodmiotu")
            ' Each of the eight address fields follows the same pattern. ToString turns DBNull
            ' into an empty string, and an empty value is replaced by the text b.d. As a result
            ' every address element is always written, in this fixed order.
            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "KodKraju", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodKraju").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "Wojewodztwo", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Wojewodztwo").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "Powiat", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Powiat").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "Gmina", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Gmina").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "Ulica", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Ulica").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "NrDomu", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NrDomu").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "Miejscowosc", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

            xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "etd", "KodPocztowy", sEtdNameSpace2)
            xSubNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodPocztowy").ToString
            If Not IsDBNull(xSubNode.InnerText) And xSubNode.InnerText?.ToString() <> "" Then
                xRoot.AppendChild(xSubNode)
            Else
                xSubNode.InnerText = "b.d"
                xRoot.AppendChild(xSubNode)
            End If

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " & ex.Message)
            Return ""
        End Try

        ' Resets the cursor to the root, since it still points at AdresPodmiotu. Every invoice,
        ' invoice line, order and control element must be a child of JPK.
        xRoot = xDoc.SelectSingleNode("JPK")


        ' Tworzenie sekcji Fa
        Try
            i = 0
            ' Amounts are summed as a Double and rounded only when formatted for WartoscFaktur.
            Dim wartoscFakturCalosciowa As Double = 0
            ' Rows are written in table order, one Faktura element each, directly under JPK and
            ' after Podmiot1.
            For Each xtr As DataRow In xIn.Tables("tbl_fa_faktura").Rows

                i += 1
                xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "Faktura", "")
                xRoot.AppendChild(xSubNode)
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "KodWaluty", "")
                ' IIf evaluates both branches before choosing, and a DBNull maps to an empty
                ' string. A null column therefore yields an empty element, and these unconditional
                ' fields are written whatever the value.
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("KodWaluty")), "", xtr.Item("KodWaluty")))
                xSubNode.AppendChild(xSubNode2)
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_1", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_1")), "", xtr.Item("P_1")))
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_2A", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_2A")), "", xtr.Item("P_2A")))
                xSubNode.AppendChild(xSubNode2)

                '02.09.2020 - blok dla zmiany
                If Not IsDBNull(xtr.Item("P_3A")) And xtr.Item("P_3A").ToString() <> "" Then
                    ' P_3A and P_3B are optional. And does not short-circuit, but DBNull.ToString
                    ' gives an empty string, so a null value and an empty value alike leave the
                    ' element out.
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_3A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_3A")), "", xtr.Item("P_3A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_3B")) And xtr.Item("P_3B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_3B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_3B")), "", xtr.Item("P_3B")))
                    xSubNode.AppendChild(xSubNode2)
                End If
                ' P_3C and P_3D are always written, and are empty when null.
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_3C", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_3C")), "", xtr.Item("P_3C")))
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_3D", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_3D")), "", xtr.Item("P_3D")))
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_4A", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_4A")), "", xtr.Item("P_4A")))
                ' An empty P_4A, whether null or an empty string, is written as PL.
                If xSubNode2.InnerText = "" Then
                    xSubNode2.InnerText = "PL"
                End If
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_4B", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_4B")), "", xtr.Item("P_4B")))
                xSubNode.AppendChild(xSubNode2)

                '02.09.2020 - blok dla zmiany
                If Not IsDBNull(xtr.Item("P_5A")) And xtr.Item("P_5A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_5A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_5A")), "", xtr.Item("P_5A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                ' P_5B and P_6 below are written only when they hold a value, as given.
                If Not IsDBNull(xtr.Item("P_5B")) And xtr.Item("P_5B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_5B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_5B")), "", xtr.Item("P_5B")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_6")) And xtr.Item("P_6").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_6", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_6")), "", xtr.Item("P_6")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                '02.09.2020 - blok dla zmiany
                If Not IsDBNull(xtr.Item("P_13_1")) And xtr.Item("P_13_1").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_13_1", "")
                    ' Amounts are written as their ToString text with commas changed to dots, so
                    ' 1234,50 from a comma-decimal culture becomes 1234.50. No rounding and no
                    ' fixed number of decimals are applied.
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_13_1")), "", xtr.Item("P_13_1").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_14_1")) And xtr.Item("P_14_1").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_1", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_1")), "", xtr.Item("P_14_1").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                ' Each W field is checked on its own, independently of its P_13/P_14 neighbours.
                If Not IsDBNull(xtr.Item("P_14_1W")) And xtr.Item("P_14_1W").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_1W", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_1W")), "", xtr.Item("P_14_1W").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_13_2")) And xtr.Item("P_13_2").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_13_2", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_13_2")), "", xtr.Item("P_13_2").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_14_2")) And xtr.Item("P_14_2").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_2", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_2")), "", xtr.Item("P_14_2").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_14_2W")) And xtr.Item("P_14_2W").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_2W", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_2W")), "", xtr.Item("P_14_2W").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_13_3")) And xtr.Item("P_13_3").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_13_3", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_13_3")), "", xtr.Item("P_13_3").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_14_3")) And xtr.Item("P_14_3").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_3", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_3")), "", xtr.Item("P_14_3").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_14_3W")) And xtr.Item("P_14_3W").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_3W", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_3W")), "", xtr.Item("P_14_3W").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_13_4")) And xtr.Item("P_13_4").ToString() <> "" And (Not IsDBNull(xtr.Item("P_14_4")) And xtr.Item("P_14_4").ToString() <> "") Then
                    ' P_13_4 and P_14_4 are written as a pair only when both hold a value. If
                    ' either one is missing, neither is written.
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_13_4", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_13_4")), "", xtr.Item("P_13_4").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_4", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_4")), "", xtr.Item("P_14_4").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If


                ' P_14_4W is checked on its own, so it can appear even when the P_13_4 and P_14_4
                ' pair was left out.
                If Not IsDBNull(xtr.Item("P_14_4W")) And xtr.Item("P_14_4W").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_4W", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_4W")), "", xtr.Item("P_14_4W").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                ' P_13_5 and P_14_5 are written together, only when both have a value.
                If Not IsDBNull(xtr.Item("P_13_5")) And xtr.Item("P_13_5").ToString() <> "" And (Not IsDBNull(xtr.Item("P_14_5")) And xtr.Item("P_14_5").ToString() <> "") Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_13_5", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_13_5")), "", xtr.Item("P_13_5").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_14_5", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_14_5")), "", xtr.Item("P_14_5").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)

                End If

                ' P_13_6 and P_13_7 have no paired P_14 field and are each written only when
                ' present.
                If Not IsDBNull(xtr.Item("P_13_6")) And xtr.Item("P_13_6").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_13_6", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_13_6")), "", xtr.Item("P_13_6").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_13_7")) And xtr.Item("P_13_7").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_13_7", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_13_7")), "", xtr.Item("P_13_7").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                ' P_15 is always written, empty when null, and its value also feeds the invoice
                ' total.
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_15", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_15")), "", xtr.Item("P_15").ToString.Replace(",", ".")))
                xSubNode.AppendChild(xSubNode2)
                ' The cell is added late-bound to the Double total. A numeric column adds
                ' directly, a numeric string is converted using the current culture, and text that
                ' is not a number throws and fails the section with i naming the row. A DBNull
                ' adds 0. For example, P_15 values 100.5, null and 23 give 123.5.
                wartoscFakturCalosciowa += IIf(IsDBNull(xtr.Item("P_15")), 0, xtr.Item("P_15"))

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_16", "")
                ' Flags are lower-cased, so a Boolean whose ToString is True is written as true,
                ' and a null gives an empty element. P_17, P_18, P_18A, P_19, P_20, P_23 and
                ' P_106E_2 work the same way and are always written.
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_16")), "", xtr.Item("P_16")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_17", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_17")), "", xtr.Item("P_17")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_18", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_18")), "", xtr.Item("P_18")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_18A", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_18A")), "", xtr.Item("P_18A")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_19", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_19")), "", xtr.Item("P_19")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                ' P_19A, P_19B and P_19C are optional text fields, written as given without
                ' lower-casing.
                If Not IsDBNull(xtr.Item("P_19A")) And xtr.Item("P_19A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_19A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_19A")), "", xtr.Item("P_19A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_19B")) And xtr.Item("P_19B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_19B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_19B")), "", xtr.Item("P_19B")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_19C")) And xtr.Item("P_19C").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_19C", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_19C")), "", xtr.Item("P_19C")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_20", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_20")), "", xtr.Item("P_20")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                ' P_20A and P_20B follow the same optional pattern as the P_19 texts.
                If Not IsDBNull(xtr.Item("P_20A")) And xtr.Item("P_20A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_20A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_20A")), "", xtr.Item("P_20A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_20B")) And xtr.Item("P_20B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_20B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_20B")), "", xtr.Item("P_20B")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                ' P_21 and P_22 are lower-cased like the other flags. Unlike P_16 to P_20, they
                ' are left out when null or empty, and so are their A to C texts.
                If Not IsDBNull(xtr.Item("P_21")) And xtr.Item("P_21").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_21", "")
                    xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_21")), "", xtr.Item("P_21")).ToString.ToLower
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_21A")) And xtr.Item("P_21A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_21A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_21A")), "", xtr.Item("P_21A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_21B")) And xtr.Item("P_21B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_21B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_21B")), "", xtr.Item("P_21B")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_21C")) And xtr.Item("P_21C").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_21C", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_21C")), "", xtr.Item("P_21C")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_22")) And xtr.Item("P_22").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_22", "")
                    xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_22")), "", xtr.Item("P_22")).ToString.ToLower
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_22A")) And xtr.Item("P_22A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_22A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_22A")), "", xtr.Item("P_22A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_22B")) And xtr.Item("P_22B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_22B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_22B")), "", xtr.Item("P_22B")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_22C")) And xtr.Item("P_22C").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_22C", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_22C")), "", xtr.Item("P_22C")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_23", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_23")), "", xtr.Item("P_23")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_106E_2", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_106E_2")), "", xtr.Item("P_106E_2")).ToString.ToLower
                xSubNode.AppendChild(xSubNode2)

                ' P_106E_3 is an optional lower-cased flag, and P_106E_3A is optional text written
                ' as given.
                If Not IsDBNull(xtr.Item("P_106E_3")) And xtr.Item("P_106E_3").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_106E_3", "")
                    xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_106E_3")), "", xtr.Item("P_106E_3")).ToString.ToLower
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_106E_3A")) And xtr.Item("P_106E_3A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_106E_3A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_106E_3A")), "", xtr.Item("P_106E_3A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                ' RodzajFaktury is always written, as given, and its value also decides whether
                ' the correction fields follow.
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "RodzajFaktury", "")
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("RodzajFaktury")), "", xtr.Item("RodzajFaktury")))
                xSubNode.AppendChild(xSubNode2)

                ' Only a value equal to KOREKTA enables the correction block, and a null kind
                ' compares as an empty string and skips it. The three fields nest: NrFaKorygowanej
                ' is written only together with a reason. OkresFaKorygowanej is written only when
                ' both a reason and a corrected invoice number are present.
                If IIf(IsDBNull(xtr.Item("RodzajFaktury")), "", xtr.Item("RodzajFaktury")) = "KOREKTA" Then

                    If Not IsDBNull(xtr.Item("PrzyczynaKorekty")) And xtr.Item("PrzyczynaKorekty").ToString().Length >= 1 Then
                        xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "PrzyczynaKorekty", "")
                        xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("PrzyczynaKorekty")), "", xtr.Item("PrzyczynaKorekty")))
                        xSubNode.AppendChild(xSubNode2)
                        If Not IsDBNull(xtr.Item("NrFaKorygowanej")) And xtr.Item("NrFaKorygowanej").ToString().Length >= 1 Then
                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "NrFaKorygowanej", "")
                            xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("NrFaKorygowanej")), "", xtr.Item("NrFaKorygowanej")))
                            xSubNode.AppendChild(xSubNode2)
                            If Not IsDBNull(xtr.Item("OkresFaKorygowanej")) And xtr.Item("OkresFaKorygowanej").ToString().Length >= 1 Then
                                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "OkresFaKorygowanej", "")
                                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("OkresFaKorygowanej")), "", xtr.Item("OkresFaKorygowanej")))
                                xSubNode.AppendChild(xSubNode2)
                            End If

                        End If
                    End If


                End If


                ' NrFaZaliczkowej is written for any kind of invoice when present, after any
                ' correction fields.
                If Not IsDBNull(xtr.Item("NrFaZaliczkowej")) And xtr.Item("NrFaZaliczkowej").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "NrFaZaliczkowej", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("NrFaZaliczkowej")), "", xtr.Item("NrFaZaliczkowej")))
                    xSubNode.AppendChild(xSubNode2)
                End If

            Next
            ' Count is an Integer used as a Boolean, so FakturaCtrl is written only when at least
            ' one invoice row exists. An empty table leaves the control element out.
            If xIn.Tables("tbl_fa_faktura").Rows.Count Then
                xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "FakturaCtrl", "")
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "LiczbaFaktur", "")
                xSubNode2.InnerText = i.ToString()
                xSubNode.AppendChild(xSubNode2)
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "WartoscFaktur", "")
                ' The format keeps at least one integer digit and exactly two rounded decimals,
                ' with no group separators, so only the decimal mark needs changing. For example,
                ' 123.5 gives 123.50, and 1234.567 under a comma culture gives 1234,57 and then
                ' 1234.57.
                xSubNode2.InnerText = wartoscFakturCalosciowa.ToString("#############0.00").Replace(",", ".")
                xSubNode.AppendChild(xSubNode2)
                xRoot.AppendChild(xSubNode)
            End If
        Catch ex As Exception
            ' i is the position of the row being built when the error occurred. Only this section
            ' also appends the stack trace to its message.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Faktura pozycja " & i.ToString() & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try

        '' Tworzenie sekcji FaWiersz
        Try
            k = 0
            Dim wartoscWierszyCalosciowa As Double = 0

            ' Lines are appended under JPK after FakturaCtrl, because xRoot still points at the
            ' root. Lines are not grouped by invoice here, so table order is file order.
            For Each xtr As DataRow In xIn.Tables("tbl_fa_FakturaWiersz").Rows
                k += 1

                xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "FakturaWiersz", "")
                xRoot.AppendChild(xSubNode)

                ' P_2B is written only when present.
                If Not IsDBNull(xtr.Item("P_2B")) And xtr.Item("P_2B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_2B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_2B")), "", xtr.Item("P_2B")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                ' A null or empty name is written as "b.d", any other name as given.
                If Not IsDBNull(xtr.Item("P_7")) And xtr.Item("P_7").ToString() <> "" Then
                    ' P_7 is the only line field that is always written.
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_7", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_7")), "", xtr.Item("P_7")))
                    xSubNode.AppendChild(xSubNode2)
                Else
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_7", "")
                    xSubNode2.InnerText = "b.d"
                    xSubNode.AppendChild(xSubNode2)

                End If

                ' A null or empty value leaves the element out. The same holds for P_8B through
                ' P_11A below.
                If Not IsDBNull(xtr.Item("P_8A")) And xtr.Item("P_8A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_8A", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_8A")), "", xtr.Item("P_8A")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_8B")) And xtr.Item("P_8B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_8B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_8B")), "", xtr.Item("P_8B")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_9A")) And xtr.Item("P_9A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_9A", "")
                    ' Quantities and amounts use the same comma-to-dot swap as the invoice
                    ' amounts, without rounding.
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_9A")), "", xtr.Item("P_9A").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If


                If Not IsDBNull(xtr.Item("P_9B")) And xtr.Item("P_9B").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_9B", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_9B")), "", xtr.Item("P_9B").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_10")) And xtr.Item("P_10").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_10", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_10")), "", xtr.Item("P_10").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_11")) And xtr.Item("P_11").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_11", "")
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_11")), "", xtr.Item("P_11").ToString.Replace(",", ".")))
                    ' Only lines that carry P_11 add to WartoscWierszyFaktur. Lines without it
                    ' still count in LiczbaWierszyFaktur but add nothing. The addition is
                    ' late-bound like the invoice total, so text that is not a number throws and
                    ' fails this section.
                    wartoscWierszyCalosciowa += IIf(IsDBNull(xtr.Item("P_11")), 0, xtr.Item("P_11"))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_11A")) And xtr.Item("P_11A").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_11A", "")
                    ' The condition already excludes DBNull, so the text written is always the
                    ' column value with commas changed to dots.
                    xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_11A")), "0", xtr.Item("P_11A").ToString.Replace(",", ".")))
                    xSubNode.AppendChild(xSubNode2)
                End If

                If Not IsDBNull(xtr.Item("P_12")) And xtr.Item("P_12").ToString() <> "" Then
                    xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_12", "")
                    ' P_12 is written lower-cased, and only when present.
                    xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("P_12")), "", xtr.Item("P_12")).ToString.ToLower
                    xSubNode.AppendChild(xSubNode2)
                End If
            Next
            ' As with invoices, FakturaWierszCtrl is written only when the line table has rows,
            ' and k then equals that row count.
            If xIn.Tables("tbl_fa_FakturaWiersz").Rows.Count Then
                xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "FakturaWierszCtrl", "")
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "LiczbaWierszyFaktur", "")
                xSubNode2.InnerText = k.ToString()
                xSubNode.AppendChild(xSubNode2)
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "WartoscWierszyFaktur", "")
                xSubNode2.InnerText = wartoscWierszyCalosciowa.ToString("#############0.00").Replace(",", ".")
                xSubNode.AppendChild(xSubNode2)
                xRoot.AppendChild(xSubNode)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Faktura Wiersz " & k.ToString() & ": " & ex.Message)
            Return ""
        End Try

        ''tworzenie sekcji zamówienie
        Try
            ' k is reset so it now counts orders, not invoice lines.
            k = 0
            Dim wartoscZamowienCalosciowa As Double = 0
            For Each xtr As DataRow In xIn.Tables("tbl_fa_Zamowienie").Rows
                k += 1
                wartoscZamowienCalosciowa += Convert.ToDouble(IIf(IsDBNull(xtr.Item("WartoscZamowienia")), 0, xtr.Item("WartoscZamowienia")))
                xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "Zamowienie", "")

                ' The cursor must be reset on every pass, because the inner loop reuses xRoot as
                ' the current ZamowienieWiersz. Without this reset, the next Zamowienie would be
                ' nested inside the previous order's last line.
                xRoot = xDoc.SelectSingleNode("JPK")
                xRoot.AppendChild(xSubNode)

                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_2AZ", "")
                ' P_2AZ and WartoscZamowienia are always written, empty when null. P_2AZ is also
                ' the key that links lines to this order.
                xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr.Item("P_2AZ")), "", xtr.Item("P_2AZ")))
                xSubNode.AppendChild(xSubNode2)


                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "WartoscZamowienia", "")
                xSubNode2.InnerText = IIf(IsDBNull(xtr.Item("WartoscZamowienia")), "", xtr.Item("WartoscZamowienia")).ToString.Replace(",", ".")
                xSubNode.AppendChild(xSubNode2)

                ' Every line row is scanned for every order, so the work grows with orders times
                ' lines. A line joins an order when their P_2AZ texts are equal, and an order with
                ' a null or empty P_2AZ gets no lines. A line whose P_2AZ matches several orders
                ' is written under each of them.
                For Each xtr1 As DataRow In xIn.Tables("tbl_fa_ZamowienieWiersz").Rows
                    If Not IsDBNull(xtr.Item("P_2AZ")) And xtr.Item("P_2AZ").ToString() <> "" Then
                        If CStr(IIf(IsDBNull(xtr.Item("P_2AZ")), "", xtr.Item("P_2AZ"))) = xtr1.Item("P_2AZ") Then

                            ' Each matching line adds a new ZamowienieWiersz to the current order,
                            ' and its seven fields are always written, empty when null.
                            xRoot = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "ZamowienieWiersz", "")
                            xSubNode.AppendChild(xRoot)


                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_7Z", "")
                            xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr1.Item("P_7Z")), "", xtr1.Item("P_7Z")))
                            xRoot.AppendChild(xSubNode2)

                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_8AZ", "")
                            xSubNode2.InnerText = CStr(IIf(IsDBNull(xtr1.Item("P_8AZ")), "", xtr1.Item("P_8AZ")))
                            xRoot.AppendChild(xSubNode2)

                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_8BZ", "")
                            ' Numeric line fields get the same comma-to-dot swap, without
                            ' rounding.
                            xSubNode2.InnerText = IIf(IsDBNull(xtr1.Item("P_8BZ")), "", xtr1.Item("P_8BZ")).ToString.Replace(",", ".")
                            xRoot.AppendChild(xSubNode2)

                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_9AZ", "")
                            xSubNode2.InnerText = IIf(IsDBNull(xtr1.Item("P_9AZ")), "", xtr1.Item("P_9AZ")).ToString.Replace(",", ".")
                            xRoot.AppendChild(xSubNode2)

                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_11NettoZ", "")
                            xSubNode2.InnerText = IIf(IsDBNull(xtr1.Item("P_11NettoZ")), "", xtr1.Item("P_11NettoZ")).ToString.Replace(",", ".")
                            xRoot.AppendChild(xSubNode2)

                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_11VatZ", "")
                            xSubNode2.InnerText = IIf(IsDBNull(xtr1.Item("P_11VatZ")), "", xtr1.Item("P_11VatZ")).ToString.Replace(",", ".")
                            xRoot.AppendChild(xSubNode2)

                            xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "P_12Z", "")
                            ' P_12Z is lower-cased like the invoice flags.
                            xSubNode2.InnerText = IIf(IsDBNull(xtr1.Item("P_12Z")), "", xtr1.Item("P_12Z")).ToString.ToLower
                            xRoot.AppendChild(xSubNode2)

                        End If
                    End If
                Next
            Next
            If xIn.Tables("tbl_fa_Zamowienie").Rows.Count Then
                ' Resets the cursor again, since after the last order's lines xRoot may still
                ' point at a ZamowienieWiersz.
                xRoot = xDoc.SelectSingleNode("JPK")
                xSubNode = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "ZamowienieCtrl", "")
                xRoot.AppendChild(xSubNode)
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "LiczbaZamowien", "")
                xSubNode2.InnerText = k.ToString()
                xSubNode.AppendChild(xSubNode2)
                xSubNode2 = xDoc.CreateNode(System.Xml.XmlNodeType.Element, "WartoscZamowien", "")
                xSubNode2.InnerText = wartoscZamowienCalosciowa.ToString("#############0.00").Replace(",", ".")
                xSubNode.AppendChild(xSubNode2)
                ' The control node was already appended above. Appending a node that already has a
                ' parent moves it rather than copying it, so ZamowienieCtrl appears once, as the
                ' last child of JPK, holding both its children.
                xRoot.AppendChild(xSubNode)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Faktura Wiersz " & k.ToString() & ": " & ex.Message)
            Return ""
        End Try

        '' Podsumowanie, zapis dokumentu xml ''
        Try
            ' Saving happens only after every section has succeeded, so a failed build writes no
            ' file. An exception thrown by Save is reported like the build errors.
            xDoc.PreserveWhitespace = False
            xDoc.Save(sFileName)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            Return ""
        End Try

        ' The file is validated from disk after saving, and an empty result counts as valid.
        sValidationInfo = ValidateJpkVAT2Xml(sFileName)
        ' With bCreateIncorrect True, the path is returned even when validation reports problems,
        ' and no event is raised. Otherwise a failed validation returns an empty string while the
        ' saved file stays at sFileName.
        If sValidationInfo = "" Or bCreateIncorrect Then
            Return sFileName
        Else
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sValidationInfo)
            Return ""
        End If
    End Function


End Class
