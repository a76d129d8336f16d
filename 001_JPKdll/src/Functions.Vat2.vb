' Builds a JPK_VAT (2) XML document from a DataSet of header, entity, sales and purchase tables,
' saves it to a file and validates it. GenerateJpkXmlVat2 first builds an empty skeleton of
' Naglowek and Podmiot1 nodes, then fills each section in its own Try block, finding the parent
' nodes by XPath. A failing section raises XmlCreationFailed with a Polish message and ends the
' call with an empty string, so the caller gets either a file path or "". Sales and purchase rows
' are numbered and summed into control elements, and the saved file is checked by
' ValidateJpkVAT2Xml before the path is returned.
Imports System.IO
Imports System.Xml

Partial Public Class Functions

	''' <summary>Przetwarzanie danych do XMLa</summary>
	''' <param name="xIn">Glowny dataset przekazywany do polecedni z danymi z bazy</param>
	''' <param name="sTargetFile">Sciezka pliku do zapisu (opcjonalne) lub zwroci plik w TEMP</param>
	''' <param name="bCreateIncorrect">Opcja jesli ustawione true to utworzy nieprawidlowy XML do celow testowych</param>
	''' <returns>Sciezka zapisanego pliku lub pusty tekst w przypadku bledu</returns>
	Public Function GenerateJpkXmlVat2(ByVal xIn As DataSet, Optional ByVal sTargetFile As String = "", Optional ByVal bCreateIncorrect As Boolean = False) As String
		' Assigns the class-level namespace value used for the root's default xmlns attribute
		' below.
		sJpkNameSpace = "http://jpk.mf.gov.pl/wzor/2016/10/26/10261/"
		Dim xo As XmlNode, xd As XmlDocument

		Dim xsf As String
		' In VB a Nothing string also equals "", so both cases fall through to a temp file.
		If sTargetFile <> "" Then	'Wyznaczenie sciezki do zapisu
			xsf = sTargetFile
		Else
			' A new GUID per call gives each generated file in the temp folder a unique name.
			xsf = System.IO.Path.GetTempPath() & Guid.NewGuid.ToString & ".xml"
		End If

		xd = New XmlDocument		'Utworzenie XML z deklaracja
		Dim xDeclaration As XmlDeclaration = xd.CreateXmlDeclaration("1.0", Nothing, Nothing)
		xDeclaration.Encoding = "UTF-8"
		xd.AppendChild(xDeclaration)
		' With PreserveWhitespace off, XmlDocument.Save writes indented output.
		xd.PreserveWhitespace = False

		Dim xo2 As XmlNode, xoe As XmlElement
		Dim xo3 As XmlNode
		'JPK
		xo = xd.CreateNode(XmlNodeType.Element, "JPK", "")
		' The root is created with an empty namespace and xmlns is added as a plain attribute. The
		' DOM nodes therefore stay namespace-free, which lets the unprefixed XPath queries below
		' find them without a namespace manager.
		xoe = DirectCast(xo, XmlElement)
		xoe.SetAttribute("xmlns", sJpkNameSpace)
		xoe.SetAttribute("xmlns:etd", sEtdNameSpace)
		xd.AppendChild(xo)

		'  Naglowek
		xo2 = xd.CreateNode(XmlNodeType.Element, "Naglowek", "")
		xo.AppendChild(xo2)
		'  Podmiot1
		xo2 = xd.CreateNode(XmlNodeType.Element, "Podmiot1", "")
		xo.AppendChild(xo2)

		'  Podmiot1
		xo3 = xo2
		'  Podmiot1 - IdentyfikatorPodmiotu
		xo = xd.CreateNode(XmlNodeType.Element, "IdentyfikatorPodmiotu", "")
		' Only empty placeholders are appended here; they are filled later after being looked up
		' by path.
		xo3.AppendChild(xo)
		'  Podmiot1 - AdresPodmiotu
		xo = xd.CreateNode(XmlNodeType.Element, "AdresPodmiotu", "")
		xo3.AppendChild(xo)

		Try
			'Dane z tabeli tbl_NaglowekJPK_VAT przerabiane na XML
			xo3 = xd.SelectSingleNode("JPK/Naglowek")
			xo = xd.CreateNode(XmlNodeType.Element, "KodFormularza", "")
			xoe = DirectCast(xo, XmlElement)
			xoe.SetAttribute("wersjaSchemy", "1-0")
			xoe.SetAttribute("kodSystemowy", "JPK_VAT (2)")
			' Only row 0 of the header table is read. A missing table, an empty table or a DBNull
			' value (CStr rejects DBNull) throws and ends the call through the Catch.
			xo.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodFormularza"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
			xo.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("WariantFormularza"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "CelZlozenia", "")
			xo.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("CelZlozenia"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")
			' The unquoted T is not a format specifier, so it is copied literally between the date
			' and the 24-hour time.
			xo.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "DataOd", "")
			xo.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataOd"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "DataDo", "")
			xo.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataDo"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "DomyslnyKodWaluty", "")
			xo.InnerText = CStr(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DomyslnyKodWaluty"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "KodUrzedu", "")
			' ToString.Trim is used instead of CStr, so a DBNull office code becomes an empty
			' element rather than an error.
			xo.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodUrzedu").ToString.Trim
			xo3.AppendChild(xo)

		Catch ex As Exception
			RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " & ex.Message)
			Return ""
		End Try

		Try
			'Dane z tabeli tbl_PodmiotJPK_VAT przerabiane na XML
			xo3 = xd.SelectSingleNode("JPK/Podmiot1/IdentyfikatorPodmiotu")
			' The etd prefix and namespace match the xmlns:etd declaration on the root, so the
			' saved file reuses that prefix.
			xo = xd.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace)
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NIP"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "etd", "PelnaNazwa", sEtdNameSpace)
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("PelnaNazwa"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "etd", "REGON", sEtdNameSpace)
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("REGON"))
			xo3.AppendChild(xo)

		Catch ex As Exception
			RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji identyfikatora podmiotu: " & ex.Message)
			Return ""
		End Try

		Try
			'Dane z tabeli tbl_PodmiotJPK_VAT przerabiane na XML
			xo3 = xd.SelectSingleNode("JPK/Podmiot1/AdresPodmiotu")
			xo = xd.CreateNode(XmlNodeType.Element, "KodKraju", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("KodKraju"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "Wojewodztwo", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Wojewodztwo"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "Powiat", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Powiat"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "Gmina", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Gmina"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "Ulica", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Ulica"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "NrDomu", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NrDomu"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "Miejscowosc", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Miejscowosc"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "KodPocztowy", "")
			xo.InnerText = CStr(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("KodPocztowy"))
			xo3.AppendChild(xo)
			xo = xd.CreateNode(XmlNodeType.Element, "Poczta", "")
			' IIf evaluates both branches, and a DBNull or empty Poczta falls back to Miejscowosc.
			' Miejscowosc was already read with CStr above, so a DBNull there has failed earlier.
			xo.InnerText = IIf(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Poczta").ToString = "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Miejscowosc"), xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Poczta")).ToString.Trim
			xo3.AppendChild(xo)

		Catch ex As Exception
			RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji adresu podmiotu: " & ex.Message)
			Return ""
		End Try

		'Zerowanie wieleznacznika zewnetrznego JPK
		xo3 = xd.SelectSingleNode("JPK")

		Dim i As Integer
		Dim ctrl2 As Double

		'Sprzedaz
		Try
			'Petla przez tabele tbl_SprzedazJPK_VAT i dla kazdego rekordu przerabianie go na XML
			i = 0
			' The counter and total are reset per section, so the sales and purchase counts and
			' sums are independent.
			ctrl2 = 0
			For Each dr As DataRow In xIn.Tables("tbl_SprzedazJPK_VAT").Rows
				' i gives the 1-based row number and, after the loop, the row count used in
				' SprzedazCtrl.
				i += 1	'Increment
				xo2 = xd.CreateNode(XmlNodeType.Element, "SprzedazWiersz", "")
				xoe = DirectCast(xo2, XmlElement)
				xoe.SetAttribute("typ", "G")
				xo3.AppendChild(xo2)
				xo = xd.CreateNode(XmlNodeType.Element, "LpSprzedazy", "")
				xo.InnerText = i.ToString
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "NrKontrahenta", "")
				' Optional text fields turn DBNull into an empty element instead of failing the
				' row.
				xo.InnerText = CStr(IIf(IsDBNull(dr("NrKontrahenta")), "", dr("NrKontrahenta")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "NazwaKontrahenta", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("NazwaKontrahenta")), "", dr("NazwaKontrahenta")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "AdresKontrahenta", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("AdresKontrahenta")), "", dr("AdresKontrahenta")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "DowodSprzedazy", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("DowodSprzedazy")), "", dr("DowodSprzedazy")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "DataWystawienia", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("DataWystawienia")), "", dr("DataWystawienia")))
				xo2.AppendChild(xo)
				' And evaluates both sides, but DBNull.ToString returns "", so a null date simply
				' skips the element.
				If Not IsDBNull(dr("DataSprzedazy")) And dr("DataSprzedazy").ToString <> "" Then
					xo = xd.CreateNode(XmlNodeType.Element, "DataSprzedazy", "")
					xo.InnerText = CStr(IIf(IsDBNull(dr("DataSprzedazy")), "", dr("DataSprzedazy")))
					xo2.AppendChild(xo)
				End If
				' Only the K_10 to K_39 columns present in the table are written, in ascending
				' order. A missing column or a DBNull value produces no element.
				For j As Integer = 10 To 39
					If dr.Table.Columns.Contains("K_" & j.ToString) AndAlso Not IsDBNull(dr("K_" & j.ToString)) Then
						xo = xd.CreateNode(XmlNodeType.Element, "K_" + j.ToString, "")
						' The comma-to-dot replacement normalises values printed with a comma
						' decimal separator, e.g. "23,50" becomes "23.50".
						xo.InnerText = dr("K_" & j.ToString).ToString.Replace(",", ".")
						Select Case j
							' The control total adds the listed columns and subtracts K_38 and
							' K_39. For example, K_16=23, K_18=8 and K_38=5 give 26.00.
							Case 16, 18, 20, 24, 26, 28, 30, 33, 35, 36, 37
								' The addition is late-bound on the raw column value. A
								' non-numeric value throws here, and the Catch reports the current
								' row number i.
								ctrl2 += dr("K_" + j.ToString)					'Increment
							Case 38, 39
								ctrl2 -= dr("K_" + j.ToString)					'Decrement
						End Select
						xo2.AppendChild(xo)

						If j = 18 AndAlso dr("K_18") = 0 AndAlso Not IsDBNull(dr("K_17")) AndAlso IsNumeric(dr("K_17")) AndAlso CDbl(dr("K_17")) <> 0 Then
						End If
						If j = 20 AndAlso dr("K_20") = 0 AndAlso Not IsDBNull(dr("K_19")) AndAlso IsNumeric(dr("K_19")) AndAlso CDbl(dr("K_19")) <> 0 Then
						End If
					End If
				Next
			Next
			' SprzedazCtrl is written only when the table has rows, and it is appended after all
			' SprzedazWiersz elements.
			If xIn.Tables("tbl_SprzedazJPK_VAT").Rows.Count <> 0 Then
				'SprzedazCtrl
				xo2 = xd.CreateNode(XmlNodeType.Element, "SprzedazCtrl", "")
				xo = xd.CreateNode(XmlNodeType.Element, "LiczbaWierszySprzedazy", "")
				xo.InnerText = i.ToString
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "PodatekNalezny", "")
				' The format gives at least one integer digit and exactly two rounded decimals,
				' e.g. 26 becomes "26.00" and 0.5 becomes "0.50". The Replace keeps a dot under
				' comma-decimal cultures.
				xo.InnerText = ctrl2.ToString("#############0.00").Replace(",", ".")
				xo2.AppendChild(xo)
				xo3.AppendChild(xo2)
			End If

		Catch ex As Exception
			' Unlike the other sections, this message also carries the stack trace.
			RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " & i.ToString & ": " & ex.Message & ex.StackTrace)
			Return ""
		End Try

		'Zakupy
		Try
			'Petla przez tabele tbl_ZakupJPK_VAT i dla kazdego rekordu przerabianie go na XML
			i = 0
			ctrl2 = 0
			For Each dr As DataRow In xIn.Tables("tbl_ZakupJPK_VAT").Rows
				i += 1	'Increment
				xo2 = xd.CreateNode(XmlNodeType.Element, "ZakupWiersz", "")
				xoe = DirectCast(xo2, XmlElement)
				xoe.SetAttribute("typ", "G")
				xo3.AppendChild(xo2)
				xo = xd.CreateNode(XmlNodeType.Element, "LpZakupu", "")
				xo.InnerText = i.ToString
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "NrDostawcy", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("NrDostawcy")), "", dr("NrDostawcy")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "NazwaDostawcy", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("NazwaDostawcy")), "", dr("NazwaDostawcy")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "AdresDostawcy", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("AdresDostawcy")), "", dr("AdresDostawcy")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "DowodZakupu", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("DowodZakupu")), "", dr("DowodZakupu")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "DataZakupu", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("DataZakupu")), "", dr("DataZakupu")))
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "DataWplywu", "")
				xo.InnerText = CStr(IIf(IsDBNull(dr("DataWplywu")), "", dr("DataWplywu")))
				xo2.AppendChild(xo)

				' Unlike sales, every column K_43 to K_50 is always emitted. A missing column, a
				' DBNull or a non-numeric value is written as "0.0000".
				For j As Integer = 43 To 50
					xo = xd.CreateNode(XmlNodeType.Element, "K_" + j.ToString, "")
					If dr.Table.Columns.Contains("K_" & j.ToString) Then
						If Not IsDBNull(dr("K_" + j.ToString)) AndAlso IsNumeric(dr("K_" + j.ToString)) Then
							xo.InnerText = dr("K_" & j.ToString).ToString.Replace(",", ".")		'Do wartosci dziesietnych uzyc "." a nie ","
							' K_43 and K_45 are written but not summed. For example, K_44=10 and
							' K_46=2.5 give a PodatekNaliczony of "12.50".
							If j = 44 OrElse j = 46 OrElse j = 47 OrElse j = 48 OrElse j = 49 OrElse j = 50 Then ctrl2 += dr("K_" + j.ToString)	'Increment
						Else
							xo.InnerText = "0.0000"
						End If
					Else
						xo.InnerText = "0.0000"
					End If
					xo2.AppendChild(xo)
				Next
			Next
			' ZakupCtrl follows all ZakupWiersz elements and is omitted for an empty purchase
			' table.
			If xIn.Tables("tbl_ZakupJPK_VAT").Rows.Count <> 0 Then
				'ZakupCtrl
				xo2 = xd.CreateNode(XmlNodeType.Element, "ZakupCtrl", "")
				xo = xd.CreateNode(XmlNodeType.Element, "LiczbaWierszyZakupow", "")
				xo.InnerText = i.ToString
				xo2.AppendChild(xo)
				xo = xd.CreateNode(XmlNodeType.Element, "PodatekNaliczony", "")
				xo.InnerText = ctrl2.ToString("#############0.00").Replace(",", ".")
				xo2.AppendChild(xo)
				xo3.AppendChild(xo2)
			End If

		Catch ex As Exception
			RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " & i.ToString & ": " & ex.Message)
			Return ""
		End Try

		Try	'Zapis pliku XML JPK
			' Save encodes the file according to the UTF-8 declaration added at the start and
			' overwrites an existing file at that path.
			xd.Save(xsf)

		Catch ex As Exception
			RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " & ex.Message)
			Return ""
		End Try

		'Walidacja pliku XML JPK
		Dim sVal As String
		' An empty result from ValidateJpkVAT2Xml is treated as valid, and any other text is
		' passed on as the error message.
		sVal = ValidateJpkVAT2Xml(xsf)
		' With bCreateIncorrect set, the path is returned even when validation reported errors. On
		' a validation failure the file stays on disk at xsf, although "" is returned.
		If sVal = "" Or bCreateIncorrect = True Then
			Return xsf
		Else
			RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " & sVal)
			Return ""
		End If

	End Function

End Class
