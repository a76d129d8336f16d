/*
 * Each test runs on a fresh class instance. Its constructor points the shared static endpoint
 * address at the local HTTPS service, then builds a connector over a new temp folder and this
 * instance's filter. The first two tests expect every connector call to throw, and AssertRefused
 * ties each exception back to this filter. The third test checks ResponseMessage.Error on its own,
 * without the connector.
 */
using System;
using System.IO;
using System.ServiceModel;
using LicenseServerConnector.Helpers;
using LicenseServerConnector.Interfaces;
using LicenseServerConnector.Services;
using LicenseServerModels.ViewModels;
using Xunit;

namespace LicenseServerConnector.Tests
{
    /// <summary>
    /// Runs the connector as a licensed program creates it, against the licence-server stand-in of
    /// stubs/LicenseServer, which refuses every licence.
    /// </summary>
    public class LicenseConnectorServiceTests
    {
        /// <summary>
        /// A new Guid per instance lets the key check in AssertRefused tell this test's request
        /// apart.
        /// </summary>
        private readonly LicenseFilterViewModel filter = new LicenseFilterViewModel { LicenseKey = Guid.NewGuid(), NIP = "5260001246" };
        private readonly ILicenseConnector connector;

        public LicenseConnectorServiceTests()
        {
            Helper.LicenseServerEndpointAddress = new EndpointAddress("https://localhost:8443/LicenseService.svc");
            // A new folder starts empty, which is the no-licence-on-disk case that the second test
            // names.
            string licenseFolder = Directory.CreateTempSubdirectory("licence").FullName;
            connector = new LicenseConnectorService(licenseFolder, filter);
        }

        private void AssertRefused(Exception refusal)
        {
            Assert.Contains("Serwer licencji odmówił.", refusal.Message);
            Assert.Contains(filter.LicenseKey.ToString(), refusal.Message);
            Assert.Contains(filter.NIP, refusal.Message);
        }

        [Fact]
        public void UpdateLicense_ReturnsTheServersRefusal()
        {
            // ThrowsAny accepts any exception type, so only the message checks decide the result.
            AssertRefused(Assert.ThrowsAny<Exception>(() => connector.UpdateLicense()));
        }

        [Fact]
        public void ClaimsAndData_WithNoLicenceOnDisk_AskTheServerAndEndInItsRefusal()
        {
            AssertRefused(Assert.ThrowsAny<Exception>(() => connector.CheckProductClaim("Księgowość", "1.0")));
            AssertRefused(Assert.ThrowsAny<Exception>(() => connector.CheckModuleClaim("JPK")));
            AssertRefused(Assert.ThrowsAny<Exception>(() => connector.CheckFunctionNumberClaim("Stanowiska")));
            AssertRefused(Assert.ThrowsAny<Exception>(() => connector.GetModulesList()));
            AssertRefused(Assert.ThrowsAny<Exception>(() => connector.GetFunctionsDictionary()));
            AssertRefused(Assert.ThrowsAny<Exception>(() => connector.GetLicenseData()));
        }

        [Fact]
        public void ResponseMessageError_JoinsExceptionMessagesAndFails()
        {
            var response = new ResponseMessage<byte[]>();

            // The test expects the outer and inner messages to be joined with a space, giving
            // "Brak licencji. Licencja wygasła.", and the second argument to become Message.
            response.Error(new Exception("Brak licencji.", new Exception("Licencja wygasła.")), "Odmowa");

            Assert.False(response.Success);
            Assert.Equal("Brak licencji. Licencja wygasła.", response.ErrorMessage);
            Assert.Equal("Odmowa", response.Message);
        }
    }
}
