/*
 * Plain data holder for one printed label record: when and by whom it was printed, the chiller,
 * sex, species, serial, copy count and state, with the chiller given both as an ID and as a
 * description.
 */
using System;
namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class PrintedLabel
    {
        public Guid PrintedLabelID { get; set; }
        public DateTime PrintedLabelDate { get; set; }
        public string PrintedLabelOperator { get; set; }
        public string PrintedLabelChiller { get; set; }
        public string PrintedLabelSex { get; set; }
        public string PrintedLabelSpecie { get; set; }
        public string PrintedLabelSerial { get; set; }
        public int PrintedLabelCopies { get; set; }
        public string PrintedLabelState { get; set; }
        public int PrintedLabelChillerID { get; set; }
        public string PrintedLabelChillerDescription { get; set; }
        public PrintedLabel()
        {

        }
    }
}
