/*
 * Extracts a numeric kill number from a carcass barcode. With the format "*" it takes the digits
 * of a scan shorter than 15 characters, or the GS1 serial of a longer one. With any other format
 * it copies the barcode characters that sit under the first run of asterisks in the format. The
 * result is trimmed and converted with ConvertToLong.
 */
using Valtatia.Barcoding.Parsing;
using Valtatia.PCS.Mobile;
using System.Text.RegularExpressions;

namespace Valtatia.PCS.Mobile.Helpers.Barcode
{
	public class CarcassParser
	{
		#region Parameters
		public long KillNumber { get; set; }
		public string Side { get; set; }
		public decimal KillWeight { get; set; }
		#endregion

		public CarcassParser(string strBarcode, string strBarcodeFormat)
		{
			string strKillNumber = "";
			int intLength = 0;
			int intStart = 0;

			if (strBarcodeFormat != "*")
			{
				//Get Kill Number field Length 
				intStart = strBarcodeFormat.ToUpper().IndexOf("S");
				if (intStart > -1)
					Mid(strBarcodeFormat.ToUpper(), intStart, 1);

				//Get Kill Number
				intStart = strBarcodeFormat.ToUpper().IndexOf("*");
				// For example, format KK***X with barcode AB123C: the run starts at index 2 and is
				// 3 long, so the kill number text is 123.
				strKillNumber = Mid(strBarcodeFormat.ToUpper(), intStart);

				for (int i = 0; i < strKillNumber.Length; i++)
				{
					if (strKillNumber[i] != '*')
						break;
					intLength++;
				}
				strKillNumber = Mid(strBarcode.ToUpper(), intStart, intLength);
			}
			else
			{
				if (strBarcode.Length < 15)
				{
					strKillNumber = Regex.Replace(strBarcode, "[^0-9]", "");
				}
				else
				{
					// A longer scan is read as GS1-128; no serial, or a failed parse, leaves the
					// kill number text empty.
					EAN128 objParser = BarcodeHelper.GetEAN128(strBarcode);
					if (objParser != null && objParser.HasSerialNo)			
						strKillNumber = objParser.SerialNo;					
				}
			}

			strKillNumber = strKillNumber.Trim();
			KillNumber = Converters.ConvertToLong(strKillNumber);
		}

		private string Mid(string strData, int intStart, int intLength)
		{
			return strData.Trim().Substring(intStart, intLength);
		}

		private string Mid(string strData, int intStart)
		{
			return strData.Trim().Substring(intStart);
		}
	}
}
