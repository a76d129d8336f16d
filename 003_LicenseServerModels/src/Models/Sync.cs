/*
 * Records one client check-in, including the machine, disk serials, database name, application
 * location and a free field. The record keys on NIP, and the nullable LicenseId lets a sync exist
 * with no matching license.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace LicenseServerModels.Models
{
    [DataContract]
    public class Sync
    {
        public Sync()
        {
            Id = Guid.NewGuid();
        }

        [Key]
        [DatabaseGenerated(System.ComponentModel.DataAnnotations.Schema.DatabaseGeneratedOption.Identity)]
        [DataMember]
        public Guid Id { get; set; }

        [DataMember]
        public string NIP { get; set; }

        [DataMember]
        public Guid? LicenseId { get; set; }

        [DataMember]
        public DateTime SyncDateUtc { get; set; }

        /// <summary>
        /// Validation rejects a null, empty or whitespace-only machine name, because
        /// AllowEmptyStrings is false.
        /// </summary>
        [DataMember]
        [Required(AllowEmptyStrings = false)]
        public string Machine { get; set; }

        [DataMember]
        public string HardDriveSerialNumbers { get; set; }

        [DataMember]
        public string DatabaseName { get; set; }

        [DataMember]
        public string ApplicationLocalization { get; set; }

        [DataMember]
        public string SpecialField { get; set; }
    }
}
