' Builds a JPK_KR accounting ledger file as XML from the tables of a DataSet, saves it and checks
' it with ValidateJpkVAT2Xml. The root JPK element gets a Naglowek header, a Podmiot1 block with
' identity and address, and then one ZOiS, Dziennik or KontoZapis element per source row. Dziennik
' and KontoZapis are each followed by a control element with row counts and sums. Each section
' runs in its own Try block; a failure raises XmlCreationFailed and returns an empty string. The
' file is saved only after all sections succeed, so a failed build leaves no file behind.
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Partial Public Class Functions
    ''' <summary>
    ''' Returns the path of the saved file, or an empty string after raising XmlCreationFailed. The
    ''' header values come from row 0 of tbl_NaglowekJPK_VAT and the subject values from row 0 of
    ''' tbl_PodmiotJPK_VAT. The repeating sections come from every row of tbl_KR_ZOiS,
    ''' tbl_KR_Dziennik and tbl_KR_KontoZapis. When bCreateIncorrect is True, the path is returned
    ''' even if validation reports errors.
    ''' </summary>
    Public Function GenerateJpk_KR(xIn As DataSet, Optional sTargetFile As String = "", Optional bCreateIncorrect As Boolean = False) As String
        Dim sRet As String
        Dim sTgtFile As String
        Dim sValidRetCode As String

        'przygotowanie pełnej ścieżki do zapisu pliku definicji
        If sTargetFile <> "" Then
            sTgtFile = sTargetFile
        Else
            ' With no target given, the file goes to a new random name in the temp folder.
            ' GetTempPath ends with a separator, so the result has the form <temp>\<guid>.xml.
            sTgtFile = Path.GetTempPath & Guid.NewGuid.ToString & ".xml"
        End If

        ' Create the XmlDocument.
        Dim doc As New XmlDocument()

        'dodanie deklaracji XML
        Dim declaration As XmlDeclaration = doc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        ' The declaration's encoding is what Save writes the file in.
        declaration.Encoding = "UTF-8"
        doc.AppendChild(declaration)
        ' With PreserveWhitespace on, Save adds no indentation, so the output has no whitespace
        ' nodes between elements.
        doc.PreserveWhitespace = True


        Dim xfile As XmlNode
        Dim xrow As XmlNode
        Dim xel As XmlElement

        'stworzenie bloku JPK
        Dim xrows As XmlNode = doc.CreateNode(XmlNodeType.Element, "JPK", "")
        ' An element-type CreateNode returns an XmlElement, so the cast lets attributes be set.
        ' The namespaces are added only as xmlns attributes, and the element's own namespace URI
        ' stays empty.
        xel = CType(xrows, XmlElement)
        xel.SetAttribute("xmlns", sKR_NameSpace)
        xel.SetAttribute("xmlns:etd", sEtdNameSpace)
        doc.AppendChild(xrows)


        'stworzenie sekcji nagłówka
        xfile = doc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        ' Naglowek and Podmiot1 are created empty here so that later sections can find them by
        ' XPath and fill them in.
        xrows.AppendChild(xfile)

        'stworzenie sekcji podmiotu
        xfile = doc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        xrows.AppendChild(xfile)

        ' From here on, new children go under Podmiot1, so IdentyfikatorPodmiotu and AdresPodmiotu
        ' are nested inside it rather than under JPK.
        xrows = xfile

        'stworzenie sekcji identyfikatora podmiotu
        xfile = doc.CreateNode(XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
        xrows.AppendChild(xfile)

        'stworzenie sekcji adresu podmiotu
        xfile = doc.CreateNode(XmlNodeType.Element, "AdresPodmiotu", "")
        xrows.AppendChild(xfile)

        'uzyskanie referencji do elementu Naglowek
        Try
            ' The unprefixed path matches because these elements were created with an empty
            ' namespace URI; the xmlns attribute on JPK does not change that in the DOM.
            xrows = doc.SelectSingleNode("JPK/Naglowek")

            xfile = doc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            xel = CType(xfile, XmlElement)
            xel.SetAttribute("wersjaSchemy", "1-0")
            xel.SetAttribute("kodSystemowy", "JPK_KR (1)")
            ' Only the first header row is read. An empty or missing table throws here, which
            ' lands in the Catch and aborts the build.
            xfile.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            xfile.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            xfile.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' The T in the pattern is not a format specifier, so it is copied as is. For example,
            ' 15 Feb 2017 14:05 becomes 2017-02-15T14:05:00.
            xfile.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "DataOd", "")
            ' Written as yyyy-MM-dd, whether the column holds a date or text such as
            ' 2017-01-31T00:00:00. A value that is not a date throws and aborts the header.
            xfile.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataOd")).ToString("yyyy-MM-dd")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "DataDo", "")
            xfile.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataDo")).ToString("yyyy-MM-dd")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "DomyslnyKodWaluty", "")
            xfile.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DomyslnyKodWaluty")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
            ' Unlike the other header values, KodUrzedu is trimmed, so padding from a fixed-width
            ' column does not reach the file.
            xfile.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodUrzedu").ToString.Trim
            xrows.AppendChild(xfile)

        Catch exp As Exception
            'w razie wyjątku wypadamy z procedury
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & exp.Message)
            Return ""
        End Try

        'stworzenie sekcji identyfikatora podmiotu
        Try
            xrows = doc.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")

            ' These elements are created in the etd namespace with the etd prefix, which matches
            ' the xmlns:etd declaration on the root.
            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
            xrows.AppendChild(xfile)

            ' REGON is written only when it is not blank after trimming. A DBNull value gives an
            ' empty ToString, so the element is left out.
            If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("REGON").ToString.Trim <> "" Then
                xfile = doc.CreateNode(XmlNodeType.Element, "etd", "REGON", sEtdNameSpace)
                xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("REGON").ToString.Trim
                xrows.AppendChild(xfile)
            End If

        Catch exp As Exception
            'w razie wyjątku wypadamy z procedury
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & exp.Message)
            Return ""
        End Try

        'stworzenie sekcji adresu podmiotu
        Try
            xrows = doc.SelectSingleNode("JPK/Podmiot1/AdresPodmiotu")

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "KodKraju", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodKraju")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "Wojewodztwo", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Wojewodztwo")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "Powiat", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Powiat")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "Gmina", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Gmina")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "Ulica", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Ulica")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "NrDomu", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NrDomu")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "Miejscowosc", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc")
            xrows.AppendChild(xfile)

            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "KodPocztowy", sEtdNameSpace)
            xfile.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("KodPocztowy")
            xrows.AppendChild(xfile)

            'poczta moga być pusta - jesli jest w adresie miejscowosc
            xfile = doc.CreateNode(XmlNodeType.Element, "etd", "Poczta", sEtdNameSpace)
            ' When Poczta is empty or DBNull, the Miejscowosc value is written instead. The chosen
            ' value is trimmed either way.
            xfile.InnerText = IIf(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Poczta").ToString = "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Miejscowosc"), xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Poczta")).ToString.Trim
            xrows.AppendChild(xfile)

        Catch exp As Exception
            'w razie wyjątku wypadamy z procedury
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " & exp.Message)
            Return ""
        End Try

        ' The cursor goes back to the root, so the ZOiS, Dziennik, KontoZapis and control elements
        ' are all children of JPK, in table order.
        xrows = doc.SelectSingleNode("JPK")

        'stworzenie sekcji ZOiS
        Dim i As Integer
        Try
            ' i is the 1-based number of the row being processed, so the error message names the
            ' row that failed.
            i = 0
            For Each dr As DataRow In xIn.Tables("tbl_KR_ZOiS").Rows
                i += 1

                xfile = doc.CreateNode(XmlNodeType.Element, "ZOiS", "")
                xel = CType(xfile, XmlElement)
                xel.SetAttribute("typ", "G")
                xrows.AppendChild(xfile)

                xrow = doc.CreateNode(XmlNodeType.Element, "KodKonta", "")
                ' A DBNull column still gets its element, with empty text, rather than being left
                ' out.
                xrow.InnerText = IIf(IsDBNull(dr("KodKonta")), "", dr("KodKonta"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "OpisKonta", "")
                xrow.InnerText = IIf(IsDBNull(dr("OpisKonta")), "", dr("OpisKonta"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "TypKonta", "")
                xrow.InnerText = IIf(IsDBNull(dr("TypKonta")), "", dr("TypKonta"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "KodZespolu", "")
                xrow.InnerText = IIf(IsDBNull(dr("KodZespolu")), "", dr("KodZespolu"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "OpisZespolu", "")
                xrow.InnerText = IIf(IsDBNull(dr("OpisZespolu")), "", dr("OpisZespolu"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "KodKategorii", "")
                xrow.InnerText = IIf(IsDBNull(dr("KodKategorii")), "", dr("KodKategorii"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "OpisKategorii", "")
                xrow.InnerText = IIf(IsDBNull(dr("OpisKategorii")), "", dr("OpisKategorii"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "BilansOtwarciaWinien", "")
                ' Amounts are written as stored, with any decimal comma from the current culture
                ' turned into a dot. For example, 1234,5 becomes 1234.5. No fixed number of
                ' decimals is enforced here.
                xrow.InnerText = IIf(IsDBNull(dr("BilansOtwarciaWinien")), "", dr("BilansOtwarciaWinien")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "BilansOtwarciaMa", "")
                xrow.InnerText = IIf(IsDBNull(dr("BilansOtwarciaMa")), "", dr("BilansOtwarciaMa")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "ObrotyWinien", "")
                xrow.InnerText = IIf(IsDBNull(dr("ObrotyWinien")), "", dr("ObrotyWinien")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "ObrotyMa", "")
                xrow.InnerText = IIf(IsDBNull(dr("ObrotyMa")), "", dr("ObrotyMa")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "ObrotyWinienNarast", "")
                xrow.InnerText = IIf(IsDBNull(dr("ObrotyWinienNarast")), "", dr("ObrotyWinienNarast")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "ObrotyMaNarast", "")
                xrow.InnerText = IIf(IsDBNull(dr("ObrotyMaNarast")), "", dr("ObrotyMaNarast")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "SaldoWinien", "")
                xrow.InnerText = IIf(IsDBNull(dr("SaldoWinien")), "", dr("SaldoWinien")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "SaldoMa", "")
                xrow.InnerText = IIf(IsDBNull(dr("SaldoMa")), "", dr("SaldoMa")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)
            Next

        Catch exp As Exception
            'w razie wyjątku wypadamy z procedury
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & i.ToString & ": " & exp.Message & exp.StackTrace)
            Return ""
        End Try

        'stworzenie sekcji Dziennika
        Try
            i = 0
            ' This holds the running total of DziennikKwotaOperacji, which is written to
            ' DziennikCtrl as SumaKwotOperacji.
            Dim nSUMAKwotOperacji As Double = 0
            For Each dr As DataRow In xIn.Tables("tbl_KR_Dziennik").Rows
                i += 1

                xfile = doc.CreateNode(XmlNodeType.Element, "Dziennik", "")
                xel = CType(xfile, XmlElement)
                xel.SetAttribute("typ", "G")
                xrows.AppendChild(xfile)

                xrow = doc.CreateNode(XmlNodeType.Element, "LpZapisuDziennika", "")
                xrow.InnerText = IIf(IsDBNull(dr("LpZapisuDziennika")), "", dr("LpZapisuDziennika"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "NrZapisuDziennika", "")
                xrow.InnerText = IIf(IsDBNull(dr("NrZapisuDziennika")), "", dr("NrZapisuDziennika"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "OpisDziennika", "")
                xrow.InnerText = IIf(IsDBNull(dr("OpisDziennika")), "", dr("OpisDziennika"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "NrDowoduKsiegowego", "")
                xrow.InnerText = IIf(IsDBNull(dr("NrDowoduKsiegowego")), "", dr("NrDowoduKsiegowego"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "RodzajDowodu", "")
                xrow.InnerText = IIf(IsDBNull(dr("RodzajDowodu")), "", dr("RodzajDowodu"))
                xfile.AppendChild(xrow)

                ' The three date elements are left out entirely when the column is DBNull or
                ' empty. When present, they are written in the column's string form, not
                ' reformatted as the header dates are.
                If Not IsDBNull(dr("DataOperacji")) And dr("DataOperacji").ToString <> "" Then
                    xrow = doc.CreateNode(XmlNodeType.Element, "DataOperacji", "")
                    xrow.InnerText = IIf(IsDBNull(dr("DataOperacji")), "", dr("DataOperacji"))
                    xfile.AppendChild(xrow)
                End If

                If Not IsDBNull(dr("DataDowodu")) And dr("DataDowodu").ToString <> "" Then
                    xrow = doc.CreateNode(XmlNodeType.Element, "DataDowodu", "")
                    xrow.InnerText = IIf(IsDBNull(dr("DataDowodu")), "", dr("DataDowodu"))
                    xfile.AppendChild(xrow)
                End If

                If Not IsDBNull(dr("DataKsiegowania")) And dr("DataKsiegowania").ToString <> "" Then
                    xrow = doc.CreateNode(XmlNodeType.Element, "DataKsiegowania", "")
                    xrow.InnerText = IIf(IsDBNull(dr("DataKsiegowania")), "", dr("DataKsiegowania"))
                    xfile.AppendChild(xrow)
                End If

                xrow = doc.CreateNode(XmlNodeType.Element, "KodOperatora", "")
                xrow.InnerText = IIf(IsDBNull(dr("KodOperatora")), "", dr("KodOperatora"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "OpisOperacji", "")
                xrow.InnerText = IIf(IsDBNull(dr("OpisOperacji")), "", dr("OpisOperacji"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "DziennikKwotaOperacji", "")
                xrow.InnerText = IIf(IsDBNull(dr("DziennikKwotaOperacji")), "", dr("DziennikKwotaOperacji")).ToString.Replace(",", ".")
                ' The amount is added to the control sum at the same point where it is written, so
                ' the sum covers exactly the rows emitted.
                nSUMAKwotOperacji = nSUMAKwotOperacji + IIf(IsDBNull(dr("DziennikKwotaOperacji")), "", dr("DziennikKwotaOperacji"))
                xfile.AppendChild(xrow)

            Next

            'stworzenie Ctrl
            If xIn.Tables("tbl_KR_Dziennik").Rows.Count <> 0 Then
                xfile = doc.CreateNode(XmlNodeType.Element, "DziennikCtrl", "")

                xrow = doc.CreateNode(XmlNodeType.Element, "LiczbaWierszyDziennika", "")
                xrow.InnerText = i.ToString
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "SumaKwotOperacji", "")
                ' The format pads to at least one integer digit and rounds to two decimals, with
                ' no group separator. Only the decimal comma is therefore replaced: 1234.567
                ' becomes 1234,57 under a comma culture, and then 1234.57.
                xrow.InnerText = nSUMAKwotOperacji.ToString("#############0.00").Replace(",", ".")
                xfile.AppendChild(xrow)

                xrows.AppendChild(xfile)
            End If

        Catch exp As Exception
            'w razie wyjątku wypadamy z procedury
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & i.ToString & ": " & exp.Message & exp.StackTrace)
            Return ""
        End Try

        'stworzenie sekcji Konto
        Try
            i = 0
            ' Debit and credit are summed separately for SumaWinien and SumaMa in KontoZapisCtrl.
            Dim nSUMA_Winien As Double = 0
            Dim nSUMA_Ma As Double = 0
            For Each dr As DataRow In xIn.Tables("tbl_KR_KontoZapis").Rows
                i += 1

                xfile = doc.CreateNode(XmlNodeType.Element, "KontoZapis", "")
                xel = CType(xfile, XmlElement)
                xel.SetAttribute("typ", "G")
                xrows.AppendChild(xfile)

                xrow = doc.CreateNode(XmlNodeType.Element, "LpZapisu", "")
                xrow.InnerText = IIf(IsDBNull(dr("LpZapisu")), "", dr("LpZapisu"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "NrZapisu", "")
                xrow.InnerText = IIf(IsDBNull(dr("NrZapisu")), "", dr("NrZapisu"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "KodKontaWinien", "")
                xrow.InnerText = IIf(IsDBNull(dr("KodKontaWinien")), "", dr("KodKontaWinien"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "KwotaWinien", "")
                xrow.InnerText = IIf(IsDBNull(dr("KwotaWinien")), "", dr("KwotaWinien")).ToString.Replace(",", ".")
                nSUMA_Winien += IIf(IsDBNull(dr("KwotaWinien")), "", dr("KwotaWinien"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "KwotaWinienWaluta", "")
                xrow.InnerText = IIf(IsDBNull(dr("KwotaWinienWaluta")), "", dr("KwotaWinienWaluta")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                ' The debit currency code is written only when it is present, so entries in the
                ' default currency carry no KodWalutyWinien.
                If Not IsDBNull(dr("KodWalutyWinien")) And dr("KodWalutyWinien").ToString <> "" Then
                    xrow = doc.CreateNode(XmlNodeType.Element, "KodWalutyWinien", "")
                    xrow.InnerText = IIf(IsDBNull(dr("KodWalutyWinien")), "", dr("KodWalutyWinien")).ToString.Replace(",", ".")
                    xfile.AppendChild(xrow)
                End If

                ' A debit description is considered only when the debit amount is not zero. Even
                ' then, the element is kept only if its text is not empty, so a zero-amount side
                ' never carries a description.
                If IsDBNull(dr("KwotaWinien")) Or dr("KwotaWinien") <> 0 Then
                    xrow = doc.CreateNode(XmlNodeType.Element, "OpisZapisuWinien", "")
                    xrow.InnerText = IIf(IsDBNull(dr("OpisZapisuWinien")), "", dr("OpisZapisuWinien"))
                    If xrow.InnerText <> "" Then
                        xfile.AppendChild(xrow)
                    End If
                End If

                xrow = doc.CreateNode(XmlNodeType.Element, "KodKontaMa", "")
                xrow.InnerText = IIf(IsDBNull(dr("KodKontaMa")), "", dr("KodKontaMa"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "KwotaMa", "")
                xrow.InnerText = IIf(IsDBNull(dr("KwotaMa")), "", dr("KwotaMa")).ToString.Replace(",", ".")
                ' This mirrors the debit side: each credit amount written is also added to
                ' nSUMA_Ma.
                nSUMA_Ma += IIf(IsDBNull(dr("KwotaMa")), "", dr("KwotaMa"))
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "KwotaMaWaluta", "")
                xrow.InnerText = IIf(IsDBNull(dr("KwotaMaWaluta")), "", dr("KwotaMaWaluta")).ToString.Replace(",", ".")
                xfile.AppendChild(xrow)

                If Not IsDBNull(dr("KodWalutyMa")) And dr("KodWalutyMa").ToString <> "" Then
                    xrow = doc.CreateNode(XmlNodeType.Element, "KodWalutyMa", "")
                    xrow.InnerText = IIf(IsDBNull(dr("KodWalutyMa")), "", dr("KodWalutyMa")).ToString.Replace(",", ".")
                    xfile.AppendChild(xrow)
                End If

                ' This is the same rule as on the debit side: OpisZapisuMa appears only for a
                ' non-zero credit amount with a non-empty description.
                If IsDBNull(dr("KwotaMa")) Or dr("KwotaMa") <> 0 Then
                    xrow = doc.CreateNode(XmlNodeType.Element, "OpisZapisuMa", "")
                    xrow.InnerText = IIf(IsDBNull(dr("OpisZapisuMa")), "", dr("OpisZapisuMa"))
                    If xrow.InnerText <> "" Then
                        xfile.AppendChild(xrow)
                    End If
                End If
            Next

            'stworzenie Ctrl
            If xIn.Tables("tbl_KR_KontoZapis").Rows.Count <> 0 Then
                ' Like DziennikCtrl, this block exists only when tbl_KR_KontoZapis has rows. It
                ' carries the row count in i and both totals.
                xfile = doc.CreateNode(XmlNodeType.Element, "KontoZapisCtrl", "")

                xrow = doc.CreateNode(XmlNodeType.Element, "LiczbaWierszyKontoZapisj", "")
                xrow.InnerText = i.ToString
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "SumaWinien", "")
                ' For example, a debit total of 1500 is written as 1500.00, with any comma turned
                ' into a dot.
                xrow.InnerText = nSUMA_Winien.ToString("#############0.00").Replace(",", ".")
                xfile.AppendChild(xrow)

                xrow = doc.CreateNode(XmlNodeType.Element, "SumaMa", "")
                xrow.InnerText = nSUMA_Ma.ToString("#############0.00").Replace(",", ".")
                xfile.AppendChild(xrow)

                xrows.AppendChild(xfile)
            End If

        Catch exp As Exception
            'w razie wyjątku wypadamy z procedury
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji pozycja " & i.ToString & ": " & exp.Message)
            Return ""
        End Try

        'zapisanie pliku do formatu XML
        Try
            ' Save creates or overwrites the target file. Since every section has already
            ' succeeded, this is the only point at which anything is written to disk.
            doc.Save(sTgtFile)
        Catch exp As Exception
            'w razie wyjątku wypadamy z procedury
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & exp.Message)
            Return ""
        End Try

        'sprawdzenie pliku pod kątem walidacji
        sValidRetCode = ValidateJpkVAT2Xml(sTgtFile)

        ' An empty string from the validator means the file passed. On failure the saved file
        ' stays on disk, but an empty string is returned and the validator's text goes out through
        ' XmlCreationFailed, unless bCreateIncorrect forces the path to be returned.
        If sValidRetCode = "" Or bCreateIncorrect Then
            'result OK
            sRet = sTgtFile
        Else
            'result fail
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sValidRetCode)
            sRet = ""
        End If

        Return sRet
    End Function

End Class
