' Declares, in one part of a partial class, the XML namespace strings that tag documents of
' several schema variants, and an event for reporting failures while creating XML.
Imports System.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.Schema
Partial Public Class Functions
    ''' <summary>
    ''' These Const values are fixed at compile time, so other assemblies embed copies of them;
    ''' changing one means rebuilding those callers too.
    ''' </summary>
    Public Const sEtdNameSpace As String = "http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2016/01/25/eD/DefinicjeTypy/"
    Public Const sEtdNameSpace2 As String = "http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2018/08/24/eD/DefinicjeTypy/"
    Public Const sEtdNameSpace3 As String = "http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2020/03/11/eD/DefinicjeTypy/"
    Public Const sEtdNameSpace4 As String = "http://crd.gov.pl/xml/schematy/dziedzinowe/mf/2021/06/08/eD/DefinicjeTypy/"
    ''' <summary>
    ''' Unlike the constants, these two are instance fields that start equal to sEtdNameSpace3 and
    ''' can be reassigned per object.
    ''' </summary>
    Public sEtdNameSpace5_VAT_UE As String = sEtdNameSpace3
    Public sEtdNameSpace5_VAT_UEK As String = sEtdNameSpace3
    ''' <summary>
    ''' This is an instance field, so its namespace can be changed on one Functions object without
    ''' affecting others.
    ''' </summary>
    Public sJpkNameSpace As String = "http://jpk.mf.gov.pl/wzor/2017/11/13/1113/"
    Public Const sFA_NameSpace As String = "http://jpk.mf.gov.pl/wzor/2016/03/09/03095/"
    Public Const sFA2_NameSpace As String = "http://jpk.mf.gov.pl/wzor/2019/03/21/03211/"
    Public Const sFA3_NameSpace As String = "http://jpk.mf.gov.pl/wzor/2019/09/27/09271/"
    Public Const sFA4_NameSpace As String = "http://jpk.mf.gov.pl/wzor/2022/02/17/02171/"
    Public Const sMAG_NameSpace As String = "http://jpk.mf.gov.pl/wzor/2016/03/09/03093/"
    Public Const sKR_NameSpace As String = "http://jpk.mf.gov.pl/wzor/2016/03/09/03091/"
    Public Const sV7M_NameSpace As String = "http://crd.gov.pl/wzor/2020/05/08/9393/"
    Public Const sV7K_NameSpace As String = "http://crd.gov.pl/wzor/2020/05/08/9394/"
    Public Const sV7M_NameSpace2 As String = "http://crd.gov.pl/wzor/2021/12/27/11148/"
    Public Const sV7K_NameSpace2 As String = "http://crd.gov.pl/wzor/2021/12/27/11149/"
    ''' <summary>
    ''' These are also instance fields, reassignable per object.
    ''' </summary>
    Public VAT_UE_ns As String = "http://crd.gov.pl/wzor/2021/01/12/10293/"
    Public VAT_UEK_ns As String = "http://crd.gov.pl/wzor/2021/01/26/10316/"
    Private POLE As String

    ''' <summary>
    ''' Each Functions object keeps its own handlers, and raising the event with none attached does
    ''' nothing.
    ''' </summary>
    Public Event XmlCreationFailed As XmlCreationFailedEventHandler

End Class
