' Builds a JPK_VAT XML document from a DataSet, saves it to a file and validates it. The header,
' the subject's identifier, the subject's address, the sales rows and the purchase rows are each
' filled in their own Try block. Data comes from the tables tbl_NaglowekJPK_VAT,
' tbl_PodmiotJPK_VAT, tbl_SprzedazJPK_VAT and tbl_ZakupJPK_VAT. A failure in any block raises
' XmlCreationFailed with a section-specific message and returns "" before anything is written to
' disk. Only after all sections succeed is the file saved and checked with ValidateJpkVAT2Xml.
Option Explicit On
Imports System.IO
Imports System.Xml

Partial Public Class Functions

#Region "JPK_VAT"
    ''' <summary>
    ''' Returns the path of the saved XML file, or "" after raising XmlCreationFailed. When
    ''' bCreateIncorrect is True, the path is returned even if validation reports errors.
    ''' </summary>
    Public Function GenerateJpkXmlVat1(ByVal xIn As DataSet, Optional ByVal sTargetFile As String = "", Optional ByVal bCreateIncorrect As Boolean = False) As String
        Dim sXmlFile As String
        ' With no target given, a new GUID-named file in the temp folder is used, so separate
        ' calls never collide on the file name.
        If sTargetFile <> "" Then
            sXmlFile = sTargetFile
        Else
            sXmlFile = Path.GetTempPath & Guid.NewGuid().ToString & ".xml"
        End If
        Dim XmlDoc As New XmlDocument
        Dim XmlDeclaration As XmlDeclaration
        XmlDeclaration = XmlDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        XmlDeclaration.Encoding = "UTF-8"
        XmlDoc.AppendChild(XmlDeclaration)
        ' With whitespace not preserved, XmlDocument.Save writes indented output.
        XmlDoc.PreserveWhitespace = False
        Dim XmlNNagl As XmlNode
        Dim XmlN As XmlNode
        Dim XmlN1 As XmlNode
        Dim XmlN0 As XmlNode
        Dim XmlEl As XmlElement

        XmlN0 = XmlDoc.CreateNode(XmlNodeType.Element, "JPK", "")
        XmlEl = CType(XmlN0, XmlElement)
        ' The namespaces are added as plain attributes while the elements below are created with
        ' an empty namespace URI, so the unprefixed XPath at the subject section still finds them
        ' in memory.
        XmlEl.SetAttribute("xmlns", "http://jpk.mf.gov.pl/wzor/2016/03/09/03094/")
        XmlEl.SetAttribute("xmlns:etd", sEtdNameSpace)
        XmlEl.SetAttribute("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
        XmlDoc.AppendChild(XmlN0)

        XmlNNagl = XmlDoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        XmlN0.AppendChild(XmlNNagl)
        XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        XmlN0.AppendChild(XmlN)
        ' XmlN0 is repointed to Podmiot1 so that IdentyfikatorPodmiotu and AdresPodmiotu become
        ' its children. The empty Naglowek stays first under JPK, because document order follows
        ' the order of AppendChild calls.
        XmlN0 = XmlN
        XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
        XmlN0.AppendChild(XmlN)
        Dim XmlNAdr As XmlNode
        XmlNAdr = XmlDoc.CreateNode(XmlNodeType.Element, "AdresPodmiotu", "")
        XmlN0.AppendChild(XmlNAdr)

        Try
            '------------------------------------
            'Tworzenie elementu naglowka
            XmlN0 = XmlNNagl
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            XmlEl = CType(XmlN, XmlElement)
            XmlEl.SetAttribute("wersjaSchemy", "1-0")
            XmlEl.SetAttribute("kodSystemowy", "JPK_VAT (1)")
            ' Only the first row of the header table is read. An empty table, or a DBNull
            ' converted to String here, throws, and the Catch below turns that into the header
            ' error.
            XmlN.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodFormularza")
            XmlN0.AppendChild(XmlN)

            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            XmlN.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("WariantFormularza")
            XmlN0.AppendChild(XmlN)

            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            XmlN.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("CelZlozenia")
            XmlN0.AppendChild(XmlN)

            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' "T" is not a format specifier, so it is copied literally; 9 March 2016 14:05 becomes
            ' 2016-03-09T14:05:00.
            XmlN.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            XmlN0.AppendChild(XmlN)

            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "DataOd", "")
            XmlN.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataOd")
            XmlN0.AppendChild(XmlN)

            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "DataDo", "")
            XmlN.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataDo")
            XmlN0.AppendChild(XmlN)

            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "DomyslnyKodWaluty", "")
            XmlN.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DomyslnyKodWaluty")
            XmlN0.AppendChild(XmlN)


            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            ' ToString turns a DBNull into an empty string rather than throwing, and Trim drops
            ' any padding around the office code.
            XmlN.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodUrzedu").ToString.Trim
            XmlN0.AppendChild(XmlN)
            '------------------------------------
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            Return ""
        End Try


        Try
            'Tworzenie elementów podmiotu
            XmlN0 = XmlDoc.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")

            ' The four-argument CreateNode creates a prefixed element such as etd:NIP in the
            ' sEtdNameSpace namespace.
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NIP")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("PelnaNazwa")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "REGON", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("REGON")
            XmlN0.AppendChild(XmlN)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
            Return ""
        End Try

        Try
            'Tworzenie elementów adresu
            XmlN0 = XmlNAdr

            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "KodKraju", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("KodKraju")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "Wojewodztwo", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Wojewodztwo")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "Powiat", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Powiat")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "Gmina", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Gmina")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "Ulica", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Ulica")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "NrDomu", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NrDomu")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "NrLokalu", sEtdNameSpace)
            ' IIf evaluates both branches. A DBNull NrLokalu also has ToString "", so it becomes
            ' "1" as well; "5" stays "5".
            XmlN.InnerText = IIf(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NrLokalu").ToString = "", "1", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NrLokalu")) 'on even address plot occupied by single owner -mandatory field.
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "Miejscowosc", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Miejscowosc")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "KodPocztowy", sEtdNameSpace)
            XmlN.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("KodPocztowy")
            XmlN0.AppendChild(XmlN)
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "etd", "Poczta", sEtdNameSpace)
            ' A blank Poczta falls back to Miejscowosc, and the chosen value is trimmed. For
            ' example, Poczta "" with Miejscowosc "X " gives "X".
            XmlN.InnerText = IIf(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Poczta").ToString = "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Miejscowosc"), xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Poczta")).ToString.Trim
            XmlN0.AppendChild(XmlN)

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " & ex.Message)
            Return ""
        End Try


        'Tworzenie elementów JPK
        XmlNNagl = XmlDoc.SelectSingleNode("JPK")

        Dim iLiczbaSprzedaz As Integer
        Dim dParam43 As Double
        Try
            'Sekcja sprzedaży -start---------------------------
            iLiczbaSprzedaz = 0
            dParam43 = 0
            For Each row As DataRow In xIn.Tables("tbl_SprzedazJPK_VAT").Rows
                ' The counter is raised before the row is built. It then serves both as the
                ' 1-based LpSprzedazy and as the position reported if this row fails.
                iLiczbaSprzedaz = iLiczbaSprzedaz + 1
                XmlN1 = XmlDoc.CreateNode(XmlNodeType.Element, "SprzedazWiersz", "")
                XmlEl = CType(XmlN1, XmlElement)
                XmlEl.SetAttribute("typ", "G")
                ' The row is attached to the root before its children are filled. A row that fails
                ' partway stays in the tree, but the whole document is then abandoned.
                XmlNNagl.AppendChild(XmlN1)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "LpSprzedazy", "")
                XmlN.InnerText = iLiczbaSprzedaz.ToString
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "DataWystawienia", "")
                XmlN.InnerText = row("DataWystawienia")
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "NrDokumentu", "")
                XmlN.InnerText = row("DowodSprzedazy")
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "NazwaNabywcy", "")
                XmlN.InnerText = row("NazwaKontrahenta")
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "AdresNabywcy", "")
                XmlN.InnerText = row("AdresKontrahenta")
                XmlN1.AppendChild(XmlN)

                For i As Integer = 10 To 38
                    ' AndAlso short-circuits, so row() is read only for an existing column. A K_
                    ' value is written only if it is non-null, numeric and non-zero; missing,
                    ' blank or zero amounts produce no element.
                    If row.Table.Columns.Contains("K_" & i.ToString) AndAlso Not IsDBNull(row("K_" & i.ToString)) AndAlso IsNumeric(row("K_" & i.ToString)) AndAlso CDbl(row("K_" & i.ToString)) <> 0 Then
                        XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "K_" & i.ToString, "")
                        ' A comma decimal separator from the culture-formatted text is turned into
                        ' a dot; "123,45" is written as 123.45.
                        XmlN.InnerText = row("K_" & i.ToString).ToString.Replace(",", ".")
                        Select Case i
                            ' Listed columns are added to the tax total and K_38 is subtracted.
                            ' For example, K_16=23, K_18=8 and K_38=5 give 26. Because zero values
                            ' are skipped above, they never reach this sum.
                            Case 16, 18, 20, 24, 26, 28, 30, 33, 35, 36, 37
                                dParam43 = dParam43 + row("K_" & i.ToString)
                            Case 38
                                dParam43 = dParam43 - row("K_" & i.ToString)
                        End Select
                        XmlN1.AppendChild(XmlN)
                    End If
                Next
            Next
            'podsumowanie sprzedaży
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "SprzedazCtrl", "")
            ' With no sales rows, the count is written as 0 and the total as 0.00.
            XmlN1 = XmlDoc.CreateNode(XmlNodeType.Element, "LiczbaWierszySprzedazy", "")
            XmlN1.InnerText = iLiczbaSprzedaz.ToString
            XmlN.AppendChild(XmlN1)
            XmlN1 = XmlDoc.CreateNode(XmlNodeType.Element, "PodatekNalezny", "")
            ' The format keeps at least one integer digit and exactly two decimals. 1234.5 becomes
            ' "1234.50", and a comma separator is again turned into a dot.
            XmlN1.InnerText = dParam43.ToString("#############0.00").Replace(",", ".")
            XmlN.AppendChild(XmlN1)
            XmlNNagl.AppendChild(XmlN)
            'Sekcja sprzedaży -stop-------------------------------------------
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & iLiczbaSprzedaz.ToString & ": " & ex.Message)
            Return ""
        End Try


        Dim iLiczbaZakupow As Integer
        Dim dParam47 As Double
        Try
            'Sekcja zakupów -start---------------------------
            iLiczbaZakupow = 0
            dParam47 = 0
            For Each row As DataRow In xIn.Tables("tbl_ZakupJPK_VAT").Rows
                ' As in the sales loop, this counter gives LpZakupu and the position named in the
                ' error message.
                iLiczbaZakupow = iLiczbaZakupow + 1
                XmlN1 = XmlDoc.CreateNode(XmlNodeType.Element, "ZakupWiersz", "")
                XmlEl = CType(XmlN1, XmlElement)
                XmlEl.SetAttribute("typ", "G")
                XmlNNagl.AppendChild(XmlN1)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "LpZakupu", "")
                XmlN.InnerText = iLiczbaZakupow.ToString
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "NazwaWystawcy", "")
                XmlN.InnerText = row("NazwaDostawcy")
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "AdresWystawcy", "")
                XmlN.InnerText = row("AdresDostawcy")
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "NrIdWystawcy", "")
                XmlN.InnerText = row("NrDostawcy")
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "NrFaktury", "")
                XmlN.InnerText = row("DowodZakupu")
                XmlN1.AppendChild(XmlN)
                XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "DataWplywuFaktury", "")
                XmlN.InnerText = row("DataWplywu")
                XmlN1.AppendChild(XmlN)
                ' Purchase amounts are taken from K_42 through K_48 under the same existence,
                ' null, numeric and non-zero checks as the sales columns.
                For i As Integer = 42 To 48
                    If row.Table.Columns.Contains("K_" & i.ToString) AndAlso Not IsDBNull(row("K_" & i.ToString)) AndAlso IsNumeric(row("K_" & i.ToString)) AndAlso CDbl(row("K_" & i.ToString)) <> 0 Then
                        XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "K_" & i.ToString, "")
                        XmlN.InnerText = row("K_" & i.ToString).ToString.Replace(",", ".")
                        XmlN1.AppendChild(XmlN)
                        Select Case i
                            ' Only K_44, K_46, K_47 and K_48 feed the total, with no subtraction;
                            ' K_44=23 and K_46=8 give 31, written as 31.00.
                            Case 44, 46, 47, 48
                                dParam47 = dParam47 + row("K_" & i.ToString)
                        End Select
                    End If
                Next
            Next
            'podsumowanie zakupów
            XmlN = XmlDoc.CreateNode(XmlNodeType.Element, "ZakupCtrl", "")
            XmlN1 = XmlDoc.CreateNode(XmlNodeType.Element, "LiczbaWierszyZakupow", "")
            XmlN1.InnerText = iLiczbaZakupow.ToString
            XmlN.AppendChild(XmlN1)
            XmlN1 = XmlDoc.CreateNode(XmlNodeType.Element, "PodatekNaliczony", "")
            XmlN1.InnerText = dParam47.ToString("#############0.00").Replace(",", ".")
            XmlN.AppendChild(XmlN1)
            XmlNNagl.AppendChild(XmlN)
            'Sekcja zakupow -stop-------------------------------------------
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & iLiczbaZakupow.ToString & ": " & ex.Message)
            Return ""
        End Try


        Try
            ' Save runs only after every section succeeded, and it replaces a file already at that
            ' path.
            XmlDoc.Save(sXmlFile)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            Return ""
        End Try

        Dim sValidation As String
        sValidation = ValidateJpkVAT2Xml(sXmlFile)
        ' Or does not short-circuit, but validation has already run by this point. A non-empty
        ' validation result is reported as the error text.
        If sValidation = "" Or bCreateIncorrect Then
            Return sXmlFile
        Else
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sValidation)
            ' The saved file is left on disk even though "" is returned.
            Return ""
        End If

    End Function

#End Region

End Class
