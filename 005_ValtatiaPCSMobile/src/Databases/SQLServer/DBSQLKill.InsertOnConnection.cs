/*
 * Inserts one kill record through a single parameterised command whose SQL text is read from the
 * application's resource dictionary under the key "InsertNewKill". The static Insert method takes
 * every column value as an argument and binds each one to a named parameter with an explicit
 * SqlDbType. For most nullable and string arguments, a null is turned into DBNull.Value. It runs
 * the command on a connection the caller supplies, then converts the single scalar result to a
 * long and returns it. No state is kept between calls, and the caller owns the connection from
 * before the call until after it.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLKill
    {
        /// <summary>
        /// Returns the long parsed from the first value the insert query yields; what that number
        /// identifies is decided by the query text in the resources, not here. The kill date,
        /// weight, fat score, operator code and lngKillNoStartValue are non-nullable value types
        /// and are always bound as given. The nullable and string arguments may be null.
        /// </summary>
        public static long Insert(SqlConnection scConnection, string strfldKillNLISNo, DateTime dtfldKillDate,
            decimal decfldKillWeight, short shtfldKillFatScore, short shtfldOperatorCode, bool? blnfldKillNLISExported,
            string strfldRFID, string strfldGradeCode, string strfldBruiseRight, string strfldBruiseLeft,
            int? intfldBodyNo, short? shtfldMSAOSS, bool? blnfldMSAFatDist, short? shtfldMSAHumpHeight,
            string strfldMSADNABarcode, string strfldMSAMeatColour, decimal? decfldMSAPHU, decimal? decfldMSAAUSMB,
            int? intfldMSAMB, int? intfldKillTrim, int? intfldKillDentition, string strfldKillNote,
            decimal? decfldPriceAdjust, string strfldMuscleScore, long? lngfldLotID, decimal? decfldKillRightSideWeight,
            decimal? decfldKillLeftSideWeight, string strfldMSABoningGroup, string strfldEarTag,
            string strfldKillNLISUploadNo, string strfldKillLeftCondemedReason, string strfldKillLeftCondemed,
            string strfldKillRightCondemedReason, string strfldKillRightCondemed, string strfldKillTailtag,
            decimal? decfldKillTareWeight, bool? blnfldKillDataModified, short? shtfldMSAGradeCode,
            short? shtfldMSARib, short? shtfldMSARibFat, short? shtfldMSAEMA, short? shtfldMSAFatColour,
            decimal? decfldMSALoinTemp, string strfldMSAGrader, string strfldKillSex, int? intfldMSAChainNo,
            int? intfldMSAHidePullerDamage, int? intfldMSAFailMisc, string strfldMSAButtShape,
            int? intfldMSAWeightClass, int? intfldMSAIndex, string strfldMSAFatClass, string strfldKillDamageNote,
            long? lngfldKillDestinationID, decimal? decfldKillLiveWgt, string strKillRFIDRight, string strKillRFIDLeft, long lngKillNoStartValue)
        {
            // Starts at -1 and is overwritten by the conversion of the scalar result. Because the
            // catch block rethrows, a call that returns normally always carries the converted
            // scalar, and a failed call returns nothing at all.
            long lngReturnValue = -1;

            // Errors from the resource lookup, the parameter binding, the execution or the
            // conversion all leave through this try and reach the caller.
            try
            {
                // Editing the insert means editing the "InsertNewKill" resource, and every
                // parameter name added below must appear in it as spelled here. The null third
                // argument passes no transaction. Only the command sits in the using block, so it
                // is disposed on exit, while the connection stays with the caller.
                using (var cmdInsert = new SqlCommand(Application.Current.Resources["InsertNewKill"].ToString(), scConnection, null))
                {
                    // Sets a thirty-second limit for this one statement.
                    cmdInsert.CommandTimeout = 30;

                    #region Parameters Definition

                    // Bound with no null check because the argument is a non-nullable long; how
                    // the start value is used is left to the query text.
                    cmdInsert.Parameters.Add("@KillNoStartValue", SqlDbType.BigInt).Value = lngKillNoStartValue;
                    // This is the pattern for most values below: a null argument becomes
                    // DBNull.Value so the column gets SQL NULL. The (object) cast gives both
                    // branches of the conditional one type. For example, intfldBodyNo = 17 boxes
                    // as the plain int 17, while null sends DBNull.Value.
                    cmdInsert.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar).Value =
                        strfldKillNLISNo == null ? (object)DBNull.Value : strfldKillNLISNo;
                    // The date, kill weight, fat score and operator code cannot be null as
                    // declared, so they are assigned directly.
                    cmdInsert.Parameters.Add("@fldKillDate", SqlDbType.DateTime).Value = dtfldKillDate;
                    // Declared as Money, as are the other decimal values below, including side and
                    // tare weights, pH, AUSMB, loin temperature and price adjustment. Only
                    // fldKillLiveWgt near the end uses Decimal.
                    cmdInsert.Parameters.Add("@fldKillWeight", SqlDbType.Money).Value = decfldKillWeight;
                    cmdInsert.Parameters.Add("@fldKillFatScore", SqlDbType.SmallInt).Value = shtfldKillFatScore;
                    cmdInsert.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = shtfldOperatorCode;
                    // A null nullable bool is sent as DBNull, not as false, so the column can tell
                    // "not set" apart from a cleared flag.
                    cmdInsert.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit).Value =
                        blnfldKillNLISExported == null ? (object)DBNull.Value : blnfldKillNLISExported;
                    cmdInsert.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value =
                        strfldRFID == null ? (object)DBNull.Value : strfldRFID;
                    // Unlike the neighbouring strings, fldGradeCode and the two bruise values are
                    // assigned exactly as passed, with no null-to-DBNull step.
                    cmdInsert.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value = strfldGradeCode;
                    cmdInsert.Parameters.Add("@fldBruiseRight", SqlDbType.NVarChar).Value = strfldBruiseRight;
                    cmdInsert.Parameters.Add("@fldBruiseLeft", SqlDbType.NVarChar).Value = strfldBruiseLeft;
                    // A null body number becomes SQL NULL rather than 0; the same holds for every
                    // nullable int, short and long below.
                    cmdInsert.Parameters.Add("@fldBodyNo", SqlDbType.Int).Value =
                        intfldBodyNo == null ? (object)DBNull.Value : intfldBodyNo;
                    cmdInsert.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt).Value =
                        shtfldMSAOSS == null ? (object)DBNull.Value : shtfldMSAOSS;
                    cmdInsert.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit).Value =
                        blnfldMSAFatDist == null ? (object)DBNull.Value : blnfldMSAFatDist;
                    cmdInsert.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt).Value =
                        shtfldMSAHumpHeight == null ? (object)DBNull.Value : shtfldMSAHumpHeight;
                    cmdInsert.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar).Value =
                        strfldMSADNABarcode == null ? (object)DBNull.Value : strfldMSADNABarcode;
                    cmdInsert.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar).Value =
                        strfldMSAMeatColour == null ? (object)DBNull.Value : strfldMSAMeatColour;
                    cmdInsert.Parameters.Add("@fldMSAPHU", SqlDbType.Money).Value =
                        decfldMSAPHU == null ? (object)DBNull.Value : decfldMSAPHU;
                    cmdInsert.Parameters.Add("@fldMSAAUSMB", SqlDbType.Money).Value =
                        decfldMSAAUSMB == null ? (object)DBNull.Value : decfldMSAAUSMB;
                    cmdInsert.Parameters.Add("@fldMSAMB", SqlDbType.Int).Value =
                        intfldMSAMB == null ? (object)DBNull.Value : intfldMSAMB;
                    cmdInsert.Parameters.Add("@fldKillTrim", SqlDbType.Int).Value =
                        intfldKillTrim == null ? (object)DBNull.Value : intfldKillTrim;
                    cmdInsert.Parameters.Add("@fldKillDentition", SqlDbType.Int).Value =
                        intfldKillDentition == null ? (object)DBNull.Value : intfldKillDentition;
                    cmdInsert.Parameters.Add("@fldKillNote", SqlDbType.NVarChar).Value =
                        strfldKillNote == null ? (object)DBNull.Value : strfldKillNote;
                    cmdInsert.Parameters.Add("@fldPriceAdjust", SqlDbType.Money).Value =
                        decfldPriceAdjust == null ? (object)DBNull.Value : decfldPriceAdjust;
                    cmdInsert.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar).Value =
                        strfldMuscleScore == null ? (object)DBNull.Value : strfldMuscleScore;
                    // The lot ID is BigInt to match the long? argument.
                    cmdInsert.Parameters.Add("@fldLotID", SqlDbType.BigInt).Value =
                        lngfldLotID == null ? (object)DBNull.Value : lngfldLotID;
                    cmdInsert.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money).Value =
                        decfldKillRightSideWeight == null ? (object)DBNull.Value : decfldKillRightSideWeight;
                    cmdInsert.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money).Value =
                        decfldKillLeftSideWeight == null ? (object)DBNull.Value : decfldKillLeftSideWeight;
                    cmdInsert.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar).Value =
                        strfldMSABoningGroup == null ? (object)DBNull.Value : strfldMSABoningGroup;
                    cmdInsert.Parameters.Add("@fldEarTag", SqlDbType.NVarChar).Value =
                        strfldEarTag == null ? (object)DBNull.Value : strfldEarTag;
                    cmdInsert.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar).Value =
                        strfldKillNLISUploadNo == null ? (object)DBNull.Value : strfldKillNLISUploadNo;
                    // The left and right condemned values and their reasons are four separate
                    // NVarChar parameters, each mapped from null on its own.
                    cmdInsert.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar).Value =
                        strfldKillLeftCondemedReason == null ? (object)DBNull.Value : strfldKillLeftCondemedReason;
                    cmdInsert.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar).Value =
                        strfldKillLeftCondemed == null ? (object)DBNull.Value : strfldKillLeftCondemed;
                    cmdInsert.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar).Value =
                        strfldKillRightCondemedReason == null ? (object)DBNull.Value : strfldKillRightCondemedReason;
                    cmdInsert.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar).Value =
                        strfldKillRightCondemed == null ? (object)DBNull.Value : strfldKillRightCondemed;
                    cmdInsert.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar).Value =
                        strfldKillTailtag == null ? (object)DBNull.Value : strfldKillTailtag;
                    cmdInsert.Parameters.Add("@fldKillTareWeight", SqlDbType.Money).Value =
                        decfldKillTareWeight == null ? (object)DBNull.Value : decfldKillTareWeight;
                    // This is the second Bit flag on the record; like fldKillNLISExported, it
                    // stays NULL when the caller passes null.
                    cmdInsert.Parameters.Add("@fldKillDataModified", SqlDbType.Bit).Value =
                        blnfldKillDataModified == null ? (object)DBNull.Value : blnfldKillDataModified;
                    cmdInsert.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt).Value =
                        shtfldMSAGradeCode == null ? (object)DBNull.Value : shtfldMSAGradeCode;
                    cmdInsert.Parameters.Add("@fldMSARib", SqlDbType.SmallInt).Value =
                        shtfldMSARib == null ? (object)DBNull.Value : shtfldMSARib;
                    cmdInsert.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt).Value =
                        shtfldMSARibFat == null ? (object)DBNull.Value : shtfldMSARibFat;
                    cmdInsert.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt).Value =
                        shtfldMSAEMA == null ? (object)DBNull.Value : shtfldMSAEMA;
                    cmdInsert.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt).Value =
                        shtfldMSAFatColour == null ? (object)DBNull.Value : shtfldMSAFatColour;
                    // The loin temperature goes through the Money type like the weights, not
                    // through Decimal.
                    cmdInsert.Parameters.Add("@fldMSALoinTemp", SqlDbType.Money).Value =
                        decfldMSALoinTemp == null ? (object)DBNull.Value : decfldMSALoinTemp;
                    cmdInsert.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar).Value =
                        strfldMSAGrader == null ? (object)DBNull.Value : strfldMSAGrader;
                    cmdInsert.Parameters.Add("@fldKillSex", SqlDbType.NVarChar).Value =
                        strfldKillSex == null ? (object)DBNull.Value : strfldKillSex;
                    cmdInsert.Parameters.Add("@fldMSAChainNo", SqlDbType.Int).Value =
                        intfldMSAChainNo == null ? (object)DBNull.Value : intfldMSAChainNo;
                    cmdInsert.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int).Value =
                        intfldMSAHidePullerDamage == null ? (object)DBNull.Value : intfldMSAHidePullerDamage;
                    cmdInsert.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int).Value =
                        intfldMSAFailMisc == null ? (object)DBNull.Value : intfldMSAFailMisc;
                    cmdInsert.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar).Value =
                        strfldMSAButtShape == null ? (object)DBNull.Value : strfldMSAButtShape;
                    cmdInsert.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int).Value =
                        intfldMSAWeightClass == null ? (object)DBNull.Value : intfldMSAWeightClass;
                    cmdInsert.Parameters.Add("@fldMSAIndex", SqlDbType.Int).Value =
                        intfldMSAIndex == null ? (object)DBNull.Value : intfldMSAIndex;
                    cmdInsert.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar).Value =
                        strfldMSAFatClass == null ? (object)DBNull.Value : strfldMSAFatClass;
                    cmdInsert.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar).Value =
                        strfldKillDamageNote == null ? (object)DBNull.Value : strfldKillDamageNote;
                    cmdInsert.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt).Value =
                        lngfldKillDestinationID == null ? (object)DBNull.Value : lngfldKillDestinationID;
                    // Live weight is the one decimal value declared as SqlDbType.Decimal instead
                    // of Money.
                    cmdInsert.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal).Value =
                        decfldKillLiveWgt == null ? (object)DBNull.Value : decfldKillLiveWgt;
                    // The right and left RFID parameters drop the fld prefix used elsewhere, so
                    // the query text must use @KillRFIDRight and @KillRFIDLeft exactly.
                    cmdInsert.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar).Value =
                        strKillRFIDRight == null ? (object)DBNull.Value : strKillRFIDRight;
                    cmdInsert.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar).Value =
                        strKillRFIDLeft == null ? (object)DBNull.Value : strKillRFIDLeft;

                    #endregion Parameters Definition

                    // The scalar result is first turned into text with ToString and then parsed by
                    // Converters.ConvertToLong. What comes back for text that is not a number
                    // depends on that helper.
                    lngReturnValue = Converters.ConvertToLong(cmdInsert.ExecuteScalar().ToString());
                }
            }
            catch (Exception e)
            {
                // Passes every exception on to the caller; nothing is logged, retried or undone
                // here.
                throw e;
            }

            // Reached only after the conversion of the scalar result has completed without
            // throwing.
            return lngReturnValue;
        }
    }
}
