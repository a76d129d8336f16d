/*
 * Enforces the license for this installation by loading a signed license through
 * LicenseFileService and answering product, module and numeric-function queries from it. Each
 * public query first calls the private GetLicense. That method reads the license for the stored
 * filter, downloading it when needed, and refreshes it once its update time has passed. It throws
 * on a locked, expired, inactive or user-less license, or on one whose NIP differs from the
 * filter's. The filter must be set, through the two-argument constructor or SetLicenseFilter,
 * before any query, because every file operation is keyed by it.
 */
using LicenseServerConnector.Interfaces;
using LicenseServerConnector.LicenseServiceIIS;
using LicenseServerModels.Models;
using LicenseServerModels.ViewModels;
using System;
using System.Collections.Generic;
using System.Linq;

namespace LicenseServerConnector.Services
{
    public class LicenseConnectorService : ILicenseConnector
    {
        private string LicenseFolderPath { get; set; }
        private LicenseFileService FileService { get; set; }
        /// <summary>
        /// Stays null after the one-argument constructor until SetLicenseFilter is called.
        /// </summary>
        private LicenseFilterViewModel LicenseFilter { get; set; }

        public LicenseConnectorService(string licenseFolderPath)
        {
            SetConstructorDefaultData(licenseFolderPath);
        }

        public LicenseConnectorService(string licenseFolderPath, LicenseFilterViewModel filter)
        {
            SetConstructorDefaultData(licenseFolderPath);
            SetLicenseFilter(filter);
        }

        private void SetConstructorDefaultData(string licenseFolderPath)
        {
            LicenseFolderPath = licenseFolderPath;
            FileService = new LicenseFileService(licenseFolderPath);
        }

        /// <summary>
        /// Fills a blank MachineName, HardDriveSerialNumber or ApplicationLocalization on the
        /// caller's own filter object, so the caller sees the changes. Values that are already set
        /// are kept.
        /// </summary>
        public void SetLicenseFilter(LicenseFilterViewModel filter)
        {
            if (string.IsNullOrWhiteSpace(filter.MachineName))
            {
                filter.MachineName = Environment.MachineName;
            }

            if (string.IsNullOrWhiteSpace(filter.HardDriveSerialNumber))
            {
                filter.HardDriveSerialNumber = Helpers.Helper.GetHardDiscSerialNumbers();
            }

            if (string.IsNullOrWhiteSpace(filter.ApplicationLocalization))
            {
                filter.ApplicationLocalization = Environment.CurrentDirectory;
            }

            LicenseFilter = filter;
        }
        #region Public methods
        /// <summary>
        /// Updates license file
        /// </summary>
        public bool UpdateLicense()
        {
            // Returns true after the download and save. Failures arrive as exceptions from
            // LicenseFileService, not as false.
            return FileService.UpdateLicense(LicenseFilter);
        }

        /// <summary>
        /// Gets license data model
        /// </summary>
        /// <returns>License data</returns>
        private LicenseFileViewModel GetLicense()
        {
            // If no local file exists, this downloads and saves it first. The signature is
            // verified before the file is deserialized.
            LicenseFileViewModel license = FileService.GetLicense(LicenseFilter);

            if (license == null)
            {
                throw new Exception("Nie udało się pobrać licencji, " + Helpers.Helper.MapError + ".");
            }

            #region License base checking
            //check license validity
            if (DateTime.UtcNow > license.NextUpdateLicenseUTC)
            {
                //license file needs to be updated
                if (!FileService.UpdateLicense(LicenseFilter))
                {
                    throw new Exception("Nie udało się zaktualizować pliku licencji. Aby móc dalej korzystać z programu należy wykonać aktualizację pliku licencji. Spróbuj ponownie lub " + Helpers.Helper.MapError + ".");
                }
                else
                {
                    //license was correctly updated
                    license = FileService.GetLicense(LicenseFilter);
                }
            }

            // The checks run in this order and the first failing one throws. For example, a
            // license that is both locked and expired is reported as locked.
            if (license.Locked == true)
            {
                throw new Exception("Licencja została zablokowana: " + license.LockedDescription);
            }

            // A valid license file issued for a different NIP than the filter's is rejected.
            if (license.NIP != LicenseFilter.NIP)
            {
                throw new Exception("Nie posiadasz licencji do tego oprogramowania. Zaaktualizuj licencję lub " + Helpers.Helper.MapError);
            }

            //check end date license
            if (DateTime.UtcNow > license.EndDateUtc)
            {
                throw new Exception("Licencja wygasła, " + Helpers.Helper.MapError + " w celu przedłużenia licencji.");
            }

            //check activity license
            if (!license.IsActive)
            {
                throw new Exception("Licencja nie jest aktywna, " + Helpers.Helper.MapError + " jeżeli uważasz, że to błąd.");
            }

            //check number of users
            if (license.NumberOfUsers <= 0)
            {
                // Zero or negative user counts are rejected; the count is not compared with
                // anything else here.
                throw new Exception("Licencja nie ma przypisanej liczby użytkowników, " + Helpers.Helper.MapError + ".");
            }
            #endregion

            return license;
        }

