/*
 * Mirrors LicensePosition for transfer, without Id, LicenseId or the back reference to the
 * license.
 */
using System;
using System.Runtime.Serialization;

namespace LicenseServerModels.Models
{
    public class LicensePositionViewModel
    {
        [DataMember]
        public string Type { get; set; }

        [DataMember]
        public string Key { get; set; }

        [DataMember]
        public string Value { get; set; }

        [DataMember]
        public DateTime? StartDateUtc { get; set; }

        [DataMember]
        public DateTime? EndDateUtc { get; set; }
    }
}
