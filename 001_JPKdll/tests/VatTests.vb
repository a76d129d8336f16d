''' <summary>
''' Tests for the Jpk generators of JPK_VAT versions 1–3 and of VAT-UE/VAT-UEK declarations. Each
''' builds a DataSet in memory, calls a generator that returns the written file's path (an empty
''' string on failure), loads it with the base class's Load, and queries it with XPath under the j
''' prefix from Ns. The shared Failures collection must stay empty in the success cases. Expected
''' control totals are recomputed from the same DataSet with Total, so the test data and the
''' assertions cannot drift apart.
''' </summary>
Public Class VatTests
    Inherits JpkTestBase

    ''' <summary>Header, subject, two sales and two purchases, with the columns that
    ''' GenerateJpkXmlVat1, 2 and 3 read.</summary>
    Private Shared Function VatDataSet() As DataSet
        ' HeaderAndSubject from the base class supplies the header and subject tables. AddRow
        ' takes the table name and then alternating column names and values.
        Dim ds = HeaderAndSubject()
        AddRow(ds, "tbl_SprzedazJPK_VAT", "NrKontrahenta", "7740001454", "NazwaKontrahenta", "Klient A", "AdresKontrahenta", "Kraków",
               "DowodSprzedazy", "FV/1", "DataWystawienia", "2026-11-03", "DataSprzedazy", "2026-11-03",
               "K_15", 230D, "K_16", 18.4D, "K_19", 1000D, "K_20", 230D)
        ' The second sale leaves DataSprzedazy blank, so the generators see both a dated and an
        ' undated sale.
        AddRow(ds, "tbl_SprzedazJPK_VAT", "NrKontrahenta", "9540001230", "NazwaKontrahenta", "Klient B", "AdresKontrahenta", "Gdańsk",
               "DowodSprzedazy", "FV/2", "DataWystawienia", "2026-11-10", "DataSprzedazy", "",
               "K_15", 101D, "K_16", 8.08D, "K_19", 110D, "K_20", 25.3D)
        AddRow(ds, "tbl_ZakupJPK_VAT", "NrDostawcy", "6340001012", "NazwaDostawcy", "Dostawca C", "AdresDostawcy", "Katowice",
               "DowodZakupu", "123/2026", "DataZakupu", "2026-11-05", "DataWplywu", "2026-11-06", "K_45", 500D, "K_46", 115D)
        AddRow(ds, "tbl_ZakupJPK_VAT", "NrDostawcy", "8990001044", "NazwaDostawcy", "Dostawca D", "AdresDostawcy", "Wrocław",
               "DowodZakupu", "FA 77", "DataZakupu", "2026-11-12", "DataWplywu", "2026-11-14", "K_45", 200.1D, "K_46", 46.02D)
        Return ds
    End Function

    <Theory>
    <InlineData(1, "http://jpk.mf.gov.pl/wzor/2016/03/09/03094/")>
    <InlineData(2, "http://jpk.mf.gov.pl/wzor/2016/10/26/10261/")>
    <InlineData(3, "http://jpk.mf.gov.pl/wzor/2017/11/13/1113/")>
    Public Sub GenerateJpkXmlVat_WritesRowsAndControlTotals(version As Integer, rootNamespace As String)
        Dim ds = VatDataSet()

        ' Version selects the generator; any other value than 1 or 2 falls through to
        ' GenerateJpkXmlVat3.
        Dim path = If(version = 1, Jpk.GenerateJpkXmlVat1(ds), If(version = 2, Jpk.GenerateJpkXmlVat2(ds), Jpk.GenerateJpkXmlVat3(ds)))

        Dim doc = Load(path)
        Assert.Empty(Failures)
        Assert.Equal(rootNamespace, doc.DocumentElement.NamespaceURI)
        Assert.Equal(2, Count(doc, "/j:JPK/j:SprzedazWiersz"))
        Assert.Equal("2", Text(doc, "//j:LiczbaWierszySprzedazy"))
        ' With this data, Total sums K_16 and K_20 over both sales: 18.4 + 230 + 8.08 + 25.3 =
        ' 281.78. Purchase tax K_46 below gives 115 + 46.02 = 161.02.
        Assert.Equal(Total(ds.Tables("tbl_SprzedazJPK_VAT"), "K_16", "K_20"), Text(doc, "//j:PodatekNalezny"))
        Assert.Equal(2, Count(doc, "/j:JPK/j:ZakupWiersz"))
        Assert.Equal("2", Text(doc, "//j:LiczbaWierszyZakupow"))
        Assert.Equal(Total(ds.Tables("tbl_ZakupJPK_VAT"), "K_46"), Text(doc, "//j:PodatekNaliczony"))
    End Sub

    <Theory>
    <InlineData(2)>
    <InlineData(3)>
    Public Sub GenerateJpkXmlVat_WritesZeroTaxOnceAndSkipsNullAmount(version As Integer)
        Dim ds = VatDataSet()
        ' K_17 and K_18 are added as Decimal and zeroed in every row. The first sale then gets
        ' K_17 = 0.05 and K_20 = 0, and the second sale's K_16 becomes DBNull.
        AddColumns(ds, "tbl_SprzedazJPK_VAT", GetType(Decimal), "K_17,K_18")
        For Each row As DataRow In ds.Tables("tbl_SprzedazJPK_VAT").Rows
            row("K_17") = 0D
            row("K_18") = 0D
        Next
        Dim sale = ds.Tables("tbl_SprzedazJPK_VAT").Rows(0)
        sale("K_17") = 0.05D
        sale("K_20") = 0D
        ds.Tables("tbl_SprzedazJPK_VAT").Rows(1)("K_16") = DBNull.Value

        Dim doc = Load(If(version = 2, Jpk.GenerateJpkXmlVat2(ds), Jpk.GenerateJpkXmlVat3(ds)))

        Assert.Empty(Failures)
        For Each column In {"K_17", "K_18", "K_19", "K_20"}
            ' Although K_18 and K_20 are zero on the first sale, each of K_17 to K_20 must be
            ' written exactly once there, neither dropped nor duplicated.
            Assert.Equal(1, Count(doc, "/j:JPK/j:SprzedazWiersz[1]/j:" & column))
        Next
        ' A DBNull amount must be left out entirely rather than written as an empty or zero
        ' element.
        Assert.Equal(0, Count(doc, "/j:JPK/j:SprzedazWiersz[2]/j:K_16"))
        ' 43.70 = 18.40 (first sale K_16) + 25.30 (second sale K_20). The 0.05 in K_17 is not part
        ' of the tax total, and the null K_16 adds nothing.
        Assert.Equal("43.70", Text(doc, "//j:PodatekNalezny"))
    End Sub

    <Fact>
    Public Sub GenerateJpkXmlVat1_ReportsMissingHeaderValue()
        Dim ds = VatDataSet()
        ' With KodFormularza nulled, the generator must return an empty path and record exactly
        ' one failure starting with the header-section message.
        ds.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodFormularza") = DBNull.Value

        Assert.Equal("", Jpk.GenerateJpkXmlVat1(ds))
        Assert.StartsWith("Błąd podczas tworzenia sekcji nagłówka", Assert.Single(Failures))
    End Sub

    ''' <summary>A VAT-UE or VAT-UEK declaration of a company with two rows in each group.</summary>
    Private Shared Function VatUeDataSet(kodFormularza As String, wersjaSchemy As String, osobaFizyczna As Boolean) As DataSet
        Dim ds As New DataSet
        AddRow(ds, "tbl_NaglowekJPK_VAT", "KodFormularza", kodFormularza, "WersjaSchemy", wersjaSchemy, "WariantFormularza", "5",
               "kodSystemowy", kodFormularza & " (5)", "Rok", "2026", "Miesiac", "11", "CelZlozenia", "1", "KodUrzedu", "1471")
        AddRow(ds, "tbl_PodmiotJPK_VAT", "OSOBA_FIZYCZNA", osobaFizyczna, "NIP", "5260001246", "PelnaNazwa", "Przykład Sp. z o.o.",
               "IMIE", "Jan", "NAZWISKO", "Kowalski", "DATAURODZENIA", "1980-01-01", "Email", "biuro@przyklad.pl", "Telefon", "221234567")
        For Each group In {"1D", "2N", "3U"}
            Dim table = "tbl_VATUE_Grupa" & group(0)
            Dim p = "P_" & group(1)
            For i = 1 To 2
                AddRow(ds, table, p & "a", "DE", p & "b", "DE12345678" & i, p & "c", (1000 * i).ToString, p & "d", "1",
                       p & "Ja", "DE", p & "Jb", "DE12345678" & i, p & "Jc", (1000 * i).ToString, p & "Jd", "1",
                       p & "Ba", "DE", p & "Bb", "DE12345678" & i, p & "Bc", If(i = 1, "900", ""), p & "Bd", "1")
            Next
        Next
        Return ds
    End Function

    ''' <summary>Email and Telefon of the subject stand beside its NIP, in the same etd namespace.</summary>
    Private Sub AssertContactInEtdNamespace(doc As XmlDocument)
        ' NIP is matched by local name because it sits in a different namespace one level under
        ' Podmiot1, inside either the natural-person or the company element.
        Dim nip = doc.SelectSingleNode("/j:Deklaracja/j:Podmiot1/*/*[local-name()='NIP']", Ns)
        For Each name In {"Email", "Telefon"}
            ' The ?. turns a missing Email or Telefon into Nothing, so the assertion fails instead
            ' of throwing.
            Assert.Equal(nip.NamespaceURI, nip.ParentNode.SelectSingleNode("*[local-name()='" & name & "']")?.NamespaceURI)
        Next
    End Sub

    <Fact>
    Public Sub GenerateVAT_UE_WritesEveryGroupRow()
        Dim ds = VatUeDataSet("VAT-UE", "5-0E", False)

        Dim doc = Load(Jpk.GenerateVAT_UE(ds))

        Assert.Empty(Failures)
        ' A VAT-UE with schema version 5-0E for a company must use the 10293 root namespace, with
        ' NIP under OsobaNiefizyczna.
        Assert.Equal("http://crd.gov.pl/wzor/2021/01/12/10293/", doc.DocumentElement.NamespaceURI)
        Assert.Equal("5260001246", Text(doc, "/j:Deklaracja/j:Podmiot1/*[local-name()='OsobaNiefizyczna']/*[local-name()='NIP']"))
        AssertContactInEtdNamespace(doc)
        ' Each entry is appended after "Grupa", giving for example Grupa1/j:P_Dc. The amounts must
        ' come out as 1000 and 2000 in row order.
        For Each group In {"1/j:P_Dc", "2/j:P_Nc", "3/j:P_Uc"}
            Dim written = doc.SelectNodes("/j:Deklaracja/j:PozycjeSzczegolowe/j:Grupa" & group, Ns)
            Assert.Equal({"1000", "2000"}, From n As XmlNode In written Select n.InnerText)
        Next
    End Sub

    <Fact>
    Public Sub GenerateVAT_UE_CorrectionWritesBeforeBlockOnlyWhereGiven()
        Dim ds = VatUeDataSet("VAT-UEK", "2-1E", True)

        Dim doc = Load(Jpk.GenerateVAT_UE(ds))

        Assert.Empty(Failures)
        ' A VAT-UEK with schema 2-1E, here for a natural person, must use the 10316 root
        ' namespace.
        Assert.Equal("http://crd.gov.pl/wzor/2021/01/26/10316/", doc.DocumentElement.NamespaceURI)
        AssertContactInEtdNamespace(doc)
        For Each group In {"1/j:P_D", "2/j:P_N", "3/j:P_U"}
            ' group(0) is the group digit, and group.Substring(2) yields for example "j:P_D", so
            ' the queries below become j:P_DBc and j:P_DJc.
            Dim rows = doc.SelectNodes("/j:Deklaracja/j:PozycjeSzczegolowe/j:Grupa" & group(0), Ns)
            Assert.Equal(2, rows.Count)
            Assert.Equal("900", rows(0).SelectSingleNode(group.Substring(2) & "Bc", Ns)?.InnerText)
            ' The second row's blank Bc must not be written, which is the "only where given" rule
            ' for the before block.
            Assert.Null(rows(1).SelectSingleNode(group.Substring(2) & "Bc", Ns))
            Assert.Equal("2000", rows(1).SelectSingleNode(group.Substring(2) & "Jc", Ns)?.InnerText)
        Next
    End Sub
End Class
