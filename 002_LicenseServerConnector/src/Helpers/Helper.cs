/*
 * Provides shared pieces for talking to the license server and identifying the machine. These are
 * an HTTPS WCF binding and a fixed endpoint, a suffix for error messages, the joined disk serial
 * numbers read through WMI, and the certificate used to verify license signatures.
 */
using System;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.ServiceModel;

namespace LicenseServerConnector.Helpers
{
    public static class Helper
    {
        public static WSHttpBinding GetLicenseServiceBinding()
        {
            WSHttpBinding binding = new WSHttpBinding();
            // Transport mode means HTTPS carries the security, and no client credential is sent.
            binding.Security.Mode = SecurityMode.Transport;
            binding.Security.Transport.ClientCredentialType = HttpClientCredentialType.None;
            return binding;
        }

        /// <summary>
        /// Appended to the connector's exception messages.
        /// </summary>
        public static string MapError = "skontaktuj się z Fabrikam Software";

        /// <summary>
        /// Built once, when the class is first initialized.
        /// </summary>
        public static EndpointAddress LicenseServerEndpointAddress = new EndpointAddress("https://"+ LicenseServerModels.Helpers.ServerName+ ".licensing.example/LicenseService.svc");

        /// <summary>
        /// Joins the serials of all Win32_DiskDrive entries in WMI order, with spaces removed. Any
        /// failure stops the loop and returns what was gathered so far, possibly an empty string.
        /// </summary>
        public static string GetHardDiscSerialNumbers()
        {
            string result = "";
            try
            {
                System.Management.ManagementObjectSearcher search = new System.Management.ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive");
                foreach (var o in search.Get())
                {
                    var item = (System.Management.ManagementObject)o;
                    result += item["SerialNumber"].ToString().Replace(" ", "");
                }
            }
            catch (Exception)
            {
                
            }
            return result;
        }

        public static X509Certificate2 GetCertificateToDigitalSign()
        {
            try
            {
                // The path depends on the process working directory, and any load error is
                // replaced by one generic exception.
                return new X509Certificate2(Path.Combine(Environment.CurrentDirectory, "Certificates", LicenseServerModels.Helpers.CertificateToDigitalSign + ".cer"));

            }
            catch (Exception)
            {
                throw new Exception("Nie udało się załadować certyfikatu do podpisu cyfrowego.");
            }
        }
    }
}
