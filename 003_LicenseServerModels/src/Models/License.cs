/*
 * Describes a stored license that ties one firm to one product over a UTC date range, with an
 * active flag, an optional user count, a lock state and a list of positions. Entity Framework
 * attributes mark the key, and the DataContract attributes decide which members are serialized.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace LicenseServerModels.Models
{
    [DataContract]
    public class License
    {
        /// <summary>
        /// Each new instance gets a fresh Guid, so Id is set even before the entity is saved.
        /// </summary>
        public License()
        {
            Id = Guid.NewGuid();
        }    

        [Key]
        [DatabaseGenerated(System.ComponentModel.DataAnnotations.Schema.DatabaseGeneratedOption.Identity)]
        [DataMember]
        public Guid Id { get; set; }

        [DataMember]
        public Guid FirmId { get; set; }

        /// <summary>
        /// This has no DataMember, so DataContract serialization leaves the firm out and only
        /// FirmId is sent.
        /// </summary>
        public virtual Firm Firm { get; set; }

        [DataMember]
        public string AdditionalNIP { get; set; }

        [DataMember]
        public Guid ProductId { get; set; }

        public virtual Product Product { get; set; }

        [DataMember]
        public DateTime StartDateUtc { get; set; }

        [DataMember]
        public DateTime EndDateUtc { get; set; }

        [DataMember]
        public int? NumberOfUsers { get; set; }

        [DataMember]
        public bool IsActive { get; set; }

        [DataMember]
        public virtual List<LicensePosition> LicensePositions { get; set; }

        [DataMember]
        public long FileExpiryDateSeconds { get; set; }

        [DataMember]
        public Boolean? Locked { get; set; }

        [DataMember]
        public String LockedDescription { get; set; }

        [DataMember]
        public DateTime? LockedDateUtc { get; set; }
    }
}
