/*
 * Inserts one row into the KILL table from the values passed in and returns the identity value the
 * database assigns to that row. The method is static and keeps no state between calls. Each call
 * builds its own connection from the given connection string, opens it, runs one command and then
 * disposes the command and the connection. Every column value goes in as a named, typed parameter.
 * Each nullable argument, and all but three of the string arguments, is turned into DBNull.Value
 * when null. The INSERT and a SELECT SCOPE_IDENTITY() run as one batch, so the new ID comes back
 * from the same scalar execution, and any exception is passed on to the caller.
 */
using System;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System.Data;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLKill
    {
        #region Methods

        /// <summary>
        /// Adds the Kill record to the database table.
        /// </summary>
        /// <returns>The ID of the newly added Kill record.</returns>
        public static async Task<long> InsertAsync(string strConnection, string strfldKillNLISNo, DateTime dtfldKillDate, decimal decfldKillWeight, Int16 shtfldKillFatScore, Int16 shtfldOperatorCode, bool? blnfldKillNLISExported, string strfldRFID, string strfldGradeCode, string strfldBruiseRight, string strfldBruiseLeft, int? intfldBodyNo, Int16? shtfldMSAOSS, bool? blnfldMSAFatDist, Int16? shtfldMSAHumpHeight, string strfldMSADNABarcode, string strfldMSAMeatColour, decimal? decfldMSAPHU, decimal? decfldMSAAUSMB, int? intfldMSAMB, int? intfldKillTrim, int? intfldKillDentition, string strfldKillNote, decimal? decfldPriceAdjust, string strfldMuscleScore, long? lngfldLotID, decimal? decfldKillRightSideWeight, decimal? decfldKillLeftSideWeight, string strfldMSABoningGroup, string strfldEarTag, string strfldKillNLISUploadNo, string strfldKillLeftCondemedReason, string strfldKillLeftCondemed, string strfldKillRightCondemedReason, string strfldKillRightCondemed, string strfldKillTailtag, decimal? decfldKillTareWeight, bool? blnfldKillDataModified, Int16? shtfldMSAGradeCode, Int16? shtfldMSARib, Int16? shtfldMSARibFat, Int16? shtfldMSAEMA, Int16? shtfldMSAFatColour, decimal? decfldMSALoinTemp, string strfldMSAGrader, string strfldKillSex, int? intfldMSAChainNo, int? intfldMSAHidePullerDamage, int? intfldMSAFailMisc, string strfldMSAButtShape, int? intfldMSAWeightClass, int? intfldMSAIndex, string strfldMSAFatClass, string strfldKillDamageNote, long? lngfldKillDestinationID, decimal? decfldKillLiveWgt, string strKillRFIDRight, string strKillRFIDLeft)
        {
            // Holds the fixed command text. No argument is ever joined into this string; values
            // reach the server only through the named parameters added below.
            string strSQLStatement;
            // Starts at -1. Its only other assignment is the converted scalar result inside the
            // command block.
            long lngReturnValue = -1;

            // The try covers opening the connection, building the parameters and running the
            // batch. An exception from any of these steps goes to the single catch at the bottom.
            try
            {
                // Columns and VALUES placeholders pair by position: the nth column gets the nth
                // placeholder, so a new column needs both entries added at the same index.
                // Placeholders are matched to parameters by name, so each @name here needs a
                // Parameters.Add with exactly that name below. SCOPE_IDENTITY() returns the last
                // identity value made in the current scope, so an identity made by a trigger on
                // KILL does not replace the new row's ID. Keeping it in the same batch as the
                // INSERT is what puts it in that scope.
                strSQLStatement = "INSERT INTO [KILL] ([fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft]) VALUES (@fldKillNLISNo, @fldKillDate, @fldKillWeight, @fldKillFatScore, @fldOperatorCode, @fldKillNLISExported, @fldRFID, @fldGradeCode, @fldBruiseRight, @fldBruiseLeft, @fldBodyNo, @fldMSAOSS, @fldMSAFatDist, @fldMSAHumpHeight, @fldMSADNABarcode, @fldMSAMeatColour, @fldMSAPHU, @fldMSAAUSMB, @fldMSAMB, @fldKillTrim, @fldKillDentition, @fldKillNote, @fldPriceAdjust, @fldMuscleScore, @fldLotID, @fldKillRightSideWeight, @fldKillLeftSideWeight, @fldMSABoningGroup, @fldEarTag, @fldKillNLISUploadNo, @fldKillLeftCondemedReason, @fldKillLeftCondemed, @fldKillRightCondemedReason, @fldKillRightCondemed, @fldKillTailtag, @fldKillTareWeight, @fldKillDataModified, @fldMSAGradeCode, @fldMSARib, @fldMSARibFat, @fldMSAEMA, @fldMSAFatColour, @fldMSALoinTemp, @fldMSAGrader, @fldKillSex, @fldMSAChainNo, @fldMSAHidePullerDamage, @fldMSAFailMisc, @fldMSAButtShape, @fldMSAWeightClass, @fldMSAIndex, @fldMSAFatClass, @fldKillDamageNote, @fldKillDestinationID, @fldKillLiveWgt, @KillRFIDRight, @KillRFIDLeft); SELECT SCOPE_IDENTITY();";

                // The connection is made fresh for each call from strConnection. The using block
                // disposes it when the block ends, whether it ends normally or through an
                // exception.
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    // Open is called synchronously rather than awaited. Opening the connection and
                    // building all the parameters therefore run on the calling thread, and the
                    // method first yields at ExecuteScalarAsync.
                    scConnection.Open();

                    // The null third argument attaches no transaction. The insert stands on its
                    // own under the server's autocommit and is not undone by anything the caller
                    // does afterwards.
                    using (SqlCommand scCommand = new SqlCommand(strSQLStatement, scConnection, null))
                    {
                        // Sets the timeout the command is given for the batch. If the limit is
                        // exceeded, the exception leaves through the catch below like any other
                        // failure.
                        scCommand.CommandTimeout = 30;

                        // A null string is replaced with DBNull.Value, which is how ADO.NET
                        // expresses a SQL NULL column value. This if/else shape repeats for the
                        // remaining optional arguments; only the parameter name, the SqlDbType and
                        // the argument change.
                        if (strfldKillNLISNo == null)
                            scCommand.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar).Value = strfldKillNLISNo;

                        // The date and the next three values are non-nullable arguments, so they
                        // are bound directly with no DBNull branch. SqlDbType.DateTime covers only
                        // the years 1753 to 9999, so a DateTime outside that range, such as an
                        // uninitialised 0001-01-01, cannot be sent for this column.
                        scCommand.Parameters.Add("@fldKillDate", SqlDbType.DateTime).Value = dtfldKillDate;
                        // SqlDbType.Money keeps four decimal places. A weight such as 245.12345
                        // therefore cannot be stored exactly, while 245.1234 can.
                        scCommand.Parameters.Add("@fldKillWeight", SqlDbType.Money).Value = decfldKillWeight;
                        // Int16 maps one-to-one onto SmallInt, which has the same range of -32768
                        // to 32767. No Int16 argument can overflow this parameter type, and the
                        // same holds for every SmallInt parameter below.
                        scCommand.Parameters.Add("@fldKillFatScore", SqlDbType.SmallInt).Value = shtfldKillFatScore;
                        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = shtfldOperatorCode;

                        // Assigning a non-null bool? to Value boxes the underlying bool, so the
                        // Bit parameter receives a plain true or false, sent as 1 or 0. A null
                        // takes the DBNull branch and the column gets NULL.
                        if (blnfldKillNLISExported == null)
                            scCommand.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit).Value = blnfldKillNLISExported;

                        // The RFID string follows the same rule as the NLIS number: null becomes
                        // NULL, and any other value, including an empty string, is sent as given.
                        if (strfldRFID == null)
                            scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strfldRFID;

                        // The grade code and the two bruise strings are bound without the null
                        // check used for the other strings. Each argument is handed to its
                        // parameter exactly as passed.
                        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value = strfldGradeCode;

                        scCommand.Parameters.Add("@fldBruiseRight", SqlDbType.NVarChar).Value = strfldBruiseRight;

                        scCommand.Parameters.Add("@fldBruiseLeft", SqlDbType.NVarChar).Value = strfldBruiseLeft;

                        // Example: intfldBodyNo = 42 gives @fldBodyNo as Int 42, and intfldBodyNo
                        // = null writes NULL into fldBodyNo. Boxing a non-null int? yields a plain
                        // int, so the parameter never holds a Nullable wrapper.
                        if (intfldBodyNo == null)
                            scCommand.Parameters.Add("@fldBodyNo", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldBodyNo", SqlDbType.Int).Value = intfldBodyNo;

                        // The Int16? scores use the same SmallInt mapping as the non-nullable
                        // ones, with null as the only extra case.
                        if (shtfldMSAOSS == null)
                            scCommand.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt).Value = shtfldMSAOSS;

                        // Same bool? handling as the NLIS exported flag: true becomes 1, false
                        // becomes 0, and null becomes NULL.
                        if (blnfldMSAFatDist == null)
                            scCommand.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit).Value = blnfldMSAFatDist;

                        if (shtfldMSAHumpHeight == null)
                            scCommand.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt).Value = shtfldMSAHumpHeight;

                        if (strfldMSADNABarcode == null)
                            scCommand.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar).Value = strfldMSADNABarcode;

                        if (strfldMSAMeatColour == null)
                            scCommand.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar).Value = strfldMSAMeatColour;

                        // Decimal? measurements are sent as Money, so the four-decimal limit
                        // applies to them too. Money is signed, so negative values are accepted by
                        // the parameter type.
                        if (decfldMSAPHU == null)
                            scCommand.Parameters.Add("@fldMSAPHU", SqlDbType.Money).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAPHU", SqlDbType.Money).Value = decfldMSAPHU;

                        if (decfldMSAAUSMB == null)
                            scCommand.Parameters.Add("@fldMSAAUSMB", SqlDbType.Money).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAAUSMB", SqlDbType.Money).Value = decfldMSAAUSMB;

                        // Int? values go out as Int, the same 32-bit range as C# int, so any value
                        // that reaches here fits the parameter type.
                        if (intfldMSAMB == null)
                            scCommand.Parameters.Add("@fldMSAMB", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAMB", SqlDbType.Int).Value = intfldMSAMB;

                        if (intfldKillTrim == null)
                            scCommand.Parameters.Add("@fldKillTrim", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillTrim", SqlDbType.Int).Value = intfldKillTrim;

                        if (intfldKillDentition == null)
                            scCommand.Parameters.Add("@fldKillDentition", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillDentition", SqlDbType.Int).Value = intfldKillDentition;

                        if (strfldKillNote == null)
                            scCommand.Parameters.Add("@fldKillNote", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillNote", SqlDbType.NVarChar).Value = strfldKillNote;

                        // The price adjustment is also Money, so a negative adjustment such as
                        // -12.5 is representable, and anything past four decimals is not kept
                        // exactly.
                        if (decfldPriceAdjust == null)
                            scCommand.Parameters.Add("@fldPriceAdjust", SqlDbType.Money).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldPriceAdjust", SqlDbType.Money).Value = decfldPriceAdjust;

                        if (strfldMuscleScore == null)
                            scCommand.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar).Value = strfldMuscleScore;

                        // Long? IDs are bound as BigInt, which has the same 64-bit range as long,
                        // so any supplied ID fits. A null ID stores NULL rather than zero.
                        if (lngfldLotID == null)
                            scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt).Value = lngfldLotID;

                        if (decfldKillRightSideWeight == null)
                            scCommand.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money).Value = decfldKillRightSideWeight;

                        if (decfldKillLeftSideWeight == null)
                            scCommand.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money).Value = decfldKillLeftSideWeight;

                        if (strfldMSABoningGroup == null)
                            scCommand.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar).Value = strfldMSABoningGroup;

                        if (strfldEarTag == null)
                            scCommand.Parameters.Add("@fldEarTag", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldEarTag", SqlDbType.NVarChar).Value = strfldEarTag;

                        if (strfldKillNLISUploadNo == null)
                            scCommand.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar).Value = strfldKillNLISUploadNo;

                        if (strfldKillLeftCondemedReason == null)
                            scCommand.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar).Value = strfldKillLeftCondemedReason;

                        if (strfldKillLeftCondemed == null)
                            scCommand.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar).Value = strfldKillLeftCondemed;

                        if (strfldKillRightCondemedReason == null)
                            scCommand.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar).Value = strfldKillRightCondemedReason;

                        if (strfldKillRightCondemed == null)
                            scCommand.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar).Value = strfldKillRightCondemed;

                        if (strfldKillTailtag == null)
                            scCommand.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar).Value = strfldKillTailtag;

                        // The tare weight follows the same Money rule as the other weights: null
                        // gives NULL, and a value gives a four-decimal money amount.
                        if (decfldKillTareWeight == null)
                            scCommand.Parameters.Add("@fldKillTareWeight", SqlDbType.Money).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillTareWeight", SqlDbType.Money).Value = decfldKillTareWeight;

                        // The data-modified flag is stored as Bit, with null kept distinct from
                        // false.
                        if (blnfldKillDataModified == null)
                            scCommand.Parameters.Add("@fldKillDataModified", SqlDbType.Bit).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillDataModified", SqlDbType.Bit).Value = blnfldKillDataModified;

                        // The grade code here is the Int16? argument bound to fldMSAGradeCode. It
                        // is separate from the string grade code bound to fldGradeCode earlier.
                        if (shtfldMSAGradeCode == null)
                            scCommand.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt).Value = shtfldMSAGradeCode;

                        if (shtfldMSARib == null)
                            scCommand.Parameters.Add("@fldMSARib", SqlDbType.SmallInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSARib", SqlDbType.SmallInt).Value = shtfldMSARib;

                        if (shtfldMSARibFat == null)
                            scCommand.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt).Value = shtfldMSARibFat;

                        if (shtfldMSAEMA == null)
                            scCommand.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt).Value = shtfldMSAEMA;

                        if (shtfldMSAFatColour == null)
                            scCommand.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt).Value = shtfldMSAFatColour;

                        // The loin temperature is a decimal? sent as Money, so a reading such as
                        // 3.25 or -1.5 is stored with up to four decimal places.
                        if (decfldMSALoinTemp == null)
                            scCommand.Parameters.Add("@fldMSALoinTemp", SqlDbType.Money).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSALoinTemp", SqlDbType.Money).Value = decfldMSALoinTemp;

                        if (strfldMSAGrader == null)
                            scCommand.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar).Value = strfldMSAGrader;

                        if (strfldKillSex == null)
                            scCommand.Parameters.Add("@fldKillSex", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillSex", SqlDbType.NVarChar).Value = strfldKillSex;

                        // The chain number and the following Int? fields are bound as Int, each
                        // with its own null-to-NULL branch.
                        if (intfldMSAChainNo == null)
                            scCommand.Parameters.Add("@fldMSAChainNo", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAChainNo", SqlDbType.Int).Value = intfldMSAChainNo;

                        if (intfldMSAHidePullerDamage == null)
                            scCommand.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int).Value = intfldMSAHidePullerDamage;

                        if (intfldMSAFailMisc == null)
                            scCommand.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int).Value = intfldMSAFailMisc;

                        if (strfldMSAButtShape == null)
                            scCommand.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar).Value = strfldMSAButtShape;

                        if (intfldMSAWeightClass == null)
                            scCommand.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int).Value = intfldMSAWeightClass;

                        if (intfldMSAIndex == null)
                            scCommand.Parameters.Add("@fldMSAIndex", SqlDbType.Int).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAIndex", SqlDbType.Int).Value = intfldMSAIndex;

                        if (strfldMSAFatClass == null)
                            scCommand.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar).Value = strfldMSAFatClass;

                        if (strfldKillDamageNote == null)
                            scCommand.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar).Value = strfldKillDamageNote;

                        // The destination ID uses BigInt like the lot ID, with the same full long
                        // range and the same null handling.
                        if (lngfldKillDestinationID == null)
                            scCommand.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt).Value = lngfldKillDestinationID;

                        // The live weight is bound as SqlDbType.Decimal, unlike the other weights,
                        // so the parameter type does not cap it at four decimal places. The
                        // column's own precision and scale decide what is finally stored.
                        if (decfldKillLiveWgt == null)
                            scCommand.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal).Value = decfldKillLiveWgt;

                        // The last two parameter names have no fld prefix, matching the
                        // KillRFIDRight and KillRFIDLeft column and placeholder names in the
                        // statement. A rename on either side must keep all three spellings in
                        // step.
                        if (strKillRFIDRight == null)
                            scCommand.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar).Value = strKillRFIDRight;

                        // This is the last parameter. After it, every placeholder in the statement
                        // has a matching named parameter.
                        if (strKillRFIDLeft == null)
                            scCommand.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar).Value = DBNull.Value;
                        else
                            scCommand.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar).Value = strKillRFIDLeft;

                        // The scalar result of the batch, which is the SCOPE_IDENTITY() value, is
                        // converted to string and passed to Converters.ConvertToLong. If the INSERT
                        // fails, an exception is raised before this assignment, and the -1 default
                        // is never returned from here.
                        lngReturnValue = Converters.ConvertToLong(Convert.ToString(await scCommand.ExecuteScalarAsync()));
                    }

                    // Closes the connection once the identity has been read. If an exception is
                    // thrown earlier, this line is skipped and only the using block's disposal
                    // runs.
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Every exception is thrown again, so the caller sees the failure and never gets
                // the -1 default. Nothing is logged, retried or rolled back here.
                throw ex;
            }

            // Reached only after the batch has run and its result has been converted. The value
            // returned is whatever Converters.ConvertToLong produced from the text of the
            // SCOPE_IDENTITY() result.
            return lngReturnValue;
        }

        #endregion
    }
}
