// Asks the licence server for a licence and checks a product claim, as a licensed program does at start.
// Arguments: the server's address, a licence key and a NIP.
using System;
using System.IO;
using System.ServiceModel;
using LicenseServerConnector.Helpers;
using LicenseServerConnector.Services;
using LicenseServerModels.ViewModels;

if (args.Length < 3)
{
    Console.WriteLine("usage: <server address> <licence key> <NIP>");
    return 1;
}

Helper.LicenseServerEndpointAddress = new EndpointAddress(args[0]);
var filter = new LicenseFilterViewModel { LicenseKey = Guid.Parse(args[1]), NIP = args[2] };
var connector = new LicenseConnectorService(Directory.CreateTempSubdirectory("licence").FullName, filter);

try
{
    Console.WriteLine("UpdateLicense: " + connector.UpdateLicense());
    Console.WriteLine("CheckProductClaim: " + connector.CheckProductClaim("Księgowość", "1.0"));
    return 0;
}
catch (Exception refusal)
{
    Console.WriteLine("Refused: " + refusal.Message);
    return 2;
}
