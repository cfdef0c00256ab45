/*
 * Splits a location label on hyphens into a numeric location ID, a bay and a level, e.g. 12-A-3
 * gives ID 12, bay A, level 3 and BayInformation A-3. With fewer than three parts IsValid is false
 * and the defaults stay in place, so HasLocationID is false.
 */
using System;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
	public class BayCodeParser
	{
		#region Parameters

		public long LocationID { get; set; } = -1;

		public string Bay { get; set; } = string.Empty;

		public string Level { get; set; } = string.Empty;

		public string FullBarcode { get; set; } = string.Empty;

		public bool IsValid { get; set; }
		#endregion

		#region Properties

		public bool HasLocationID { get { return LocationID > -1; } }

		public bool HasBay { get { return !string.IsNullOrWhiteSpace(Bay); } }

		public bool HasLevel { get { return !string.IsNullOrWhiteSpace(Level); } }

		public string BayInformation
		{
			get
			{
				return Bay + "-" + Level;
			}
		}

		#endregion

		public BayCodeParser(string strBarcode)
		{
			ParseBarcode(strBarcode);
		}

		private void ParseBarcode(string strBarcode)
		{
			string[] arrCodes = strBarcode.Split(new char[] { '-' });
			int intCodeCount = arrCodes.Length;
			FullBarcode = strBarcode;
			// Parts after the third are ignored; a non-numeric first part makes Convert.ToInt64
			// throw out of the constructor.
			if (intCodeCount > 2)
			{
				LocationID = Convert.ToInt64(arrCodes[0]);
				Bay = arrCodes[1];
				Level = arrCodes[2];
				IsValid = true;
			}
			else
			{
				IsValid = false;
			}
		}
	}
}
