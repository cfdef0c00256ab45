/*
 * Records one weighed carcass body in local SQLite, with its size band and the time it was
 * created.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class CarcassEntry
    {
        /// <summary>
        /// This key has no initializer, unlike the other cache models, so the caller assigns it.
        /// </summary>
        [PrimaryKey]
        public Guid PrimaryKey { get; set; }
        public int BodyNo { get; set; }
        public decimal Weight { get; set; }
        public long SizeID { get; set; }
        public decimal SizeValue { get; set; }
        public string SizeDescription { get; set; }
        /// <summary>
        /// Takes the local clock when the object is built, not when it is saved.
        /// </summary>
        public DateTime DateCreated { get; set; } = DateTime.Now;
    }
}
