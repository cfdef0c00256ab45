/*
 * Inserts one row into the KILL table over a connection the caller supplies and returns the
 * identity value the database assigns to that row. The single method builds one SQL batch: a
 * 57-column INSERT followed by SELECT SCOPE_IDENTITY(). It binds each column to a named parameter,
 * runs the batch as a scalar query and turns the scalar into a long through
 * Converters.ConvertToLong. Nullable arguments, and most string arguments, are bound as
 * DBNull.Value when they are null, so those columns receive SQL NULL. The connection is neither
 * opened nor closed here, so the caller owns its state and lifetime.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLKill
    {
        /// <summary>
        /// Takes the connection plus one argument per KILL column, in the same order as the column
        /// list in the SQL text. Only the kill date, kill weight, fat score and operator code are
        /// non-nullable value types, so those four columns always get a concrete value. Each
        /// nullable value-type argument may be null and then becomes SQL NULL. The returned long is
        /// the new row's identity as read back from SCOPE_IDENTITY(). Failures from the command are
        /// not caught here and reach the caller through the awaited task.
        /// </summary>
        public static async Task<long> InsertAsync(SqlConnection scConnection, string strfldKillNLISNo,
            DateTime dtfldKillDate,
            decimal decfldKillWeight,
            short shtfldKillFatScore,
            short shtfldOperatorCode,
            bool? blnfldKillNLISExported,
            string strfldRFID,
            string strfldGradeCode,
            string strfldBruiseRight,
            string strfldBruiseLeft,
            int? intfldBodyNo,
            short? shtfldMSAOSS,
            bool? blnfldMSAFatDist,
            short? shtfldMSAHumpHeight,
            string strfldMSADNABarcode,
            string strfldMSAMeatColour,
            decimal? decfldMSAPHU,
            decimal? decfldMSAAUSMB,
            int? intfldMSAMB,
            int? intfldKillTrim,
            int? intfldKillDentition,
            string strfldKillNote,
            decimal? decfldPriceAdjust,
            string strfldMuscleScore,
            long? lngfldLotID,
            decimal? decfldKillRightSideWeight,
            decimal? decfldKillLeftSideWeight,
            string strfldMSABoningGroup,
            string strfldEarTag,
            string strfldKillNLISUploadNo,
            string strfldKillLeftCondemedReason,
            string strfldKillLeftCondemed,
            string strfldKillRightCondemedReason,
            string strfldKillRightCondemed,
            string strfldKillTailtag,
            decimal? decfldKillTareWeight,
            bool? blnfldKillDataModified,
            short? shtfldMSAGradeCode,
            short? shtfldMSARib,
            short? shtfldMSARibFat,
            short? shtfldMSAEMA,
            short? shtfldMSAFatColour,
            decimal? decfldMSALoinTemp,
            string strfldMSAGrader,
            string strfldKillSex,
            int? intfldMSAChainNo,
            int? intfldMSAHidePullerDamage,
            int? intfldMSAFailMisc,
            string strfldMSAButtShape,
            int? intfldMSAWeightClass,
            int? intfldMSAIndex,
            string strfldMSAFatClass,
            string strfldKillDamageNote,
            long? lngfldKillDestinationID,
            decimal? decfldKillLiveWgt,
            string strKillRFIDRight,
            string strKillRFIDLeft)
        {
            string strSQL;
            // Starts at -1, but the only path to the return passes the assignment from the scalar
            // result first. If the command throws, the exception leaves the method and this value
            // is never returned.
            long lngLastInsertedID = -1;

            // One batch does both the insert and the identity read, so they run in the same scope
            // on the same connection and one scalar call returns the new key. Columns and
            // placeholders pair by position: the nth bracketed column takes the nth @ value.
            // Adding or removing a column therefore means changing the column list, the VALUES
            // list, the method signature and one Parameters.Add block together. SCOPE_IDENTITY()
            // reports the identity created in this batch's own scope, so identities that triggers
            // produce in other scopes do not replace it.
            strSQL = "INSERT INTO [KILL] ([fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft]) VALUES " +
                    "(@fldKillNLISNo, @fldKillDate, @fldKillWeight, @fldKillFatScore, @fldOperatorCode, @fldKillNLISExported, @fldRFID, @fldGradeCode, @fldBruiseRight, @fldBruiseLeft, @fldBodyNo, @fldMSAOSS, @fldMSAFatDist, @fldMSAHumpHeight, @fldMSADNABarcode, @fldMSAMeatColour, @fldMSAPHU, @fldMSAAUSMB, @fldMSAMB, @fldKillTrim, @fldKillDentition, @fldKillNote, @fldPriceAdjust, @fldMuscleScore, @fldLotID, @fldKillRightSideWeight, @fldKillLeftSideWeight, @fldMSABoningGroup, @fldEarTag, @fldKillNLISUploadNo, @fldKillLeftCondemedReason, @fldKillLeftCondemed, @fldKillRightCondemedReason, @fldKillRightCondemed, @fldKillTailtag, @fldKillTareWeight, @fldKillDataModified, @fldMSAGradeCode, @fldMSARib, @fldMSARibFat, @fldMSAEMA, @fldMSAFatColour, @fldMSALoinTemp, @fldMSAGrader, @fldKillSex, @fldMSAChainNo, @fldMSAHidePullerDamage, @fldMSAFailMisc, @fldMSAButtShape, @fldMSAWeightClass, @fldMSAIndex, @fldMSAFatClass, @fldKillDamageNote, @fldKillDestinationID, @fldKillLiveWgt, @KillRFIDRight, @KillRFIDLeft); SELECT SCOPE_IDENTITY();";

            // The using block disposes the command when it ends, whether it ends normally or
            // because a parameter add or the execution throws.
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection, null))    {
                // Set before execution because it governs the ExecuteScalarAsync call at the end
                // of this block.
                scCommand.CommandTimeout = 30;

                // A null string is replaced by DBNull.Value, the ADO.NET marker for SQL NULL, so a
                // missing NLIS number is stored as NULL rather than leaving the placeholder
                // without a value. An empty string is not null and is stored as an empty string.
                if (strfldKillNLISNo == null)
                {
                    scCommand.Parameters.Add("@fldKillNLISNo", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillNLISNo", System.Data.SqlDbType.NVarChar).Value = strfldKillNLISNo;
                }        
                                                                                   
                // The kill date is a non-nullable DateTime and is always bound. SQL datetime
                // covers a narrower range than .NET DateTime and keeps time only in steps of
                // roughly three milliseconds. So default(DateTime) cannot be stored, and finer
                // detail in the time is lost.
                scCommand.Parameters.Add("@fldKillDate", System.Data.SqlDbType.DateTime).Value = dtfldKillDate;


                // The weights and the other decimal amounts, except live weight, are bound as SQL
                // money, which keeps four decimal places. A weight entered with more digits after
                // the point does not keep them all.
                scCommand.Parameters.Add("@fldKillWeight", System.Data.SqlDbType.Money).Value = decfldKillWeight;


                // A C# short maps one-to-one onto SmallInt, so any value from -32768 to 32767 fits
                // without conversion.
                scCommand.Parameters.Add("@fldKillFatScore", System.Data.SqlDbType.SmallInt).Value = shtfldKillFatScore;


                // The operator code is required, like the fat score. An operator code of 0 is
                // still a value and is stored as 0, not NULL.
                scCommand.Parameters.Add("@fldOperatorCode", System.Data.SqlDbType.SmallInt).Value = shtfldOperatorCode;


                // A nullable bool that holds null would box to a plain null reference, not to
                // DBNull.Value, so each nullable argument gets this explicit check. When a value
                // is present, the Bit column gets 1 for true and 0 for false.
                if (blnfldKillNLISExported == null)
                {
                    scCommand.Parameters.Add("@fldKillNLISExported", System.Data.SqlDbType.Bit).Value = DBNull.Value;
                }
                else
                {
                    // Assigning the bool? itself boxes its underlying bool, so true reaches the
                    // parameter as a boxed true.
                    scCommand.Parameters.Add("@fldKillNLISExported", System.Data.SqlDbType.Bit).Value = blnfldKillNLISExported;
                }        
                                                                                   
                if (strfldRFID == null)
                {
                    scCommand.Parameters.Add("@fldRFID", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldRFID", System.Data.SqlDbType.NVarChar).Value = strfldRFID;
                }        
                                                                                   
                // Grade code and the two bruise strings are the only text arguments bound without
                // the null check. Whatever reference the caller passes for them, null included,
                // becomes the parameter value directly.
                scCommand.Parameters.Add("@fldGradeCode", System.Data.SqlDbType.NVarChar).Value = strfldGradeCode;


                scCommand.Parameters.Add("@fldBruiseRight", System.Data.SqlDbType.NVarChar).Value = strfldBruiseRight;


                scCommand.Parameters.Add("@fldBruiseLeft", System.Data.SqlDbType.NVarChar).Value = strfldBruiseLeft;


                // From here on, nullable int, short, long and decimal arguments follow the pattern
                // of the NLIS export flag. Null becomes DBNull.Value, and a present value is bound
                // under the SqlDbType named in each Add call.
                if (intfldBodyNo == null)
                {
                    scCommand.Parameters.Add("@fldBodyNo", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldBodyNo", System.Data.SqlDbType.Int).Value = intfldBodyNo;
                }        
                                                                                   
                if (shtfldMSAOSS == null)
                {
                    scCommand.Parameters.Add("@fldMSAOSS", System.Data.SqlDbType.SmallInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAOSS", System.Data.SqlDbType.SmallInt).Value = shtfldMSAOSS;
                }        
                                                                                   
                // FatDist is a Bit, so a null nullable bool is the only way to record that the
                // value is unknown here; false stores 0.
                if (blnfldMSAFatDist == null)
                {
                    scCommand.Parameters.Add("@fldMSAFatDist", System.Data.SqlDbType.Bit).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFatDist", System.Data.SqlDbType.Bit).Value = blnfldMSAFatDist;
                }        
                                                                                   
                if (shtfldMSAHumpHeight == null)
                {
                    scCommand.Parameters.Add("@fldMSAHumpHeight", System.Data.SqlDbType.SmallInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAHumpHeight", System.Data.SqlDbType.SmallInt).Value = shtfldMSAHumpHeight;
                }        
                                                                                   
                if (strfldMSADNABarcode == null)
                {
                    scCommand.Parameters.Add("@fldMSADNABarcode", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSADNABarcode", System.Data.SqlDbType.NVarChar).Value = strfldMSADNABarcode;
                }        
                                                                                   
                if (strfldMSAMeatColour == null)
                {
                    scCommand.Parameters.Add("@fldMSAMeatColour", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAMeatColour", System.Data.SqlDbType.NVarChar).Value = strfldMSAMeatColour;
                }        
                                                                                   
                // PHU and AUSMB go through money like the kill weight. For example, 5.55 is stored
                // as 5.5500.
                if (decfldMSAPHU == null)
                {
                    scCommand.Parameters.Add("@fldMSAPHU", System.Data.SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAPHU", System.Data.SqlDbType.Money).Value = decfldMSAPHU;
                }        
                                                                                   
                if (decfldMSAAUSMB == null)
                {
                    scCommand.Parameters.Add("@fldMSAAUSMB", System.Data.SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAAUSMB", System.Data.SqlDbType.Money).Value = decfldMSAAUSMB;
                }        
                                                                                   
                // MSAMB is an int bound as Int, unlike MSAAUSMB just above, which is a decimal
                // bound as money. The two values go to separate columns.
                if (intfldMSAMB == null)
                {
                    scCommand.Parameters.Add("@fldMSAMB", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAMB", System.Data.SqlDbType.Int).Value = intfldMSAMB;
                }        
                                                                                   
                if (intfldKillTrim == null)
                {
                    scCommand.Parameters.Add("@fldKillTrim", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillTrim", System.Data.SqlDbType.Int).Value = intfldKillTrim;
                }        
                                                                                   
                if (intfldKillDentition == null)
                {
                    scCommand.Parameters.Add("@fldKillDentition", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDentition", System.Data.SqlDbType.Int).Value = intfldKillDentition;
                }        
                                                                                   
                // Notes are NVarChar, so text in any script is stored as Unicode. Because of the
                // null check, an empty note and a missing note stay distinct, as an empty string
                // and as NULL.
                if (strfldKillNote == null)
                {
                    scCommand.Parameters.Add("@fldKillNote", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillNote", System.Data.SqlDbType.NVarChar).Value = strfldKillNote;
                }        
                                                                                   
                if (decfldPriceAdjust == null)
                {
                    scCommand.Parameters.Add("@fldPriceAdjust", System.Data.SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldPriceAdjust", System.Data.SqlDbType.Money).Value = decfldPriceAdjust;
                }        
                                                                                   
                if (strfldMuscleScore == null)
                {
                    scCommand.Parameters.Add("@fldMuscleScore", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMuscleScore", System.Data.SqlDbType.NVarChar).Value = strfldMuscleScore;
                }        
                                                                                   
                // Lot ID is a long bound as BigInt, the SQL type with the same 64-bit range, so
                // any value a caller can pass fits the parameter type.
                if (lngfldLotID == null)
                {
                    scCommand.Parameters.Add("@fldLotID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldLotID", System.Data.SqlDbType.BigInt).Value = lngfldLotID;
                }        
                                                                                   
                // The right and left side weights are independent nullable money values. One side
                // can be NULL while the other is set, and nothing here checks them against the
                // kill weight.
                if (decfldKillRightSideWeight == null)
                {
                    scCommand.Parameters.Add("@fldKillRightSideWeight", System.Data.SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillRightSideWeight", System.Data.SqlDbType.Money).Value = decfldKillRightSideWeight;
                }        
                                                                                   
                if (decfldKillLeftSideWeight == null)
                {
                    scCommand.Parameters.Add("@fldKillLeftSideWeight", System.Data.SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLeftSideWeight", System.Data.SqlDbType.Money).Value = decfldKillLeftSideWeight;
                }        
                                                                                   
                if (strfldMSABoningGroup == null)
                {
                    scCommand.Parameters.Add("@fldMSABoningGroup", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSABoningGroup", System.Data.SqlDbType.NVarChar).Value = strfldMSABoningGroup;
                }        
                                                                                   
                // Ear tag and NLIS upload number are stored as text, so leading zeros in a tag
                // such as 0042 are kept instead of being dropped as a numeric column would drop
                // them.
                if (strfldEarTag == null)
                {
                    scCommand.Parameters.Add("@fldEarTag", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldEarTag", System.Data.SqlDbType.NVarChar).Value = strfldEarTag;
                }        
                                                                                   
                if (strfldKillNLISUploadNo == null)
                {
                    scCommand.Parameters.Add("@fldKillNLISUploadNo", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillNLISUploadNo", System.Data.SqlDbType.NVarChar).Value = strfldKillNLISUploadNo;
                }        
                                                                                   
                // Each side has a condemned reason and a condemned value, stored in separate text
                // columns, and the left side is bound before the right. The placeholder names, not
                // the order of Add calls, link each value to its column. Each name here must match
                // the placeholder spelling in the SQL text exactly, Condemed included.
                if (strfldKillLeftCondemedReason == null)
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemedReason", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemedReason", System.Data.SqlDbType.NVarChar).Value = strfldKillLeftCondemedReason;
                }        
                                                                                   
                if (strfldKillLeftCondemed == null)
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemed", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemed", System.Data.SqlDbType.NVarChar).Value = strfldKillLeftCondemed;
                }        
                                                                                   
                if (strfldKillRightCondemedReason == null)
                {
                    scCommand.Parameters.Add("@fldKillRightCondemedReason", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillRightCondemedReason", System.Data.SqlDbType.NVarChar).Value = strfldKillRightCondemedReason;
                }        
                                                                                   
                if (strfldKillRightCondemed == null)
                {
                    scCommand.Parameters.Add("@fldKillRightCondemed", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillRightCondemed", System.Data.SqlDbType.NVarChar).Value = strfldKillRightCondemed;
                }        
                                                                                   
                if (strfldKillTailtag == null)
                {
                    scCommand.Parameters.Add("@fldKillTailtag", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillTailtag", System.Data.SqlDbType.NVarChar).Value = strfldKillTailtag;
                }        
                                                                                   
                // Tare weight is money like the other weights. Nothing here subtracts it from the
                // kill weight; both are stored as given.
                if (decfldKillTareWeight == null)
                {
                    scCommand.Parameters.Add("@fldKillTareWeight", System.Data.SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillTareWeight", System.Data.SqlDbType.Money).Value = decfldKillTareWeight;
                }        
                                                                                   
                // The data-modified flag is a nullable Bit, stored as 1, 0 or NULL.
                if (blnfldKillDataModified == null)
                {
                    scCommand.Parameters.Add("@fldKillDataModified", System.Data.SqlDbType.Bit).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDataModified", System.Data.SqlDbType.Bit).Value = blnfldKillDataModified;
                }        
                                                                                   
                // The MSA grade code is a nullable short bound as SmallInt. It is separate from
                // the text grade code bound earlier without a null check.
                if (shtfldMSAGradeCode == null)
                {
                    scCommand.Parameters.Add("@fldMSAGradeCode", System.Data.SqlDbType.SmallInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAGradeCode", System.Data.SqlDbType.SmallInt).Value = shtfldMSAGradeCode;
                }        
                                                                                   
                if (shtfldMSARib == null)
                {
                    scCommand.Parameters.Add("@fldMSARib", System.Data.SqlDbType.SmallInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSARib", System.Data.SqlDbType.SmallInt).Value = shtfldMSARib;
                }        
                                                                                   
                if (shtfldMSARibFat == null)
                {
                    scCommand.Parameters.Add("@fldMSARibFat", System.Data.SqlDbType.SmallInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSARibFat", System.Data.SqlDbType.SmallInt).Value = shtfldMSARibFat;
                }        
                                                                                   
                if (shtfldMSAEMA == null)
                {
                    scCommand.Parameters.Add("@fldMSAEMA", System.Data.SqlDbType.SmallInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAEMA", System.Data.SqlDbType.SmallInt).Value = shtfldMSAEMA;
                }        
                                                                                   
                if (shtfldMSAFatColour == null)
                {
                    scCommand.Parameters.Add("@fldMSAFatColour", System.Data.SqlDbType.SmallInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFatColour", System.Data.SqlDbType.SmallInt).Value = shtfldMSAFatColour;
                }        
                                                                                   
                // Loin temperature also travels as money, so a reading such as 3.25 is stored as
                // 3.2500. The type also accepts negative readings.
                if (decfldMSALoinTemp == null)
                {
                    scCommand.Parameters.Add("@fldMSALoinTemp", System.Data.SqlDbType.Money).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSALoinTemp", System.Data.SqlDbType.Money).Value = decfldMSALoinTemp;
                }        
                                                                                   
                if (strfldMSAGrader == null)
                {
                    scCommand.Parameters.Add("@fldMSAGrader", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAGrader", System.Data.SqlDbType.NVarChar).Value = strfldMSAGrader;
                }        
                                                                                   
                // Sex is stored as text, and this method checks it against no list of allowed
                // values.
                if (strfldKillSex == null)
                {
                    scCommand.Parameters.Add("@fldKillSex", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillSex", System.Data.SqlDbType.NVarChar).Value = strfldKillSex;
                }        
                                                                                   
                // The chain number and the following MSA integers use Int, which gives them the
                // full 32-bit range of the C# int they come from.
                if (intfldMSAChainNo == null)
                {
                    scCommand.Parameters.Add("@fldMSAChainNo", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAChainNo", System.Data.SqlDbType.Int).Value = intfldMSAChainNo;
                }        
                                                                                   
                if (intfldMSAHidePullerDamage == null)
                {
                    scCommand.Parameters.Add("@fldMSAHidePullerDamage", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAHidePullerDamage", System.Data.SqlDbType.Int).Value = intfldMSAHidePullerDamage;
                }        
                                                                                   
                if (intfldMSAFailMisc == null)
                {
                    scCommand.Parameters.Add("@fldMSAFailMisc", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFailMisc", System.Data.SqlDbType.Int).Value = intfldMSAFailMisc;
                }        
                                                                                   
                if (strfldMSAButtShape == null)
                {
                    scCommand.Parameters.Add("@fldMSAButtShape", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAButtShape", System.Data.SqlDbType.NVarChar).Value = strfldMSAButtShape;
                }        
                                                                                   
                if (intfldMSAWeightClass == null)
                {
                    scCommand.Parameters.Add("@fldMSAWeightClass", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAWeightClass", System.Data.SqlDbType.Int).Value = intfldMSAWeightClass;
                }        
                                                                                   
                if (intfldMSAIndex == null)
                {
                    scCommand.Parameters.Add("@fldMSAIndex", System.Data.SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAIndex", System.Data.SqlDbType.Int).Value = intfldMSAIndex;
                }        
                                                                                   
                if (strfldMSAFatClass == null)
                {
                    scCommand.Parameters.Add("@fldMSAFatClass", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFatClass", System.Data.SqlDbType.NVarChar).Value = strfldMSAFatClass;
                }        
                                                                                   
                // The damage note is separate from the kill note bound earlier; both are nullable
                // NVarChar.
                if (strfldKillDamageNote == null)
                {
                    scCommand.Parameters.Add("@fldKillDamageNote", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDamageNote", System.Data.SqlDbType.NVarChar).Value = strfldKillDamageNote;
                }        
                                                                                   
                // Destination ID is a nullable long bound as BigInt, like the lot ID.
                if (lngfldKillDestinationID == null)
                {
                    scCommand.Parameters.Add("@fldKillDestinationID", System.Data.SqlDbType.BigInt).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDestinationID", System.Data.SqlDbType.BigInt).Value = lngfldKillDestinationID;
                }        
                                                                                   
                // Live weight is the one decimal bound as Decimal rather than Money, so it is not
                // forced into money's four-place form. Its stored precision follows the KILL
                // column's own definition.
                if (decfldKillLiveWgt == null)
                {
                    scCommand.Parameters.Add("@fldKillLiveWgt", System.Data.SqlDbType.Decimal).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLiveWgt", System.Data.SqlDbType.Decimal).Value = decfldKillLiveWgt;
                }        
                                                                                   
                // The two side RFID columns and their placeholders lack the fld prefix the other
                // columns carry. The parameter names here must keep that exact form, or the batch
                // refers to a variable that was never declared.
                if (strKillRFIDRight == null)
                {
                    scCommand.Parameters.Add("@KillRFIDRight", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@KillRFIDRight", System.Data.SqlDbType.NVarChar).Value = strKillRFIDRight;
                }        
                                                                                   
                // This is the last binding. After it, each of the 57 placeholders in the batch has
                // a parameter, which must be true before execution.
                if (strKillRFIDLeft == null)
                {
                    scCommand.Parameters.Add("@KillRFIDLeft", System.Data.SqlDbType.NVarChar).Value = DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@KillRFIDLeft", System.Data.SqlDbType.NVarChar).Value = strKillRFIDLeft;
                }

                // The scalar read here is the SELECT SCOPE_IDENTITY() value, because the INSERT
                // produces no result set of its own. Its text form is passed to
                // Converters.ConvertToLong. For a new row with identity 1057, the scalar prints as
                // 1057 and that text is converted and stored as the result.
                lngLastInsertedID = Converters.ConvertToLong((await scCommand.ExecuteScalarAsync()).ToString());



            }

            // Callers receive only the converted key, since the command and its parameters are
            // disposed once the using block ends.
            return lngLastInsertedID;

        }
    }
}
