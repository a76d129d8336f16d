/*
 * Stores an error record with the outer and inner exception text, a message and a UTC creation
 * time.
 */
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;
using System.Runtime.Serialization;

namespace LicenseServerModels.Models
{    
    [DataContract]
    public class Log
    {
        /// <summary>
        /// Id is filled in on construction, while CreationDateUtc stays at its default unless the
        /// caller sets it.
        /// </summary>
        public Log()
        {
            Id = Guid.NewGuid();
        }

        [Key]
        [DatabaseGenerated(System.ComponentModel.DataAnnotations.Schema.DatabaseGeneratedOption.Identity)]
        [DataMember]
        public Guid Id { get; set; }

        [DataMember]
        public string Exception { get; set; }

        [DataMember]
        public string InnerException { get; set; }

        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public DateTime CreationDateUtc { get; set; }
    }
}
