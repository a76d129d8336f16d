''' <summary>
''' Checks the JPK_KR and JPK_MAG generators by adding their tables to the shared header and subject
''' rows, writing a file and reading it back through Load. The JPK_KR tests share KrDataSet, which
''' holds two accounts, two journal entries and two account entries. The JPK_MAG test builds its
''' four document kinds inline and runs under both pl-PL and en-US. Control counts and sums in the
''' file are compared with Total over the same tables.
''' </summary>
Public Class KrMagTests
    Inherits JpkTestBase

    ''' <summary>Two accounts, two journal entries and two account entries for JPK_KR.</summary>
    Private Shared Function KrDataSet() As DataSet
        Dim ds = HeaderAndSubject()
        For i = 1 To 2
            AddRow(ds, "tbl_KR_ZOiS", "KodKonta", "20" & i, "OpisKonta", "Konto " & i, "TypKonta", "Bilansowe", "KodZespolu", "2",
                   "OpisZespolu", "Rozrachunki", "KodKategorii", "20", "OpisKategorii", "Należności", "BilansOtwarciaWinien", 100D * i,
                   "BilansOtwarciaMa", 0D, "ObrotyWinien", 50.5D * i, "ObrotyMa", 20D, "ObrotyWinienNarast", 150.5D * i,
                   "ObrotyMaNarast", 20D, "SaldoWinien", 130.5D * i, "SaldoMa", 0D)
            ' DataKsiegowania is an empty string, not DBNull; amounts 1230.45 and 2460.90 sum to
            ' 3691.35 for SumaKwotOperacji.
            AddRow(ds, "tbl_KR_Dziennik", "LpZapisuDziennika", i.ToString, "NrZapisuDziennika", "PK/" & i, "OpisDziennika", "Dziennik",
                   "NrDowoduKsiegowego", "FV/" & i, "RodzajDowodu", "FV", "DataOperacji", "2026-11-0" & i, "DataDowodu", "2026-11-0" & i,
                   "DataKsiegowania", "", "KodOperatora", "JK", "OpisOperacji", "Sprzedaż", "DziennikKwotaOperacji", 1230.45D * i)
            ' KwotaWinien repeats the journal amounts, giving SumaWinien 3691.35, and KwotaMa of
            ' 1000.37 and 2000.74 gives SumaMa 3001.11.
            AddRow(ds, "tbl_KR_KontoZapis", "LpZapisu", i.ToString, "NrZapisu", "PK/" & i, "KodKontaWinien", "20" & i, "KwotaWinien", 1230.45D * i,
                   "KwotaWinienWaluta", 0D, "KodWalutyWinien", "", "OpisZapisuWinien", "Należność", "KodKontaMa", "70" & i,
                   "KwotaMa", 1000.37D * i, "KwotaMaWaluta", 0D, "KodWalutyMa", "", "OpisZapisuMa", "Przychód")
        Next
        Return ds
    End Function

    <Fact>
    Public Sub GenerateJpk_KR_WritesAccountsJournalAndTotals()
        Dim ds = KrDataSet()
        DatedPeriod(ds)

        Dim doc = Load(Jpk.GenerateJpk_KR(ds))

        Assert.Empty(Failures)
        Assert.Equal(JPKdll.Functions.sKR_NameSpace, doc.DocumentElement.NamespaceURI)
        Assert.Equal("2026-11-01", Text(doc, "/j:JPK/j:Naglowek/j:DataOd"))
        Assert.Equal(2, Count(doc, "/j:JPK/j:ZOiS"))
        Assert.Equal(2, Count(doc, "/j:JPK/j:Dziennik"))
        Assert.Equal("2", Text(doc, "/j:JPK/j:DziennikCtrl/j:LiczbaWierszyDziennika"))
        Assert.Equal(Total(ds.Tables("tbl_KR_Dziennik"), "DziennikKwotaOperacji"), Text(doc, "/j:JPK/j:DziennikCtrl/j:SumaKwotOperacji"))
        Assert.Equal(2, Count(doc, "/j:JPK/j:KontoZapis"))
        Assert.Equal("2", Text(doc, "/j:JPK/j:KontoZapisCtrl/j:LiczbaWierszyKontoZapisj"))
        Assert.Equal(Total(ds.Tables("tbl_KR_KontoZapis"), "KwotaWinien"), Text(doc, "/j:JPK/j:KontoZapisCtrl/j:SumaWinien"))
        Assert.Equal(Total(ds.Tables("tbl_KR_KontoZapis"), "KwotaMa"), Text(doc, "/j:JPK/j:KontoZapisCtrl/j:SumaMa"))
    End Sub

    <Fact>
    Public Sub GenerateJpk_KR_ReportsMissingJournalAmount()
        Dim ds = KrDataSet()
        ' DBNull in the second journal entry's amount must stop the file, and the message must
        ' name position 2, counted from 1.
        ds.Tables("tbl_KR_Dziennik").Rows(1)("DziennikKwotaOperacji") = DBNull.Value

        ' The generator returns an empty string instead of a path.
        Assert.Equal("", Jpk.GenerateJpk_KR(ds))
        Assert.StartsWith("Błąd podczas tworzenia sekcji sprzedaży pozycja 2", Assert.Single(Failures))
    End Sub

    <Theory>
    <InlineData("pl-PL")>
    <InlineData("en-US")>
    Public Sub GenerateJPK_MAG_WritesEveryDocumentKindWithTotals(culture As String)
        ' This overrides the pl-PL culture that the base constructor set, so the en-US run checks
        ' that the output does not depend on culture.
        CultureInfo.CurrentCulture = New CultureInfo(culture)
        Dim ds = HeaderAndSubject()
        DatedPeriod(ds)
        ds.Tables("tbl_PodmiotJPK_VAT").Rows(0)("REGON") = DBNull.Value
        AddRow(ds, "tbl_MAG_Magazyn", "Magazyn", "MAG1")
        ' These columns are created before any rows and never filled, so each document holds
        ' DBNull in them; AddColumns also creates the four tables.
        AddColumns(ds, "tbl_MAG_PZWartosc", GetType(String), "DataOtrzymaniaPZ,Dostawca,NumerFaPZ,DataFaPZ")
        AddColumns(ds, "tbl_MAG_WZWartosc", GetType(String), "DataWydaniaWZ,OdbiorcaWZ,NumerFaWZ,DataFaWZ")
        AddColumns(ds, "tbl_MAG_RWWartosc", GetType(String), "DataWydaniaRW,SkadRW,DokadRW")
        AddColumns(ds, "tbl_MAG_MMWartosc", GetType(String), "DataWydaniaMM,SkadMM,DokadMM")
        For Each kind In {"PZ", "WZ", "RW", "MM"}
            For i = 1 To 2
                ' Numer plus the kind holds each document's number, which the Numer2 column of its
                ' lines below matches.
                AddRow(ds, "tbl_MAG_" & kind & "Wartosc", "Numer" & kind, kind & "/" & i, "Data" & kind, "2026-11-0" & i, "Wartosc" & kind, 75.75D)
                For j = 1 To 2
                    ' The quantity column is IloscPrzyjetaPZ for PZ and IloscWydana plus the kind
                    ' otherwise; WartoscPozycji values of 25.25 and 50.5 add up to each document's
                    ' 75.75.
                    AddRow(ds, "tbl_MAG_" & kind & "Wiersz", "Numer2" & kind, kind & "/" & i, "KodTowaru" & kind, "T" & j,
                           "NazwaTowaru" & kind, "Towar " & j, If(kind = "PZ", "IloscPrzyjetaPZ", "IloscWydana" & kind), 2D * j,
                           "JednostkaMiary" & kind, "szt", "CenaJedn" & kind, 12.5D, "WartoscPozycji" & kind, 25.25D * j)
                Next
            Next
        Next

        Dim doc = Load(Jpk.GenerateJPK_MAG(ds))

        Assert.Empty(Failures)
        Assert.Equal(JPKdll.Functions.sMAG_NameSpace, doc.DocumentElement.NamespaceURI)
        Assert.Equal("2026-11-01", Text(doc, "/j:JPK/j:Naglowek/j:DataOd"))
        For Each kind In {"PZ", "WZ", "RW", "MM"}
            ' Each kind's documents, lines and Ctrl sit under one element named after the kind;
            ' Suma must be 151.50, the sum of the four line values.
            Assert.Equal(2, Count(doc, $"/j:JPK/j:{kind}/j:{kind}Wartosc"))
            Assert.Equal(4, Count(doc, $"/j:JPK/j:{kind}/j:{kind}Wiersz"))
            Assert.Equal("2", Text(doc, $"/j:JPK/j:{kind}/j:{kind}Ctrl/j:Liczba{kind}"))
            Assert.Equal(Total(ds.Tables($"tbl_MAG_{kind}Wiersz"), "WartoscPozycji" & kind), Text(doc, $"/j:JPK/j:{kind}/j:{kind}Ctrl/j:Suma{kind}"))
        Next
    End Sub
End Class
