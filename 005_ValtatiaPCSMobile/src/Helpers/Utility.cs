/*
 * Static helpers with no shared state. String parsers return a fixed fallback instead of throwing,
 * and a rounding routine rounds halves away from zero. Editors for free-text order notes work on
 * labelled comma-separated number lists such as "SERIAL NO:" or "PALLET NOS:". The file also
 * builds a text summary of objects and checks or requests storage and phone permissions through
 * Xamarin.Essentials. RemoveFromOrderNote deletes one number from such a list, then calls
 * ReturnSerialNumbers to decide whether the now-empty label should be dropped. InsertNoteInfront
 * writes a prefix before one number in a list.
 */
using System;
using System.Threading.Tasks;
using Xamarin.Essentials;
using System.Linq;
using System.Collections.Generic;
using System.Text;



namespace Valtatia.PCS.Mobile.Helpers
{
	public class Utility
	{

		/// <summary>
		/// bool.TryParse accepts "true" or "false" in any letter case; anything else, including
		/// null, yields false.
		/// </summary>
		public static bool ConvertToBoolean(string strValue)
		{
			if (bool.TryParse(strValue, out bool blnReturn))
				return blnReturn;
			else
				return false;
		}

		/// <summary>
		/// The fallback is -1, so an input of "-1" returns the same value as unparsable text.
		/// Parsing follows the current culture's number format.
		/// </summary>
		public static decimal ConvertToDecimal(string strValue)
		{
			if (decimal.TryParse(strValue, out decimal dcmReturn))
				return dcmReturn;
			else
				return decimal.MinusOne;
		}

		public static int ConvertToInteger(string strValue)
		{
			if (int.TryParse(strValue, out int intReturn))
				return intReturn;
			else
				return -1;
		}

		public static long ConvertToLong(string strValue)
		{
			if (long.TryParse(strValue, out long lngReturn))
				return lngReturn;
			else
				return -1;
		}

		/// <summary>
		/// These three checks discard the parsed value and report only whether parsing succeeded.
		/// </summary>
		public static bool IsInteger(string strValue)
		{
			if (int.TryParse(strValue, out int intReturn))
				return true;
			else
				return false;
		}

		public static bool IsDecimal(string strValue)
		{
			if (decimal.TryParse(strValue, out decimal dcmReturn))
				return true;
			else
				return false;
		}

		public static bool IsFloat(string strValue)
		{
			if (float.TryParse(strValue, out float fltReturn))
				return true;
			else
				return false;
		}

		/// <summary>
		/// Rounds halves away from zero. For example, val -2.345 and digits 2 give sign -1 and
		/// fraction 100; 234.5 + 0.5 floors to 235, so the result is -2.35.
		/// </summary>
		public static decimal RoundCommon(decimal val, int digits)
		{
			int sign = Math.Sign(val);//get sign
			decimal fraction = (decimal)Math.Pow(10, digits);
			decimal rounded = Math.Floor(Math.Abs(val) * fraction + (decimal)0.5);
			return (sign * rounded) / fraction;
		}

		/// <summary>
		/// Returns the trimmed text before the first occurrence of the key, or the whole trimmed
		/// note if the key is absent. For example, "BOX 4 SERIAL NO: 12" with key "SERIAL NO" gives
		/// "BOX 4".
		/// </summary>
		public static string ClearNoteByKey(string strNote, string strKey)
		{
			int intOrderPOSInNote = strNote.IndexOf(strKey);
			if (strNote.Contains(strKey))
			{
				return strNote.Substring(0, intOrderPOSInNote).Trim();
			}
			else return strNote.Trim();
		}