        /// <summary>
        /// Checks product claim
        /// </summary>
        /// <param name="productName">Product name from license server products</param>
        /// <param name="productVersion">Product version from license server product</param>
        /// <returns>Product claim validity</returns>
        public bool CheckProductClaim(string productName, string productVersion)
        {
            // Invalid licenses throw here rather than making the claim return false.
            LicenseFileViewModel license = GetLicense();

            // Name and version are compared case-insensitively, so "MyApp"/"2.0A" matches
            // "myapp"/"2.0a". A null argument throws.
            if (license.Product.Name.ToLower() == productName.ToLower() && license.Product.Version.ToLower() == productVersion.ToLower())
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Checks module claim
        /// </summary>
        /// <param name="moduleName">Module name from license server products modules</param>
        /// <returns>Module claim validity</returns>
        public bool CheckModuleClaim(string moduleName)
        {
            LicenseFileViewModel license = GetLicense();

            // Only the first module position with a matching Value is considered. If it is outside
            // its dates, a later matching position is not tried.
            LicensePosition licenseModule = license.LicensePositions.Where(x => x.Type == LicensePosition.ModuleType && x.Value.ToLower() == moduleName.ToLower()).FirstOrDefault();

            if (licenseModule != null)
            {
                // Both ends of the date window are inclusive.
                if (DateTime.UtcNow >= licenseModule.StartDateUtc && DateTime.UtcNow <= licenseModule.EndDateUtc)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Checks function number claim
        /// </summary>
        /// <param name="functionNumberName">Function name key</param>
        /// <returns>Function number value</returns>
        public long CheckFunctionNumberClaim(string functionNumberName)
        {
            LicenseFileViewModel license = GetLicense();

            // Unlike the module check, the Key match here is exact and case-sensitive.
            LicensePosition licenseFunction = license.LicensePositions.Where(x => x.Type == LicensePosition.NumberFunctionType && x.Key == functionNumberName).FirstOrDefault();

            if (licenseFunction != null)
            {
                if (DateTime.UtcNow >= licenseFunction.StartDateUtc && DateTime.UtcNow <= licenseFunction.EndDateUtc)
                {
                    long value;
                    // A value that does not parse as a long leaves value at 0. For example, "25"
                    // gives 25, while "abc" gives 0, the same result as a missing or out-of-date
                    // position.
                    Int64.TryParse(licenseFunction.Value, out value);

                    return value;
                }
            }

            return 0;
        }

        /// <summary>
        /// Gets modules list
        /// </summary>
        /// <returns>Modules list</returns>
        public List<string> GetModulesList()
        {
            LicenseFileViewModel license = GetLicense();
            // Returns the Value of every module position regardless of its dates, including
            // duplicates.
            return license.LicensePositions.Where(x => x.Type == LicensePosition.ModuleType).Select(x => x.Value).ToList();
        }

        /// <summary>
        /// Gets functions dictionary
        /// </summary>
        /// <returns>Functions dictionary</returns>
        public Dictionary<string, string> GetFunctionsDictionary()
        {
            LicenseFileViewModel license = GetLicense();
            // Takes every position that is not a module, not only number functions, and ignores
            // dates. A repeated Key makes ToDictionary throw ArgumentException.
            return license.LicensePositions.Where(x => x.Type != LicensePosition.ModuleType).ToDictionary(x => x.Key, x => x.Value);
        }

        public LicenseDataViewModel GetLicenseData()
        {
            // Passes through the same checks, so a locked or expired license throws instead of
            // returning its data.
            LicenseFileViewModel license = GetLicense();

            LicenseDataViewModel licenseData = new LicenseDataViewModel
            {
                Id = license.Id,
                NIP = license.NIP,
                IsActive = license.IsActive,
                StartDateUtc = license.StartDateUtc,
                EndDateUtc = license.EndDateUtc,
                FileExpiryDateSeconds = license.FileExpiryDateSeconds,
                NumberOfUsers = license.NumberOfUsers,
                Locked = license.Locked,
                LockedDateUtc = license.LockedDateUtc,
                LockedDescription = license.LockedDescription
            };

            licenseData.Positions = new List<LicensePositionViewModel>();
            // Positions are copied in stored order, without filtering by type or date.
            foreach (LicensePosition position in license.LicensePositions)
            {
                LicensePositionViewModel licensePosition = new LicensePositionViewModel
                {
                    Key = position.Key,
                    Value = position.Value,
                    Type = position.Type,
                    StartDateUtc = position.StartDateUtc,
                    EndDateUtc = position.EndDateUtc
                };
                licenseData.Positions.Add(licensePosition);
            }

            return licenseData;
        }
        #endregion
    }
}
