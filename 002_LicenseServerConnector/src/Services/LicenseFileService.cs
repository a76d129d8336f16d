using LicenseServerConnector.Helpers;
using LicenseServerConnector.LicenseServiceIIS;
using LicenseServerModels.ViewModels;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Cryptography.Xml;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Serialization;
using LicenseServerModels.Models;

namespace LicenseServerConnector.Services
{
    public class LicenseFileService
    {
        private string LicenseFolderPath { get; set; }

        public LicenseFileService(string licenseFolderPath)
        {
            LicenseFolderPath = licenseFolderPath;
        }

        /// <summary>
        /// Connects to license server and gets license file
        /// </summary>
        /// <param name="filter">License filter</param>
        /// <returns>Encoded license file</returns>
        private byte[] GetLicenseFileFromLicenseServer(LicenseFilterViewModel filter)
        {
            using (LicenseServiceClient client = new LicenseServiceClient(Helper.GetLicenseServiceBinding(), Helper.LicenseServerEndpointAddress))
            {
                ResponseMessage<byte[]> responseMessage = new ResponseMessage<byte[]>();
                try
                {
                    responseMessage = client.GetLicense(filter);
                }
                catch (Exception ex)
                {
                    throw new Exception("Serwer licencji jest niedostępny lub wystąpił problem z połączeniem, spróbuj jeszcze raz. Jeżeli problem wystąpi ponownie " + LicenseServerConnector.Helpers.Helper.MapError + ". " + ex.Message);
                }

                if (responseMessage.Success)
                {
                    return responseMessage.Data;
                }

                throw new Exception(responseMessage.Message + " " + responseMessage.ErrorMessage);
            }
        }

        /// <summary>
        /// Updates license file on hard drive
        /// </summary>
        /// <returns>license file update status</returns>
        internal bool UpdateLicense(LicenseFilterViewModel filter)
        {
            try
            {
                byte[] licenseFile = GetLicenseFileFromLicenseServer(filter);
                SaveLicenseFile(licenseFile, filter.LicenseKey);
                return true;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Returns license view model
        /// </summary>
        /// <param name="filter">License filter</param>
        /// <returns>Successfully validated license data</returns>
        internal LicenseFileViewModel GetLicense(LicenseFilterViewModel filter)
        {
            LicenseFileViewModel license = new LicenseFileViewModel();
            XmlDocument licenseFile = GetLicenseXml(filter);

            //Deserialize license xml to viewmodel
            XmlSerializer serializer = new XmlSerializer(typeof(LicenseFileViewModel));

            using (XmlReader reader = XmlReader.Create(new StringReader(licenseFile.OuterXml)))
            {
                license = (LicenseFileViewModel)serializer.Deserialize(reader);
            }
            return license;
        }

        /// <summary>
        /// Gets license xml
        /// </summary>
        /// <param name="filter">License filter</param>
        /// <returns>Validated license xml</returns>
        private XmlDocument GetLicenseXml(LicenseFilterViewModel filter)
        {
            if (!CheckLicenseFileExists(filter.LicenseKey))
            {
                //license file is not exists on computer
                //must be downloaded from license server
                byte[] licenseFile = GetLicenseFileFromLicenseServer(filter);
                //save license file
                SaveLicenseFile(licenseFile, filter.LicenseKey);
            }
            return GetLicenseFile(filter.LicenseKey);
        }

        /// <summary>
        /// Gets license file from hard disk
        /// </summary>
        /// <param name="licenseKey">License key</param>
        /// <returns>License xml</returns>
        private XmlDocument GetLicenseFile(Guid licenseKey)
        {
            string licenseFilePath = Path.Combine(LicenseFolderPath, GetFileNameFromKey(licenseKey));
            byte[] licenseFile = null;
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    licenseFile = File.ReadAllBytes(licenseFilePath);
                    if (licenseFile != null)
                    {
                        break;
                    }
                }
                catch (Exception)
                {
                    Thread.Sleep(100);
                }
            }

            if (licenseFile == null)
            {
                throw new Exception("Nie można załadować pliku licencji, spróbuj jeszcze raz. Jeżeli błąd się powtórzy " + Helpers.Helper.MapError + ".");
            }

            //Get certificate (public key) to verify signed document
            X509Certificate2 certificate = Helper.GetCertificateToDigitalSign();

            XmlDocument licenseXml = DecodeLicenseFile(licenseFile);

            //check digital signature
            if (!VerifyDigitalSignature(licenseXml, certificate))
            {
                throw new Exception("Plik licencji jest uszkodzony. Wywołaj aktualizację licencji lub " + Helpers.Helper.MapError + ".");
            }

            //remove signature
            XmlNodeList signatures = licenseXml.GetElementsByTagName("Signature");
            licenseXml.DocumentElement.RemoveChild(signatures[0]);

            return licenseXml;
        }

