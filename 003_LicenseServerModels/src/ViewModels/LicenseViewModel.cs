/*
 * Defines two serializable shapes of a license. LicenseDataViewModel flattens it, giving NIP in
 * place of the firm and positions as view models. LicenseFileViewModel keeps the entity forms and
 * adds creation and next-update timestamps.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization;
using LicenseServerModels.Models;

namespace LicenseServerModels.ViewModels
{
    /// <summary>
    /// There is no FirmId or ProductId here, so a client gets the NIP and the license terms without
    /// any entity links.
    /// </summary>
    public class LicenseDataViewModel
    {
        [DataMember]
        public Guid Id { get; set; }

        [DataMember]
        public string NIP { get; set; }

        [DataMember]
        public DateTime StartDateUtc { get; set; }

        [DataMember]
        public DateTime EndDateUtc { get; set; }

        [DataMember]
        public int? NumberOfUsers { get; set; }

        [DataMember]
        public bool IsActive { get; set; }

        [DataMember]
        public long FileExpiryDateSeconds { get; set; }

        /// <summary>
        /// Uses LicensePositionViewModel, so no position Ids or license back references are
        /// exposed.
        /// </summary>
        [DataMember]
        public List<LicensePositionViewModel> Positions { get; set; }

        [DataMember]
        public Boolean? Locked { get; set; }

        [DataMember]
        public String LockedDescription { get; set; }

        [DataMember]
        public DateTime? LockedDateUtc { get; set; }
    }

    /// <summary>
    /// Unlike License, Firm and Product are data members here, so both are serialized together with
    /// their Ids.
    /// </summary>
    [DataContract]
    public class LicenseFileViewModel
    {
        [DataMember]
        public Guid Id { get; set; }

        [DataMember]
        public string NIP { get; set; }

        [DataMember]
        public Guid FirmId { get; set; }

        [DataMember]
        public Firm Firm { get; set; }

        [DataMember]
        public Guid ProductId { get; set; }

        [DataMember]
        public Product Product { get; set; }

        [DataMember]
        public DateTime StartDateUtc { get; set; }

        [DataMember]
        public DateTime EndDateUtc { get; set; }

        [DataMember]
        public int? NumberOfUsers { get; set; }

        [DataMember]
        public bool IsActive { get; set; }

        /// <summary>
        /// This holds LicensePosition entities, so each position carries its Id and LicenseId.
        /// </summary>
        [DataMember]
        public List<LicensePosition> LicensePositions { get; set; }

        [DataMember]
        public long FileExpiryDateSeconds { get; set; }

        [DataMember]
        public DateTime FileCreationDateUTC { get; set; }

        [DataMember]
        public DateTime NextUpdateLicenseUTC { get; set; }

        [DataMember]
        public Boolean? Locked { get; set; }

        [DataMember]
        public String LockedDescription { get; set; }

        [DataMember]
        public DateTime? LockedDateUtc { get; set; }
    }
}
