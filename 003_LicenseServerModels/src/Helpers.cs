/*
 * Holds two shared string constants that other code reads by name.
 */
namespace LicenseServerModels
{
    public class Helpers
    {
        public static readonly string CertificateToDigitalSign = "MapLicenseServerCertificate";
        public static readonly string ServerName = "licsrv";
    }
}
