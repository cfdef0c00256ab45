/*
 * Decodes a fixed 22-character label by position: the PLU code in characters 0-5, the weight in
 * 6-9 divided by 100, and the production date as YYMMDD in 10-15. Characters 16-21 are not read on
 * their own, and the whole label is kept as the serial number. Any other trimmed length throws
 * AlertException.
 */
using System;
using Valtatia.PCS.Mobile.Exceptions;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
	public class CustomParser
	{
		#region Properties

		public string FullBarcode { get; private set; }

		public string PLUCode { get; private set; }

		public string AltBarcode { get; private set; }

		public decimal Weight { get; private set; }

		public DateTime ProductionDate { get; private set; }

		public string SerialNo { get; private set; }
		#endregion

		public CustomParser(string strBarcode)
		{
			ParseBarcode(strBarcode);
		}

		private void ParseBarcode(string strData)
		{
            if (strData.Trim().Length == 22)
			{
				FullBarcode = strData.Trim();
				PLUCode = strData.Trim().Substring(0, 6);
				Weight = Converters.ConvertToDecimal(strData.Trim().Substring(6, 4)) / 100;
				ProductionDate = GetDate(strData.Trim().Substring(10, 6));
				SerialNo = strData.Trim();
			}
			else throw new AlertException("Invalid Barcode Length");
		}

		/// <summary>
		/// Two-digit years below 70 map to 2000-2069 and the rest to 1970-1999, and day 00 means
		/// the last day of the month, e.g. 240200 gives 29 February 2024. A non-numeric field or an
		/// invalid month or day throws.
		/// </summary>
		private DateTime GetDate(string strData)
		{
			int intYear = Convert.ToInt32(strData.Substring(0, 2));
			if (intYear < 70)
			{
				intYear = intYear + 2000;
			}
			else
			{
				intYear = intYear + 1900;
			}
			if (Convert.ToInt32(strData.Substring(4, 2)) == 0) //Get last day on month
			{
				return new DateTime(intYear, Convert.ToInt32(strData.Substring(2, 2)), DateTime.DaysInMonth(intYear, Convert.ToInt32(strData.Substring(2, 2))));
			}
			else return new DateTime(intYear, Convert.ToInt32(strData.Substring(2, 2)), Convert.ToInt32(strData.Substring(4, 2)));
		}
	}
}
