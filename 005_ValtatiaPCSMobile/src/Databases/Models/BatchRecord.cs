/*
 * Plain data holder for one batch: its ID, kill number, date, weight, size and operator code, with
 * no database access of its own.
 */
namespace Valtatia.PCS.Mobile.Databases.Models
{
    using System;

    public class BatchRecord
    {
        public long BatchID { get; set; }
        public long KillNumber { get; set; }
        public DateTime BatchDate { get; set; }
        public decimal BatchWeight { get; set; }
        public long SizeID { get; set; }
        public string SizeDescription { get; set; }
        public int OperatorCode { get; set; }

        public BatchRecord()
        {
        }
    }
}
