' Writes a JPK_VAT(2) file from a DataSet filled as a caller fills it, and prints its path or the
' message of the XmlCreationFailed event. The validation downloads the schema: see the README.
Module Program
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause below can subscribe to the failure event.
    ''' </summary>
    Private WithEvents Jpk As New JPKdll.Functions

    Private Sub Jpk_XmlCreationFailed(sMsg As String) Handles Jpk.XmlCreationFailed
        Console.WriteLine("XmlCreationFailed: " & sMsg)
    End Sub

    Private Function Table(ds As DataSet, name As String, columns As String, Optional amounts As String = "") As DataTable
        Dim t = ds.Tables.Add(name)
        For Each c In columns.Split(","c)
            t.Columns.Add(c)
        Next
        ' RemoveEmptyEntries means the default "" adds no Decimal column. Without it, Split would
        ' return one empty entry and an extra column would be added.
        For Each c In amounts.Split(","c, StringSplitOptions.RemoveEmptyEntries)
            t.Columns.Add(c, GetType(Decimal))
        Next
        Return t
    End Function

    Sub Main()
        ' Setting the pl-PL culture makes Decimal values format with a decimal comma, as they
        ' would for a caller working in that culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pl-PL")
        Dim ds As New DataSet

        Table(ds, "tbl_NaglowekJPK_VAT", "KodFormularza,WariantFormularza,CelZlozenia,DataWytworzeniaJPK,DataOd,DataDo,DomyslnyKodWaluty,KodUrzedu").
            Rows.Add("JPK_VAT", "2", "0", DateTime.Now.ToString("s"), "2026-11-01", "2026-11-30", "PLN", "1471")
        Table(ds, "tbl_PodmiotJPK_VAT", "NIP,PelnaNazwa,REGON,KodKraju,Wojewodztwo,Powiat,Gmina,Ulica,NrDomu,Miejscowosc,KodPocztowy,Poczta").
            Rows.Add("5260001246", "Przykładowa Sp. z o.o.", "012345678", "PL", "mazowieckie", "Warszawa", "Warszawa", "Prosta", "1", "Warszawa", "00-001", "")

        ' K_19 and K_20 are typed Decimal, so the amounts stay numeric rather than text.
        Dim sales = Table(ds, "tbl_SprzedazJPK_VAT", "NrKontrahenta,NazwaKontrahenta,AdresKontrahenta,DowodSprzedazy,DataWystawienia,DataSprzedazy", "K_19,K_20")
        sales.Rows.Add("7740001454", "Klient A", "Kraków, Długa 2", "FV/1/11/2026", "2026-11-03", "2026-11-03", 1000D, 230D)
        ' This row leaves DataSprzedazy as an empty string, not DBNull.
        sales.Rows.Add("9540001230", "Klient B", "Gdańsk, Morska 5", "FV/2/11/2026", "2026-11-10", "", 80D, 18.4D)

        Dim purchases = Table(ds, "tbl_ZakupJPK_VAT", "NrDostawcy,NazwaDostawcy,AdresDostawcy,DowodZakupu,DataZakupu,DataWplywu", "K_45,K_46")
        purchases.Rows.Add("6340001012", "Dostawca C", "Katowice, Górna 7", "123/2026", "2026-11-05", "2026-11-06", 500D, 115D)
        purchases.Rows.Add("8990001044", "Dostawca D", "Wrocław, Rynek 1", "FA 77", "2026-11-12", "2026-11-14", 200D, 46D)

        Dim path = Jpk.GenerateJpkXmlVat2(ds)
        ' Nothing is printed here on failure, because the event handler has already written the
        ' message.
        If path <> "" Then Console.WriteLine("Written: " & path)
    End Sub
End Module
