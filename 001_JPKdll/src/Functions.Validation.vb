' Validates an XML file against one namespace's schema, returning the first error message or an
' empty string on success.
Imports System.Xml

Partial Public Class Functions
    Public Function ValidateJpkVAT2Xml(ByVal sFilePath As String) As String
        Dim xmlReaderSettings As XmlReaderSettings = New XmlReaderSettings
        xmlReaderSettings.Schemas.Add("http://jpk.mf.gov.pl/wzor/2016/10/26/10261/", "http://www.mf.gov.pl/documents/764034/5134536/Schemat_JPK_VAT%282%29_v1-0.xsd")
        ' Without Schema validation type, the added schema is ignored.
        xmlReaderSettings.ValidationType = ValidationType.Schema

        Dim reader As XmlReader = XmlReader.Create(sFilePath, xmlReaderSettings)
        Dim document As XmlDocument = New XmlDocument
        Try
            ' Any schema violation throws here, ending the load at the first error.
            document.Load(reader)
        Catch ex As Exception
            Return ex.Message
        Finally
            reader.Close()
        End Try

        Return ""
    End Function

    Public Delegate Sub XmlCreationFailedEventHandler(ByVal sMsg As String)
End Class
