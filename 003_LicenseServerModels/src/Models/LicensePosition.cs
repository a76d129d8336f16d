/*
 * Describes one line of a license as a required Type and Value pair with an optional Key and
 * optional UTC validity dates.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace LicenseServerModels.Models
{
    [DataContract]
    public class LicensePosition
    {
        /// <summary>
        /// Gives each position its own Guid as soon as it is constructed.
        /// </summary>
        public LicensePosition()
        {
            Id = Guid.NewGuid();
        }

        /// <summary>
        /// This and NumberFunctionType are named values that code can compare Type against.
        /// </summary>
        public static string ModuleType = "Module";

        public static string NumberFunctionType = "NumberFunction";

        [Key]
        [DatabaseGenerated(System.ComponentModel.DataAnnotations.Schema.DatabaseGeneratedOption.Identity)]
        [DataMember]
        public Guid Id { get; set; }

        [DataMember]
        public Guid LicenseId { get; set; }

        /// <summary>
        /// This back reference carries no DataMember, so serialization does not loop back to the
        /// parent license.
        /// </summary>
        public virtual License License { get; set; }

        [DataMember]
        [Required]
        public string Type { get; set; }

        [DataMember]
        public string Key { get; set; }

        [DataMember]
        [Required]
        public string Value { get; set; }

        [DataMember]
        public DateTime? StartDateUtc { get; set; }

        [DataMember]
        public DateTime? EndDateUtc { get; set; }
    }
}
