' Builds a VAT-UE or VAT-UEK declaration as an XML file from the header, taxpayer and group tables
' of the given DataSet. The root's default and etd namespaces are chosen from the header's form
' code, schema version and form variant and kept in class-level fields. Building then appends
' Naglowek, Podmiot1, PozycjeSzczegolowe and Pouczenie under Deklaracja, in that order. Each stage
' runs in its own Try and reports a failure through the XmlCreationFailed event, returning an
' empty string. After saving, the file is checked by ValidateJpkVAT2Xml, and the validation result
' decides whether the path is returned.
Imports System.IO
Imports System.Data.OleDb
Imports System.Text
Imports System.Xml
Imports System.Security.Cryptography

Partial Public Class Functions


    ''' <summary>
    ''' Generuje plik XML deklaracji VAT-UE lub VAT-UEK
    ''' </summary>
    ''' <param name="xIn">DataSet z wczytanymi danymi oraz deklaracją</param>
    ''' <param name="sTargetFile">Plik XML wyjściowy. Jeżeli pusty, to zostanie pobrany z temp</param>
    ''' <returns>Nazwa pliku XML deklaracji lub pusty ciąg w razie błędu</returns>
    Public Function GenerateVAT_UE(xIn As System.Data.DataSet,
                       Optional ByVal sTargetFile As String = "",
                       Optional ByVal bCreateIncorrect As Boolean = False) As String

        ' oSzczegoly works as a moving cursor, the parent that the next elements are appended to.
        ' Each section repoints it, either by XPath from the root or to a node just created.
        Dim oSzczegoly, oNode, oRoot, oGrupa As XmlNode
        Dim oElement As XmlElement

        Dim sOut As String
        Dim vTarget As String
        Dim vErrorMsg As String = ""
        ' k holds a running count of detail rows across all three group tables, so the error
        ' message names the failing row. For example, with three Grupa1 rows, a failure on the
        ' second Grupa2 row reports 5.
        Dim k As Integer = 0

        ' VB string comparison treats Nothing as equal to "", so both an omitted and a Nothing
        ' target fall through to a fresh temp file with a GUID name.
        If sTargetFile <> "" Then
            vTarget = sTargetFile
        Else
            vTarget = System.IO.Path.GetTempPath & Guid.NewGuid.ToString & ".xml"
        End If

        Dim xds As XmlDeclaration
        Dim xdoc As XmlDocument = New XmlDocument()

        'Utworzenie deklaracji:
        xds = xdoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        ' XmlDocument.Save writes the file in the encoding named by the declaration, so setting
        ' UTF-8 here fixes the output encoding.
        xds.Encoding = "UTF-8"
        xdoc.AppendChild(xds) ' dopisz deklaracje na początku XML

        ' With PreserveWhitespace off, XmlDocument.Save writes indented output.
        xdoc.PreserveWhitespace = False

        Dim wariantJPKVATUE As String
        ' These header reads run outside any Try and need tbl_NaglowekJPK_VAT with at least one
        ' row. A missing table or row throws to the caller instead of raising XmlCreationFailed.
        wariantJPKVATUE = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
        Dim wersjaSchemyJPKVATUE As String
        wersjaSchemyJPKVATUE = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WersjaSchemy")
        Dim WariantFormularzaJPKVATUE As String
        WariantFormularzaJPKVATUE = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")

        'Utworzenie elementu Deklaracja:
        oRoot = xdoc.CreateNode(XmlNodeType.Element, "Deklaracja", "")
        oElement = CType(oRoot, XmlElement)

        Dim sEtdNs As String
        ' Only the exact code "VAT-UEK" takes this branch; any other form code, VAT-UE or not,
        ' uses the VAT-UE namespace choice below.
        If wariantJPKVATUE = "VAT-UEK" Then
            ' The schema version and variant pairs are tested one after another, and at most one
            ' of them can match. If none matches, VAT_UEK_ns and sEtdNameSpace5_VAT_UEK keep
            ' whatever values the fields already held, and those values are written to the root.
            If wersjaSchemyJPKVATUE = "2-1E" And WariantFormularzaJPKVATUE = "5" Then
                VAT_UEK_ns = "http://crd.gov.pl/wzor/2021/01/26/10316/"
                sEtdNameSpace5_VAT_UEK = sEtdNameSpace3
            End If
            If wersjaSchemyJPKVATUE = "2-0E" And WariantFormularzaJPKVATUE = "5" Then
                VAT_UEK_ns = "http://crd.gov.pl/wzor/2021/01/12/10294/"
                sEtdNameSpace5_VAT_UEK = sEtdNameSpace3
            End If
            If wersjaSchemyJPKVATUE = "1-0E" And WariantFormularzaJPKVATUE = "5" Then
                VAT_UEK_ns = "http://crd.gov.pl/wzor/2020/07/03/9689/"
                sEtdNameSpace5_VAT_UEK = sEtdNameSpace3
            End If
            If wersjaSchemyJPKVATUE = "1-0E" And WariantFormularzaJPKVATUE = "4" Then
                VAT_UEK_ns = "http://crd.gov.pl/wzor/2017/01/11/3845/"
                sEtdNameSpace5_VAT_UEK = sEtdNameSpace
            End If
            oElement.SetAttribute("xmlns", VAT_UEK_ns)
            oElement.SetAttribute("xmlns:etd", sEtdNameSpace5_VAT_UEK)
            ' sEtdNs carries the etd namespace used for the etd-prefixed taxpayer elements. It matches
            ' the xmlns:etd value written on the root.
            sEtdNs = sEtdNameSpace5_VAT_UEK
        Else
            ' Variant "5" selects this namespace whatever the schema version is, while variant "4"
            ' needs schema "1-0E". Other combinations leave VAT_UE_ns and sEtdNameSpace5_VAT_UE as
            ' they were.
            If WariantFormularzaJPKVATUE = "5" Then
                VAT_UE_ns = "http://crd.gov.pl/wzor/2021/01/12/10293/"
                sEtdNameSpace5_VAT_UE = sEtdNameSpace3
            End If
            If wersjaSchemyJPKVATUE = "1-0E" And WariantFormularzaJPKVATUE = "4" Then
                VAT_UE_ns = "http://crd.gov.pl/wzor/2017/01/11/3846/"
                sEtdNameSpace5_VAT_UE = sEtdNameSpace
            End If
            oElement.SetAttribute("xmlns", VAT_UE_ns)
            oElement.SetAttribute("xmlns:etd", sEtdNameSpace5_VAT_UE)
            sEtdNs = sEtdNameSpace5_VAT_UE
        End If

        ' Naglowek and Podmiot1 are attached first, empty, so the later SelectSingleNode calls can
        ' find them by path.
        xdoc.AppendChild(oRoot)
        'Utworzenie elementu Naglowek:
        oNode = xdoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        oRoot.AppendChild(oNode)

        'Utworzenie elementu Podmiot:
        oNode = xdoc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        oRoot.AppendChild(oNode)

        oSzczegoly = oNode

        Try

            ' The path needs no namespace manager because every unprefixed element here is created
            ' with an empty namespace URI.
            oSzczegoly = xdoc.SelectSingleNode("Deklaracja/Naglowek")

            ' DANE NAGŁÓWKOWE

            oNode = xdoc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            oElement = CType(oNode, XmlElement)

            If wariantJPKVATUE = "VAT-UEK" Then
                ' The schema version and system code attributes are copied as-is from the header
                ' row, under the lowercase column names wersjaSchemy and kodSystemowy.
                oElement.SetAttribute("wersjaSchemy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("wersjaSchemy"))
            Else
                oElement.SetAttribute("wersjaSchemy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("wersjaSchemy"))
            End If
            If wariantJPKVATUE = "VAT-UEK" Then
                oElement.SetAttribute("kodSystemowy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("kodSystemowy"))
            Else
                oElement.SetAttribute("kodSystemowy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("kodSystemowy"))
            End If

            ' Assigning a cell to InnerText converts it to String implicitly. A DBNull in any of
            ' these header columns fails that conversion, which lands in the catch below.
            oNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            oSzczegoly.AppendChild(oNode)

            oNode = xdoc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            oNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")
            oSzczegoly.AppendChild(oNode)

            oNode = xdoc.CreateNode(XmlNodeType.Element, "Rok", "")
            oNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Rok")
            oSzczegoly.AppendChild(oNode)

            oNode = xdoc.CreateNode(XmlNodeType.Element, "Miesiac", "")
            oNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Miesiac")
            oSzczegoly.AppendChild(oNode)

            oNode = xdoc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            oNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia")
            oSzczegoly.AppendChild(oNode)

            oNode = xdoc.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            oNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodUrzedu")
            oSzczegoly.AppendChild(oNode)

        Catch ex As Exception
            ' A failed header stage stops the method before anything is saved.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            GenerateVAT_UE = ""
            Exit Function
        End Try

        Try

            'DANE PODMIOTU
            If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("OSOBA_FIZYCZNA")?.ToString <> "True" Then

                ' The taxpayer test compares the OSOBA_FIZYCZNA cell's text with "True". A Boolean
                ' True gives "True", but DBNull gives "" and lowercase "true" does not match, so
                ' both of those produce OsobaNiefizyczna.
                oSzczegoly = xdoc.SelectSingleNode("Deklaracja/Podmiot1")
                ' The etd-prefixed elements are created in sEtdNs, so their prefix resolves to the
                ' same URI declared on the root.
                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "OsobaNiefizyczna", sEtdNs)
                oElement = CType(oSzczegoly, XmlElement)
                ' The rola attribute goes on Podmiot1 itself; the cursor then moves into the new
                ' person element, which receives the identity fields.
                oElement.SetAttribute("rola", "Podatnik")

                oSzczegoly.AppendChild(oNode)


                oSzczegoly = oNode

                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNs)
                ' NIP and the full name are required. A DBNull there throws on conversion and
                ' aborts the whole taxpayer section through the catch.
                oNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
                oSzczegoly.AppendChild(oNode)

                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNs)
                oNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
                oSzczegoly.AppendChild(oNode)

                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")) = False Then
                    If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email").ToString.Length > 5 Then
                        oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Email", sEtdNs)
                        oNode.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email"))
                        oSzczegoly.AppendChild(oNode)
                    End If
                End If

                ' Telefon is written whenever it is not DBNull, even when it is an empty string.
                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")) = False Then
                    oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Telefon", sEtdNs)
                    oNode.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon"))
                    oSzczegoly.AppendChild(oNode)
                End If

            Else

                ' The natural-person branch mirrors the one above. It writes first name, surname
                ' and birth date in place of the full name, and each of those three columns must
                ' be non-null.
                oSzczegoly = xdoc.SelectSingleNode("Deklaracja/Podmiot1")
                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "OsobaFizyczna", sEtdNs)
                oElement = CType(oSzczegoly, XmlElement)
                oElement.SetAttribute("rola", "Podatnik")

                oSzczegoly.AppendChild(oNode)

                oSzczegoly = oNode
                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNs)
                oNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
                oSzczegoly.AppendChild(oNode)

                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "ImiePierwsze", sEtdNs)
                oNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("IMIE")
                oSzczegoly.AppendChild(oNode)

                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Nazwisko", sEtdNs)
                oNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NAZWISKO")
                oSzczegoly.AppendChild(oNode)

                oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "DataUrodzenia", sEtdNs)
                ' The birth date text is whatever the cell's implicit String conversion gives; no
                ' date format is applied here.
                oNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("DATAURODZENIA")
                oSzczegoly.AppendChild(oNode)


                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")) = False Then
                    If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email").ToString.Length > 5 Then
                        oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Email", sEtdNs)
                        oNode.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email"))
                        oSzczegoly.AppendChild(oNode)
                    End If
                End If

                If IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")) = False Then
                    oNode = xdoc.CreateNode(XmlNodeType.Element, "etd", "Telefon", sEtdNs)
                    oNode.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon"))
                    oSzczegoly.AppendChild(oNode)
                End If

            End If

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Podmiotu: " & ex.Message)
            GenerateVAT_UE = ""
            Exit Function
        End Try

        ' PozycjeSzczegolowe is created outside any Try. Every Grupa element is appended to it,
        ' and it stays empty for form codes other than VAT-UE and VAT-UEK.
        oSzczegoly = xdoc.SelectSingleNode("Deklaracja")
        oNode = xdoc.CreateNode(XmlNodeType.Element, "PozycjeSzczegolowe", "")
        oSzczegoly.AppendChild(oNode)

        oSzczegoly = oNode

        Try
            ' For VAT-UE, each row of the three group tables becomes one Grupa1, Grupa2 or Grupa3
            ' element with fixed children. A DBNull cell becomes an empty element rather than
            ' being left out.
            If wariantJPKVATUE = "VAT-UE" Then
                k = 0
                ' Each group table must exist and carry every column read below. A missing table
                ' or column throws and is reported with the current value of k.
                For Each rSzczegoly As DataRow In xIn.Tables("tbl_VATUE_Grupa1").Rows
                    k += 1
                    oGrupa = xdoc.CreateNode(XmlNodeType.Element, "Grupa1", "")
                    oSzczegoly.AppendChild(oGrupa)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Da", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Da")), "", rSzczegoly.Item("P_Da"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Db", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Db")), "", rSzczegoly.Item("P_Db"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Dc", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Dc")), "", rSzczegoly.Item("P_Dc"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Dd", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Dd")), "", rSzczegoly.Item("P_Dd"))
                    oGrupa.AppendChild(oNode)

                Next

                For Each rSzczegoly As DataRow In xIn.Tables("tbl_VATUE_Grupa2").Rows
                    k += 1
                    oGrupa = xdoc.CreateNode(XmlNodeType.Element, "Grupa2", "")
                    oSzczegoly.AppendChild(oGrupa)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Na", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Na")), "", rSzczegoly.Item("P_Na"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Nb", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Nb")), "", rSzczegoly.Item("P_Nb"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Nc", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Nc")), "", rSzczegoly.Item("P_Nc"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Nd", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Nd")), "", rSzczegoly.Item("P_Nd"))
                    oGrupa.AppendChild(oNode)

                Next

                For Each rSzczegoly As DataRow In xIn.Tables("tbl_VATUE_Grupa3").Rows
                    k += 1
                    oGrupa = xdoc.CreateNode(XmlNodeType.Element, "Grupa3", "")
                    oSzczegoly.AppendChild(oGrupa)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Ua", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Ua")), "", rSzczegoly.Item("P_Ua"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Ub", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Ub")), "", rSzczegoly.Item("P_Ub"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_Uc", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_Uc")), "", rSzczegoly.Item("P_Uc"))
                    oGrupa.AppendChild(oNode)

                Next

                ' Pouczenie with the fixed value "1" is appended to Deklaracja after
                ' PozycjeSzczegolowe, which keeps it as the last child.
                oSzczegoly = xdoc.SelectSingleNode("Deklaracja")
                oNode = xdoc.CreateNode(XmlNodeType.Element, "Pouczenie", "")
                oNode.InnerText = "1"
                oSzczegoly.AppendChild(oNode)
                oSzczegoly = oNode
            End If

            ' For VAT-UEK, each row may carry a block of B fields and always carries a block of J
            ' fields. The B block comes first inside the group element.
            If wariantJPKVATUE = "VAT-UEK" Then
                k = 0
                For Each rSzczegoly As DataRow In xIn.Tables("tbl_VATUE_Grupa1").Rows
                    k += 1
                    oGrupa = xdoc.CreateNode(XmlNodeType.Element, "Grupa1", "")
                    oSzczegoly.AppendChild(oGrupa)

                    ' The B block is written only when P_DBc is non-null, non-empty and not "0".
                    ' VB's And evaluates every operand, but DBNull.ToString gives "", so a null
                    ' cell does not throw here. For example, P_DBc = "0" leaves out all four P_DB
                    ' fields.
                    If IsDBNull(rSzczegoly.Item("P_DBc")) = False And rSzczegoly.Item("P_DBc").ToString <> "" And rSzczegoly.Item("P_DBc").ToString <> "0" Then
                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DBa", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DBa")), "", rSzczegoly.Item("P_DBa"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DBb", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DBb")), "", rSzczegoly.Item("P_DBb"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DBc", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DBc")), "", rSzczegoly.Item("P_DBc"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DBd", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DBd")), "", rSzczegoly.Item("P_DBd"))
                        oGrupa.AppendChild(oNode)
                    End If

                    ' The J fields are written for every row, with DBNull turned into empty text.
                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DJa", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DJa")), "", rSzczegoly.Item("P_DJa"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DJb", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DJb")), "", rSzczegoly.Item("P_DJb"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DJc", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DJc")), "", rSzczegoly.Item("P_DJc"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_DJd", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_DJd")), "", rSzczegoly.Item("P_DJd"))
                    oGrupa.AppendChild(oNode)

                Next

                For Each rSzczegoly As DataRow In xIn.Tables("tbl_VATUE_Grupa2").Rows
                    k += 1
                    oGrupa = xdoc.CreateNode(XmlNodeType.Element, "Grupa2", "")
                    oSzczegoly.AppendChild(oGrupa)

                    If IsDBNull(rSzczegoly.Item("P_NBc")) = False And rSzczegoly.Item("P_NBc").ToString <> "" And rSzczegoly.Item("P_NBc").ToString <> "0" Then
                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NBa", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NBa")), "", rSzczegoly.Item("P_NBa"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NBb", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NBb")), "", rSzczegoly.Item("P_NBb"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NBc", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NBc")), "", rSzczegoly.Item("P_NBc"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NBd", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NBd")), "", rSzczegoly.Item("P_NBd"))
                        oGrupa.AppendChild(oNode)
                    End If

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NJa", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NJa")), "", rSzczegoly.Item("P_NJa"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NJb", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NJb")), "", rSzczegoly.Item("P_NJb"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NJc", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NJc")), "", rSzczegoly.Item("P_NJc"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_NJd", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_NJd")), "", rSzczegoly.Item("P_NJd"))
                    oGrupa.AppendChild(oNode)

                Next

                For Each rSzczegoly As DataRow In xIn.Tables("tbl_VATUE_Grupa3").Rows
                    k += 1
                    oGrupa = xdoc.CreateNode(XmlNodeType.Element, "Grupa3", "")
                    oSzczegoly.AppendChild(oGrupa)

                    ' Grupa3's B block has three fields, gated on P_UBc with the same null, empty
                    ' and "0" rule.
                    If IsDBNull(rSzczegoly.Item("P_UBc")) = False And rSzczegoly.Item("P_UBc").ToString <> "" And rSzczegoly.Item("P_UBc").ToString <> "0" Then
                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_UBa", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_UBa")), "", rSzczegoly.Item("P_UBa"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_UBb", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_UBb")), "", rSzczegoly.Item("P_UBb"))
                        oGrupa.AppendChild(oNode)

                        oNode = xdoc.CreateNode(XmlNodeType.Element, "P_UBc", "")
                        oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_UBc")), "", rSzczegoly.Item("P_UBc"))
                        oGrupa.AppendChild(oNode)
                    End If

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_UJa", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_UJa")), "", rSzczegoly.Item("P_UJa"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_UJb", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_UJb")), "", rSzczegoly.Item("P_UJb"))
                    oGrupa.AppendChild(oNode)

                    oNode = xdoc.CreateNode(XmlNodeType.Element, "P_UJc", "")
                    oNode.InnerText = IIf(IsDBNull(rSzczegoly.Item("P_UJc")), "", rSzczegoly.Item("P_UJc"))
                    oGrupa.AppendChild(oNode)

                Next

                ' Pouczenie is appended last here too, so both form codes end the document the
                ' same way.
                oSzczegoly = xdoc.SelectSingleNode("Deklaracja")
                oNode = xdoc.CreateNode(XmlNodeType.Element, "Pouczenie", "")
                oNode.InnerText = "1"
                oSzczegoly.AppendChild(oNode)
                oSzczegoly = oNode
            End If


        Catch ex As Exception
            ' The message carries k, the running row ordinal across all three groups, to point at
            ' the failing row.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia vat UE " & k.ToString & ": " & ex.Message)
            GenerateVAT_UE = ""
            Exit Function
        End Try

        Try
            ' Only here does the document reach disk. A write failure, such as a bad path, is
            ' reported, and an empty string is returned.
            xdoc.Save(vTarget)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            GenerateVAT_UE = ""
            Exit Function
        End Try

        ' Validation reads the saved file back by path, so it checks exactly what was written; an
        ' empty result is treated as valid.
        vErrorMsg = ValidateJpkVAT2Xml(vTarget)

        ' With bCreateIncorrect set, the path is returned even when validation produced messages,
        ' and no event is raised for them.
        If vErrorMsg = "" Or bCreateIncorrect = True Then
            sOut = vTarget
        Else
            ' On a validation failure the saved file is left at vTarget, but the caller receives
            ' an empty string.
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & vErrorMsg)
            sOut = ""
        End If

        GenerateVAT_UE = sOut

    End Function


End Class