		/// <summary>
		/// Removes one number from the list after "SERIAL NO" or "PALLET NO", in singular or plural
		/// "S:" form. Other keys skip straight to the final check.
		/// </summary>
		public static string RemoveFromOrderNote(string strNote, string strKey, string strValue)
		{
			if (strKey == "SERIAL NO")
			{
				var keyPOS = strNote.IndexOf(strKey + ":");
				if (keyPOS < 0)
				{
					keyPOS = strNote.IndexOf(strKey + "S:");
				}

				// The serial section ends where the pallet label begins if that label comes later;
				// otherwise it runs to the end of the note.
				var palletPOS = strNote.IndexOf("PALLET NO:");
				if (palletPOS < 0)
				{
					palletPOS = strNote.IndexOf("PALLET NOS:");
				}

				if (keyPOS > -1)
				{

					var toRemoveSerialsWithCommas = strNote.Substring(keyPOS);
				

					if (palletPOS > keyPOS)
					{
						toRemoveSerialsWithCommas = strNote.Substring(keyPOS, palletPOS - keyPOS);
					}

					// The serial branch strips the label together with its trailing space, while
					// the pallet branch below strips it without one.
					toRemoveSerialsWithCommas = toRemoveSerialsWithCommas.Replace(strKey + "S: ", "").Trim();
					toRemoveSerialsWithCommas = toRemoveSerialsWithCommas.Replace(strKey + ": ", "").Trim();
					var SerialsArr = toRemoveSerialsWithCommas.Split(',').ToList();

					// Entries are matched by comparing both sides after Converters.ConvertToLong,
					// and only the first match is removed.
					var valueToRemove = SerialsArr.Find(i => Converters.ConvertToLong(i) == Converters.ConvertToLong(strValue));

					if (valueToRemove != null)
					{
						SerialsArr.Remove(valueToRemove);
					}

					// For "SERIAL NO: 12,14 PALLET NO: 3" and value "14", the section is "12,14",
					// which becomes "12" at position 11. The note becomes "SERIAL NO: 12 PALLET
					// NO: 3".
					var serialsNew = string.Join(",", SerialsArr).Trim();

					// The replacement is made only at this section's position in the note.
					var sectionPOS = strNote.IndexOf(toRemoveSerialsWithCommas, keyPOS);
					strNote = strNote.Remove(sectionPOS, toRemoveSerialsWithCommas.Length).Insert(sectionPOS, serialsNew);
					// When the list becomes empty, the serial label itself is removed from the
					// note.
					if (serialsNew.Trim() == "" || serialsNew.Trim() == string.Empty)
					{
						strNote = strNote.Replace(strKey + "S: ", "").Trim();
						strNote = strNote.Replace(strKey + ": ", "").Trim();
					}
				}
			}
			else if (strKey == "PALLET NO")
			{
				var keyPOS = strNote.IndexOf(strKey + ":");
				if (keyPOS < 0)
				{
					keyPOS = strNote.IndexOf(strKey + "S:");
				}

				var serialPOS = strNote.IndexOf("SERIAL NO:");
				if (serialPOS < 0)
				{
					serialPOS = strNote.IndexOf("SERIAL NOS:");
				}

				if (keyPOS > -1)
				{
					var toRemovePalletsWithCommas = strNote.Substring(keyPOS);

					if (serialPOS > keyPOS)
					{
						toRemovePalletsWithCommas = strNote.Substring(keyPOS, serialPOS - keyPOS);
					}

					toRemovePalletsWithCommas = toRemovePalletsWithCommas.Replace(strKey + "S:", "").Trim();
					toRemovePalletsWithCommas = toRemovePalletsWithCommas.Replace(strKey + ":", "").Trim();
					var PalletsArr = toRemovePalletsWithCommas.Split(',').ToList();

					var valueToRemove = PalletsArr.Find(i => Converters.ConvertToLong(i) == Converters.ConvertToLong(strValue));

					if (valueToRemove != null)
					{
						PalletsArr.Remove(valueToRemove);
					}

					var palletsNew = string.Join(",", PalletsArr).Trim();

					var sectionPOS = strNote.IndexOf(toRemovePalletsWithCommas, keyPOS);
					strNote = strNote.Remove(sectionPOS, toRemovePalletsWithCommas.Length).Insert(sectionPOS, palletsNew);
				}

			}

			// This runs for every key. If no numbers remain under the key's label, the label text
			// is removed in both its singular and plural forms.
			if (ReturnSerialNumbers(strKey, strNote).Count == 0)
			{
				strNote = strNote.Replace(strKey + "S:", "").Trim();
				strNote = strNote.Replace(strKey + ":", "").Trim();
			}

			return strNote.Trim();
		}