        /// <summary>
        /// Gets file name from license key
        /// </summary>
        /// <param name="key">License key</param>
        /// <returns>File name string</returns>
        private string GetFileNameFromKey(Guid key)
        {
            return key.ToString().ToLower().Replace("-", "").Replace("a", "qw").Replace("b", "wr").Replace("c", "rt").Replace("d", "ty").Replace("e", "yu").Replace("f", "ui");
        }

        /// <summary>
        /// Saves license file on hard disk
        /// </summary>
        /// <param name="file">License file</param>
        /// <param name="licenseKey">License key - file name</param>
        private void SaveLicenseFile(byte[] file, Guid licenseKey)
        {
            string licenseFilePath = Path.Combine(LicenseFolderPath, GetFileNameFromKey(licenseKey));
            bool uploadFileCorrectly = false;
            for (int i = 0; i < 5; i++)
            {
                try
                {
                    File.WriteAllBytes(licenseFilePath, file);
                    uploadFileCorrectly = true;
                }
                catch (Exception)
                {
                    Thread.Sleep(100);
                    continue;
                }

                break;
            }

            if (!uploadFileCorrectly)
            {
                throw new Exception("Nie udało się zapisać pliku licencji, spróbuj ponownie. Jeżeli błąd się powtórzy " + Helpers.Helper.MapError + ".");
            }
        }

        /// <summary>
        /// Checks if license file exists
        /// </summary>
        /// <param name="licenseKey">License key</param>
        /// <returns>Status of license file</returns>
        private bool CheckLicenseFileExists(Guid licenseKey)
        {
            string licenseFilePath = Path.Combine(LicenseFolderPath, GetFileNameFromKey(licenseKey));
            return File.Exists(licenseFilePath);
        }

        /// <summary>
        /// Decodes license file (byte array)
        /// </summary>
        /// <param name="file">License file</param>
        /// <returns>Decoded xml</returns>
        private XmlDocument DecodeLicenseFile(byte[] file)
        {
            XmlDocument document = new XmlDocument();

            byte[] data = Convert.FromBase64String(Encoding.UTF8.GetString(file));
            string xml = Encoding.UTF8.GetString(data);

            document.LoadXml(xml);
            return document;
        }

        /// <summary>
        /// Verify digital signature
        /// </summary>
        /// <param name="file">License document</param>
        /// <param name="certificate">Key public certificate</param>
        /// <returns>Digital signature verification status</returns>
        private bool VerifyDigitalSignature(XmlDocument file, X509Certificate2 certificate)
        {
            RSACryptoServiceProvider PublicPK = (RSACryptoServiceProvider)certificate.PublicKey.Key;
            SignedXml signedXml = new SignedXml(file);

            XmlNodeList nodeList = file.GetElementsByTagName("Signature");
            if (nodeList.Count <= 0)
            {
                throw new CryptographicException("Plik licencji nie zawiera podpisu cyfrowego.");
            }
            if (nodeList.Count >= 2)
            {
                throw new CryptographicException("Plik licencji zawiera więcej niż jeden podpis cyfrowy.");
            }

            signedXml.LoadXml((XmlElement)nodeList[0]);
            return signedXml.CheckSignature(PublicPK);
        }
    }
}
