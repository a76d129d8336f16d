''' <summary>
''' Checks the two JPK_V7 generators, picked by version 1 or 2, on a dataset from V7DataSet with a
''' declaration, two sales and two purchases. V7DataSet takes the system code, which the tests pair
''' with the monthly or quarterly namespace. It also takes whether the subject is a natural person,
''' which decides the subject block written. Each test writes a file, reads it back through Load and
''' compares counts and control sums with Total over the source tables.
''' </summary>
Public Class V7Tests
    Inherits JpkTestBase

    ''' <summary>
    ''' These Boolean columns are added to the sales table before its rows; only GTU_12 is filled,
    ''' so the rest stay DBNull.
    ''' </summary>
    Private Const Flags As String = "GTU_01,GTU_02,GTU_03,GTU_04,GTU_05,GTU_06,GTU_07,GTU_08,GTU_09,GTU_10,GTU_11,GTU_12,GTU_13," &
        "SW,EE,TP,TT_WNT,TT_D,MR_T,MR_UZ,I_42,I_63,B_SPV,B_SPV_DOSTAWA,B_MPV_PROWIZJA,MPP,WSTO_EE,IED,KorektaPodstawyOpodt"

    ''' <summary>A JPK_V7 with a declaration, two sales and two purchases, with the columns that
    ''' both versions read.</summary>
    Private Shared Function V7DataSet(kodSystemowy As String, osobaFizyczna As Boolean) As DataSet
        Dim ds As New DataSet
        ' Kwartal is DBNull, so AddRow types its column as String.
        AddRow(ds, "tbl_NaglowekJPK_VAT", "kodSystemowy", kodSystemowy, "wersjaSchemy", "1-0E", "KodFormularza", "JPK_VAT",
               "WariantFormularza", "2", "DataWytworzeniaJPK", "2026-12-01T10:00:00", "CelZlozenia", "1", "KodUrzedu", "1471",
               "Rok", "2026", "Miesiac", "11", "KodFormularzaDekl", "VAT-7", "WariantFormularzaDekl", "22", "Kwartal", DBNull.Value,
               "v7_wersjaSchemy", "1-0E", "v7_kodSystemowy", "VAT-7 (22)", "v7_RodzajZobowiazania", "Z", "v7_kodPodatku", "VAT")
        ' OSOBA_FIZYCZNA chooses the subject block: OsobaNiefizyczna with NIP when False, and
        ' OsobaFizyczna with the name when True.
        AddRow(ds, "tbl_PodmiotJPK_VAT", "OSOBA_FIZYCZNA", osobaFizyczna, "NIP", "5260001246", "PelnaNazwa", "Przykład Sp. z o.o.",
               "IMIE", "Jan", "NAZWISKO", "Kowalski", "DATAURODZENIA", "1980-01-01", "Email", "biuro@przyklad.pl", "Telefon", "221234567")

        ' Range(10, 60) yields P_10 to P_69; with P_540, P_560 and P_660 that makes 63 Decimal
        ' columns, which stay DBNull unless set below.
        AddColumns(ds, "tbl_DeklaracjaJPK_VAT", GetType(Decimal), String.Join(",", From p In Enumerable.Range(10, 60).Concat({540, 560, 660}) Select "P_" & p))
        AddColumns(ds, "tbl_DeklaracjaJPK_VAT", GetType(String), "P_ORDZU")
        ' Declaration amounts are written as whole numbers: 255.38 becomes 255, 238.5 rounds up to
        ' 239 and 1.0000 becomes 1.
        AddRow(ds, "tbl_DeklaracjaJPK_VAT", "P_19", 1110D, "P_20", 255.38D, "P_51", 238.5D, "P_55", 1.0000D)

        AddColumns(ds, "tbl_SprzedazJPK_VAT", GetType(Boolean), Flags)
        AddColumns(ds, "tbl_ZakupJPK_VAT", GetType(Boolean), "IMP,MPP")
        For i = 1 To 2
            ' Sales tax K_16 plus K_20 is 123.13 and 246.26, so PodatekNalezny must be 369.39.
            AddRow(ds, "tbl_SprzedazJPK_VAT", "KodKrajuNadaniaTIN", "PL", "NrKontrahenta", "774000145" & i, "NazwaKontrahenta", "Klient " & i,
                   "DowodSprzedazy", "FV/" & i, "DataWystawienia", "2026-11-0" & i, "DataSprzedazy", "", "TypDokumentu", "",
                   "TerminPlatnosci", "", "DataZaplaty", "", "SprzedazVAT_Marza", "", "GTU_12", True,
                   "K_15", 100D * i, "K_16", 8D * i, "K_19", 500D * i, "K_20", 115.13D * i)
            ' K_43 is 115 and 230, so PodatekNaliczony must be 345.00.
            AddRow(ds, "tbl_ZakupJPK_VAT", "KodKrajuNadaniaTIN", "PL", "NrDostawcy", "634000101" & i, "NazwaDostawcy", "Dostawca " & i,
                   "DowodZakupu", "FZ/" & i, "DataZakupu", "2026-11-0" & i, "DataWplywu", "2026-11-0" & i, "DokumentZakupu", "",
                   "K_42", 500D * i, "K_43", 115D * i)
        Next
        Return ds
    End Function

    Private Function Generate(version As Integer, ds As DataSet) As String
        ' Version 1 picks GenerateJpkXml_V7; any other number picks the second version.
        Return If(version = 1, Jpk.GenerateJpkXml_V7(ds, "", False), Jpk.GenerateJpkXml_V7_wersja_2(ds, "", False))
    End Function

    <Theory>
    <InlineData(1, JPKdll.Functions.sV7M_NameSpace)>
    <InlineData(2, JPKdll.Functions.sV7M_NameSpace2)>
    Public Sub GenerateJpkXml_V7_WritesDeclarationAndRegisters(version As Integer, rootNamespace As String)
        Dim ds = V7DataSet("JPK_V7M (2)", False)

        Dim doc = Load(Generate(version, ds))

        Assert.Empty(Failures)
        Assert.Equal(rootNamespace, doc.DocumentElement.NamespaceURI)
        Assert.Equal("5260001246", Text(doc, "/j:JPK/j:Podmiot1/j:OsobaNiefizyczna/j:NIP"))
        Assert.Equal("VAT-7", Text(doc, "/j:JPK/j:Deklaracja/j:Naglowek/j:KodFormularzaDekl"))
        Assert.Equal("255", Text(doc, "/j:JPK/j:Deklaracja/j:PozycjeSzczegolowe/j:P_20"))
        Assert.Equal("239", Text(doc, "/j:JPK/j:Deklaracja/j:PozycjeSzczegolowe/j:P_51"))
        Assert.Equal("1", Text(doc, "/j:JPK/j:Deklaracja/j:PozycjeSzczegolowe/j:P_55"))
        Assert.Equal(2, Count(doc, "/j:JPK/j:Ewidencja/j:SprzedazWiersz[j:GTU_12='1']"))
        Assert.Equal("2", Text(doc, "//j:SprzedazCtrl/j:LiczbaWierszySprzedazy"))
        Assert.Equal(Total(ds.Tables("tbl_SprzedazJPK_VAT"), "K_16", "K_20"), Text(doc, "//j:SprzedazCtrl/j:PodatekNalezny"))
        Assert.Equal(2, Count(doc, "/j:JPK/j:Ewidencja/j:ZakupWiersz"))
        Assert.Equal("2", Text(doc, "//j:ZakupCtrl/j:LiczbaWierszyZakupow"))
        Assert.Equal(Total(ds.Tables("tbl_ZakupJPK_VAT"), "K_43"), Text(doc, "//j:ZakupCtrl/j:PodatekNaliczony"))
    End Sub

    <Theory>
    <InlineData(1, JPKdll.Functions.sV7K_NameSpace)>
    <InlineData(2, JPKdll.Functions.sV7K_NameSpace2)>
    Public Sub GenerateJpkXml_V7_QuarterlyNaturalPersonLeavesFpRowsOutOfTax(version As Integer, rootNamespace As String)
        Dim ds = V7DataSet("JPK_V7K (2)", True)
        Dim sales = ds.Tables("tbl_SprzedazJPK_VAT")
        ' The sum is taken before the copy, so it holds only the two ordinary rows.
        Dim taxBeforeFp = Total(sales, "K_16", "K_20")
        ' ImportRow copies the first sale as a third row, which is then marked FP; that row is
        ' counted, giving 3 rows, but its tax must stay out of PodatekNalezny.
        sales.ImportRow(sales.Rows(0))
        sales.Rows(2)("TypDokumentu") = "FP"

        Dim doc = Load(Generate(version, ds))

        Assert.Empty(Failures)
        Assert.Equal(rootNamespace, doc.DocumentElement.NamespaceURI)
        Assert.Equal("Kowalski", Text(doc, "/j:JPK/j:Podmiot1/j:OsobaFizyczna/*[local-name()='Nazwisko']"))
        Assert.Equal("3", Text(doc, "//j:SprzedazCtrl/j:LiczbaWierszySprzedazy"))
        Assert.Equal(taxBeforeFp, Text(doc, "//j:SprzedazCtrl/j:PodatekNalezny"))
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub GenerateJpkXml_V7_ReportsFileThatFailsValidation(version As Integer)
        Dim ds = V7DataSet("JPK_V7M (2)", False)
        ' A control character in a buyer's name makes the file fail validation.
        ds.Tables("tbl_SprzedazJPK_VAT").Rows(0)("NazwaKontrahenta") = "Klient" & ChrW(1)

        Assert.Equal("", Generate(version, ds))
        Assert.StartsWith("Błąd podczas walidacji pliku XML JPK", Assert.Single(Failures))
    End Sub
End Class
