''' <summary>
''' Builds the DataSets that a caller hands to Functions, reads written files back, and runs
''' each test under the pl-PL culture of the library's callers.
''' </summary>
Public MustInherit Class JpkTestBase
    Protected ReadOnly Jpk As New JPKdll.Functions
    Protected ReadOnly Failures As New List(Of String)

    Protected Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("pl-PL")
        AddHandler Jpk.XmlCreationFailed, Sub(sMsg) Failures.Add(sMsg)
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

    ''' <summary>Loads a written file with its root namespace bound to the prefix j.</summary>
    Protected Shared Function Load(path As String, ByRef ns As XmlNamespaceManager) As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(path)
        ns = New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("j", doc.DocumentElement.NamespaceURI)
        Return doc
    End Function
End Class
