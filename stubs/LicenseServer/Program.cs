// Stand-in for the WCF licence server that LicenseConnectorService calls, which can't be had here.
// It listens on https://localhost:8443/LicenseService.svc with a self-signed certificate for localhost,
// made at start; the public part is written as PEM to the path given as the first argument, so that a
// client trusts it through SSL_CERT_FILE. It never issues a licence: every call is answered with a
// SOAP 1.2 reply whose result is a ResponseMessage<byte[]> on which Error(...) was called, naming the
// licence key and NIP that the request carried.
using System.Net;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Xml;
using System.Xml.Linq;
using LicenseServerModels.ViewModels;

using RSA key = RSA.Create(2048);
var request = new CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
var names = new SubjectAlternativeNameBuilder();
names.AddDnsName("localhost");
names.AddIpAddress(IPAddress.Loopback);
request.CertificateExtensions.Add(names.Build());
request.CertificateExtensions.Add(new X509EnhancedKeyUsageExtension([new Oid("1.3.6.1.5.5.7.3.1")], false));
using X509Certificate2 certificate = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(30));

var builder = WebApplication.CreateBuilder();
builder.WebHost.ConfigureKestrel(options => options.ListenLocalhost(8443, listen => listen.UseHttps(certificate)));
var app = builder.Build();

XNamespace soap = "http://www.w3.org/2003/05/soap-envelope";
XNamespace addressing = "http://www.w3.org/2005/08/addressing";
XNamespace service = "http://tempuri.org/";

app.MapPost("/LicenseService.svc", async (HttpContext context) =>
{
    XDocument call = await XDocument.LoadAsync(context.Request.Body, LoadOptions.None, context.RequestAborted);
    XElement operation = call.Root.Element(soap + "Body").Elements().First();
    string Find(string name) => operation.Descendants().FirstOrDefault(e => e.Name.LocalName == name)?.Value;

    var answer = new ResponseMessage<byte[]>();
    answer.Error(new Exception($"Brak licencji dla klucza {Find("LicenseKey")} i NIP {Find("NIP")}."), "Serwer licencji odmówił.");

    var result = new XDocument();
    using (XmlWriter writer = result.CreateWriter())
    {
        new DataContractSerializer(typeof(ResponseMessage<byte[]>), operation.Name.LocalName + "Result", service.NamespaceName).WriteObject(writer, answer);
    }
    var reply = new XElement(soap + "Envelope",
        new XAttribute(XNamespace.Xmlns + "s", soap), new XAttribute(XNamespace.Xmlns + "a", addressing),
        new XElement(soap + "Header",
            new XElement(addressing + "Action", new XAttribute(soap + "mustUnderstand", "1"),
                call.Root.Element(soap + "Header")?.Element(addressing + "Action")?.Value + "Response"),
            new XElement(addressing + "RelatesTo", call.Root.Element(soap + "Header")?.Element(addressing + "MessageID")?.Value)),
        new XElement(soap + "Body", new XElement(operation.Name.Namespace + operation.Name.LocalName + "Response", result.Root)));
    return Results.Text(reply.ToString(SaveOptions.DisableFormatting), "application/soap+xml; charset=utf-8");
});

app.Lifetime.ApplicationStarted.Register(() => File.WriteAllText(args[0], certificate.ExportCertificatePem()));
app.Run();
