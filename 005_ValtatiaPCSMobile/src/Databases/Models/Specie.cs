using SQLite;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// An animal species (SPECIE table), kept in the local cache by its code.
    /// </summary>
    public class Specie
    {
        [PrimaryKey]
        public int fldSpecieCode { get; set; }
        public string fldSpecieDescription { get; set; } = string.Empty;
    }
}
