/*
 * Decodes a fixed 27-character label by position: AltBarcode in characters 0-7, the production
 * date as YYMMDD in 8-13, the piece count in 14-16 and the weight in 17-20 divided by 100.
 * Characters 21-26 are not read on their own, and the whole label is kept as the serial number.
 * Any other trimmed length throws AlertException.
 */
using System;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
	public class CustomParser2
	{
		#region Properties

		public string FullBarcode { get; private set; }
		public string AltBarcode { get; private set; }
		public decimal Weight { get; private set; }
		public DateTime ProductionDate { get; private set; }
		public int Pieces { get; private set; }
		public string SerialNo { get; private set; }
		#endregion

		public CustomParser2(string strBarcode)
		{
			ParseBarcode(strBarcode);
		}

		private void ParseBarcode(string strData)
		{
            if (strData.Trim().Length == 27)
			{
				FullBarcode = strData.Trim();
				AltBarcode = strData.Trim().Substring(0, 8);
				ProductionDate = GetDate(strData.Trim().Substring(8, 6));
				Pieces = Converters.ConvertToInteger(strData.Trim().Substring(14, 3));
				Weight = Converters.ConvertToDecimal(strData.Trim().Substring(17, 4)) / 100;
				SerialNo = strData.Trim();
			}
			else throw new Exceptions.AlertException("Invalid Barcode Length");
		}

		/// <summary>
		/// Years below 70 fall in the 2000s and the rest in the 1900s, and day 00 means month end,
		/// e.g. 991100 gives 30 November 1999. A non-numeric field or an invalid month or day
		/// throws.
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
