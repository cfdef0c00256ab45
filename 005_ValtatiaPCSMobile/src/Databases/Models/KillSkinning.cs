/*
 * Plain data record for one kill-skinning entry: a Guid key, a timestamp, and string fields for
 * carcass tag, chiller code, shooter, run number and species.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class KillSkinning
    {
        public Guid KillSkinningID { get; set; }
        public DateTime KillSkinningDateTime { get; set; }
        public string KillSkinningCarcassTag { get; set; }
        public string KillSkinningChillerCode { get; set; }
        public string KillSkinningShooterID { get; set; }
        public string KillSkinningRunNo { get; set; }
        public string KillSkinningSpecie { get; set; }
    }
}