		/// <summary>
		/// Parses the numbers listed after a key's label, in the order they appear. The result is
		/// empty if the label is missing.
		/// </summary>
		public static List<long> ReturnSerialNumbers(string strKey, string strNote)
		{
			var serialsArr = new List<long>();

			//SUP: CODE: AAAA
			//ASSETS: CODE: CSCD
			//SERIAL NO: 12,14,15
			//PALLET NO: 12,13

			//find key in note
			var sbNote = new StringBuilder(strNote.Trim());
			var keyPOS = sbNote.ToString().IndexOf(strKey + ":");
			if (keyPOS < 0)
			{
				keyPOS = sbNote.ToString().IndexOf(strKey + "S:");
			}

			if (keyPOS < 0)
			{
				return serialsArr;
			}

			if (strKey == "SERIAL NO")
			{
				// The note is cut at the other list's label only when that label comes after the
				// key, so the other list is not parsed as part of this one.
				var palletPOS = sbNote.ToString().IndexOf("PALLET NO");
				if (palletPOS > keyPOS)
				{
					sbNote.Remove(palletPOS, sbNote.Length - palletPOS);
				}
			}
			else
			{
				var serialPOS = sbNote.ToString().IndexOf("SERIAL NO");
				if (serialPOS > keyPOS)
				{
					sbNote.Remove(serialPOS, sbNote.Length - serialPOS);
				}
			}

			// For "SERIAL NO: 12,14,15 PALLET NO: 12,13", the text is cut to "SERIAL NO: 12,14,15
			// ". After removing the key, every "S", "E" and colon is stripped, which leaves
			// "12,14,15" to be split on commas.
			sbNote.Remove(0, keyPOS);
			sbNote.Replace(strKey, "");
			sbNote.Replace("S", "");
			sbNote.Replace("E", "");
			var serialsWithPallet = sbNote.ToString().Trim().Replace(":", "");
			var serialString = serialsWithPallet.Trim();
			var serialStringArr = serialString.Split(',');

			foreach (var entry in serialStringArr)
			{
				var serialValue = Converters.ConvertToLong(entry.Trim());

				//if cannot convert to long means there should be also size besides serialno
				if (serialValue < 0)
				{
					// An entry such as "12 L" is split on spaces, and its first word is kept if it
					// converts to a non-negative number.
					var entryWords = entry.Trim().Split(' ');

					if (entryWords.Length > 0)
					{
						//get serial no from array
						serialValue = Converters.ConvertToLong(entryWords[0]);

						if (serialValue > -1)
						{
							serialsArr.Add(serialValue);
						}
					}
				}
				else
				{
					serialsArr.Add(serialValue);
				}

			}

			return serialsArr;
		}

		/// <summary>
		/// Inserts strNewValue directly before the first run of digits after the key that equals
		/// strOldValue. Any other character ends a run, so in "12,13" each number is its own run.
		/// </summary>
		public static string InsertNoteInfront(string strKey, string strOldValue, string strNewValue, string strNote)
		{
			var sbNote = new StringBuilder(strNote);
			var lenOfKey = strKey.Length;
			var POS = sbNote.ToString().IndexOf(strKey);

			if (POS < 0)
			{
				lenOfKey = (strKey + ":").Length;
				POS = sbNote.ToString().IndexOf(strKey + ":");
			}

			if (POS < 0)
			{
				lenOfKey = (strKey + "S:").Length;
				POS = sbNote.ToString().IndexOf(strKey + "S:");
			}

			if (POS < 0)
			{
				return strNote;
			}

			// The scan starts just after the matched key text.
			POS += lenOfKey;

			var sbDigits = new StringBuilder("");

			// With key "SERIAL NO", old value "14", new value "X" and note "SERIAL NO: 12,14", the
			// run "12" fails, the comma clears it, and "14" matches at the end. The result is
			// "SERIAL NO: 12,X14".
			for (int i = POS; i < sbNote.Length; i++)
			{
				if (Char.IsNumber(sbNote[i]) && !Char.IsWhiteSpace(sbNote[i]))
				{
					sbDigits.Append(sbNote[i]);
				}

				var strDigits = sbDigits.ToString();

				if (strDigits.Equals(strOldValue) && (i + 1 == sbNote.Length || !Char.IsNumber(sbNote[i + 1])))
				{
					// Only the first matching run is prefixed, so a later list of the note (such as
					// PALLET NO) keeps its numbers.
					sbNote.Insert(i - (strDigits.Length - 1), strNewValue);
					break;
				}

				// The buffer is cleared only after the comparison, so a run is tested at its last
				// digit before a non-digit resets it.
				if (!Char.IsNumber(sbNote[i]))
				{
					sbDigits.Clear();
				}
			}

			return sbNote.ToString();
		}



