/*
 * Holds filter criteria that parallel the Sync fields, with a license key added.
 */
using System;

namespace LicenseServerModels.ViewModels
{
    public class LicenseFilterViewModel
    {
        /// <summary>
        /// This is a non-nullable Guid, so when it is unset it reads as Guid.Empty rather than
        /// null.
        /// </summary>
        public Guid LicenseKey { get; set; }

        public string NIP { get; set; }

        public string MachineName { get; set; }

        public string ApplicationLocalization { get; set; }

        public string HardDriveSerialNumber { get; set; }

        public string DatabaseName { get; set; }

        public string SpecialField { get; set; }
    }
}
