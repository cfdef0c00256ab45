/*
 * A log entry record whose properties start with a fresh Guid, the current local time and empty
 * strings, and whose Message method formats them into readable text.
 */
using SQLite;
using System;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class Logs
    {
		public Guid LogsID { get; set; } = Guid.NewGuid();
		public DateTime Timestamp { get; set; } = DateTime.Now;
		public string Page { get; set; } = "";
		public string Function { get; set; } = "";
		public string Description { get; set; } = "";
		public string StackTrace { get; set; } = "";
		public string LineNumber { get; set; } = "";
		public string ColumnNumber { get; set; } = "";

		/// <summary>
		/// LineNumber and ColumnNumber are appended bare, without labels; each block is separated
		/// by a blank line.
		/// </summary>
		public string Message()
		{
			return "Timestamp: " + Timestamp.ToString() + "\n\n" +
					"Page: " + Page + "\n\n" +
					"Function: " + Function + "\n\n" +
					"Description: " + Description + "\n\n" +
					"StackTrace: " + StackTrace + "\n\n" +
					LineNumber + "\n\n" +
					ColumnNumber + "\n\n";
		}
	}

}
