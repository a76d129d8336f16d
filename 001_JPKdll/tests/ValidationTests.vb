''' <summary>
''' Tests for Jpk.ValidateJpkVAT2Xml, which returns an empty string for a file that passes and
''' otherwise a message naming the faulty element, and for Jpk.Kwota, which parses amount text. Test
''' files are written to temp paths: one by the WriteVat2 helper, one inline. Parse failures are
''' counted through the Failures collection inherited from JpkTestBase, which must stay empty after
''' good input and grow by one per bad amount.
''' </summary>
Public Class ValidationTests
    Inherits JpkTestBase

    ''' <summary>
    ''' Writes a minimal JPK_VAT (2) document in the 10261 namespace with one sale row and its
    ''' control block, and returns the temp path. The liczba argument is spliced unescaped into
    ''' LiczbaWierszySprzedazy, so "1" agrees with the single row, while non-numeric text such as
    ''' "x" is what the test uses to draw an error naming that element.
    ''' </summary>
    Private Shared Function WriteVat2(liczba As String) As String
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path,
            "<JPK xmlns=""http://jpk.mf.gov.pl/wzor/2016/10/26/10261/"" xmlns:etd=""http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2016/01/25/eD/DefinicjeTypy/"">" &
            "<Naglowek><KodFormularza wersjaSchemy=""1-0"" kodSystemowy=""JPK_VAT (2)"">JPK_VAT</KodFormularza><WariantFormularza>2</WariantFormularza>" &
            "<CelZlozenia>0</CelZlozenia><DataWytworzeniaJPK>2026-12-01T10:00:00</DataWytworzeniaJPK><DataOd>2026-11-01</DataOd><DataDo>2026-11-30</DataDo>" &
            "<DomyslnyKodWaluty>PLN</DomyslnyKodWaluty><KodUrzedu>1471</KodUrzedu></Naglowek>" &
            "<Podmiot1><IdentyfikatorPodmiotu><etd:NIP>5260001246</etd:NIP></IdentyfikatorPodmiotu><AdresPodmiotu><KodKraju>PL</KodKraju>" &
            "<Wojewodztwo>mazowieckie</Wojewodztwo><Powiat>Warszawa</Powiat><Gmina>Warszawa</Gmina><Ulica>Prosta</Ulica><NrDomu>1</NrDomu>" &
            "<Miejscowosc>Warszawa</Miejscowosc><KodPocztowy>00-001</KodPocztowy><Poczta>Warszawa</Poczta></AdresPodmiotu></Podmiot1>" &
            "<SprzedazWiersz typ=""G""><LpSprzedazy>1</LpSprzedazy><NrKontrahenta>1</NrKontrahenta><NazwaKontrahenta>A</NazwaKontrahenta>" &
            "<AdresKontrahenta>B</AdresKontrahenta><DowodSprzedazy>FV/1</DowodSprzedazy><DataWystawienia>2026-11-02</DataWystawienia>" &
            "<K_19>100.00</K_19><K_20>23.00</K_20></SprzedazWiersz>" &
            "<SprzedazCtrl><LiczbaWierszySprzedazy>" & liczba & "</LiczbaWierszySprzedazy><PodatekNalezny>23.00</PodatekNalezny></SprzedazCtrl></JPK>")
        Return path
    End Function

    <Fact>
    Public Sub ValidateJpkVAT2Xml_AcceptsValidFileAndReportsSchemaErrors()
        Dim valid = WriteVat2("1")
        Assert.Equal("", Jpk.ValidateJpkVAT2Xml(valid))
        ' Opening with FileShare.None throws if the validator still holds the file, so this checks
        ' the handle was released after validation, on both the success and the error path.
        IO.File.Open(valid, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()

        Dim invalid = WriteVat2("x")
        Dim message = Jpk.ValidateJpkVAT2Xml(invalid)
        Assert.Contains("LiczbaWierszySprzedazy", message)
        IO.File.Open(invalid, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub ValidateJpkVAT2Xml_LeavesOtherNamespacesUnchecked()
        Dim path = IO.Path.GetTempFileName()
        ' The root uses the 03095 namespace, not the VAT (2) one, so the validator must return an
        ' empty string without looking at the meaningless body.
        IO.File.WriteAllText(path, "<JPK xmlns=""http://jpk.mf.gov.pl/wzor/2016/03/09/03095/""><Anything/></JPK>")

        Assert.Equal("", Jpk.ValidateJpkVAT2Xml(path))
    End Sub

    <Fact>
    Public Sub Kwota_ReadsCommaOrPointAndReportsText()
        Assert.Equal("12.5", CStr(Jpk.Kwota("12,5")))
        Assert.Equal("7.5", CStr(Jpk.Kwota("7.5")))
        Assert.Empty(Failures)

        ' Unparseable text yields 0 and adds exactly one entry to Failures instead of throwing.
        Assert.Equal("0", CStr(Jpk.Kwota("abc")))
        Assert.Single(Failures)

        ' Under en-US the comma in "12,5" is still read as the decimal separator, but "1,234.56",
        ' which mixes both separators, is rejected as 0 with a second failure recorded.
        CultureInfo.CurrentCulture = New CultureInfo("en-US")
        Assert.Equal("12.5", CStr(Jpk.Kwota("12,5")))
        Assert.Equal("0", CStr(Jpk.Kwota("1,234.56")))
        Assert.Equal(2, Failures.Count)
    End Sub
End Class