        /// <summary>
        /// A DataRow gives column=value pairs and a SqlCommand gives its SQL plus parameter=value
        /// pairs. Any other object gives its public properties through reflection. Pairs are joined
        /// with commas and no spaces.
        /// </summary>
        public static string GetSummaryOfObject(object oObject)
		{
			List<string> lstPairs = new List<string>();

			if (oObject is System.Data.DataRow drRow)
			{
				foreach (System.Data.DataColumn dcCol in drRow.Table.Columns)
				{
					lstPairs.Add($"{dcCol.ColumnName} = {drRow[dcCol.ColumnName].ToString()}");
				}
			}
			else if (oObject is Databases.SQLServer.WebService.SqlCommand scComm)
			{
				lstPairs.Add($"SQL: {scComm.SQL}");
				foreach (Databases.SQLServer.WebService.SqlParameter sqlParam in scComm.Parameters)
				{
					lstPairs.Add($"{sqlParam.ParameterName} = {sqlParam.Value?.ToString()}");
				}
			}
			else
			{
				foreach (System.Reflection.PropertyInfo piProp in oObject.GetType().GetProperties())
				{
					lstPairs.Add($"{piProp.Name} = {piProp.GetValue(oObject)?.ToString()}");
				}
			}

			return string.Join(",", lstPairs);
		}

		/// <summary>
		/// Returns at once if access is already granted. On iOS a denial is returned without asking
		/// again, because iOS does not show the prompt a second time; elsewhere the user is asked
		/// and the new status is returned.
		/// </summary>
		public static async Task<PermissionStatus> CheckAndRequestWritePermission()
		{
			PermissionStatus status = await Permissions.CheckStatusAsync<Permissions.StorageWrite>();
			if (status == PermissionStatus.Granted)
				return status;

			if (status == PermissionStatus.Denied && DeviceInfo.Platform == DevicePlatform.iOS)
			{
				return status;
			}

			Permissions.ShouldShowRationale<Permissions.StorageWrite>();

			status = await Permissions.RequestAsync<Permissions.StorageWrite>();
			return status;
		}

        /// <summary>
        /// Same check-then-request flow as the write permission, for storage read access.
        /// </summary>
        public static async Task<PermissionStatus> CheckAndRequestReadPermission()
        {
            PermissionStatus status = await Permissions.CheckStatusAsync<Permissions.StorageRead>();
            if (status == PermissionStatus.Granted)
                return status;

            if (status == PermissionStatus.Denied && DeviceInfo.Platform == DevicePlatform.iOS)
            {
                return status;
            }

            Permissions.ShouldShowRationale<Permissions.StorageRead>();

            status = await Permissions.RequestAsync<Permissions.StorageRead>();
            return status;
        }

		/// <summary>
		/// Same check-then-request flow, for phone access.
		/// </summary>
		public static async Task<PermissionStatus> CheckAndRequestPhonePermission()
		{
			PermissionStatus status = await Permissions.CheckStatusAsync<Permissions.Phone>();
			if (status == PermissionStatus.Granted)
				return status;

			if (status == PermissionStatus.Denied && DeviceInfo.Platform == DevicePlatform.iOS)
			{
				return status;
			}

			Permissions.ShouldShowRationale<Permissions.Phone>();

			status = await Permissions.RequestAsync<Permissions.Phone>();
			return status;
		}


        /// <summary>
        /// Uses the runtime type's Equals override, so strings and boxed numbers compare by value
        /// and other objects by reference unless they override it.
        /// </summary>
        public static bool IsMatch(object objOne, object objTwo)
        {
			return objOne.Equals(objTwo);
        }
        public static bool CompareStrings(string strOne, string strTwo)
        {
            // Compares case-insensitively by upper-casing both strings in the current culture.
            return strOne.ToUpper() == strTwo.ToUpper();
        }
    }
}
