''' <summary>
''' Builds the DataSets that a caller hands to Functions, reads written files back, and runs
''' each test under the pl-PL culture of the library's callers.
''' </summary>
Public MustInherit Class JpkTestBase
    Protected ReadOnly Jpk As New JPKdll.Functions
    Protected ReadOnly Failures As New List(Of String)
    Protected Ns As XmlNamespaceManager

    Protected Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("pl-PL")
        AddHandler Jpk.XmlCreationFailed, Sub(sMsg) Failures.Add(sMsg)
    End Sub

    ''' <summary>Adds the columns named in a comma-separated list that a table, created when
    ''' missing, lacks: empty, of one type.</summary>
    Protected Shared Sub AddColumns(ds As DataSet, tableName As String, type As Type, names As String)
        If Not ds.Tables.Contains(tableName) Then ds.Tables.Add(tableName)
        For Each name In names.Split(","c)
            If Not ds.Tables(tableName).Columns.Contains(name) Then ds.Tables(tableName).Columns.Add(name, type)
        Next
    End Sub

    ''' <summary>The header and subject rows that most generators read.</summary>
    Protected Shared Function HeaderAndSubject() As DataSet
        Dim ds As New DataSet
        AddRow(ds, "tbl_NaglowekJPK_VAT", "KodFormularza", "JPK_VAT", "WariantFormularza", "2", "CelZlozenia", "0",
               "DataWytworzeniaJPK", "2026-12-01T10:00:00", "DataOd", "2026-11-01", "DataDo", "2026-11-30",
               "DomyslnyKodWaluty", "PLN", "KodUrzedu", "1471 ")
        AddRow(ds, "tbl_PodmiotJPK_VAT", "NIP", "5260001246", "PelnaNazwa", "Przykład Sp. z o.o.", "REGON", "012345678",
               "Email", "biuro@przyklad.pl", "KodKraju", "PL", "Wojewodztwo", "mazowieckie", "Powiat", "Warszawa",
               "Gmina", "Warszawa", "Ulica", "Prosta", "NrDomu", "1", "NrLokalu", "", "Miejscowosc", "Warszawa",
               "KodPocztowy", "00-001", "Poczta", "")
        Return ds
    End Function

    ''' <summary>Turns the header's DataOd and DataDo into Date columns, as a caller that reads
    ''' them from a database hands them on.</summary>
    Protected Shared Sub DatedPeriod(ds As DataSet)
        Dim header = ds.Tables("tbl_NaglowekJPK_VAT")
        For Each name In {"DataOd", "DataDo"}
            Dim value = CDate(header.Rows(0)(name))
            header.Columns.Remove(name)
            header.Columns.Add(name, GetType(Date))
            header.Rows(0)(name) = value
        Next
    End Sub

    ''' <summary>Adds a row to the named table, creating the table and, typed by their values,
    ''' the columns it lacks: pairs of column name and value.</summary>
    Protected Shared Function AddRow(ds As DataSet, tableName As String, ParamArray pairs() As Object) As DataRow
        If Not ds.Tables.Contains(tableName) Then ds.Tables.Add(tableName)
        Dim table = ds.Tables(tableName)
        For i = 0 To pairs.Length - 1 Step 2
            If Not table.Columns.Contains(pairs(i)) Then
                table.Columns.Add(pairs(i), If(pairs(i + 1) Is DBNull.Value, GetType(String), pairs(i + 1).GetType()))
            End If
        Next
        Dim row = table.NewRow()
        For i = 0 To pairs.Length - 1 Step 2
            row(pairs(i)) = pairs(i + 1)
        Next
        table.Rows.Add(row)
        Return row
    End Function

    ''' <summary>The sum of the named Decimal columns over all rows, as the files write totals.</summary>
    Protected Shared Function Total(table As DataTable, ParamArray columns() As String) As String
        Dim sum As Decimal = 0
        For Each row As DataRow In table.Rows
            For Each column In columns
                sum += CDec(row(column))
            Next
        Next
        Return sum.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Loads a written file and binds its root namespace to the prefix j of Ns.</summary>
    Protected Function Load(path As String) As XmlDocument
        Assert.True(IO.File.Exists(path), "no file at '" & path & "': " & String.Join(" | ", Failures))
        Dim doc As New XmlDocument
        doc.Load(path)
        Ns = New XmlNamespaceManager(doc.NameTable)
        Ns.AddNamespace("j", doc.DocumentElement.NamespaceURI)
        Return doc
    End Function

    ''' <summary>The text of the first node that the XPath finds, or Nothing.</summary>
    Protected Function Text(doc As XmlDocument, xpath As String) As String
        Return doc.SelectSingleNode(xpath, Ns)?.InnerText
    End Function

    Protected Function Count(doc As XmlDocument, xpath As String) As Integer
        Return doc.SelectNodes(xpath, Ns).Count
    End Function
End Class
