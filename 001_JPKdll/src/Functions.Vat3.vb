' Builds a JPK_VAT XML document from the tables of an input DataSet, saves it to a file and then
' validates the saved file. The root gets empty Naglowek and Podmiot1 elements first, so they stay
' ahead of the sales and purchase rows. Separate Try blocks then find those two elements again
' with SelectSingleNode and fill them from row 0 of the header and entity tables. Sales rows and
' then purchase rows go directly under the root, and each table with rows is followed by a control
' element holding its row count and a running tax sum. If any stage fails, the method raises
' XmlCreationFailed with a message and returns an empty string.
Imports System.Xml
Imports System.Text
Imports System.Security.Cryptography.X509Certificates

Imports System.IO

Partial Public Class Functions

    ''' <summary>
    ''' Funkcja generujaca tresc pliku XML struktury JPK na podstawie tabel DataSetu wejsciowego
    ''' </summary>
    ''' <param name="xIn">Dataset wejsciowy</param>
    ''' <param name="sTargetFile">Plik docelowy, w przypadku pozostawienia pustym zapis do pliku TEMP</param>
    ''' <param name="bCreateIncorrect">Parametr true pozwala na utworzenie pliku XML nawet w przypadku niepowodzenia walidacji</param>
    ''' <returns>Sciezka do utworzonego pliku XML, lub pusta sciezka w przypadku niepowodzenia</returns>
    Function GenerateJpkXmlVat3(ByVal xIn As DataSet, Optional ByVal sTargetFile As String = "", Optional ByVal bCreateIncorrect As Boolean = False) As String
        Dim xDoc As XmlDocument
        Dim xNode As XmlNode
        Dim xElem As XmlElement
        Dim xParent As XmlNode = Nothing
        Dim xNewNode As XmlNode
        Dim sValidationError As String
        Dim sResultFileName As String
        Dim lSprzedazNum As Integer

        Dim lZakupNum As Integer
        Dim c As Integer

        Dim dPozSprzedaz, dPozZakup As Double

        'Plik docelowy
        If sTargetFile <> "" Then
            sResultFileName = sTargetFile
        Else
            ' Without a target file, a new GUID names the file in the user's temp folder, so
            ' separate calls do not collide. This method does not delete the file afterwards.
            sResultFileName = Path.GetTempPath() & Guid.NewGuid.ToString & ".xml"
        End If

        'Tworzenie obiektu dokumentu XML
        xDoc = New XmlDocument

        'Naglowek XML
        Dim xDec As XmlDeclaration = xDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        ' XmlDocument.Save to a path writes in the encoding named by this declaration. With
        ' PreserveWhitespace off, Save writes indented output.
        xDec.Encoding = "UTF-8"
        xDoc.AppendChild(xDec)
        xDoc.PreserveWhitespace = False

        'Tworzenie struktury JPK
        xNode = xDoc.CreateNode(XmlNodeType.Element, "JPK", "")
        xElem = xNode
        xElem.SetAttribute("xmlns", sJpkNameSpace)
        xElem.SetAttribute("xmlns:etd", sEtdNameSpace)
        xDoc.AppendChild(xNode)

        'Tworzenie nagłówka
        xNewNode = xDoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        xNode.AppendChild(xNewNode)

        xNewNode = xDoc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        xNode.AppendChild(xNewNode)

        'Bloki dokumentu
        xNode = xNewNode
        Try
            xNode = xDoc.SelectSingleNode("JPK/Naglowek")

            'Formularz
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            xElem = xNewNode
            xElem.SetAttribute("wersjaSchemy", "1-1")
            xElem.SetAttribute("kodSystemowy", "JPK_VAT (3)")
            ' Every header value comes from row 0 of the header table. A missing table or a table
            ' with no rows throws, and the Catch below turns that into the event and an empty
            ' result.
            xNewNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularza")
            xNode.AppendChild(xNewNode)

            'Wariant formularza
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            xNewNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularza")
            xNode.AppendChild(xNewNode)

            'Rodzaj zlozenia
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
            xNewNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("CelZlozenia")
            xNode.AppendChild(xNewNode)

            'Data wytworzenia dokumentu
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
            ' Only the creation date is converted to DateTime and formatted. The T has no meaning
            ' as a custom format specifier, so it is copied literally between the date and the
            ' time.
            xNewNode.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            xNode.AppendChild(xNewNode)

            'Data Od:
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DataOd", "")
            ' DataOd and DataDo get no formatting, unlike DataWytworzeniaJPK. Each is written as
            ' its default string conversion, so the column must already hold the text the schema
            ' expects.
            xNewNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataOd")
            xNode.AppendChild(xNewNode)

            'Data Do:
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DataDo", "")
            xNewNode.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("DataDo")
            xNode.AppendChild(xNewNode)

            'Nazwa systemu:
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "NazwaSystemu", "")
            ' The system name is a fixed constant and is not read from the DataSet.
            xNewNode.InnerText = "E-JPK"
            xNode.AppendChild(xNewNode)

        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
            Return ""
        End Try

        Try
            xNode = xDoc.SelectSingleNode("JPK/Podmiot1")

            'Identyfikator podmiotu
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "NIP", "")
            xNewNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("NIP")
            xNode.AppendChild(xNewNode)

            'Nazwa
            xNewNode = xDoc.CreateNode(XmlNodeType.Element, "PelnaNazwa", "")
            xNewNode.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("PelnaNazwa")
            xNode.AppendChild(xNewNode)

            If Not IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")) Then
                If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email").ToString.Length > 5 Then
                    xNewNode = xDoc.CreateNode(XmlNodeType.Element, "Email", "")
                    xNewNode.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email"))
                    xNode.AppendChild(xNewNode)
                End If
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
            Return ""
        End Try

        'Zestawienie sprzedazy na podatek
        xNode = xDoc.SelectSingleNode("JPK")
        Try
            lSprzedazNum = 0
            dPozSprzedaz = 0
            ' A missing sales table makes Tables return Nothing, and the Rows access throws inside
            ' this Try.
            For Each xRow As DataRow In xIn.Tables("tbl_SprzedazJPK_VAT").Rows
                ' The counter goes up before the row is built. This makes LpSprzedazy 1-based and
                ' lets the error message name the row that was being built when a failure
                ' happened.
                lSprzedazNum = lSprzedazNum + 1
                xParent = xDoc.CreateNode(XmlNodeType.Element, "SprzedazWiersz", "")
                xNode.AppendChild(xParent)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "LpSprzedazy", "")
                xNewNode.InnerText = lSprzedazNum.ToString
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "NrKontrahenta", "")
                ' A null text column still produces an empty element rather than leaving the
                ' element out.
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("NrKontrahenta")), "", xRow.Item("NrKontrahenta"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "NazwaKontrahenta", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("NazwaKontrahenta")), "", xRow.Item("NazwaKontrahenta"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "AdresKontrahenta", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("AdresKontrahenta")), "", xRow.Item("AdresKontrahenta"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DowodSprzedazy", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("DowodSprzedazy")), "", xRow.Item("DowodSprzedazy"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DataWystawienia", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("DataWystawienia")), "", xRow.Item("DataWystawienia"))
                xParent.AppendChild(xNewNode)

                ' DataSprzedazy is the only sales element that is optional. It is left out when it
                ' is null or its text is empty.
                If Not IsDBNull(xRow.Item("DataSprzedazy")) And (xRow.Item("DataSprzedazy").ToString <> "") Then
                    xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DataSprzedazy", "")
                    xNewNode.InnerText = IIf(IsDBNull(xRow.Item("DataSprzedazy")), "", xRow.Item("DataSprzedazy"))
                    xParent.AppendChild(xNewNode)
                End If


                ' Only K_ columns present in the table and not null are written. Values are copied
                ' as they are, with a comma decimal separator turned into a dot. PodatekNalezny adds K_16, 18,
                ' 20, 24, 26, 28, 30, 33, 35, 36 and 37 and subtracts K_38 and 39. For example,
                ' K_16=230, K_18=80 and K_38=50 give 260.00.
                For c = 10 To 39  'Numery 10 .... 39 alfabetyczne wiec wystarczy brak kolumny (wypelnienia danymi wybranego zakresu)
                    ' Checking for the column before reading it keeps an absent K_ column from
                    ' throwing.
                    If xRow.Table.Columns.Contains("K_" & c.ToString) AndAlso Not IsDBNull(xRow.Item("K_" & c.ToString)) Then
                        xNewNode = xDoc.CreateNode(XmlNodeType.Element, "K_" & c.ToString, "")
                        xNewNode.InnerText = xRow.Item("K_" & c.ToString).ToString.Replace(",", ".")
                        Select Case c
                            Case Is = 16, 18, 20, 24, 26, 28, 30, 33, 35, 36, 37
                                ' The raw column value is added through late-bound conversion to
                                ' Double. A value that cannot convert throws and aborts the whole
                                ' sales section.
                                dPozSprzedaz = dPozSprzedaz + xRow.Item("K_" & c.ToString)
                            Case Is = 38, 39
                                dPozSprzedaz = dPozSprzedaz - xRow.Item("K_" & c.ToString)
                        End Select
                        xParent.AppendChild(xNewNode)
                        If c = 18 Then
                            If xRow.Item("K_18") = 0 AndAlso Not IsDBNull(xRow.Item("K_17")) AndAlso IsNumeric(xRow.Item("K_17")) AndAlso CDbl(xRow.Item("K_17")) <> 0 Then
                            End If
                        End If
                        If c = 20 Then
                            If xRow.Item("K_20") = 0 AndAlso Not IsDBNull(xRow.Item("K_19")) AndAlso IsNumeric(xRow.Item("K_19")) AndAlso CDbl(xRow.Item("K_19")) <> 0 Then
                            End If
                        End If
                    End If
                Next
            Next

            ' SprzedazCtrl is written only when the sales table has at least one row, so an empty
            ' table leaves no control element.
            If xIn.Tables("tbl_SprzedazJPK_VAT").Rows.Count <> 0 Then
                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "SprzedazCtrl", "")
                xParent = xDoc.CreateNode(XmlNodeType.Element, "LiczbaWierszySprzedazy", "")
                xParent.InnerText = lSprzedazNum.ToString
                xNewNode.AppendChild(xParent)

                xParent = xDoc.CreateNode(XmlNodeType.Element, "PodatekNalezny", "")
                ' The format gives two decimals and no group separators, and the Replace covers
                ' cultures that use a comma as the decimal separator. For example, 260 becomes
                ' "260,00" and then "260.00".
                xParent.InnerText = dPozSprzedaz.ToString("#############0.00").Replace(",", ".")
                xNewNode.AppendChild(xParent)

                xNode.AppendChild(xNewNode)
            End If
        Catch ex As Exception
            ' lSprzedazNum is 0 if the table is missing, or otherwise the 1-based row being built
            ' when the failure happened.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & lSprzedazNum.ToString & ": " & ex.Message & ex.StackTrace)
            Return ""
        End Try


        Try
            lZakupNum = 0
            dPozZakup = 0
            ' Purchase rows follow the same pattern as sales rows: a 1-based LpZakupu, and an
            ' empty element wherever a text column is null.
            For Each xRow As DataRow In xIn.Tables("tbl_ZakupJPK_VAT").Rows
                lZakupNum = lZakupNum + 1
                xParent = xDoc.CreateNode(XmlNodeType.Element, "ZakupWiersz", "")
                xNode.AppendChild(xParent)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "LpZakupu", "")
                xNewNode.InnerText = lZakupNum.ToString
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "NrDostawcy", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("NrDostawcy")), "", xRow.Item("NrDostawcy"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "NazwaDostawcy", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("NazwaDostawcy")), "", xRow.Item("NazwaDostawcy"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "AdresDostawcy", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("AdresDostawcy")), "", xRow.Item("AdresDostawcy"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DowodZakupu", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("DowodZakupu")), "", xRow.Item("DowodZakupu"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DataZakupu", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("DataZakupu")), "", xRow.Item("DataZakupu"))
                xParent.AppendChild(xNewNode)

                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "DataWplywu", "")
                xNewNode.InnerText = IIf(IsDBNull(xRow.Item("DataWplywu")), "", xRow.Item("DataWplywu"))
                xParent.AppendChild(xNewNode)


                ' Unlike sales, all eight elements K_43 to K_50 are always written. An absent,
                ' null or non-numeric column is written as "0.0000".
                For c = 43 To 50 'Numery 43 .... 50 alfabetyczne tak jak na wydruku
                    xNewNode = xDoc.CreateNode(XmlNodeType.Element, "K_" & c.ToString, "")
                    If xRow.Table.Columns.Contains("K_" & c.ToString) Then
                        If Not IsDBNull(xRow.Item("K_" & c.ToString)) Then
                            ' IsNumeric guards the addition, so a non-numeric purchase value
                            ' becomes "0.0000" and is not added; it does not abort the section.
                            ' The sum counts K_44 and K_46 to K_50, while K_43 and K_45 are
                            ' written but not added. For example, K_44=23 and K_46=11.5 give a
                            ' PodatekNaliczony of 34.50.
                            If IsNumeric(xRow.Item("K_" & c.ToString)) Then
                                xNewNode.InnerText = xRow.Item("K_" & c.ToString).ToString.Replace(",", ".")

                                Select Case c
                                    Case Is = 44, 46, 47, 48, 49, 50
                                        dPozZakup = dPozZakup + xRow.Item("K_" & c.ToString)
                                End Select
                            Else
                                xNewNode.InnerText = "0.0000"
                            End If

                        Else
                            xNewNode.InnerText = "0.0000"
                        End If
                    Else
                        xNewNode.InnerText = "0.0000"
                    End If
                    xParent.AppendChild(xNewNode)
                Next
            Next

            ' ZakupCtrl is written only when the purchase table has rows. It uses the same
            ' two-decimal, dot-separated format as PodatekNalezny.
            If xIn.Tables("tbl_ZakupJPK_VAT").Rows.Count <> 0 Then
                xNewNode = xDoc.CreateNode(XmlNodeType.Element, "ZakupCtrl", "")
                xParent = xDoc.CreateNode(XmlNodeType.Element, "LiczbaWierszyZakupow", "")
                xParent.InnerText = lZakupNum.ToString
                xNewNode.AppendChild(xParent)

                xParent = xDoc.CreateNode(XmlNodeType.Element, "PodatekNaliczony", "")
                xParent.InnerText = dPozZakup.ToString("#############0.00").Replace(",", ".")
                xNewNode.AppendChild(xParent)

                xNode.AppendChild(xNewNode)
            End If
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & lZakupNum.ToString & ": " & ex.Message)
            Return ""
        End Try


        Try
            ' Save writes the file at the path, and it replaces any existing file with the same
            ' name.
            xDoc.Save(sResultFileName)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
            Return ""
        End Try

        ' Validation reads the saved file. An empty return string counts as success.
        sValidationError = ValidateJpkVAT2Xml(sResultFileName)
        ' With bCreateIncorrect set, the path is returned even when validation fails. Without it,
        ' a failed validation raises the event and returns an empty string, while the file stays
        ' on disk.
        If ((sValidationError = "") Or bCreateIncorrect) Then
            Return sResultFileName
        Else
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sValidationError)
            Return ""
        End If


    End Function

End Class
