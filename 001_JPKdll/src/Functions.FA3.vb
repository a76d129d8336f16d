' Builds a JPK_FA (3) invoice XML document from a DataSet, saves it to a file and returns the
' file's path, or an empty string on failure. A single method first creates a fixed skeleton of
' header and subject elements, fills them from the first row of two header tables, then appends
' invoices, invoice lines and orders under the JPK root. Each of these groups is followed by a
' control element holding its count and summed value. Each section runs in its own Try block, and
' any exception raises XmlCreationFailed with a section-specific message and ends the call. After
' saving, the file is checked by ValidateJpkVAT2Xml, and bCreateIncorrect decides whether a
' failing file's path is still returned.
Imports System.Text.RegularExpressions
Imports System.Xml


Partial Public Class Functions

    ''' <summary>
    ''' Reads only row 0 of tbl_NaglowekJPK_VAT and tbl_PodmiotJPK_VAT, and every row of
    ''' tbl_fa_faktura, tbl_fa_FakturaWiersz, tbl_fa_Zamowienie and tbl_fa_ZamowienieWiersz. A table
    ''' missing from the DataSet makes the Tables lookup return Nothing, so the section that reads
    ''' it throws, raises XmlCreationFailed and returns an empty string. The only non-empty result
    ''' is the path of the saved file.
    ''' </summary>
    Public Function GenerateJpk_FA3(xIn As DataSet, Optional sTargetFile As String = "", Optional bCreateIncorrect As Boolean = False) As String
        Dim sValidationError As String
        Dim sResult As String 'A file with the results (path)

        'set file as first optional parameter of the function or generate a temporary one otherwise
        Dim sFilePath As String
        ' An empty sTargetFile gives a new name in the user's temp folder built from a fresh GUID,
        ' so each such call gets its own file. A given path is used as is, and Save below creates
        ' or overwrites it.
        If sTargetFile <> "" Then sFilePath = sTargetFile Else sFilePath = System.IO.Path.GetTempPath() + Guid.NewGuid().ToString() + ".xml"

        Dim xdoc As XmlDocument = New XmlDocument()
        ' xnode is the element being filled, xnode2 the parent it is appended to, and xnode3 a
        ' per-row container. All three are reused across sections, so each section first points
        ' xnode2 at its parent again.
        Dim xnode As XmlNode
        Dim xnode2 As XmlNode
        Dim xnode3 As XmlNode


        ' The declaration is created without an encoding and then given UTF-8. XmlDocument.Save
        ' writes the file in the encoding named by the document's declaration.
        Dim xdec As XmlDeclaration = xdoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        xdec.Encoding = "UTF-8"
        xdoc.AppendChild(xdec)

        'this is here to create the xml correctly
        xdoc.PreserveWhitespace = False

        ' Creating the XML structure
        xnode2 = xdoc.CreateNode(XmlNodeType.Element, "JPK", "")
        ' The root and its children are created in no namespace, with xmlns set as a plain
        ' attribute. Because the DOM elements stay in no namespace, the unprefixed XPath paths
        ' passed to SelectSingleNode below find them without a namespace manager.
        Dim xe As XmlElement = DirectCast(xnode2, XmlElement)
        xe.SetAttribute("xmlns", sFA3_NameSpace)
        ' Declares the etd prefix on the root. The identity and address elements below are created
        ' with the same prefix and namespace URI, so they are written as etd:Name without a
        ' further declaration.
        xe.SetAttribute("xmlns:etd", sEtdNameSpace2)
        xdoc.AppendChild(xnode2)

        ' *********************** NAGLOWEK JPK_VAT2 *********************** '
        xnode = xdoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        ' The skeleton is built before any data is read: Naglowek, then Podmiot1 with two empty
        ' children. Building it first lets the later Try blocks find each parent by path. The
        ' order of these appends is the order of the elements in the file.
        xnode2.AppendChild(xnode)
        xnode = xdoc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        xnode2.AppendChild(xnode)
        ' xnode2 now points at Podmiot1, so that IdentyfikatorPodmiotu and AdresPodmiotu become
        ' its children. The later blocks reset xnode2 by path before using it.
        xnode2 = xnode
        xnode = xdoc.CreateNode(XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
        xnode2.AppendChild(xnode)
        xnode = xdoc.CreateNode(XmlNodeType.Element, "AdresPodmiotu", "")
        xnode2.AppendChild(xnode)

        ' All header values come from row 0 of tbl_NaglowekJPK_VAT. An empty table makes Rows(0)
        ' throw, which lands in the Catch and ends the call with an empty string.
        Try
            'KodFormularza'
            xnode2 = xdoc.SelectSingleNode("JPK/Naglowek")
            xnode = xdoc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            Dim xKodFormularza As XmlElement = DirectCast(xnode, XmlElement)
            ' wersjaSchemy and kodSystemowy are fixed here and not taken from the DataSet. Only
            ' the element text comes from the KodFormularza column.
            xKodFormularza.SetAttribute("wersjaSchemy", "1-0")
            xKodFormularza.SetAttribute("kodSystemowy", "JPK_FA (3)")
            ' The column value becomes the element text by implicit conversion. A DBNull value
            ' cannot be converted to String and throws, so KodFormularza, WariantFormularza and
            ' CelZlozenia must be filled or the header section fails.
            xnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            xnode2.AppendChild(xnode)

            'WariantFormularza'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            xnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")
            xnode2.AppendChild(xnode)

            'CelZlozenia'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            xnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia")
            xnode2.AppendChild(xnode)

            'DataWytworzeniaJPK'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' HH gives a 24-hour hour. The T between date and time is not a format specifier, so
            ' it is copied literally. A time of five past two in the afternoon therefore ends in
            ' T14:05:00.
            xnode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            xnode2.AppendChild(xnode)

            'DataOd'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "DataOd", "")
            ' Written as yyyy-MM-dd, whether the column holds a date or text such as
            ' 2017-01-31T00:00:00. A value that is not a date throws and aborts the header.
            ' DataDo below follows the same rule.
            xnode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataOd")).ToString("yyyy-MM-dd")
            xnode2.AppendChild(xnode)

            'DataDo'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "DataDo", "")
            xnode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataDo")).ToString("yyyy-MM-dd")
            xnode2.AppendChild(xnode)

            'KodUrzedu'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            ' Unlike the header fields above, KodUrzedu goes through ToString, so a DBNull value
            ' becomes an empty element instead of throwing. Trim then drops surrounding spaces.
            xnode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodUrzedu").ToString().Trim()
            xnode2.AppendChild(xnode)

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " + ex.Message)
            Return ""
        End Try

        ' *********************** IdentyfikatorPodmiotu *********************** '
        Try
            ' The subject's identity comes from row 0 of tbl_PodmiotJPK_VAT. NIP and PelnaNazwa
            ' are converted implicitly like the header fields, so a DBNull in either throws and
            ' ends the call.
            xnode2 = xdoc.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")

            'NIP'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
            xnode2.AppendChild(xnode)

            'PelnaNazwa'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
            xnode2.AppendChild(xnode)

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " + ex.Message)
            Return ""
        End Try
        ' *********************************************************************** '

        ' *********************** AdresPodmiotu *********************** '
        Try
            ' Address fields are also read from row 0 of tbl_PodmiotJPK_VAT. xnode2 is moved to
            ' the AdresPodmiotu element created in the skeleton.
            xnode2 = xdoc.SelectSingleNode("JPK/Podmiot1/AdresPodmiotu")

            'KodKraju'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "KodKraju", sEtdNameSpace2)
            ' ToString turns DBNull into an empty string, so a null column reaches the next line
            ' as empty text rather than failing.
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodKraju").ToString
            ' Each address element is always appended: with the column's text when there is any,
            ' otherwise with the text b.d. AdresPodmiotu therefore keeps all eight children in
            ' this fixed order, and an empty Powiat column, for example, still yields a Powiat
            ' element.
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

            'Wojewodztwo'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Wojewodztwo", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Wojewodztwo").ToString
            ' Wojewodztwo and the six address fields after it follow the same rule as KodKraju.
            ' Their order in the file is the order of these blocks.
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

            'Powiat'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Powiat", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Powiat").ToString
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

            'Gmina'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Gmina", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Gmina").ToString
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

            'Ulica'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Ulica", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Ulica").ToString
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

            'NrDomu'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "NrDomu", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NrDomu").ToString
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

            'Miejscowosc'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Miejscowosc", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc").ToString
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

            'KodPocztowy'
            xnode = xdoc.CreateNode(XmlNodeType.Element, "etd", "KodPocztowy", sEtdNameSpace2)
            xnode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodPocztowy").ToString
            If IsDBNull(xnode.InnerText) = False And xnode.InnerText?.ToString() <> "" Then xnode2.AppendChild(xnode) Else xnode.InnerText = "b.d" : xnode2.AppendChild(xnode)

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " + ex.Message)
            Return ""
        End Try
        ' *********************************************************************** '
        ' ********** Faktura ********** '
        xnode2 = xdoc.SelectSingleNode("JPK")

        ' poz and posW are declared outside the Try blocks so that each Catch can report which row
        ' number was being written when it failed.
        Dim poz As Integer
        Dim posW As Integer
        Try
            poz = 0
            ' WartoscFaktur accumulates the P_15 value of every invoice row for FakturaCtrl. It is
            ' a Double, so the sum is binary floating point and is rounded only when formatted.
            Dim WartoscFaktur As Double = 0

            ' Writes one Faktura per row of tbl_fa_faktura, in table order. poz is incremented
            ' before the row is written, so during a failure it names the 1-based row and after
            ' the loop it equals the row count.
            For Each dr1 As DataRow In xIn.Tables("tbl_fa_faktura").Rows
                poz = poz + 1
                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "Faktura", "")
                ' The Faktura element is attached to JPK before it is filled. Children appended to
                ' xnode3 afterwards still land inside it, because the node in the tree is the same
                ' object.
                xnode2.AppendChild(xnode3)

                'KodWaluty'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "KodWaluty", "")
                ' KodWaluty, P_1 and P_2A are always written. IIf maps DBNull to an empty string,
                ' so a null column gives an empty element rather than an omitted one.
                xnode.InnerText = IIf(IsDBNull(dr1.Item("KodWaluty")) = True, "", dr1.Item("KodWaluty"))
                xnode3.AppendChild(xnode)

                'P_1
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_1", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_1")) = True, "", dr1.Item("P_1"))
                xnode3.AppendChild(xnode)

                'P_2A
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_2A", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_2A")) = True, "", dr1.Item("P_2A"))
                xnode3.AppendChild(xnode)

                'P_3A
                If IsDBNull(dr1.Item("P_3A")) = False And dr1.Item("P_3A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_3A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_3A")) = True, "", dr1.Item("P_3A"))
                    xnode3.AppendChild(xnode)
                End If

                'P_3B
                If IsDBNull(dr1.Item("P_3B")) = False And dr1.Item("P_3B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_3B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_3B")) = True, "", dr1.Item("P_3B"))
                    xnode3.AppendChild(xnode)
                End If

                'P_3C'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_3C", "")
                ' P_3C and P_3D are always written, even when empty. P_3A and P_3B above are
                ' dropped when empty.
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_3C")) = True, "", dr1.Item("P_3C"))
                xnode3.AppendChild(xnode)

                'P_3D'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_3D", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_3D")) = True, "", dr1.Item("P_3D"))
                xnode3.AppendChild(xnode)

                'P_4A'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_4A", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_4A")) = True, "", dr1.Item("P_4A"))
                ' An empty or null P_4A falls back to the text PL.
                If xnode.InnerText = "" Then xnode.InnerText = "PL"
                xnode3.AppendChild(xnode)

                'P_4B'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_4B", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_4B")) = True, "", dr1.Item("P_4B"))
                ' P_4B is always written, as an empty element when the column is null.
                xnode3.AppendChild(xnode)

                'P_5A'
                If IsDBNull(dr1.Item("P_5A")) = False And dr1.Item("P_5A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_5A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_5A")) = True, "", dr1.Item("P_5A"))
                    xnode3.AppendChild(xnode)
                End If

                'P_5B'
                If IsDBNull(dr1.Item("P_5B")) = False And dr1.Item("P_5B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_5B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_5B")) = True, "", dr1.Item("P_5B"))
                    xnode3.AppendChild(xnode)
                End If

                'P_6'
                If IsDBNull(dr1.Item("P_6")) = False And dr1.Item("P_6").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_6", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_6")) = True, "", dr1.Item("P_6"))
                    xnode3.AppendChild(xnode)
                End If

                'P_13_1'
                If IsDBNull(dr1.Item("P_13_1")) = False And dr1.Item("P_13_1").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_13_1", "")
                    ' Amounts are turned into text and any comma becomes a dot. A value that
                    ' prints as 123,45 under a comma-decimal culture is written as 123.45. Every
                    ' P_13 and P_14 field below gets the same swap.
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_13_1")) = True, "", dr1.Item("P_13_1").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_14_1'
                If IsDBNull(dr1.Item("P_14_1")) = False And dr1.Item("P_14_1").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_1", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_1")) = True, "", dr1.Item("P_14_1").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_14_1W'
                If IsDBNull(dr1.Item("P_14_1W")) = False And dr1.Item("P_14_1W").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_1W", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_1W")) = True, "", dr1.Item("P_14_1W").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_13_2'
                If IsDBNull(dr1.Item("P_13_2")) = False And dr1.Item("P_13_2").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_13_2", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_13_2")) = True, "", dr1.Item("P_13_2").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_14_2'
                If IsDBNull(dr1.Item("P_14_2")) = False And dr1.Item("P_14_2").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_2", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_2")) = True, "", dr1.Item("P_14_2").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_14_2W'
                If IsDBNull(dr1.Item("P_14_2W")) = False And dr1.Item("P_14_2W").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_2W", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_2W")) = True, "", dr1.Item("P_14_2W").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_13_3'
                If IsDBNull(dr1.Item("P_13_3")) = False And dr1.Item("P_13_3").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_13_3", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_13_3")) = True, "", dr1.Item("P_13_3").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_14_3'
                If IsDBNull(dr1.Item("P_14_3")) = False And dr1.Item("P_14_3").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_3", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_3")) = True, "", dr1.Item("P_14_3").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_14_3W'
                If IsDBNull(dr1.Item("P_14_3W")) = False And dr1.Item("P_14_3W").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_3W", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_3W")) = True, "", dr1.Item("P_14_3W").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_13_4, P_14_4'
                If (IsDBNull(dr1.Item("P_13_4")) = False And dr1.Item("P_13_4").ToString() <> "") And (IsDBNull(dr1.Item("P_14_4")) = False And dr1.Item("P_14_4").ToString() <> "") Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_13_4", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_13_4")) = True, "", dr1.Item("P_13_4").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_4", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_4")) = True, "", dr1.Item("P_14_4").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_14_4W'
                If IsDBNull(dr1.Item("P_14_4W")) = False And dr1.Item("P_14_4W").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_4W", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_4W")) = True, "", dr1.Item("P_14_4W").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_13_5, P_14_5'
                If (IsDBNull(dr1.Item("P_13_5")) = False And dr1.Item("P_13_5").ToString() <> "") And (IsDBNull(dr1.Item("P_14_5")) = False And dr1.Item("P_14_5").ToString() <> "") Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_13_5", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_13_5")) = True, "", dr1.Item("P_13_5").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_14_5", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_14_5")) = True, "", dr1.Item("P_14_5").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_13_6'
                If IsDBNull(dr1.Item("P_13_6")) = False And dr1.Item("P_13_6").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_13_6", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_13_6")) = True, "", dr1.Item("P_13_6").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_13_7'
                If IsDBNull(dr1.Item("P_13_7")) = False And dr1.Item("P_13_7").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_13_7", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_13_7")) = True, "", dr1.Item("P_13_7").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                'P_15'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_15", "")
                ' P_15 is always written, as an empty element when the column is DBNull.
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_15")) = True, "", dr1.Item("P_15").ToString().Replace(",", "."))
                xnode3.AppendChild(xnode)
                ' The running total adds the column's raw value, not the dot-converted text, and
                ' counts DBNull as 0. For example, two rows with P_15 of 100.10 and 23.40 give
                ' 123.50 in FakturaCtrl.
                WartoscFaktur = WartoscFaktur + IIf(IsDBNull(dr1.Item("P_15")) = True, 0, dr1.Item("P_15"))

                'P_16'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_16", "")
                ' Flag fields go through ToString and ToLower, so a Boolean True in the DataSet is
                ' written as true. P_16 to P_20, P_23 and P_106E_2 are always written, as an empty
                ' element on DBNull.
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_16")) = True, "", dr1.Item("P_16")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_17'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_17", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_17")) = True, "", dr1.Item("P_17")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_18'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_18", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_18")) = True, "", dr1.Item("P_18")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_18A'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_18A", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_18A")) = True, "", dr1.Item("P_18A")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_19'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_19", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_19")) = True, "", dr1.Item("P_19")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_19A'
                If IsDBNull(dr1.Item("P_19A")) = False And dr1.Item("P_19A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_19A", "")
                    ' P_19A, P_19B and P_19C are copied as given, without lowercasing, and only
                    ' when filled.
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_19A")) = True, "", dr1.Item("P_19A"))
                    xnode3.AppendChild(xnode)
                End If

                'P_19B'
                If IsDBNull(dr1.Item("P_19B")) = False And dr1.Item("P_19B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_19B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_19B")) = True, "", dr1.Item("P_19B"))
                    xnode3.AppendChild(xnode)
                End If

                'P_19C'
                If IsDBNull(dr1.Item("P_19C")) = False And dr1.Item("P_19C").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_19C", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_19C")) = True, "", dr1.Item("P_19C"))
                    xnode3.AppendChild(xnode)
                End If

                'P_20'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_20", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_20")) = True, "", dr1.Item("P_20")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_20A'
                If IsDBNull(dr1.Item("P_20A")) = False And dr1.Item("P_20A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_20A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_20A")) = True, "", dr1.Item("P_20A"))
                    xnode3.AppendChild(xnode)
                End If

                'P_20B'
                If IsDBNull(dr1.Item("P_20B")) = False And dr1.Item("P_20B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_20B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_20B")) = True, "", dr1.Item("P_20B"))
                    xnode3.AppendChild(xnode)
                End If

                'P_21'
                If IsDBNull(dr1.Item("P_21")) = False And dr1.Item("P_21").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_21", "")
                    ' P_21 and P_22 are lowercased like the flags above but are optional, so an
                    ' empty column leaves them out. Their A to C companions are copied as given.
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_21")) = True, "", dr1.Item("P_21")).ToString.ToLower
                    xnode3.AppendChild(xnode)
                End If

                'P_21A'
                If IsDBNull(dr1.Item("P_21A")) = False And dr1.Item("P_21A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_21A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_21A")) = True, "", dr1.Item("P_21A"))
                    xnode3.AppendChild(xnode)
                End If

                'P_21B'
                If IsDBNull(dr1.Item("P_21B")) = False And dr1.Item("P_21B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_21B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_21B")) = True, "", dr1.Item("P_21B"))
                    xnode3.AppendChild(xnode)
                End If

                'P_21C'
                If IsDBNull(dr1.Item("P_21C")) = False And dr1.Item("P_21C").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_21C", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_21C")) = True, "", dr1.Item("P_21C"))
                    xnode3.AppendChild(xnode)
                End If

                'P_22'
                If IsDBNull(dr1.Item("P_22")) = False And dr1.Item("P_22").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_22", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_22")) = True, "", dr1.Item("P_22")).ToString.ToLower
                    xnode3.AppendChild(xnode)
                End If

                'P_22A'
                If IsDBNull(dr1.Item("P_22A")) = False And dr1.Item("P_22A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_22A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_22A")) = True, "", dr1.Item("P_22A"))
                    xnode3.AppendChild(xnode)
                End If

                'P_22B'
                If IsDBNull(dr1.Item("P_22B")) = False And dr1.Item("P_22B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_22B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_22B")) = True, "", dr1.Item("P_22B"))
                    xnode3.AppendChild(xnode)
                End If

                'P_22C'
                If IsDBNull(dr1.Item("P_22C")) = False And dr1.Item("P_22C").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_22C", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_22C")) = True, "", dr1.Item("P_22C"))
                    xnode3.AppendChild(xnode)
                End If

                'P_23'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_23", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_23")) = True, "", dr1.Item("P_23")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_106E_2'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_106E_2", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_106E_2")) = True, "", dr1.Item("P_106E_2")).ToString.ToLower
                xnode3.AppendChild(xnode)

                'P_106E_3'
                If IsDBNull(dr1.Item("P_106E_3")) = False And dr1.Item("P_106E_3").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_106E_3", "")
                    ' P_106E_3 is optional and lowercased. P_106E_3A below is optional and copied
                    ' as given.
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_106E_3")) = True, "", dr1.Item("P_106E_3")).ToString.ToLower
                    xnode3.AppendChild(xnode)
                End If

                'P_106E_3A'
                If IsDBNull(dr1.Item("P_106E_3A")) = False And dr1.Item("P_106E_3A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_106E_3A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_106E_3A")) = True, "", dr1.Item("P_106E_3A"))
                    xnode3.AppendChild(xnode)
                End If

                'RodzajFaktury'
                xnode = xdoc.CreateNode(XmlNodeType.Element, "RodzajFaktury", "")
                ' RodzajFaktury is always written, as an empty element on DBNull.
                xnode.InnerText = IIf(IsDBNull(dr1.Item("RodzajFaktury")) = True, "", dr1.Item("RodzajFaktury"))
                xnode3.AppendChild(xnode)
                ' The correction block runs only when RodzajFaktury equals KOREKTA. Its three
                ' fields are nested: NrFaKorygowanej is written only if PrzyczynaKorekty is, and
                ' OkresFaKorygowanej only if both earlier ones are. So a correction with a reason
                ' and a number but no period gets the first two elements, and one with no reason
                ' gets none.
                If IIf(IsDBNull(dr1.Item("RodzajFaktury")) = True, "", dr1.Item("RodzajFaktury")) = "KOREKTA" Then

                    'PrzyczynaKorekty'
                    If IsDBNull(dr1.Item("PrzyczynaKorekty")) = False And dr1.Item("PrzyczynaKorekty").ToString().Length >= 1 Then
                        xnode = xdoc.CreateNode(XmlNodeType.Element, "PrzyczynaKorekty", "")
                        xnode.InnerText = IIf(IsDBNull(dr1.Item("PrzyczynaKorekty")) = True, "", dr1.Item("PrzyczynaKorekty"))
                        xnode3.AppendChild(xnode)

                        'NrFaKorygowanej'
                        If IsDBNull(dr1.Item("NrFaKorygowanej")) = False And dr1.Item("NrFaKorygowanej").ToString().Length >= 1 Then
                            xnode = xdoc.CreateNode(XmlNodeType.Element, "NrFaKorygowanej", "")
                            xnode.InnerText = IIf(IsDBNull(dr1.Item("NrFaKorygowanej")) = True, "", dr1.Item("NrFaKorygowanej"))
                            xnode3.AppendChild(xnode)

                            'OkresFaKorygowanej'
                            If IsDBNull(dr1.Item("OkresFaKorygowanej")) = False And dr1.Item("OkresFaKorygowanej").ToString().Length >= 1 Then
                                xnode = xdoc.CreateNode(XmlNodeType.Element, "OkresFaKorygowanej", "")
                                xnode.InnerText = IIf(IsDBNull(dr1.Item("OkresFaKorygowanej")) = True, "", dr1.Item("OkresFaKorygowanej"))
                                xnode3.AppendChild(xnode)
                            End If
                        End If
                    End If
                End If

                'NrFaZaliczkowej'
                If IsDBNull(dr1.Item("NrFaZaliczkowej")) = False And dr1.Item("NrFaZaliczkowej").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "NrFaZaliczkowej", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("NrFaZaliczkowej")) = True, "", dr1.Item("NrFaZaliczkowej"))
                    xnode3.AppendChild(xnode)
                End If

            Next dr1

            ' The control block is added only when tbl_fa_faktura has rows, so an empty table
            ' leaves neither Faktura nor FakturaCtrl. Because it is appended after the loop,
            ' FakturaCtrl follows the last Faktura.
            If xIn.Tables("tbl_fa_faktura").Rows.Count <> 0 Then
                xnode = xdoc.CreateNode(XmlNodeType.Element, "FakturaCtrl", "")

                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "LiczbaFaktur", "")
                ' poz equals the row count here, since each iteration increments it once and any
                ' failure would already have left the Try.
                xnode3.InnerText = poz.ToString
                xnode.AppendChild(xnode3)

                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "WartoscFaktur", "")
                ' The custom format has no digit grouping and always two decimals, rounding the
                ' Double: 1234.567 becomes 1234.57 and 0.5 becomes 0.50. The current culture may
                ' print a comma as the decimal mark, so it is swapped for a dot.
                xnode3.InnerText = WartoscFaktur.ToString("#############0.00").Replace(",", ".")
                xnode.AppendChild(xnode3)

                xnode2.AppendChild(xnode)
            End If

        Catch ex As Exception
            ' Unlike the other sections, this message carries the stack trace as well as the
            ' number of the failing invoice row.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Faktura pozycja " + poz.ToString + ": " + ex.Message + ex.StackTrace)
            Return ""
        End Try

        ' ********** Koniec faktura ********** '

        ' ********** FakturaWiersz ********** '
        Try
            ' posW is reset and counts FakturaWiersz rows. xnode2 is still the JPK root from the
            ' invoice section, so lines go directly under JPK after FakturaCtrl.
            posW = 0
            Dim WartoscWierszy As Double = 0
            ' Lines are not grouped under their invoice. Each row of tbl_fa_FakturaWiersz becomes
            ' one FakturaWiersz under JPK, in table order.
            For Each dr1 As DataRow In xIn.Tables("tbl_fa_FakturaWiersz").Rows

                posW = posW + 1
                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "FakturaWiersz", "")
                xnode2.AppendChild(xnode3)

                ' Every line field is written only when filled. A row whose columns are all null
                ' or empty still produces an empty FakturaWiersz, and it is still counted.
                If IsDBNull(dr1.Item("P_2B")) = False And dr1.Item("P_2B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_2B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_2B")) = True, "", dr1.Item("P_2B"))
                    xnode3.AppendChild(xnode)
                End If

                ' Like the fields below, P_7 is written as given and left out when null or empty.
                If IsDBNull(dr1.Item("P_7")) = False And dr1.Item("P_7").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_7", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_7")) = True, "", dr1.Item("P_7"))
                    xnode3.AppendChild(xnode)
                End If

                If IsDBNull(dr1.Item("P_8A")) = False And dr1.Item("P_8A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_8A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_8A")) = True, "", dr1.Item("P_8A"))
                    xnode3.AppendChild(xnode)
                End If

                If IsDBNull(dr1.Item("P_8B")) = False And dr1.Item("P_8B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_8B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_8B")) = True, "", dr1.Item("P_8B"))
                    xnode3.AppendChild(xnode)
                End If

                If IsDBNull(dr1.Item("P_9A")) = False And dr1.Item("P_9A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_9A", "")
                    ' P_9A through P_11A get the same comma-to-dot swap as the invoice amounts.
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_9A")) = True, "", dr1.Item("P_9A").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                If IsDBNull(dr1.Item("P_9B")) = False And dr1.Item("P_9B").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_9B", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_9B")) = True, "", dr1.Item("P_9B").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                If IsDBNull(dr1.Item("P_10")) = False And dr1.Item("P_10").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_10", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_10")) = True, "", dr1.Item("P_10").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                If IsDBNull(dr1.Item("P_11")) = False And dr1.Item("P_11").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_11", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_11")) = True, "", dr1.Item("P_11").ToString().Replace(",", "."))
                    ' Only lines with a filled P_11 add to WartoscWierszy, using the raw column
                    ' value. For example, lines with P_11 of 10 and 2.5 plus one line with none
                    ' give 12.50 in the control block.
                    WartoscWierszy = WartoscWierszy + IIf(IsDBNull(dr1.Item("P_11")) = True, 0, dr1.Item("P_11"))
                    xnode3.AppendChild(xnode)
                End If

                If IsDBNull(dr1.Item("P_11A")) = False And dr1.Item("P_11A").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_11A", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_11A")) = True, "0", dr1.Item("P_11A").ToString().Replace(",", "."))
                    xnode3.AppendChild(xnode)
                End If

                ' P_12 too is left out when its value is null or empty.
                If IsDBNull(dr1.Item("P_12")) = False And dr1.Item("P_12").ToString() <> "" Then
                    xnode = xdoc.CreateNode(XmlNodeType.Element, "P_12", "")
                    xnode.InnerText = IIf(IsDBNull(dr1.Item("P_12")) = True, "", dr1.Item("P_12")).ToString.ToLower
                    xnode3.AppendChild(xnode)
                End If
            Next dr1

            ' As with invoices, the control block appears only when there are line rows.
            ' LiczbaWierszyFaktur counts every line, including those without P_11.
            If xIn.Tables("tbl_fa_FakturaWiersz").Rows.Count <> 0 Then
                xnode = xdoc.CreateNode(XmlNodeType.Element, "FakturaWierszCtrl", "")

                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "LiczbaWierszyFaktur", "")
                xnode3.InnerText = posW.ToString
                xnode.AppendChild(xnode3)

                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "WartoscWierszyFaktur", "")
                xnode3.InnerText = WartoscWierszy.ToString("#############0.00").Replace(",", ".")
                xnode.AppendChild(xnode3)

                xnode2.AppendChild(xnode)
            End If

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Faktura Wiersz " + posW.ToString + ": " + ex.Message)
            Return ""
        End Try

        ' ********** Zamowienie ********** '
        Try
            ' posW is reused as the order counter and reset here, so LiczbaZamowien counts only
            ' orders.
            posW = 0
            Dim WartoscZamowien As Double = 0

            For Each dr1 As DataRow In xIn.Tables("tbl_fa_Zamowienie").Rows
                posW = posW + 1

                WartoscZamowien = WartoscZamowien + Convert.ToDouble(IIf(IsDBNull(dr1.Item("WartoscZamowienia")) = True, 0, dr1.Item("WartoscZamowienia")))

                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "Zamowienie", "")
                ' xnode2 must be pointed back at JPK on every pass, because the inner loop reuses
                ' xnode2 for each ZamowienieWiersz. Without this reset, the next order would be
                ' appended inside the previous order's last line.
                xnode2 = xdoc.SelectSingleNode("JPK")

                xnode2.AppendChild(xnode3)

                xnode = xdoc.CreateNode(XmlNodeType.Element, "P_2AZ", "")
                ' P_2AZ and WartoscZamowienia are always written, as empty elements on DBNull.
                ' WartoscZamowienia also gets the comma-to-dot swap.
                xnode.InnerText = IIf(IsDBNull(dr1.Item("P_2AZ")) = True, "", dr1.Item("P_2AZ"))
                xnode3.AppendChild(xnode)

                xnode = xdoc.CreateNode(XmlNodeType.Element, "WartoscZamowienia", "")
                xnode.InnerText = IIf(IsDBNull(dr1.Item("WartoscZamowienia")) = True, "", dr1.Item("WartoscZamowienia")).ToString.Replace(",", ".")
                xnode3.AppendChild(xnode)

                ' For each order, the whole tbl_fa_ZamowienieWiersz table is scanned, and rows
                ' whose P_2AZ equals the order's P_2AZ are nested inside that Zamowienie, so the
                ' work grows with orders times lines. An order with an empty or null P_2AZ gets no
                ' lines, and a line whose P_2AZ matches no order is not written anywhere.
                For Each dr2 As DataRow In xIn.Tables("tbl_fa_ZamowienieWiersz").Rows
                    If IsDBNull(dr1.Item("P_2AZ")) = False And dr1.Item("P_2AZ").ToString() <> "" Then

                        Dim P_2AZ As String = IIf(IsDBNull(dr1.Item("P_2AZ")) = True, "", dr1.Item("P_2AZ"))

                        If P_2AZ = dr2.Item("P_2AZ") Then
                            ' Each matching line gets all six child elements, in this order, each
                            ' empty when its column is DBNull.
                            xnode2 = xdoc.CreateNode(XmlNodeType.Element, "ZamowienieWiersz", "")
                            xnode3.AppendChild(xnode2)

                            xnode = xdoc.CreateNode(XmlNodeType.Element, "P_7Z", "")
                            xnode.InnerText = IIf(IsDBNull(dr2.Item("P_7Z")) = True, "", dr2.Item("P_7Z"))
                            xnode2.AppendChild(xnode)

                            xnode = xdoc.CreateNode(XmlNodeType.Element, "P_8AZ", "")
                            xnode.InnerText = IIf(IsDBNull(dr2.Item("P_8AZ")) = True, "", dr2.Item("P_8AZ"))
                            xnode2.AppendChild(xnode)

                            xnode = xdoc.CreateNode(XmlNodeType.Element, "P_8BZ", "")
                            ' P_8BZ, P_9AZ and the two P_11 amounts get the comma-to-dot swap.
                            ' P_12Z is lowercased like the invoice flags.
                            xnode.InnerText = IIf(IsDBNull(dr2.Item("P_8BZ")) = True, "", dr2.Item("P_8BZ")).ToString.Replace(",", ".")
                            xnode2.AppendChild(xnode)

                            xnode = xdoc.CreateNode(XmlNodeType.Element, "P_9AZ", "")
                            xnode.InnerText = IIf(IsDBNull(dr2.Item("P_9AZ")) = True, "", dr2.Item("P_9AZ")).ToString.Replace(",", ".")
                            xnode2.AppendChild(xnode)

                            xnode = xdoc.CreateNode(XmlNodeType.Element, "P_11NettoZ", "")
                            xnode.InnerText = IIf(IsDBNull(dr2.Item("P_11NettoZ")) = True, "", dr2.Item("P_11NettoZ")).ToString.Replace(",", ".")
                            xnode2.AppendChild(xnode)

                            xnode = xdoc.CreateNode(XmlNodeType.Element, "P_11VatZ", "")
                            xnode.InnerText = IIf(IsDBNull(dr2.Item("P_11VatZ")) = True, "", dr2.Item("P_11VatZ")).ToString.Replace(",", ".")
                            xnode2.AppendChild(xnode)

                            xnode = xdoc.CreateNode(XmlNodeType.Element, "P_12Z", "")
                            xnode.InnerText = IIf(IsDBNull(dr2.Item("P_12Z")) = True, "", dr2.Item("P_12Z")).ToString.ToLower
                            xnode2.AppendChild(xnode)

                        End If
                    End If
                Next dr2
            Next dr1

            ' ZamowienieCtrl is built only when orders exist. xnode2 is reset to JPK because the
            ' loops may have left it on a ZamowienieWiersz element.
            If xIn.Tables("tbl_fa_Zamowienie").Rows.Count <> 0 Then
                xnode2 = xdoc.SelectSingleNode("JPK")

                xnode = xdoc.CreateNode(XmlNodeType.Element, "ZamowienieCtrl", "")
                xnode2.AppendChild(xnode)

                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "LiczbaZamowien", "")
                xnode3.InnerText = posW.ToString
                xnode.AppendChild(xnode3)

                xnode3 = xdoc.CreateNode(XmlNodeType.Element, "WartoscZamowien", "")
                xnode3.InnerText = WartoscZamowien.ToString("#############0.00").Replace(",", ".")
                xnode.AppendChild(xnode3)

                ' AppendChild on a node that is already under JPK moves it rather than adding a
                ' second copy. So exactly one ZamowienieCtrl remains, as the last child of JPK,
                ' holding both of its children.
                xnode2.AppendChild(xnode)
            End If

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Faktura Wiersz " + posW.ToString + ": " + ex.Message)
            Return ""
        End Try

        Try
            ' The file is written only after every section has succeeded. With PreserveWhitespace
            ' set to False, Save writes the output indented.
            xdoc.Save(sFilePath)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " + ex.Message)
            Return ""
        End Try

        ' Validation reads the saved file back from sFilePath. An empty returned string counts as
        ' a pass, and any other text is the error reported below.
        sValidationError = ValidateJpkVAT2Xml(sFilePath)

        ' With bCreateIncorrect True, the path is returned even when validation failed, and no
        ' XmlCreationFailed event is raised for that failure.
        If sValidationError = "" Or bCreateIncorrect = True Then
            sResult = sFilePath
        Else
            ' Without bCreateIncorrect, a file that fails validation stays where it was saved, but
            ' the caller receives an empty string and only the event carries the validator's
            ' message.
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " + sValidationError)
            sResult = "" ' Return nothing
        End If

        Return sResult

    End Function
End Class
