/*
 * Plain record for a chiller, pairing a Guid key with a code, a description and an integer
 * reference.
 */
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Chiller
    {
        public Guid ChillerID { get; set; }
        public string ChillerCode { get; set; }
        public string ChillerDescription { get; set; }
        public int ChillerRefID { get; set; }
    }
}
