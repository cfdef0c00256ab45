/*
 * Reads and writes single rows of the SQL Server KILL table through parameterised statements,
 * keyed by fldKillNumber. InsertWithKeyAsync adds one full row with a caller-chosen key on a
 * connection the caller has already opened. Every other public method builds, opens and closes its
 * own connection from a connection string. The weight methods change one row: UpdateKillWeight
 * overwrites a named weight column only while it still holds an expected value, AppendKillWeight
 * overwrites it unconditionally, and TotalKillWeight recomputes fldKillWeight from the two side
 * weights stored at that moment. So when a fresh total is wanted, both side weights have to be
 * written before TotalKillWeight runs. UpdateKill clears stamp and group fields, and CheckKillDone
 * and CheckKillNumber only report whether a matching row exists.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public partial class DBSQLKill
    {
        /// <summary>
        /// Inserts one KILL row whose fldKillNumber comes from the caller rather than from the
        /// table's identity sequence. The connection is neither opened nor closed here, so the
        /// caller must pass one that is already open and stays responsible for disposing it. Each
        /// C# argument maps to the column of the same name minus its type prefix. Nullable
        /// arguments that are null are sent as DBNull so the column receives SQL NULL. The returned
        /// task completes once the whole batch has run, and any server error surfaces through it.
        /// </summary>
        public static async Task InsertWithKeyAsync(SqlConnection scConnection,
                                                    long lngfldKillNumber,
                                                    string strfldKillNLISNo,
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
            // One batch turns IDENTITY_INSERT on, inserts, then turns it off again. With the
            // setting on, SQL Server accepts an explicit value for the table's identity column, so
            // @fldKillNumber is stored as given. Without it the INSERT would be refused because
            // the column list names that identity column. The column list and the VALUES list are
            // positional pairs, so a column added to one list must be added at the same position
            // in the other, and a matching parameter must be bound below.
            string strSQL = "SET IDENTITY_INSERT [dbo].[KILL] ON; INSERT INTO [KILL] ([fldKillNumber], [fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft]) VALUES (@fldKillNumber, @fldKillNLISNo, @fldKillDate, @fldKillWeight, @fldKillFatScore, @fldOperatorCode, @fldKillNLISExported, @fldRFID, @fldGradeCode, @fldBruiseRight, @fldBruiseLeft, @fldBodyNo, @fldMSAOSS, @fldMSAFatDist, @fldMSAHumpHeight, @fldMSADNABarcode, @fldMSAMeatColour, @fldMSAPHU, @fldMSAAUSMB, @fldMSAMB, @fldKillTrim, @fldKillDentition, @fldKillNote, @fldPriceAdjust, @fldMuscleScore, @fldLotID, @fldKillRightSideWeight, @fldKillLeftSideWeight, @fldMSABoningGroup, @fldEarTag, @fldKillNLISUploadNo, @fldKillLeftCondemedReason, @fldKillLeftCondemed, @fldKillRightCondemedReason, @fldKillRightCondemed, @fldKillTailtag, @fldKillTareWeight, @fldKillDataModified, @fldMSAGradeCode, @fldMSARib, @fldMSARibFat, @fldMSAEMA, @fldMSAFatColour, @fldMSALoinTemp, @fldMSAGrader, @fldKillSex, @fldMSAChainNo, @fldMSAHidePullerDamage, @fldMSAFailMisc, @fldMSAButtShape, @fldMSAWeightClass, @fldMSAIndex, @fldMSAFatClass, @fldKillDamageNote, @fldKillDestinationID, @fldKillLiveWgt, @KillRFIDRight, @KillRFIDLeft); SET IDENTITY_INSERT [dbo].[KILL] OFF;";
            // The command is disposed at the end of the block, but the connection it borrows is
            // left open for the caller.
            using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
            {
                // The same timeout value of 30 is set in UpdateKill; the weight and check methods
                // leave the command's default timeout in place.
                scCommand.CommandTimeout = 30;
                // The key is a non-nullable long, so it is always bound directly as BigInt and no
                // NULL branch is needed.
                scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;

                // Null-to-DBNull pattern used for every nullable argument below: a null reference
                // or an empty Nullable<T> is replaced by DBNull.Value, so the column is written as
                // NULL rather than the parameter carrying a CLR null.
                if(strfldKillNLISNo == null)
                {
                    scCommand.Parameters.Add("@fldKillNLISNo", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillNLISNo", System.Data.SqlDbType.NVarChar).Value = strfldKillNLISNo;
                }
            
                // Date, weight, fat score and operator code are non-nullable value types, so they
                // are bound without a null check. A default(DateTime) passed by a caller would be
                // sent as is.
                scCommand.Parameters.Add("@fldKillDate", System.Data.SqlDbType.DateTime).Value = dtfldKillDate;
                // Money holds four decimal places, so a weight such as 250.12345 cannot keep its
                // fifth decimal digit when it reaches the column.
                scCommand.Parameters.Add("@fldKillWeight", System.Data.SqlDbType.Money).Value = decfldKillWeight;
                // SmallInt matches the 16-bit short exactly, so any short value from -32768 to
                // 32767 fits the parameter type.
                scCommand.Parameters.Add("@fldKillFatScore", System.Data.SqlDbType.SmallInt).Value = shtfldKillFatScore;
                scCommand.Parameters.Add("@fldOperatorCode", System.Data.SqlDbType.SmallInt).Value = shtfldOperatorCode;
                // A nullable bool becomes a Bit parameter: true sends 1, false sends 0, and no
                // value sends NULL.
                if (blnfldKillNLISExported == null)
                {
                    scCommand.Parameters.Add("@fldKillNLISExported", System.Data.SqlDbType.Bit).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillNLISExported", System.Data.SqlDbType.Bit).Value = blnfldKillNLISExported;
                }

                // The RFID string follows the same rule: null becomes NULL, while an empty string
                // is kept and stored as an empty string.
                if (strfldRFID == null)
                {
                    scCommand.Parameters.Add("@fldRFID", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldRFID", System.Data.SqlDbType.NVarChar).Value = strfldRFID;
                }

                scCommand.Parameters.Add("@fldGradeCode", System.Data.SqlDbType.NVarChar).Value = strfldGradeCode;
                scCommand.Parameters.Add("@fldBruiseRight", System.Data.SqlDbType.NVarChar).Value = strfldBruiseRight;
                scCommand.Parameters.Add("@fldBruiseLeft", System.Data.SqlDbType.NVarChar).Value = strfldBruiseLeft;
                // Int parameters take the int? value when present. For example, a body number of
                // 42 is sent as 42, and an unset value is sent as NULL.
                if (intfldBodyNo == null)
                {
                    scCommand.Parameters.Add("@fldBodyNo", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldBodyNo", System.Data.SqlDbType.Int).Value = intfldBodyNo;
                }
                // The nullable short MSA values are bound as SmallInt, matching the short range of
                // the argument.
                if (shtfldMSAOSS == null)
                {
                    scCommand.Parameters.Add("@fldMSAOSS", System.Data.SqlDbType.SmallInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAOSS", System.Data.SqlDbType.SmallInt).Value = shtfldMSAOSS;
                }
                if (blnfldMSAFatDist == null)
                {
                    scCommand.Parameters.Add("@fldMSAFatDist", System.Data.SqlDbType.Bit).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFatDist", System.Data.SqlDbType.Bit).Value = blnfldMSAFatDist;
                }
                if (shtfldMSAHumpHeight == null)
                {
                    scCommand.Parameters.Add("@fldMSAHumpHeight", System.Data.SqlDbType.SmallInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAHumpHeight", System.Data.SqlDbType.SmallInt).Value = shtfldMSAHumpHeight;
                }
                // NVarChar is bound without an explicit size, so the length comes from the string
                // passed in.
                if (strfldMSADNABarcode == null)
                {
                    scCommand.Parameters.Add("@fldMSADNABarcode", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSADNABarcode", System.Data.SqlDbType.NVarChar).Value = strfldMSADNABarcode;
                }
                if (strfldMSAMeatColour == null)
                {
                    scCommand.Parameters.Add("@fldMSAMeatColour", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAMeatColour", System.Data.SqlDbType.NVarChar).Value = strfldMSAMeatColour;
                }
                // decfldMSAPHU is sent as Money like the weights, so it is also held to four
                // decimal places.
                if (decfldMSAPHU == null)
                {
                    scCommand.Parameters.Add("@fldMSAPHU", System.Data.SqlDbType.Money).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAPHU", System.Data.SqlDbType.Money).Value = decfldMSAPHU;
                }
                if (decfldMSAAUSMB == null)
                {
                    scCommand.Parameters.Add("@fldMSAAUSMB", System.Data.SqlDbType.Money).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAAUSMB", System.Data.SqlDbType.Money).Value = decfldMSAAUSMB;
                }
                if (intfldMSAMB == null)
                {
                    scCommand.Parameters.Add("@fldMSAMB", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAMB", System.Data.SqlDbType.Int).Value = intfldMSAMB;
                }
                if (intfldKillTrim == null)
                {
                    scCommand.Parameters.Add("@fldKillTrim", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillTrim", System.Data.SqlDbType.Int).Value = intfldKillTrim;
                }
                if (intfldKillDentition == null)
                {
                    scCommand.Parameters.Add("@fldKillDentition", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDentition", System.Data.SqlDbType.Int).Value = intfldKillDentition;
                }

                // The note text bound here is what CheckKillDone later searches with LIKE for a
                // kill number, so whatever goes into this column affects that lookup.
                if (strfldKillNote == null)
                {
                    scCommand.Parameters.Add("@fldKillNote", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillNote", System.Data.SqlDbType.NVarChar).Value = strfldKillNote;
                }
                if (decfldPriceAdjust == null)
                {
                    scCommand.Parameters.Add("@fldPriceAdjust", System.Data.SqlDbType.Money).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldPriceAdjust", System.Data.SqlDbType.Money).Value = decfldPriceAdjust;
                }
                if (strfldMuscleScore == null)
                {
                    scCommand.Parameters.Add("@fldMuscleScore", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMuscleScore", System.Data.SqlDbType.NVarChar).Value = strfldMuscleScore;
                }
                // The lot ID is a long? and is bound as BigInt, the 64-bit SQL type that matches
                // long.
                if (lngfldLotID == null)
                {
                    scCommand.Parameters.Add("@fldLotID", System.Data.SqlDbType.BigInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldLotID", System.Data.SqlDbType.BigInt).Value = lngfldLotID;
                }
                // The side weights stored here are the operands TotalKillWeight adds together. A
                // side left NULL here makes that later total NULL as well.
                if (decfldKillRightSideWeight == null)
                {
                    scCommand.Parameters.Add("@fldKillRightSideWeight", System.Data.SqlDbType.Money).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillRightSideWeight", System.Data.SqlDbType.Money).Value = decfldKillRightSideWeight;
                }
                if (decfldKillLeftSideWeight == null)
                {
                    scCommand.Parameters.Add("@fldKillLeftSideWeight", System.Data.SqlDbType.Money).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLeftSideWeight", System.Data.SqlDbType.Money).Value = decfldKillLeftSideWeight;
                }
                if (strfldMSABoningGroup == null)
                {
                    scCommand.Parameters.Add("@fldMSABoningGroup", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSABoningGroup", System.Data.SqlDbType.NVarChar).Value = strfldMSABoningGroup;
                }
                if (strfldEarTag == null)
                {
                    scCommand.Parameters.Add("@fldEarTag", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldEarTag", System.Data.SqlDbType.NVarChar).Value = strfldEarTag;
                }
                // Upload number and tag strings follow the same null-to-NULL rule; none of them is
                // trimmed or validated before binding.
                if (strfldKillNLISUploadNo == null)
                {
                    scCommand.Parameters.Add("@fldKillNLISUploadNo", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillNLISUploadNo", System.Data.SqlDbType.NVarChar).Value = strfldKillNLISUploadNo;
                }
                if (strfldKillLeftCondemedReason == null)
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemedReason", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemedReason", System.Data.SqlDbType.NVarChar).Value = strfldKillLeftCondemedReason;
                }
                if (strfldKillLeftCondemed == null)
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemed", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLeftCondemed", System.Data.SqlDbType.NVarChar).Value = strfldKillLeftCondemed;
                }
                if (strfldKillRightCondemedReason == null)
                {
                    scCommand.Parameters.Add("@fldKillRightCondemedReason", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillRightCondemedReason", System.Data.SqlDbType.NVarChar).Value = strfldKillRightCondemedReason;
                }
                if (strfldKillRightCondemed == null)
                {
                    scCommand.Parameters.Add("@fldKillRightCondemed", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillRightCondemed", System.Data.SqlDbType.NVarChar).Value = strfldKillRightCondemed;
                }
                if (strfldKillTailtag == null)
                {
                    scCommand.Parameters.Add("@fldKillTailtag", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillTailtag", System.Data.SqlDbType.NVarChar).Value = strfldKillTailtag;
                }
                // The tare weight is also bound as Money, so it shares the four-decimal scale of
                // the other weights.
                if (decfldKillTareWeight == null)
                {
                    scCommand.Parameters.Add("@fldKillTareWeight", System.Data.SqlDbType.Money).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillTareWeight", System.Data.SqlDbType.Money).Value = decfldKillTareWeight;
                }
                // fldKillDataModified is written exactly as given; nothing here sets or clears it
                // on the caller's behalf.
                if (blnfldKillDataModified == null)
                {
                    scCommand.Parameters.Add("@fldKillDataModified", System.Data.SqlDbType.Bit).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDataModified", System.Data.SqlDbType.Bit).Value = blnfldKillDataModified;
                }
                // From here the MSA grading values are short? and bound as SmallInt, each falling
                // back to NULL independently, so a partial set of grades can be stored.
                if (shtfldMSAGradeCode == null)
                {
                    scCommand.Parameters.Add("@fldMSAGradeCode", System.Data.SqlDbType.SmallInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAGradeCode", System.Data.SqlDbType.SmallInt).Value = shtfldMSAGradeCode;
                }
                if (shtfldMSARib == null)
                {
                    scCommand.Parameters.Add("@fldMSARib", System.Data.SqlDbType.SmallInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSARib", System.Data.SqlDbType.SmallInt).Value = shtfldMSARib;
                }
                if (shtfldMSARibFat == null)
                {
                    scCommand.Parameters.Add("@fldMSARibFat", System.Data.SqlDbType.SmallInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSARibFat", System.Data.SqlDbType.SmallInt).Value = shtfldMSARibFat;
                }
                if (shtfldMSAEMA == null)
                {
                    scCommand.Parameters.Add("@fldMSAEMA", System.Data.SqlDbType.SmallInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAEMA", System.Data.SqlDbType.SmallInt).Value = shtfldMSAEMA;
                }
                if (shtfldMSAFatColour == null)
                {
                    scCommand.Parameters.Add("@fldMSAFatColour", System.Data.SqlDbType.SmallInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFatColour", System.Data.SqlDbType.SmallInt).Value = shtfldMSAFatColour;
                }
                // The loin temperature value is sent as Money, so it keeps four decimal places
                // like the weights.
                if (decfldMSALoinTemp == null)
                {
                    scCommand.Parameters.Add("@fldMSALoinTemp", System.Data.SqlDbType.Money).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSALoinTemp", System.Data.SqlDbType.Money).Value = decfldMSALoinTemp;
                }
                if (strfldMSAGrader == null)
                {
                    scCommand.Parameters.Add("@fldMSAGrader", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAGrader", System.Data.SqlDbType.NVarChar).Value = strfldMSAGrader;
                }
                if (strfldKillSex == null)
                {
                    scCommand.Parameters.Add("@fldKillSex", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillSex", System.Data.SqlDbType.NVarChar).Value = strfldKillSex;
                }
                // The chain number and the following MSA counters are int? bound as Int, each with
                // its own NULL fallback.
                if (intfldMSAChainNo == null)
                {
                    scCommand.Parameters.Add("@fldMSAChainNo", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAChainNo", System.Data.SqlDbType.Int).Value = intfldMSAChainNo;
                }
                if (intfldMSAHidePullerDamage == null)
                {
                    scCommand.Parameters.Add("@fldMSAHidePullerDamage", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAHidePullerDamage", System.Data.SqlDbType.Int).Value = intfldMSAHidePullerDamage;
                }
                if (intfldMSAFailMisc == null)
                {
                    scCommand.Parameters.Add("@fldMSAFailMisc", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFailMisc", System.Data.SqlDbType.Int).Value = intfldMSAFailMisc;
                }
                if (strfldMSAButtShape == null)
                {
                    scCommand.Parameters.Add("@fldMSAButtShape", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAButtShape", System.Data.SqlDbType.NVarChar).Value = strfldMSAButtShape;
                }
                if (intfldMSAWeightClass == null)
                {
                    scCommand.Parameters.Add("@fldMSAWeightClass", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAWeightClass", System.Data.SqlDbType.Int).Value = intfldMSAWeightClass;
                }
                if (intfldMSAIndex == null)
                {
                    scCommand.Parameters.Add("@fldMSAIndex", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAIndex", System.Data.SqlDbType.Int).Value = intfldMSAIndex;
                }
                if (strfldMSAFatClass == null)
                {
                    scCommand.Parameters.Add("@fldMSAFatClass", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldMSAFatClass", System.Data.SqlDbType.NVarChar).Value = strfldMSAFatClass;
                }
                if (strfldKillDamageNote == null)
                {
                    scCommand.Parameters.Add("@fldKillDamageNote", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDamageNote", System.Data.SqlDbType.NVarChar).Value = strfldKillDamageNote;
                }
                // The destination ID is a long? bound as BigInt, so an unset destination is stored
                // as NULL.
                if (lngfldKillDestinationID == null)
                {
                    scCommand.Parameters.Add("@fldKillDestinationID", System.Data.SqlDbType.BigInt).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillDestinationID", System.Data.SqlDbType.BigInt).Value = lngfldKillDestinationID;
                }
                // The live weight is bound as Decimal rather than Money. Its scale therefore
                // follows the value passed instead of a fixed four places.
                if (decfldKillLiveWgt == null)
                {
                    scCommand.Parameters.Add("@fldKillLiveWgt", System.Data.SqlDbType.Decimal).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@fldKillLiveWgt", System.Data.SqlDbType.Decimal).Value = decfldKillLiveWgt;
                }
                // These two parameters and their columns carry no fld prefix, unlike every other
                // column in the statement. The names in the SQL text and in these Add calls must
                // match exactly.
                if (strKillRFIDRight == null)
                {
                    scCommand.Parameters.Add("@KillRFIDRight", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@KillRFIDRight", System.Data.SqlDbType.NVarChar).Value = strKillRFIDRight;
                }
                if (strKillRFIDLeft == null)
                {
                    scCommand.Parameters.Add("@KillRFIDLeft", System.Data.SqlDbType.NVarChar).Value = System.DBNull.Value;
                }
                else
                {
                    scCommand.Parameters.Add("@KillRFIDLeft", System.Data.SqlDbType.NVarChar).Value = strKillRFIDLeft;
                }
                // The batch is sent once, after all parameters are bound. It runs the identity
                // toggle, the insert and the toggle back in that order, and no row count is
                // returned to the caller.
                await scCommand.ExecuteNonQueryAsync();
            }
        }
        /// <summary>
        /// Clears fldKillStampHalal and fldKillStampAA to 0 and sets fldKillGroupCode to an empty
        /// string for the row with the given kill number. A number that matches no row changes
        /// nothing and raises no error.
        /// </summary>
        public static void UpdateKill(string strConnection,
                                      long lngfldKillNumber)
        {
            string strSQL;
            try
            {
                // The group code is set to an empty string, not NULL, so later reads see '' for a
                // cleared row.
                strSQL = "UPDATE [KILL] SET fldKillStampHalal = 0, fldKillStampAA = 0, fldKillGroupCode = '' WHERE (fldKillNumber = @fldKillNumber)";
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.CommandTimeout = 30;
                        scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                        scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                // Any failure is thrown again to the caller, so this method never reports an error
                // through a return value.
                throw ex;
            }
        }

        /// <summary>
        /// Turns a caller-supplied column name into a bracket-quoted SQL Server identifier by
        /// doubling each closing bracket. For example, fldKillRightSideWeight becomes
        /// [fldKillRightSideWeight], and a name containing a ] such as a]b becomes [a]]b]. A null
        /// name is treated as empty and becomes [].
        /// </summary>
        private static string QuoteIdentifier(string strName)
        {
            return "[" + (strName ?? string.Empty).Replace("]", "]]") + "]";
        }

        /// <summary>
        /// Writes decKillWeight into the weight column named by strWeightType, but only while that
        /// column still equals decPreviousWeight. This makes it a compare-and-set against edits
        /// made elsewhere. The return value is the count reported by ExecuteNonQuery: 1 means the
        /// swap happened, and 0 means the number was not found or the stored value had already
        /// changed. The starting -1 is always overwritten before the return, because every failure
        /// is rethrown.
        /// </summary>
        public static int UpdateKillWeight(string strConnection,
                                           long lngfldKillNumber,
                                           decimal decPreviousWeight,
                                           decimal decKillWeight,
                                           string strWeightType)
        {
            string strSQL;
            int intStatusUpdateKillWeight = -1;

            try
            {
                // Column names cannot be passed as parameters, so the name is spliced into the
                // text through QuoteIdentifier while both weights and the key stay parameters. If
                // the column currently holds NULL, the equality test is never true, so no row is
                // updated and 0 comes back.
                strSQL = "UPDATE [KILL] SET " + QuoteIdentifier(strWeightType) + " = @fldKillWeight WHERE (fldKillNumber = @fldKillNumber AND " + QuoteIdentifier(strWeightType) + " = @previousWeight);";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                        // Both weights are bound as Decimal. For example, with previous 240.50 and
                        // new 241.00, a row holding 240.50 is changed to 241.00, and a row holding
                        // 240.60 is left untouched.
                        scCommand.Parameters.Add("@fldKillWeight", System.Data.SqlDbType.Decimal).Value = decKillWeight;
                        scCommand.Parameters.Add("@previousWeight", System.Data.SqlDbType.Decimal).Value = decPreviousWeight;
                        intStatusUpdateKillWeight = scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intStatusUpdateKillWeight;
        }

        /// <summary>
        /// Overwrites the weight column named by strWeightType with decKillWeight for the given
        /// kill number, with no check of the value already stored. Nothing is added to the existing
        /// value. It returns the row count from ExecuteNonQuery, which is 0 when no row has that
        /// number.
        /// </summary>
        public static int AppendKillWeight(string strConnection,
                                           long lngfldKillNumber,
                                           decimal decKillWeight,
                                           string strWeightType)
        {
            string strSQL;
            int intStatusUpdateKillWeight = -1;

            try
            {
                // The column name again goes through QuoteIdentifier because it is part of the SQL
                // text, while the weight and the key are bound as parameters.
                strSQL = "UPDATE [KILL] SET " + QuoteIdentifier(strWeightType) + " = @fldKillWeight WHERE (fldKillNumber = @fldKillNumber);";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                        scCommand.Parameters.Add("@fldKillWeight", System.Data.SqlDbType.Decimal).Value = decKillWeight;
                        intStatusUpdateKillWeight = scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intStatusUpdateKillWeight;
        }

        /// <summary>
        /// Recomputes fldKillWeight on the server as the sum of the row's right and left side
        /// weights. It returns the row count from ExecuteNonQuery, which is 0 when the kill number
        /// is not found.
        /// </summary>
        public static int TotalKillWeight(string strConnection,
                                          long lngfldKillNumber)
        {
            string strSQL;
            int intStatusUpdateKillWeight = -1;

            try
            {
                // The addition runs in SQL. For example, right 120.50 plus left 118.25 stores
                // 238.75. If either side is NULL, SQL arithmetic makes the sum NULL, so
                // fldKillWeight becomes NULL.
                strSQL = "UPDATE [KILL] SET fldKillWeight = (fldKillRightSideWeight + fldKillLeftSideWeight) WHERE (fldKillNumber = @fldKillNumber);";

                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngfldKillNumber;
                        intStatusUpdateKillWeight = scCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intStatusUpdateKillWeight;
        }

        /// <summary>
        /// Reports whether any KILL row has the given body number, falls on the same calendar day
        /// as dteKillDate, and has a note containing strKillNumber as a substring. It returns false
        /// when no row matches.
        /// </summary>
        public static bool CheckKillDone(string strConnection,
                                string strKillNumber,
                                int intBodyNo,
                                DateTime dteKillDate)
        {
            // CONVERT(date, ...) drops the stored time of day, so rows killed at any time on the
            // given day compare equal to the date parameter.
            const string strSQL = "SELECT fldRFID From [Kill] WHERE ([KILL].fldBodyNo = @fldBodyNo AND CONVERT(date, [KILL].fldKillDate) = @fldKillDate AND fldKillNote LIKE @fldKillNote);";
            bool blnFound = false;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                    {
                        scCommand.Parameters.Add("@fldBodyNo", System.Data.SqlDbType.Int).Value = intBodyNo;
                        // .Date strips the time on the client side as well, so both sides of the
                        // comparison are plain dates.
                        scCommand.Parameters.Add("@fldKillDate", System.Data.SqlDbType.Date).Value = dteKillDate.Date;
                        // The kill number is wrapped in % wildcards, so the match is a substring
                        // test. For example, "1234" matches a note reading "tag 1234" and also one
                        // containing "12345". A null kill number gives "%%", which matches any
                        // non-null note.
                        scCommand.Parameters.Add("@fldKillNote", System.Data.SqlDbType.NVarChar).Value = "%" + strKillNumber + "%";

                        SqlDataReader scDataReader = scCommand.ExecuteReader();

                        // Only existence matters: the loop stops after the first row it reads, so
                        // blnFound becomes true if at least one row came back.
                        while (scDataReader.Read())
                        {
                            blnFound = true;
                            break;
                        }
                        scDataReader.Close();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return blnFound;

        }

        /// <summary>
        /// Reports whether a KILL row with exactly this fldKillNumber exists. This method has no
        /// catch block, so any connection or query error reaches the caller directly.
        /// </summary>
        public static bool CheckKillNumber(string strConnection,
                                long lngKillNumber)
        {
            const string strSQL = "SELECT fldRFID From [Kill] WHERE (fldKillNumber = @fldKillNumber)";
            bool blnFound = false;

            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                using (SqlCommand scCommand = new SqlCommand(strSQL, scConnection))
                {
                    scCommand.Parameters.Add("@fldKillNumber", System.Data.SqlDbType.BigInt).Value = lngKillNumber;

                    SqlDataReader scDataReader = scCommand.ExecuteReader();

                    // As in CheckKillDone, reading a single row is enough to answer the existence
                    // question; the fldRFID value itself is never used.
                    while (scDataReader.Read())
                    {
                        blnFound = true;
                        break;
                    }
                    scDataReader.Close();
                }
                scConnection.Close();
            }
            return blnFound;

        }
    }
}
