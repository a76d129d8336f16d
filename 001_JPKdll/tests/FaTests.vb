''' <summary>
''' Checks the four JPK_FA generators, picked by a version number, against one dataset of two
''' invoices and two orders with two lines each. Each test builds that dataset with FaDataSet,
''' changes a few cells, calls Generate and reads the file back through Load, whose j prefix every
''' XPath uses. A passing run needs an empty Failures list and the expected counts and totals. A
''' file that fails validation must give an empty path and exactly one message.
''' </summary>
Public Class FaTests
    Inherits JpkTestBase

    ''' <summary>
    ''' FaDataSet adds these as empty String columns after the rows, so each invoice holds DBNull in
    ''' them unless a test sets one.
    ''' </summary>
    Private Const OptionalInvoiceColumns As String = "P_3C,P_3D,P_5A,P_13_2,P_14_2,P_14_2W,P_13_3,P_14_3,P_14_3W,P_13_4,P_14_4,P_14_4W," &
        "P_13_6,P_13_7,P_18A,P_19A,P_19B,P_19C,P_20A,P_20B,P_21A,P_21B,P_21C,P_22A,P_22B,P_22C,P_106E_3,P_106E_3A," &
        "PrzyczynaKorekty,NrFaKorygowanej,OkresFaKorygowanej,ZALZaplata,ZALPodatek,NrFaZaliczkowej"

    ''' <summary>Two invoices of two lines each, and two orders of two lines each, with the
    ''' columns that the four JPK_FA versions read.</summary>
    Private Shared Function FaDataSet() As DataSet
        Dim ds = HeaderAndSubject()
        For i = 1 To 2
            ' Invoice numbers FV/1 and FV/2 in P_2A are what the lines' P_2B refer to; P_15 is
            ' 1350 and 2700, so WartoscFaktur must read 4050.00.
            AddRow(ds, "tbl_fa_faktura", "KodWaluty", "PLN", "P_1", "2026-11-0" & i, "P_2A", "FV/" & i, "P_3A", "Klient " & i, "P_3B", "Kraków",
                   "P_4A", "PL", "P_4B", "5260001246", "P_5B", "774000145" & i, "P_6", "2026-11-0" & i,
                   "P_13_1", 1000D * i, "P_14_1", 230D * i, "P_14_1W", DBNull.Value, "P_13_5", 100D, "P_14_5", 20D, "P_15", 1350D * i,
                   "P_16", False, "P_17", False, "P_18", False, "P_19", False, "P_20", False, "P_21", False, "P_22", False, "P_23", False,
                   "P_106E_2", False, "RodzajFaktury", "VAT")
            ' Order values 615.5 and 1231 give the 1846.50 that versions 3 and 4 must write as
            ' WartoscZamowien.
            AddRow(ds, "tbl_fa_Zamowienie", "P_2AZ", "ZAM/" & i, "WartoscZamowienia", 615.5D * i)
            For j = 1 To 2
                ' P_11 is 500.5 and 1001 per invoice, so the four lines total 3003.00.
                AddRow(ds, "tbl_fa_FakturaWiersz", "P_2B", "FV/" & i, "P_7", "Usługa nr " & j & ", łączona", "P_8A", "szt", "P_8B", 2D, "P_9A", 250.25D * j,
                       "P_11", 500.5D * j, "P_12", "23")
                ' P_2AZ ties each order line to its order, which gives each Zamowienie two
                ' ZamowienieWiersz children.
                AddRow(ds, "tbl_fa_ZamowienieWiersz", "P_2AZ", "ZAM/" & i, "P_7Z", "Towar-" & j, "P_8AZ", "szt", "P_8BZ", 1D,
                       "P_9AZ", 250D, "P_11NettoZ", 250D, "P_11VatZ", 57.5D, "P_12Z", "23")
            Next
        Next
        AddColumns(ds, "tbl_fa_faktura", GetType(String), OptionalInvoiceColumns)
        AddColumns(ds, "tbl_fa_FakturaWiersz", GetType(String), "P_9B,P_10,P_11A")
        AddRow(ds, "tbl_fa_StawkiPodatku", "Stawka1", 0.23D, "Stawka2", 0.08D, "Stawka3", 0.05D, "Stawka4", 0D, "Stawka5", 0D)
        Return ds
    End Function

    ''' <summary>
    ''' Every number other than 1, 2 or 3 falls through to GenerateJpk_FA4.
    ''' </summary>
    Private Function Generate(version As Integer, ds As DataSet) As String
        Select Case version
            Case 1 : Return Jpk.GenerateJpk_FA(ds)
            Case 2 : Return Jpk.GenerateJpk_FA2(ds)
            Case 3 : Return Jpk.GenerateJpk_FA3(ds)
            Case Else : Return Jpk.GenerateJpk_FA4(ds)
        End Select
    End Function

    <Theory>
    <InlineData(1, JPKdll.Functions.sFA_NameSpace)>
    <InlineData(2, JPKdll.Functions.sFA2_NameSpace)>
    <InlineData(3, JPKdll.Functions.sFA3_NameSpace)>
    <InlineData(4, JPKdll.Functions.sFA4_NameSpace)>
    Public Sub GenerateJpk_FA_WritesInvoicesLinesAndTotals(version As Integer, rootNamespace As String)
        Dim ds = FaDataSet()
        ' DataOd becomes a Date, yet the file must still read 2026-11-01 under pl-PL.
        DatedPeriod(ds)
        Dim subject = ds.Tables("tbl_PodmiotJPK_VAT").Rows(0)
        subject("REGON") = DBNull.Value
        If version >= 2 Then subject("Ulica") = DBNull.Value

        Dim doc = Load(Generate(version, ds))

        Assert.Empty(Failures)
        Assert.Equal(rootNamespace, doc.DocumentElement.NamespaceURI)
        Assert.Equal("2026-11-01", Text(doc, "/j:JPK/j:Naglowek/j:DataOd"))
        If version >= 2 Then Assert.Equal("b.d", Text(doc, "/j:JPK/j:Podmiot1/j:AdresPodmiotu/*[local-name()='Ulica']"))
        ' NIP and PelnaNazwa must sit in the namespace bound to the prefix etd; local-name() finds
        ' them in any namespace.
        For Each name In {"NIP", "PelnaNazwa"}
            Dim element = doc.SelectSingleNode("/j:JPK/j:Podmiot1/j:IdentyfikatorPodmiotu/*[local-name()='" & name & "']", Ns)
            Assert.Equal(doc.DocumentElement.GetNamespaceOfPrefix("etd"), element?.NamespaceURI)
        Next
        Assert.Equal(2, Count(doc, "/j:JPK/j:Faktura"))
        ' The values must be written as 100 and 20, with no added decimals, since XPath compares
        ' the text.
        Assert.Equal(2, Count(doc, "/j:JPK/j:Faktura[j:P_13_5='100' and j:P_14_5='20']"))
        Assert.Equal("2", Text(doc, "/j:JPK/j:FakturaCtrl/j:LiczbaFaktur"))
        ' Total writes two decimals with a dot, so the control sum must not follow the pl-PL
        ' comma.
        Assert.Equal(Total(ds.Tables("tbl_fa_faktura"), "P_15"), Text(doc, "/j:JPK/j:FakturaCtrl/j:WartoscFaktur"))
        Assert.Equal(4, Count(doc, "/j:JPK/j:FakturaWiersz"))
        Assert.Equal(2, Count(doc, "/j:JPK/j:FakturaWiersz[j:P_7='Usługa nr 1, łączona']"))
        Assert.Equal("4", Text(doc, "/j:JPK/j:FakturaWierszCtrl/j:LiczbaWierszyFaktur"))
        Assert.Equal(Total(ds.Tables("tbl_fa_FakturaWiersz"), "P_11"), Text(doc, "/j:JPK/j:FakturaWierszCtrl/j:WartoscWierszyFaktur"))
        If version >= 3 Then
            Assert.Equal(2, Count(doc, "/j:JPK/j:Zamowienie[count(j:ZamowienieWiersz)=2]"))
            Assert.Equal("2", Text(doc, "/j:JPK/j:ZamowienieCtrl/j:LiczbaZamowien"))
            Assert.Equal(Total(ds.Tables("tbl_fa_Zamowienie"), "WartoscZamowienia"), Text(doc, "/j:JPK/j:ZamowienieCtrl/j:WartoscZamowien"))
        End If
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    Public Sub GenerateJpk_FA_WritesCorrectionFieldsOnlyForCorrections(version As Integer)
        Dim ds = FaDataSet()
        ' Only the second invoice becomes a correction; the first keeps DBNull correction columns
        ' and must get no PrzyczynaKorekty element.
        Dim correction = ds.Tables("tbl_fa_faktura").Rows(1)
        correction("RodzajFaktury") = "KOREKTA"
        correction("PrzyczynaKorekty") = "Zwrot towaru"
        correction("NrFaKorygowanej") = "FV/1"
        correction("OkresFaKorygowanej") = "2026-11"

        Dim doc = Load(Generate(version, ds))

        Assert.Empty(Failures)
        Dim invoices = doc.SelectNodes("/j:JPK/j:Faktura", Ns)
        Assert.Null(invoices(0).SelectSingleNode("j:PrzyczynaKorekty", Ns))
        Assert.Equal("Zwrot towaru", invoices(1).SelectSingleNode("j:PrzyczynaKorekty", Ns)?.InnerText)
        Assert.Equal("FV/1", invoices(1).SelectSingleNode("j:NrFaKorygowanej", Ns)?.InnerText)
        Assert.Equal("2026-11", invoices(1).SelectSingleNode("j:OkresFaKorygowanej", Ns)?.InnerText)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    Public Sub GenerateJpk_FA_ReportsFileThatFailsValidation(version As Integer)
        Dim ds = FaDataSet()
        ' ChrW(1) is not allowed in XML 1.0 text, so the file fails validation.
        ds.Tables("tbl_fa_faktura").Rows(0)("P_3A") = "Klient" & ChrW(1)

        ' Assert.Single also fails if more than one message was reported.
        Assert.Equal("", Generate(version, ds))
        Assert.StartsWith("Błąd podczas walidacji pliku XML JPK", Assert.Single(Failures))
    End Sub
End Class
