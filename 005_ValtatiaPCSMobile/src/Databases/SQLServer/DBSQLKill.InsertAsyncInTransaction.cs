/*
 * Inserts one row into the KILL table inside a transaction that the caller supplies, and returns
 * the identity value the database assigns to the new row. The method builds a single batch: an
 * INSERT that lists fifty-seven columns, followed by SELECT SCOPE_IDENTITY(). It binds one named
 * parameter for each column, runs the batch with ExecuteScalarAsync and converts the scalar result
 * through Converters.ConvertToLong. For most nullable arguments, a null is mapped to DBNull.Value
 * so that the column receives SQL NULL. The caller owns the connection and the transaction, and
 * the inserted row only persists once the caller commits.
 */
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    using System;
    using Helpers;
    using Models;
    using WebService;
    
    public partial class DBSQLKill
    {

        //***************INSERT DATA INTO KILL**************

        public async static System.Threading.Tasks.Task<long> InsertAsync(SqlConnection scConnection, SqlTransaction stTransaction, string strfldKillNLISNo, DateTime dtfldKillDate, decimal decfldKillWeight, short shtfldKillFatScore, short shtfldOperatorCode, Nullable<bool> blnfldKillNLISExported, string strfldRFID, string strfldGradeCode, string strfldBruiseRight, string strfldBruiseLeft, Nullable<int> intfldBodyNo, Nullable<short> shtfldMSAOSS, Nullable<bool> blnfldMSAFatDist, Nullable<short> shtfldMSAHumpHeight, string strfldMSADNABarcode, string strfldMSAMeatColour, Nullable<decimal> decfldMSAPHU, Nullable<decimal> decfldMSAAUSMB, Nullable<int> intfldMSAMB, Nullable<int> intfldKillTrim, Nullable<int> intfldKillDentition, string strfldKillNote, Nullable<decimal> decfldPriceAdjust, string strfldMuscleScore, Nullable<long> lngfldLotID, Nullable<decimal> decfldKillRightSideWeight, Nullable<decimal> decfldKillLeftSideWeight, string strfldMSABoningGroup, string strfldEarTag, string strfldKillNLISUploadNo, string strfldKillLeftCondemedReason, string strfldKillLeftCondemed, string strfldKillRightCondemedReason, string strfldKillRightCondemed, string strfldKillTailtag, Nullable<decimal> decfldKillTareWeight, Nullable<bool> blnfldKillDataModified, Nullable<short> shtfldMSAGradeCode, Nullable<short> shtfldMSARib, Nullable<short> shtfldMSARibFat, Nullable<short> shtfldMSAEMA, Nullable<short> shtfldMSAFatColour, Nullable<decimal> decfldMSALoinTemp, string strfldMSAGrader, string strfldKillSex, Nullable<int> intfldMSAChainNo, Nullable<int> intfldMSAHidePullerDamage, Nullable<int> intfldMSAFailMisc, string strfldMSAButtShape, Nullable<int> intfldMSAWeightClass, Nullable<int> intfldMSAIndex, string strfldMSAFatClass, string strfldKillDamageNote, Nullable<long> lngfldKillDestinationID, Nullable<decimal> decfldKillLiveWgt, string strKillRFIDRight, string strKillRFIDLeft)
        {
            // The SQL text is built in three pieces below: the column list, the matching
            // placeholders and the identity query. Columns and placeholders must line up position
            // by position, because SQL pairs them that way. The parameter objects themselves are
            // bound by name, so the order of the Add calls further down does not matter.
            string strCommand;
            // Starts at -1. On every path that reaches the return statement, it has already been
            // replaced by the converted scalar, because any failure before that point is rethrown
            // out of the method rather than returned.
            long lngReturnValue = -1;

            try
            {
                // Most columns carry an fld prefix, but the last two, KillRFIDRight and
                // KillRFIDLeft, do not. Their placeholders below use the same spelling, so
                // renaming only one side breaks the binding.
                strCommand = "INSERT INTO [KILL] ([fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft]) VALUES ";
                // Each placeholder needs exactly one parameter of the same name on scCommand, or
                // the server rejects the batch. For example, the 25th column fldLotID pairs with
                // the 25th placeholder @fldLotID, which is bound from lngfldLotID.
                strCommand += "(@fldKillNLISNo, @fldKillDate, @fldKillWeight, @fldKillFatScore, @fldOperatorCode, @fldKillNLISExported, @fldRFID, @fldGradeCode, @fldBruiseRight, @fldBruiseLeft, @fldBodyNo, @fldMSAOSS, @fldMSAFatDist, @fldMSAHumpHeight, @fldMSADNABarcode, @fldMSAMeatColour, @fldMSAPHU, @fldMSAAUSMB, @fldMSAMB, @fldKillTrim, @fldKillDentition, @fldKillNote, @fldPriceAdjust, @fldMuscleScore, @fldLotID, @fldKillRightSideWeight, @fldKillLeftSideWeight, @fldMSABoningGroup, @fldEarTag, @fldKillNLISUploadNo, @fldKillLeftCondemedReason, @fldKillLeftCondemed, @fldKillRightCondemedReason, @fldKillRightCondemed, @fldKillTailtag, @fldKillTareWeight, @fldKillDataModified, @fldMSAGradeCode, @fldMSARib, @fldMSARibFat, @fldMSAEMA, @fldMSAFatColour, @fldMSALoinTemp, @fldMSAGrader, @fldKillSex, @fldMSAChainNo, @fldMSAHidePullerDamage, @fldMSAFailMisc, @fldMSAButtShape, @fldMSAWeightClass, @fldMSAIndex, @fldMSAFatClass, @fldKillDamageNote, @fldKillDestinationID, @fldKillLiveWgt, @KillRFIDRight, @KillRFIDLeft);";
                // This query is appended to the same batch so that it runs in the same scope as
                // the INSERT. SCOPE_IDENTITY() therefore returns the identity generated by this
                // statement, not one produced by a trigger on another table. The INSERT itself
                // returns no rows, so this SELECT supplies the first column of the first row that
                // ExecuteScalarAsync reads.
                strCommand += " SELECT SCOPE_IDENTITY();";

                // The command is tied to both the connection and the transaction, because
                // SqlClient refuses to run a command on a connection with a pending local
                // transaction unless that transaction is set on the command. The using block
                // disposes only the command; the connection and the transaction stay with the
                // caller.
                using (SqlCommand scCommand = new SqlCommand(strCommand, scConnection, stTransaction))
                {

                    // The client waits thirty seconds before it gives up and raises a timeout. A
                    // long lock wait inside the caller's transaction would therefore surface here
                    // as an exception.
                    scCommand.CommandTimeout = 30;

                    // This is the pattern for nullable inputs from here on: a null argument
                    // becomes DBNull.Value, which ADO.NET sends as SQL NULL. NVarChar parameters
                    // have no size set, so the provider sizes each one from the string it is
                    // given.
                    if (strfldKillNLISNo == null)
                    {
                        scCommand.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar).Value = strfldKillNLISNo;
                    }

                    // The four arguments from here through fldOperatorCode are non-nullable value
                    // types, so they are bound directly with no null branch. SQL datetime begins
                    // in the year 1753, so a default DateTime (year 1) is out of range and fails
                    // when the command runs.
                    scCommand.Parameters.Add("@fldKillDate", SqlDbType.DateTime).Value = dtfldKillDate;
                    // Weights and several other decimal measures below use the money type, which
                    // keeps four decimal places. For example, 245.5 is stored as 245.5000, and
                    // digits past the fourth are not kept.
                    scCommand.Parameters.Add("@fldKillWeight", SqlDbType.Money).Value = decfldKillWeight;
                    // SmallInt holds -32768 to 32767, the same range as the C# short arguments, so
                    // these values fit without any check.
                    scCommand.Parameters.Add("@fldKillFatScore", SqlDbType.SmallInt).Value = shtfldKillFatScore;
                    scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = shtfldOperatorCode;

                    // For bit columns, a non-null true or false from the Nullable<bool> is sent as
                    // 1 or 0, and a null is sent as SQL NULL.
                    if (blnfldKillNLISExported == null)
                    {
                        scCommand.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit).Value = blnfldKillNLISExported;
                    }

                    // This RFID is a separate column from the right and left RFID values bound at
                    // the end of the method.
                    if (strfldRFID == null)
                    {
                        scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strfldRFID;
                    }

                    scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value = strfldGradeCode;
                    scCommand.Parameters.Add("@fldBruiseRight", SqlDbType.NVarChar).Value = strfldBruiseRight;
                    scCommand.Parameters.Add("@fldBruiseLeft", SqlDbType.NVarChar).Value = strfldBruiseLeft;

                    // Int columns take the Nullable<int> value directly. A value such as 17 is
                    // sent as is, and no range check is needed because both sides are 32-bit.
                    if (intfldBodyNo == null)
                    {
                        scCommand.Parameters.Add("@fldBodyNo", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldBodyNo", SqlDbType.Int).Value = intfldBodyNo;
                    }

                    // From here on, each measure has its own null branch, so any one of them can
                    // be sent as SQL NULL independently of the others.
                    if (shtfldMSAOSS == null)
                    {
                        scCommand.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt).Value = shtfldMSAOSS;
                    }

                    if (blnfldMSAFatDist == null)
                    {
                        scCommand.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit).Value = blnfldMSAFatDist;
                    }

                    if (shtfldMSAHumpHeight == null)
                    {
                        scCommand.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt).Value = shtfldMSAHumpHeight;
                    }

                    if (strfldMSADNABarcode == null)
                    {
                        scCommand.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar).Value = strfldMSADNABarcode;
                    }

                    if (strfldMSAMeatColour == null)
                    {
                        scCommand.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar).Value = strfldMSAMeatColour;
                    }

                    // These decimal readings use money like the weights, so they share its
                    // four-decimal scale.
                    if (decfldMSAPHU == null)
                    {
                        scCommand.Parameters.Add("@fldMSAPHU", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAPHU", SqlDbType.Money).Value = decfldMSAPHU;
                    }

                    if (decfldMSAAUSMB == null)
                    {
                        scCommand.Parameters.Add("@fldMSAAUSMB", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAAUSMB", SqlDbType.Money).Value = decfldMSAAUSMB;
                    }

                    if (intfldMSAMB == null)
                    {
                        scCommand.Parameters.Add("@fldMSAMB", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAMB", SqlDbType.Int).Value = intfldMSAMB;
                    }

                    if (intfldKillTrim == null)
                    {
                        scCommand.Parameters.Add("@fldKillTrim", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillTrim", SqlDbType.Int).Value = intfldKillTrim;
                    }

                    if (intfldKillDentition == null)
                    {
                        scCommand.Parameters.Add("@fldKillDentition", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillDentition", SqlDbType.Int).Value = intfldKillDentition;
                    }

                    if (strfldKillNote == null)
                    {
                        scCommand.Parameters.Add("@fldKillNote", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillNote", SqlDbType.NVarChar).Value = strfldKillNote;
                    }

                    // A negative adjustment such as -0.25 is within money's range and is sent
                    // unchanged.
                    if (decfldPriceAdjust == null)
                    {
                        scCommand.Parameters.Add("@fldPriceAdjust", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldPriceAdjust", SqlDbType.Money).Value = decfldPriceAdjust;
                    }

                    // The muscle score is sent as NVarChar text, not as a number, so it is stored
                    // exactly as the string given.
                    if (strfldMuscleScore == null)
                    {
                        scCommand.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar).Value = strfldMuscleScore;
                    }

                    // Lot and destination identifiers are BigInt, which matches the C# long. A
                    // null lngfldLotID sends SQL NULL for this column.
                    if (lngfldLotID == null)
                    {
                        scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt).Value = lngfldLotID;
                    }

                    // The right and left side weights are bound independently. The method does not
                    // compare them with decfldKillWeight or with each other.
                    if (decfldKillRightSideWeight == null)
                    {
                        scCommand.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money).Value = decfldKillRightSideWeight;
                    }

                    if (decfldKillLeftSideWeight == null)
                    {
                        scCommand.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money).Value = decfldKillLeftSideWeight;
                    }

                    if (strfldMSABoningGroup == null)
                    {
                        scCommand.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar).Value = strfldMSABoningGroup;
                    }

                    if (strfldEarTag == null)
                    {
                        scCommand.Parameters.Add("@fldEarTag", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldEarTag", SqlDbType.NVarChar).Value = strfldEarTag;
                    }

                    // The upload number and blnfldKillNLISExported are each set from their own
                    // argument; neither is derived from the other.
                    if (strfldKillNLISUploadNo == null)
                    {
                        scCommand.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar).Value = strfldKillNLISUploadNo;
                    }

                    // Each side has separate string columns for the condemned reason and the
                    // condemned value, each with its own null branch. A reason can therefore be
                    // stored with the other column null, or the reverse.
                    if (strfldKillLeftCondemedReason == null)
                    {
                        scCommand.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar).Value = strfldKillLeftCondemedReason;
                    }

                    if (strfldKillLeftCondemed == null)
                    {
                        scCommand.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar).Value = strfldKillLeftCondemed;
                    }

                    if (strfldKillRightCondemedReason == null)
                    {
                        scCommand.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar).Value = strfldKillRightCondemedReason;
                    }

                    if (strfldKillRightCondemed == null)
                    {
                        scCommand.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar).Value = strfldKillRightCondemed;
                    }

                    if (strfldKillTailtag == null)
                    {
                        scCommand.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar).Value = strfldKillTailtag;
                    }

                    // Tare weight is money like the other weights. It is stored as supplied and is
                    // not subtracted from any other weight here.
                    if (decfldKillTareWeight == null)
                    {
                        scCommand.Parameters.Add("@fldKillTareWeight", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillTareWeight", SqlDbType.Money).Value = decfldKillTareWeight;
                    }

                    // This column is written from the argument as given, with no default, so a
                    // null here becomes SQL NULL rather than false.
                    if (blnfldKillDataModified == null)
                    {
                        scCommand.Parameters.Add("@fldKillDataModified", SqlDbType.Bit).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillDataModified", SqlDbType.Bit).Value = blnfldKillDataModified;
                    }

                    if (shtfldMSAGradeCode == null)
                    {
                        scCommand.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt).Value = shtfldMSAGradeCode;
                    }

                    if (shtfldMSARib == null)
                    {
                        scCommand.Parameters.Add("@fldMSARib", SqlDbType.SmallInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSARib", SqlDbType.SmallInt).Value = shtfldMSARib;
                    }

                    if (shtfldMSARibFat == null)
                    {
                        scCommand.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt).Value = shtfldMSARibFat;
                    }

                    if (shtfldMSAEMA == null)
                    {
                        scCommand.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt).Value = shtfldMSAEMA;
                    }

                    if (shtfldMSAFatColour == null)
                    {
                        scCommand.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt).Value = shtfldMSAFatColour;
                    }

                    // Loin temperature is also sent as money, so a reading like 3.75 keeps its
                    // decimals and a negative reading fits the type.
                    if (decfldMSALoinTemp == null)
                    {
                        scCommand.Parameters.Add("@fldMSALoinTemp", SqlDbType.Money).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSALoinTemp", SqlDbType.Money).Value = decfldMSALoinTemp;
                    }

                    // Only null becomes SQL NULL for these strings; any other value, including
                    // whitespace, is stored as given, with no trimming or validation.
                    if (strfldMSAGrader == null)
                    {
                        scCommand.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar).Value = strfldMSAGrader;
                    }

                    if (strfldKillSex == null)
                    {
                        scCommand.Parameters.Add("@fldKillSex", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillSex", SqlDbType.NVarChar).Value = strfldKillSex;
                    }

                    if (intfldMSAChainNo == null)
                    {
                        scCommand.Parameters.Add("@fldMSAChainNo", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAChainNo", SqlDbType.Int).Value = intfldMSAChainNo;
                    }

                    if (intfldMSAHidePullerDamage == null)
                    {
                        scCommand.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int).Value = intfldMSAHidePullerDamage;
                    }

                    if (intfldMSAFailMisc == null)
                    {
                        scCommand.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int).Value = intfldMSAFailMisc;
                    }

                    if (strfldMSAButtShape == null)
                    {
                        scCommand.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar).Value = strfldMSAButtShape;
                    }

                    if (intfldMSAWeightClass == null)
                    {
                        scCommand.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int).Value = intfldMSAWeightClass;
                    }

                    if (intfldMSAIndex == null)
                    {
                        scCommand.Parameters.Add("@fldMSAIndex", SqlDbType.Int).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAIndex", SqlDbType.Int).Value = intfldMSAIndex;
                    }

                    if (strfldMSAFatClass == null)
                    {
                        scCommand.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar).Value = strfldMSAFatClass;
                    }

                    if (strfldKillDamageNote == null)
                    {
                        scCommand.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar).Value = strfldKillDamageNote;
                    }

                    // Like fldLotID, this is BigInt, and a null lngfldKillDestinationID stores SQL
                    // NULL.
                    if (lngfldKillDestinationID == null)
                    {
                        scCommand.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt).Value = lngfldKillDestinationID;
                    }

             // Live weight is the only value here sent as Decimal rather than Money. With no
             // Precision or Scale set on the parameter, SqlClient infers them from the value; for
             // example, 512.75 goes out with precision 5 and scale 2. The column's own definition
             // then decides how it is stored.
             if (decfldKillLiveWgt == null)
                    {
                        scCommand.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal).Value = decfldKillLiveWgt;
                    }

            // The right and left RFID values map to the unprefixed columns named in the INSERT,
            // and each has its own null branch.
            if (strKillRFIDRight == null)
                    {
                        scCommand.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar).Value = strKillRFIDRight;
                    }

            if (strKillRFIDLeft == null)
                    {
                        scCommand.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar).Value = DBNull.Value;
                    }
                    else
                    {
                        scCommand.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar).Value = strKillRFIDLeft;
                    }


                    // ExecuteScalarAsync runs the whole batch inside stTransaction and returns the
                    // SCOPE_IDENTITY() value, which SQL Server types as numeric. The result is
                    // turned into text and then passed to Converters.ConvertToLong; for example, a
                    // returned 10452 becomes the long 10452.
                    lngReturnValue = Converters.ConvertToLong((await scCommand.ExecuteScalarAsync()).ToString());
                }
            }
            catch (Exception exc)
            {
                // Whatever was caught is passed on, so no value is returned after a failure.
                // Nothing in this method rolls back, which leaves the choice between rollback and
                // commit of stTransaction to the caller.
                throw exc;
            }

            // The new row's identity is returned. Other connections see the row only after the
            // caller commits, subject to their isolation level.
            return lngReturnValue;
        }


    }

}
