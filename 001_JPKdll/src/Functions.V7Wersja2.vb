' Builds a JPK XML document from the tables of a DataSet, saves it to a file and returns that
' file's path only when ValidateJpkVAT2Xml returns an empty string. GenerateJpkXml_V7_wersja_2
' fills the root in a fixed order. Naglowek and Podmiot1 come from the first rows of
' tbl_NaglowekJPK_VAT and tbl_PodmiotJPK_VAT. Deklaracja comes from tbl_DeklaracjaJPK_VAT.
' Ewidencja gets one SprzedazWiersz per row of tbl_SprzedazJPK_VAT and one ZakupWiersz per row of
' tbl_ZakupJPK_VAT, and each of these lists ends with a control element holding its row count and
' a running sum. Most steps sit in their own Try, where a failure raises XmlCreationFailed with a
' message and returns "", so callers must treat an empty result as failure and take the reason
' from the event.
Imports System.Xml
Imports JPKdll.JPKmodels

Partial Public Class Functions

    ''' <summary>
    ''' Returns the path of the saved, validated file, or "" after raising XmlCreationFailed. The
    ''' Podmiot1 branch is chosen from the OSOBA_FIZYCZNA column of tbl_PodmiotJPK_VAT. Header
    ''' values are always read from row 0 of their tables, so extra rows there are ignored. The
    ''' whole document is built in memory, and nothing touches the disk until every section has been
    ''' built, so a failure in any section leaves no file behind.
    ''' </summary>
    Public Function GenerateJpkXml_V7_wersja_2(ByVal xIn As DataSet, ByVal sTargetFile As String, ByVal osobaFizyczna As Boolean) As String

        Dim sXmlFile As String 'ścieżka pliku XML
        Dim sValidationResult As String

        'zdefiniowanie pliku wynikowego
        If sTargetFile = "" Then
            ' VB compares a Nothing string as equal to "", so a Nothing sTargetFile also lands
            ' here. The GUID gives each call its own file name in the temp folder. Nothing in this
            ' method deletes that file later, either after success or after a failed validation.
            sXmlFile = System.IO.Path.GetTempPath() + Guid.NewGuid().ToString() + ".xml"
        Else
            sXmlFile = sTargetFile
        End If

        '0 - utworzenie pliku XML JPK przez co generowane są potrzebne struktury
        Dim xmlDoc As New XmlDocument

        'deklaracja nagłówka pliku
        Dim xmlDec As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", Nothing, Nothing)
        ' XmlDocument.Save writes the file in the encoding named by the declaration, so this
        ' setting decides the actual bytes on disk, not just the header text. The declaration is
        ' appended before the root so that it comes first in the output.
        xmlDec.Encoding = "UTF-8"
        xmlDoc.AppendChild(xmlDec)
        xmlDoc.PreserveWhitespace = False

        'B - Zdefiniowanie struktury dokumentu Part 1
        Dim xmlBase As XmlNode
        ' These variables are reused through the whole method. xmlElement is the parent currently
        ' being filled, xmlBase is the leaf node just created, and xmlChild is a row or section
        ' container whose children are being added. el is an XmlElement view of whichever node
        ' needs attributes at that moment. After each block, check which node each variable points
        ' to before moving code around.
        Dim xmlChild As XmlNode
        Dim xmlElement As XmlNode 'zmienne wieżczasowe
        Dim el As XmlElement

        '1 - Utworzenie węzła JPK i przypisanie wszystkich namespace'ów 
        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "JPK", "")
        ' CreateNode with XmlNodeType.Element returns an XmlElement, so this implicit downcast
        ' succeeds, and SetAttribute on el writes onto the JPK node.
        el = xmlBase

        Dim wariantSzablonu As String 'potrzebny do wyboru odpowiedniego namespace'u
        ' This read sits outside every Try. An empty or missing tbl_NaglowekJPK_VAT, or a DBNull
        ' kodSystemowy, therefore throws straight to the caller instead of raising
        ' XmlCreationFailed. The same value is reused below as the kodSystemowy attribute of
        ' KodFormularza.
        wariantSzablonu = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("kodSystemowy")
        ' Both checks run one after the other. A value containing both "V7M" and "V7K" ends up
        ' with sV7K_NameSpace2, because the second SetAttribute overwrites the first. A value
        ' containing neither leaves JPK with no default namespace attribute at all.
        If wariantSzablonu.Contains("V7M") Then
            el.SetAttribute("xmlns", sV7M_NameSpace2)
        End If
        If wariantSzablonu.Contains("V7K") Then
            el.SetAttribute("xmlns", sV7K_NameSpace2)
        End If

        ' Declares the etd prefix once on the root, so the etd-prefixed nodes made in the
        ' OsobaFizyczna branch are written under this declaration.
        el.SetAttribute("xmlns:etd", sEtdNameSpace4)

        ' The root goes in after the declaration. Every later lookup starts from this node.
        xmlDoc.AppendChild(xmlBase)

        'C - dodanie sekcji: Naglowek; Podmiot; Deklaracja; Ewidencja  
        '1. Naglowek
        'dodanie głównej sekcji
        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
        ' The xmlns attribute set above is only an attribute in the DOM, and every node here is
        ' created with an empty namespace URI. For that reason unprefixed XPath such as "JPK" or
        ' "JPK/Naglowek" still finds these nodes while the document is in memory.
        xmlDoc.SelectSingleNode("JPK").AppendChild(xmlBase)

        '2. Podmiot1 
        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Podmiot1", "")
        ' Podmiot1 is created empty right after Naglowek so that it keeps its place before
        ' Deklaracja and Ewidencja. It is filled later, in the second Try.
        xmlDoc.SelectSingleNode("JPK").AppendChild(xmlBase)
        xmlElement = xmlBase

        'wypełnianie części nagłówkowej

        Try

            ' Selects the Naglowek under the root. It is different from the Naglowek that is later
            ' created inside Deklaracja.
            xmlElement = xmlDoc.SelectSingleNode("JPK/Naglowek")
            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "KodFormularza", "")
            el = xmlBase

            ' The attribute values are late-bound conversions of row 0 columns. A DBNull in
            ' wersjaSchemy, KodFormularza or the fields that follow throws, and the catch below
            ' turns that into the header error message.
            el.SetAttribute("wersjaSchemy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("wersjaSchemy"))
            el.SetAttribute("kodSystemowy", wariantSzablonu)
            xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodFormularza")
            xmlElement.AppendChild(xmlBase)

            'wypełnienie WariantFormualza 
            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "WariantFormularza", "")
            ' The text is taken from the column as it is. Each AppendChild adds after the previous
            ' one, so these statements fix the element order inside Naglowek.
            xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("WariantFormularza")  'wariant formularza

            xmlElement.AppendChild(xmlBase)


            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DataWytworzeniaJPK", "")  'wypełnienie daty
            ' The custom format writes date and time joined by a literal T, with seconds and no
            ' fraction or offset. The colons come from the time separator of the current culture.
            ' The column may hold a DateTime or any text that Convert.ToDateTime can parse in that
            ' culture, and anything else throws into the catch below.
            xmlBase.InnerText = Convert.ToDateTime(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("DataWytworzeniaJPK")).ToString("yyyy-MM-ddTHH:mm:ss")
            xmlElement.AppendChild(xmlBase)

            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "NazwaSystemu", "")  'wypełnienie 
            ' NazwaSystemu is a fixed string and is not taken from the DataSet.
            xmlBase.InnerText = "e-JPK"
            xmlElement.AppendChild(xmlBase)


            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "CelZlozenia", "")  'wypełnienie celu złożenia pliku formualarza
            xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("CelZlozenia")

            el = xmlBase
            ' el now points at the CelZlozenia node, so the poz attribute lands on it and not on
            ' an earlier element. The value "P_7" is fixed in code.
            el.SetAttribute("poz", "P_7") 'sekcja z nadaną referencją
            xmlElement.AppendChild(xmlBase)


            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "KodUrzedu", "")  'wypełnienie kodu Urzędu
            ' KodUrzedu, Rok and Miesiac are copied as text from row 0 with no range or format
            ' check. Validation after the save is the only place a bad value would be caught.
            xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("KodUrzedu")
            xmlElement.AppendChild(xmlBase)


            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Rok", "")  'wypełnienie roku
            xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("Rok")
            xmlElement.AppendChild(xmlBase)

            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Miesiac", "")  'wypełnienie miesziąca
            xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0)("Miesiac")
            xmlElement.AppendChild(xmlBase)

        Catch ex As Exception
            ' Any missing column, missing row or DBNull among the header fields above ends here.
            ' The half-built document is dropped, nothing is saved, and the caller gets "".
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji nagłówka dokumentu JPK: " + ex.Message)
            Return ""
        End Try


        'wypełnianie części podmiotowej

        Try
            ' The ?. handles Nothing, and a DBNull turns into "". Only the exact text "True",
            ' which is what a Boolean True gives, selects the OsobaFizyczna branch. False, DBNull
            ' and any other text all produce OsobaNiefizyczna.
            If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("OSOBA_FIZYCZNA")?.ToString <> "True" Then

                xmlElement = xmlDoc.SelectSingleNode("JPK/Podmiot1")
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "OsobaNiefizyczna", "")

                el = xmlElement
                ' el is pointed at Podmiot1 itself, so rola="Podatnik" is set on Podmiot1 and not
                ' on the new child. The other branch does the same.
                el.SetAttribute("rola", "Podatnik")
                xmlElement.AppendChild(xmlBase)

                ' Selects the child just appended, so the fields below go inside OsobaNiefizyczna.
                xmlElement = xmlDoc.SelectSingleNode("JPK/Podmiot1/OsobaNiefizyczna")

                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "NIP", "")  'nip
                ' In this branch NIP and PelnaNazwa are plain elements with no etd prefix, unlike
                ' the same data in the OsobaFizyczna branch.
                xmlBase.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NIP")
                xmlElement.AppendChild(xmlBase)

                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "PelnaNazwa", "")  'nazwa pełna
                xmlBase.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("PelnaNazwa")
                xmlElement.AppendChild(xmlBase)

                If Not IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")) Then
                    ' An Email is written only when it is not DBNull and is longer than five
                    ' characters. A five-character value is therefore left out. The IIf on the
                    ' next line always takes its second branch, because the outer If has already
                    ' ruled out DBNull.
                    If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email").ToString.Length > 5 Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Email", "") 'opcjonalny adres email
                        xmlBase.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Email")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Email"))
                        xmlElement.AppendChild(xmlBase)
                    End If
                End If

                ' Telefon is written whenever the column is not DBNull, with no length check. An
                ' empty string in the column therefore produces an empty Telefon element.
                If Not IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")) Then
                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Telefon", "") 'opcjonalny telefon
                    xmlBase.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Telefon")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Telefon"))
                    xmlElement.AppendChild(xmlBase)
                End If

            Else

                xmlElement = xmlDoc.SelectSingleNode("JPK/Podmiot1")
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "OsobaFizyczna", "")

                el = xmlElement
                el.SetAttribute("rola", "Podatnik")
                xmlElement.AppendChild(xmlBase)

                ' The fields below go inside OsobaFizyczna.
                xmlElement = xmlDoc.SelectSingleNode("JPK/Podmiot1/OsobaFizyczna")

                ' This overload of CreateNode gives the node the etd prefix and the sEtdNameSpace4
                ' namespace. That matches the xmlns:etd declaration on JPK, so the element is
                ' written as etd:NIP.
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "NIP", sEtdNameSpace4)  'nip
                xmlBase.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NIP")
                xmlElement.AppendChild(xmlBase)

                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "ImiePierwsze", sEtdNameSpace4)  'imie 
                xmlBase.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("IMIE")
                xmlElement.AppendChild(xmlBase)

                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "Nazwisko", sEtdNameSpace4)  'nazwisko
                xmlBase.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("NAZWISKO")
                xmlElement.AppendChild(xmlBase)

                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "etd", "DataUrodzenia", sEtdNameSpace4)  'data urodzenia
                ' DATAURODZENIA is written in whatever text form the column gives, with no date
                ' formatting, unlike DataWytworzeniaJPK in the header.
                xmlBase.InnerText = xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("DATAURODZENIA")
                xmlElement.AppendChild(xmlBase)

                ' Email and Telefon follow the same rules as in the other branch. They are created
                ' without the etd prefix, so they are plain elements among the etd siblings.
                If Not IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email")) Then
                    If xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Email").ToString.Length > 5 Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Email", "") 'opcjonalny adres email
                        xmlBase.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Email")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Email"))
                        xmlElement.AppendChild(xmlBase)
                    End If
                End If

                If Not IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0).Item("Telefon")) Then
                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Telefon", "") 'opcjonalny telefon
                    xmlBase.InnerText = IIf(IsDBNull(xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Telefon")), "", xIn.Tables("tbl_PodmiotJPK_VAT").Rows(0)("Telefon"))
                    xmlElement.AppendChild(xmlBase)
                End If

            End If
        Catch ex As Exception
            ' Any failure while reading tbl_PodmiotJPK_VAT ends the method here with "". A missing
            ' column counts, such as IMIE in this branch or OSOBA_FIZYCZNA itself.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji Podmiotu: " + ex.Message)
            Return ""
        End Try


        'wypełnianie sekcji Deklaracja

        xmlElement = xmlDoc.SelectSingleNode("JPK")

        ' iLiczbaSprzedawcow is shared. It first counts Deklaracja rows for error messages, and is
        ' then reset to count the sales rows, which feed LpSprzedazy and LiczbaWierszySprzedazy.
        ' dSprzedazSuma is only used by the sales section.
        Dim iLiczbaSprzedawcow As Integer = 0
        Dim dSprzedazSuma As Double = 0

        Try

            ' The counter goes up before any work on the row, so an error message reports the
            ' 1-based position of the row that failed. An empty tbl_DeklaracjaJPK_VAT skips this
            ' block, and the document then has no Deklaracja.
            For Each vtSprzedaz As DataRow In xIn.Tables("tbl_DeklaracjaJPK_VAT").Rows
                iLiczbaSprzedawcow += 1

                'utworzenie głównej sekcji
                xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "Deklaracja", "")
                ' At this point xmlElement is JPK, so Deklaracja follows Podmiot1 in the output.
                xmlElement.AppendChild(xmlChild)

                xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "Naglowek", "")
                ' SelectSingleNode returns the first Deklaracja child of xmlElement, and the
                ' declaration's own Naglowek is placed there.
                xmlElement.SelectSingleNode("Deklaracja").AppendChild(xmlChild) 'generowanie nagłówka deklaracji

                ' The optional fields below are appended to the declaration's Naglowek, found by
                ' its full path.
                xmlElement = xmlDoc.SelectSingleNode("JPK/Deklaracja/Naglowek")

                'pole opcjonalne
                If Not String.IsNullOrEmpty(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularzaDekl").ToString) Then

                    ' The whole KodFormularzaDekl element, attributes included, is skipped when
                    ' the column is DBNull or empty, because DBNull turns into "". When it is
                    ' present, the v7_ columns below must hold values, since a DBNull passed to
                    ' SetAttribute throws and aborts the section.
                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "KodFormularzaDekl", "")
                    xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("KodFormularzaDekl")
                    el = xmlBase
                    ' The four attributes are written in this order, from the v7_wersjaSchemy,
                    ' v7_kodSystemowy, v7_RodzajZobowiazania and v7_kodPodatku columns of header
                    ' row 0. They are not taken from the declaration row.
                    el.SetAttribute("wersjaSchemy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_wersjaSchemy"))

                    el.SetAttribute("kodSystemowy", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_kodSystemowy"))
                    el.SetAttribute("rodzajZobowiazania", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_RodzajZobowiazania"))
                    el.SetAttribute("kodPodatku", xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("v7_kodPodatku"))
                    xmlElement.AppendChild(xmlBase)
                End If

                xmlElement = xmlDoc.SelectSingleNode("JPK/Deklaracja/Naglowek")

                'pole opcjonalne
                If Not String.IsNullOrEmpty(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularzaDekl").ToString) Then
                    ' Same rule as KodFormularzaDekl: the element appears only when header row 0
                    ' has a non-empty value.
                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "WariantFormularzaDekl", "")
                    xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("WariantFormularzaDekl")
                    xmlElement.AppendChild(xmlBase)
                End If

                'kwartał

                If Not String.IsNullOrEmpty(xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Kwartal").ToString) Then
                    ' Kwartal also comes from header row 0 and is skipped when empty. It follows
                    ' WariantFormularzaDekl inside the same Naglowek.
                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Kwartal", "")
                    xmlBase.InnerText = xIn.Tables("tbl_NaglowekJPK_VAT").Rows(0).Item("Kwartal")
                    xmlElement.AppendChild(xmlBase)
                End If


                'generowanie sekcji danych                
                xmlElement = xmlDoc.SelectSingleNode("JPK")
                ' PozycjeSzczegolowe is appended to the first Deklaracja, after its Naglowek. From
                ' here on, xmlChild holds this container, and every P_ field below is appended to
                ' it.
                xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "PozycjeSzczegolowe", "")
                xmlElement.SelectSingleNode("Deklaracja").AppendChild(xmlChild) 'generowanie formularza 

                Dim POLE As String

                'Sekcja podstawowa pól
                POLE = "P_10"
                ' Each field creates its node first and appends it only when its value qualifies.
                ' A node that is never appended is not part of the document, so that field is
                ' simply missing from the output. The order of the blocks below is the order of
                ' the elements inside PozycjeSzczegolowe.
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                ' Every amount field in this block follows the same rule. The text "NULL" or an
                ' empty value leaves the element out, and DBNull also gives "". Anything else is
                ' parsed in the current culture and rounded to a whole number, halves up, so
                ' 1234.5 gives 1235 and 1234.49 gives 1234. Text that is not a number
                ' throws and aborts the Deklaracja section.
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    ' Negative amounts round the same way, away from zero, so -7.5 gives -8.
                    ' Because the rounding is to zero decimals, the text has no decimal part left
                    ' when it reaches the Replace.
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_11"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    ' Same as P_10. A column missing from tbl_DeklaracjaJPK_VAT throws when it is
                    ' indexed, which aborts the section with the message below.
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_12"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_13"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_14"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_15"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_16"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_17"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_18"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_19"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_20"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_21"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                    xmlBase.InnerText = "0"
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_22"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_23"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_24"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_25"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_26"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_27"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_28"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_29"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_30"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_31"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                    xmlBase.InnerText = "0"
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_32"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_33"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_34"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_35"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_36"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_37"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_38"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_39"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_40"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_41"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                'Sekcja dodatkowa pól

                POLE = "P_42"
                ' The second group of amount fields, P_42 to P_54, follows the same omit-or-round
                ' rule as P_10.
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_43"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_44"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_45"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_46"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_47"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_48"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_49"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_50"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_51"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_52"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_53"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_54"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                ' Flag fields such as P_540 use a different rule. Only the exact text "1,0000" or
                ' "1.0000" produces the element, and its text is "1". Any other value is left out,
                ' including "1", "True", "1.00", DBNull and "0,0000". Elements made this way never
                ' carry any other text.
                POLE = "P_540"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                End If

                ' Same flag rule. The empty Else branches here and below add nothing to the
                ' document.
                POLE = "P_55"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else

                End If

                POLE = "P_56"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else
                End If

                ' Same flag rule for P_560, which comes after P_56 and before P_57 in the output.
                POLE = "P_560"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_57"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else
                End If
                POLE = "P_58"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else
                End If
                POLE = "P_59"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else
                End If

                ' P_60 goes back to the rounded whole-number rule used for P_10.
                POLE = "P_60"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                ' P_61 is not parsed or rounded. Its column text is written exactly as it is, and
                ' only the three exact texts "NULL", "0.00" and "" leave it out.
                POLE = "P_61"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "0.00" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = vtSprzedaz(POLE).ToString
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_62"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_63"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else

                End If
                POLE = "P_64"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else
                End If
                POLE = "P_65"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else
                End If
                POLE = "P_66"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else
                End If

                ' Same flag rule for P_660, placed between P_66 and P_67.
                POLE = "P_660"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                End If

                POLE = "P_67"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "1,0000" Or vtSprzedaz(POLE).ToString = "1.0000" Then
                    xmlBase.InnerText = "1"
                    xmlChild.AppendChild(xmlBase)
                Else

                End If
                POLE = "P_68"
                ' P_68 and P_69 use the rounded whole-number rule.
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If
                POLE = "P_69"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                Else
                    xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz(POLE).ToString), 0, MidpointRounding.AwayFromZero).ToString.Replace(",", ".")
                    xmlChild.AppendChild(xmlBase)
                End If

                ' P_ORDZU is free text, copied as it is and appended only when it is neither
                ' "NULL" nor empty.
                POLE = "P_ORDZU"
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, POLE, "")
                If vtSprzedaz(POLE).ToString = "NULL" Or vtSprzedaz(POLE).ToString = "" Then
                    xmlBase.InnerText = ""
                Else
                    xmlBase.InnerText = vtSprzedaz(POLE).ToString
                    xmlChild.AppendChild(xmlBase)
                End If

                ' Pouczenia is always "1". It is appended directly to the first Deklaracja, after
                ' PozycjeSzczegolowe, whatever the row held.
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "Pouczenia", "")
                ' After this line xmlElement points at JPK/Deklaracja and no longer at JPK. The
                ' Ewidencja code below re-selects JPK before it appends anything.
                xmlElement = xmlDoc.SelectSingleNode("JPK/Deklaracja")
                xmlBase.InnerText = "1"
                xmlElement.AppendChild(xmlBase)

            Next vtSprzedaz 'obsługa każdego sprzedawcy

        Catch ex As Exception
            ' The position in the message is the 1-based Deklaracja row count. The stack trace is
            ' added to the message itself.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " + iLiczbaSprzedawcow.ToString + ": " + ex.Message + ex.StackTrace)
            Return ""
        End Try

        'pisanie sekcji Ewidencja -
        xmlElement = xmlDoc.SelectSingleNode("JPK")
        ' Ewidencja is appended to JPK after Deklaracja, which makes it the last section. Both the
        ' sales and the purchase lists go inside it.
        xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "Ewidencja", "")
        xmlElement.AppendChild(xmlChild)

        xmlElement = xmlDoc.SelectSingleNode("JPK/Ewidencja")

        Try
            ' xmlElement stays on Ewidencja through both the sales and the purchase loops. Every
            ' SprzedazWiersz, SprzedazCtrl, ZakupWiersz and ZakupCtrl is appended here, in the
            ' order the code runs.
            xmlElement = xmlDoc.SelectSingleNode("JPK/Ewidencja")

            Try
                ' The counter is reset here because the Deklaracja loop already used it. Without
                ' the reset, LpSprzedazy would continue from the number of declaration rows.
                iLiczbaSprzedawcow = 0
                dSprzedazSuma = 0
                ' Rows are written in the table's current order, and LpSprzedazy numbers them 1,
                ' 2, 3 in that order. Sorting the data must therefore happen before this call.
                For Each vtSprzedaz As DataRow In xIn.Tables("tbl_SprzedazJPK_VAT").Rows
                    iLiczbaSprzedawcow += 1

                    xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "SprzedazWiersz", "")
                    xmlElement.AppendChild(xmlChild)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "LpSprzedazy", "")
                    ' LpSprzedazy is the loop counter, not a value from the data. After the loop
                    ' it also equals the number of rows, which is what LiczbaWierszySprzedazy
                    ' reports.
                    xmlBase.InnerText = iLiczbaSprzedawcow.ToString
                    xmlChild.AppendChild(xmlBase)

                    ' Optional text columns follow this pattern. The element is written only when
                    ' the value is neither DBNull nor empty, and its text is the column's value as
                    ' it is.
                    If Not IsDBNull(vtSprzedaz("KodKrajuNadaniaTIN")) And vtSprzedaz("KodKrajuNadaniaTIN").ToString <> "" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "KodKrajuNadaniaTIN", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("KodKrajuNadaniaTIN")), "", vtSprzedaz("KodKrajuNadaniaTIN"))
                        xmlChild.AppendChild(xmlBase)
                    End If

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "NrKontrahenta", "")
                    ' The NrKontrahenta, NazwaKontrahenta, DowodSprzedazy and DataWystawienia
                    ' elements are always written. A DBNull gives an empty element, and the row is
                    ' not dropped.
                    xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("NrKontrahenta")), "", vtSprzedaz("NrKontrahenta"))
                    xmlChild.AppendChild(xmlBase)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "NazwaKontrahenta", "")
                    xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("NazwaKontrahenta")), "", vtSprzedaz("NazwaKontrahenta"))
                    xmlChild.AppendChild(xmlBase)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DowodSprzedazy", "")
                    xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("DowodSprzedazy")), "", vtSprzedaz("DowodSprzedazy"))
                    xmlChild.AppendChild(xmlBase)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DataWystawienia", "")
                    ' DataWystawienia, and DataSprzedazy below, are written as the column's text
                    ' form with no date formatting applied.
                    xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("DataWystawienia")), "", vtSprzedaz("DataWystawienia"))
                    xmlChild.AppendChild(xmlBase)

                    If Not IsDBNull(vtSprzedaz("DataSprzedazy")) And vtSprzedaz("DataSprzedazy").ToString <> "" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DataSprzedazy", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("DataSprzedazy")), "", vtSprzedaz("DataSprzedazy"))
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("TypDokumentu")) And vtSprzedaz("TypDokumentu").ToString <> "" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "TypDokumentu", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("TypDokumentu")), "", vtSprzedaz("TypDokumentu"))
                        xmlChild.AppendChild(xmlBase)
                    End If

                    'GTU'y

                    If Not IsDBNull(vtSprzedaz("GTU_01")) And vtSprzedaz("GTU_01").ToString = "True" Then
                        ' Flag columns produce an element with text "1" only when their text is
                        ' exactly "True", which is what a Boolean True gives. False, DBNull and
                        ' anything else leave the element out. The GTU_01 to GTU_13 elements are
                        ' written in number order.
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_01", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_01")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_02")) And vtSprzedaz("GTU_02").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_02", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_02")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_03")) And vtSprzedaz("GTU_03").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_03", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_03")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_04")) And vtSprzedaz("GTU_04").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_04", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_04")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("GTU_05")) And vtSprzedaz("GTU_05").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_05", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_05")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_06")) And vtSprzedaz("GTU_06").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_06", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_06")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_07")) And vtSprzedaz("GTU_07").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_07", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_07")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_08")) And vtSprzedaz("GTU_08").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_08", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_08")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_09")) And vtSprzedaz("GTU_09").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_09", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_09")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_10")) And vtSprzedaz("GTU_10").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_10", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_10")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_11")) And vtSprzedaz("GTU_11").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_11", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_11")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_12")) And vtSprzedaz("GTU_12").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_12", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_12")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("GTU_13")) And vtSprzedaz("GTU_13").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "GTU_13", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("GTU_13")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    'pozostałe pola

                    If Not IsDBNull(vtSprzedaz("WSTO_EE")) And vtSprzedaz("WSTO_EE").ToString = "True" Then
                        ' The remaining flag columns, from WSTO_EE to B_MPV_PROWIZJA, use the same
                        ' "True" to "1" rule and are written in this fixed order after the GTU
                        ' flags.
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "WSTO_EE", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("WSTO_EE")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("IED")) And vtSprzedaz("IED").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "IED", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("IED")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("TP")) And vtSprzedaz("TP").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "TP", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("TP")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("TT_WNT")) And vtSprzedaz("TT_WNT").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "TT_WNT", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("TT_WNT")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("TT_D")) And vtSprzedaz("TT_D").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "TT_D", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("TT_D")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("MR_T")) And vtSprzedaz("MR_T").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "MR_T", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("MR_T")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("MR_UZ")) And vtSprzedaz("MR_UZ").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "MR_UZ", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("MR_UZ")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("I_42")) And vtSprzedaz("I_42").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "I_42", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("I_42")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("I_63")) And vtSprzedaz("I_63").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "I_63", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("I_63")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("B_SPV")) And vtSprzedaz("B_SPV").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "B_SPV", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("B_SPV")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("B_SPV_DOSTAWA")) And vtSprzedaz("B_SPV_DOSTAWA").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "B_SPV_DOSTAWA", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("B_SPV_DOSTAWA")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If
                    If Not IsDBNull(vtSprzedaz("B_MPV_PROWIZJA")) And vtSprzedaz("B_MPV_PROWIZJA").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "B_MPV_PROWIZJA", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("B_MPV_PROWIZJA")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    If Not IsDBNull(vtSprzedaz("KorektaPodstawyOpodt")) And vtSprzedaz("KorektaPodstawyOpodt").ToString = "True" Then
                        ' TerminPlatnosci and DataZaplaty are only looked at inside this block.
                        ' They are written only when KorektaPodstawyOpodt is "True", and each one
                        ' also needs its own value to be non-empty.
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "KorektaPodstawyOpodt", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("KorektaPodstawyOpodt")), "", "1")
                        xmlChild.AppendChild(xmlBase)

                        If Not IsDBNull(vtSprzedaz("TerminPlatnosci")) And vtSprzedaz("TerminPlatnosci").ToString <> "" Then
                            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "TerminPlatnosci", "")
                            xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("TerminPlatnosci")), "", vtSprzedaz("TerminPlatnosci"))
                            xmlChild.AppendChild(xmlBase)
                        End If

                        If Not IsDBNull(vtSprzedaz("DataZaplaty")) And vtSprzedaz("DataZaplaty").ToString <> "" Then
                            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DataZaplaty", "")
                            xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("DataZaplaty")), "", vtSprzedaz("DataZaplaty"))
                            xmlChild.AppendChild(xmlBase)
                        End If

                    End If

                    'Kwoty
                    Dim iColumnIndex As Integer   'reprezentuje numer kolumny
                    ' Only the K_ numbers from 10 to 36 are tried, in ascending order. A number
                    ' with no matching column in tbl_SprzedazJPK_VAT is skipped without error, so
                    ' the available columns decide which amounts appear.
                    For iColumnIndex = 10 To 36
                        If vtSprzedaz.Table.Columns.Contains("K_" + iColumnIndex.ToString) Then

                            ' The ?. handles Nothing, and a DBNull TypDokumentu turns into "", so
                            ' only the exact text "FP" skips creating a K_ element for this row.
                            ' Rows marked FP also add nothing to dSprzedazSuma.
                            If vtSprzedaz("TypDokumentu")?.ToString <> "FP" Then
                                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "K_" + iColumnIndex.ToString, "")
                                ' Math.Round on a Decimal uses banker's rounding, so 10.125
                                ' becomes 10.12 and 10.135 becomes 10.14. It never adds digits, so
                                ' 10.5 stays "10.5" and 100 stays "100". A DBNull gives "", which
                                ' Convert.ToDecimal rejects, and that aborts the section with this
                                ' row's position.
                                xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtSprzedaz("K_" + iColumnIndex.ToString).ToString), 2).ToString.Replace(",", ".")

                                Select Case iColumnIndex
                                    Case 16, 18, 20, 24, 26, 28, 30, 32, 33, 34
                                        ' The sum adds the raw column value, not the rounded text,
                                        ' so 10.125 shows as 10.12 but adds 10.125. For example,
                                        ' K_16 = 23, K_20 = 8 and K_36 = 5 give 23 + 8 - 5 = 26.
                                        dSprzedazSuma += vtSprzedaz("K_" + iColumnIndex.ToString)
                                    Case 35, 36
                                        dSprzedazSuma -= vtSprzedaz("K_" + iColumnIndex.ToString)
                                End Select
                            End If

                            ' The K_ element is appended after the flags and the optional fields,
                            ' which puts the amounts after them in each SprzedazWiersz.
                            xmlChild.AppendChild(xmlBase)
                        End If
                    Next

                    'sekcja vat Marża

                    If Not IsDBNull(vtSprzedaz("SprzedazVAT_Marza")) And vtSprzedaz("SprzedazVAT_Marza").ToString <> "" Then
                        ' SprzedazVAT_Marza is written as the column's text with commas replaced
                        ' by dots, and it is not rounded. It comes after all the K_ elements.
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "SprzedazVAT_Marza", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtSprzedaz("SprzedazVAT_Marza")), "", vtSprzedaz("SprzedazVAT_Marza")?.ToString.Replace(",", "."))
                        xmlChild.AppendChild(xmlBase)
                    End If
                Next

                'kontrolne podsumowanie
                'Ewidencji- dla każdego sprzedawcy
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "SprzedazCtrl", "")

                ' This element follows the last SprzedazWiersz. With an empty sales table the
                ' count is "0" and the sum is "0.00", and SprzedazCtrl is still written.
                xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "LiczbaWierszySprzedazy", "")
                xmlChild.InnerText = iLiczbaSprzedawcow.ToString
                xmlBase.AppendChild(xmlChild)

                xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "PodatekNalezny", "")
                ' The pattern always gives at least one integer digit and exactly two decimals,
                ' with no group separators. The culture's decimal comma becomes a dot. So 26 gives
                ' "26.00", 1234.5 gives "1234.50" and -3.2 gives "-3.20".
                xmlChild.InnerText = dSprzedazSuma.ToString("#############0.00").Replace(",", ".")
                xmlBase.AppendChild(xmlChild)

                ' SprzedazCtrl is appended before any ZakupWiersz is created, which places it
                ' between the sales rows and the purchase rows inside Ewidencja.
                xmlElement.AppendChild(xmlBase)

            Catch ex As Exception
                ' Any failure in a sales row ends the method here. The message gives the 1-based
                ' position of the failing row.
                RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji sprzedaży pozycja " + iLiczbaSprzedawcow.ToString + ": " + ex.Message + ex.StackTrace)
                Return ""
            End Try

            'generowanie sekcji zakupów

            Dim iLiczbaZakupow As Integer = 0
            Dim dZakupSuma As Double = 0

            Try

                ' Purchase rows are numbered in the table's current order, starting again at 1 in
                ' LpZakupu. They are appended to Ewidencja after SprzedazCtrl.
                For Each vtZakup As DataRow In xIn.Tables("tbl_ZakupJPK_VAT").Rows

                    iLiczbaZakupow += 1
                    xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "ZakupWiersz", "")
                    xmlElement.AppendChild(xmlChild)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "LpZakupu", "")
                    xmlBase.InnerText = iLiczbaZakupow.ToString
                    xmlChild.AppendChild(xmlBase)

                    If Not IsDBNull(vtZakup("KodKrajuNadaniaTIN")) And vtZakup("KodKrajuNadaniaTIN").ToString <> "" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "KodKrajuNadaniaTIN", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtZakup("KodKrajuNadaniaTIN")), "", vtZakup("KodKrajuNadaniaTIN"))
                        xmlChild.AppendChild(xmlBase)
                    End If

                    ' As in the sales rows, NrDostawcy, NazwaDostawcy, DowodZakupu, DataZakupu and
                    ' DataWplywu are always written, and each is empty when its value is DBNull.
                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "NrDostawcy", "")
                    xmlBase.InnerText = IIf(IsDBNull(vtZakup("NrDostawcy")), "", vtZakup("NrDostawcy"))
                    xmlChild.AppendChild(xmlBase)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "NazwaDostawcy", "")
                    xmlBase.InnerText = IIf(IsDBNull(vtZakup("NazwaDostawcy")), "", vtZakup("NazwaDostawcy"))
                    xmlChild.AppendChild(xmlBase)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DowodZakupu", "")
                    xmlBase.InnerText = IIf(IsDBNull(vtZakup("DowodZakupu")), "", vtZakup("DowodZakupu"))
                    xmlChild.AppendChild(xmlBase)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DataZakupu", "")
                    xmlBase.InnerText = IIf(IsDBNull(vtZakup("DataZakupu")), "", vtZakup("DataZakupu"))
                    xmlChild.AppendChild(xmlBase)

                    xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DataWplywu", "")
                    xmlBase.InnerText = IIf(IsDBNull(vtZakup("DataWplywu")), "", vtZakup("DataWplywu"))
                    xmlChild.AppendChild(xmlBase)

                    ' DokumentZakupu is optional and uses the same pattern: it is written only
                    ' when the value is neither DBNull nor empty.
                    If Not IsDBNull(vtZakup("DokumentZakupu")) And vtZakup("DokumentZakupu").ToString <> "" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "DokumentZakupu", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtZakup("DokumentZakupu")), "", vtZakup("DokumentZakupu"))
                        xmlChild.AppendChild(xmlBase)
                    End If

                    ' IMP follows the flag rule: the element, with text "1", appears only for the
                    ' text "True".
                    If Not IsDBNull(vtZakup("IMP")) And vtZakup("IMP").ToString = "True" Then
                        xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "IMP", "")
                        xmlBase.InnerText = IIf(IsDBNull(vtZakup("IMP")), "", "1")
                        xmlChild.AppendChild(xmlBase)
                    End If

                    Dim iColumnIndx As Integer
                    ' Only the K_ numbers from 40 to 48 that exist as columns are written, in
                    ' ascending order. Unlike the sales loop, there is no document type check
                    ' here, so every purchase row gets its K_ elements.
                    For iColumnIndx = 40 To 48
                        If vtZakup.Table.Columns.Contains("K_" + iColumnIndx.ToString) Then
                            xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "K_" + iColumnIndx.ToString, "")
                            ' Banker's rounding to two decimals, and commas replaced by dots,
                            ' exactly as for the sales amounts. A DBNull or non-numeric value
                            ' aborts the purchase section with this row's position.
                            xmlBase.InnerText = Math.Round(Convert.ToDecimal(vtZakup("K_" + iColumnIndx.ToString).ToString), 2).ToString.Replace(",", ".")

                            Select Case iColumnIndx
                                Case 41, 43, 44, 45, 46, 47
                                    ' The raw values of K_41, K_43, K_44, K_45, K_46 and K_47 feed
                                    ' PodatekNaliczony, and K_40, K_42 and K_48 are written but
                                    ' not counted. For example, K_41 = 23, K_43 = 4.6 and K_46 =
                                    ' -2 give 25.6, which becomes "25.60" below.
                                    dZakupSuma += vtZakup("K_" + iColumnIndx.ToString)
                                Case Else

                            End Select

                            xmlChild.AppendChild(xmlBase)
                        End If
                    Next
                Next

                'kontrolne podsumowanie zakupów
                xmlBase = xmlDoc.CreateNode(XmlNodeType.Element, "ZakupCtrl", "")

                ' The count comes from the loop counter, so it always matches the number of
                ' ZakupWiersz elements written above.
                xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "LiczbaWierszyZakupow", "")
                xmlChild.InnerText = iLiczbaZakupow.ToString
                xmlBase.AppendChild(xmlChild)

                xmlChild = xmlDoc.CreateNode(XmlNodeType.Element, "PodatekNaliczony", "")
                ' Formatted the same way as PodatekNalezny: two decimals, no group separators, dot
                ' as the decimal separator. An empty purchase table gives "0.00".
                xmlChild.InnerText = dZakupSuma.ToString("#############0.00").Replace(",", ".")
                xmlBase.AppendChild(xmlChild)

                ' ZakupCtrl is the last child of Ewidencja, and so the last element in the
                ' document.
                xmlElement.AppendChild(xmlBase)

            Catch ex As Exception
                ' Any failure in a purchase row ends the method here, with the 1-based position of
                ' that row.
                RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji zakupów pozycja " + iLiczbaZakupow.ToString + ": " + ex.Message)
                Return ""
            End Try

        Catch ex As Exception
            ' The message here uses the sales counter as it stood when the failure happened.
            RaiseEvent XmlCreationFailed("Błąd podczas tworzenia sekcji ewidencja " + iLiczbaSprzedawcow.ToString + ": " + ex.Message + ex.StackTrace)
            Return ""
        End Try

        '2 - zapis
        Try
            'zapis jako UTF-8
            xmlDoc.PreserveWhitespace = True
            ' Setting PreserveWhitespace to True just before this line makes Save write the tree
            ' without added indentation. An existing file at sXmlFile is overwritten. A bad path
            ' or missing permission is reported through the event.
            xmlDoc.Save(sXmlFile)
        Catch ex As Exception
            RaiseEvent XmlCreationFailed("Błąd podczas zapisu pliku XML JPK: " + ex.Message)
            Return ""
        End Try

        ' The file is already on disk when it is checked. An empty string from ValidateJpkVAT2Xml
        ' means success, and any other text is treated as the failure reason.
        sValidationResult = ValidateJpkVAT2Xml(sXmlFile)
        If sValidationResult = "" Then
            ' On success the caller gets the path that was actually used, which may be a temp path
            ' if no target was given.
            Return sXmlFile
        Else
            ' A failed check raises the event with the returned text and returns "", and the
            ' written file stays where it was saved.
            RaiseEvent XmlCreationFailed("Błąd podczas walidacji pliku XML JPK: " + sValidationResult)
            Return ""
        End If

    End Function

End Class
