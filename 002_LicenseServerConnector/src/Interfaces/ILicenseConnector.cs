/*
 * Defines the queries made against the license: a file refresh, product and module checks, numeric
 * limits per function, and listings and a summary of its contents.
 */
using LicenseServerModels.Models;
using LicenseServerModels.ViewModels;
using System.Collections.Generic;

namespace LicenseServerConnector.Interfaces
{
    public interface ILicenseConnector
    {
        bool UpdateLicense();
        bool CheckProductClaim(string productName, string productVersion);
        bool CheckModuleClaim(string moduleName);
        long CheckFunctionNumberClaim(string functionNumberName);

        List<string> GetModulesList();
        Dictionary<string, string> GetFunctionsDictionary();

        LicenseDataViewModel GetLicenseData();
    }
}
