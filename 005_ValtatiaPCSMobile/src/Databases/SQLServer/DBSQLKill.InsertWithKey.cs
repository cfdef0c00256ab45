/*
 * Inserts one row into the SQL Server table KILL, writing the key value the caller supplies
 * instead of letting the server generate it. The single static method builds one batch of T-SQL
 * that turns IDENTITY_INSERT on, runs a parameterised INSERT covering every listed column, and
 * turns IDENTITY_INSERT off again. Each method argument becomes one named parameter, and most
 * optional arguments are turned into DBNull when they are null or have no value. The method opens
 * its own connection from the given connection string, runs the batch once, closes the connection,
 * and passes any exception on to the caller.
 */
using System;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;

using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// The class DBSQLKill is the SQLServer implementation to access the database table KILL.
    /// </summary>
    public partial class DBSQLKill  {
        /// <summary>
        /// Writes a full KILL row, with the caller choosing fldKillNumber. Five values are always
        /// bound as given, because their types cannot be null: the kill number, date, weight, fat
        /// score and operator code. Most other arguments are nullable, and a null argument stores
        /// NULL in its column. The method returns nothing and gives no sign of success. A failure
        /// only shows up as an exception. The argument order has to match this signature exactly,
        /// and many neighbouring arguments share a type, so a swap will compile without complaint.
        /// </summary>
        public static void InsertWithKey(string strConnection, long lngfldKillNumber, string strfldKillNLISNo, DateTime dtfldKillDate, decimal decfldKillWeight, Int16 shtfldKillFatScore, Int16 shtfldOperatorCode, bool? blnfldKillNLISExported, string strfldRFID, string strfldGradeCode, string strfldBruiseRight, string strfldBruiseLeft, int? intfldBodyNo, Int16? shtfldMSAOSS, bool? blnfldMSAFatDist, Int16? shtfldMSAHumpHeight, string strfldMSADNABarcode, string strfldMSAMeatColour, decimal? decfldMSAPHU, decimal? decfldMSAAUSMB, int? intfldMSAMB, int? intfldKillTrim, int? intfldKillDentition, string strfldKillNote, decimal? decfldPriceAdjust, string strfldMuscleScore, long? lngfldLotID, decimal? decfldKillRightSideWeight, decimal? decfldKillLeftSideWeight, string strfldMSABoningGroup, string strfldEarTag, string strfldKillNLISUploadNo, string strfldKillLeftCondemedReason, string strfldKillLeftCondemed, string strfldKillRightCondemedReason, string strfldKillRightCondemed, string strfldKillTailtag, decimal? decfldKillTareWeight, bool? blnfldKillDataModified, Int16? shtfldMSAGradeCode, Int16? shtfldMSARib, Int16? shtfldMSARibFat, Int16? shtfldMSAEMA, Int16? shtfldMSAFatColour, decimal? decfldMSALoinTemp, string strfldMSAGrader, string strfldKillSex, int? intfldMSAChainNo, int? intfldMSAHidePullerDamage, int? intfldMSAFailMisc, string strfldMSAButtShape, int? intfldMSAWeightClass, int? intfldMSAIndex, string strfldMSAFatClass, string strfldKillDamageNote, long? lngfldKillDestinationID, decimal? decfldKillLiveWgt, string strKillRFIDRight, string strKillRFIDLeft)
        {
            // Every failure inside the block, from opening the connection to running the insert,
            // reaches the catch below. That includes a bad connection string, a timeout, a
            // constraint violation and an identity clash.
            try
            {
                // SET IDENTITY_INSERT ON lets the INSERT give an explicit value to the table's
                // identity column. SQL Server allows this on only one table per session at a time,
                // and it rejects the statement if KILL has no identity column. The three
                // statements go to the server as one batch on one connection, so the setting is in
                // force while the INSERT runs. Each bracketed column matches an @ placeholder in
                // the same position in VALUES. The last two columns and their placeholders have no
                // fld prefix, and any parameter added below must use that same spelling.
                string query = "SET IDENTITY_INSERT [dbo].[KILL] ON; INSERT INTO [KILL] ([fldKillNumber], [fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft]) VALUES (@fldKillNumber, @fldKillNLISNo, @fldKillDate, @fldKillWeight, @fldKillFatScore, @fldOperatorCode, @fldKillNLISExported, @fldRFID, @fldGradeCode, @fldBruiseRight, @fldBruiseLeft, @fldBodyNo, @fldMSAOSS, @fldMSAFatDist, @fldMSAHumpHeight, @fldMSADNABarcode, @fldMSAMeatColour, @fldMSAPHU, @fldMSAAUSMB, @fldMSAMB, @fldKillTrim, @fldKillDentition, @fldKillNote, @fldPriceAdjust, @fldMuscleScore, @fldLotID, @fldKillRightSideWeight, @fldKillLeftSideWeight, @fldMSABoningGroup, @fldEarTag, @fldKillNLISUploadNo, @fldKillLeftCondemedReason, @fldKillLeftCondemed, @fldKillRightCondemedReason, @fldKillRightCondemed, @fldKillTailtag, @fldKillTareWeight, @fldKillDataModified, @fldMSAGradeCode, @fldMSARib, @fldMSARibFat, @fldMSAEMA, @fldMSAFatColour, @fldMSALoinTemp, @fldMSAGrader, @fldKillSex, @fldMSAChainNo, @fldMSAHidePullerDamage, @fldMSAFailMisc, @fldMSAButtShape, @fldMSAWeightClass, @fldMSAIndex, @fldMSAFatClass, @fldKillDamageNote, @fldKillDestinationID, @fldKillLiveWgt, @KillRFIDRight, @KillRFIDLeft); SET IDENTITY_INSERT [dbo].[KILL] OFF;";

                // The connection is created per call from strConnection and released when the
                // block ends. No connection is shared between calls, so each insert pays the cost
                // of opening one.
                using (SqlConnection cn = new SqlConnection(strConnection))
                {
                    // The connection must be open before the command runs, because ExecuteNonQuery
                    // needs an open connection.
                    cn.Open();
                    // Passing null as the third argument means the command joins no transaction.
                    // The batch is not tied to any other work the caller is doing.
                    using (SqlCommand cmd = new SqlCommand(query, cn, null))
                    {
                        // The timeout is in seconds. If the insert takes longer than 30 seconds,
                        // for example because it is blocked by a lock, the call fails and the
                        // exception reaches the catch.
                        cmd.CommandTimeout = 30;
                        // The kill number is bound as given with no check. If it clashes with an
                        // existing key, the server rejects the INSERT.
                        cmd.Parameters.Add("@fldKillNumber", SqlDbType.BigInt).Value = lngfldKillNumber;
                        // This is the pattern used for most string columns. A null reference is
                        // bound as DBNull.Value so the column stores SQL NULL. An empty string is
                        // not null, so it is stored as an empty string.
                        if (strfldKillNLISNo == null) {
                            cmd.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar).Value = strfldKillNLISNo;
                        }
                        // SQL datetime accepts dates from 1753-01-01 onward. An unset DateTime,
                        // which is year 1, is out of that range, and the insert fails.
                        cmd.Parameters.Add("@fldKillDate", SqlDbType.DateTime).Value = dtfldKillDate;
                        // Money keeps four decimal places, so a weight such as 245.67891 is stored
                        // with only four digits after the point. The other decimal columns below
                        // bound as Money follow the same rule.
                        cmd.Parameters.Add("@fldKillWeight", SqlDbType.Money).Value = decfldKillWeight;
                        // Int16 values fit SmallInt exactly, from -32768 to 32767, so binding
                        // these short values never overflows.
                        cmd.Parameters.Add("@fldKillFatScore", SqlDbType.SmallInt).Value = shtfldKillFatScore;
                        cmd.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = shtfldOperatorCode;
                        // A nullable bool with no value stores NULL. Otherwise it is stored as a
                        // bit, true as 1 and false as 0.
                        if (!blnfldKillNLISExported.HasValue) {
                            cmd.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit).Value = blnfldKillNLISExported;
                        }
                        // Handled like the NLIS number above: null becomes NULL, and any other
                        // string, including an empty one, is stored as it is.
                        if (strfldRFID == null) {
                            cmd.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldRFID", SqlDbType.NVarChar).Value = strfldRFID;
                        }
                        // Unlike most string arguments here, this one and the two bruise values
                        // that follow are bound directly, with no step that turns null into
                        // DBNull.Value.
                        cmd.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value = strfldGradeCode;
                        cmd.Parameters.Add("@fldBruiseRight", SqlDbType.NVarChar).Value = strfldBruiseRight;
                        cmd.Parameters.Add("@fldBruiseLeft", SqlDbType.NVarChar).Value = strfldBruiseLeft;
                        // When a nullable int has a value, it is boxed into the parameter. When it
                        // has none, the parameter gets DBNull.Value, so the column stores NULL
                        // rather than zero.
                        if (!intfldBodyNo.HasValue) {
                            cmd.Parameters.Add("@fldBodyNo", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldBodyNo", SqlDbType.Int).Value = intfldBodyNo;
                        }
                        // The nullable short columns use the same HasValue test. A score of 0 is a
                        // real value and is stored as 0, not NULL.
                        if (!shtfldMSAOSS.HasValue) {
                            cmd.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt).Value = shtfldMSAOSS;
                        }
                        // Like the export flag, this optional bool becomes NULL when it has no
                        // value. A stored NULL is therefore different from a stored false.
                        if (!blnfldMSAFatDist.HasValue) {
                            cmd.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit).Value = blnfldMSAFatDist;
                        }
                        if (!shtfldMSAHumpHeight.HasValue) {
                            cmd.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt).Value = shtfldMSAHumpHeight;
                        }
                        if (strfldMSADNABarcode == null) {
                            cmd.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar).Value = strfldMSADNABarcode;
                        }
                        if (strfldMSAMeatColour == null) {
                            cmd.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar).Value = strfldMSAMeatColour;
                        }
                        // The nullable decimals bound as Money become NULL when they have no
                        // value. Otherwise they are held to Money's four decimal places.
                        if (!decfldMSAPHU.HasValue) {
                            cmd.Parameters.Add("@fldMSAPHU", SqlDbType.Money).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAPHU", SqlDbType.Money).Value = decfldMSAPHU;
                        }
                        if (!decfldMSAAUSMB.HasValue) {
                            cmd.Parameters.Add("@fldMSAAUSMB", SqlDbType.Money).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAAUSMB", SqlDbType.Money).Value = decfldMSAAUSMB;
                        }
                        // The nullable int columns repeat the same choice between DBNull and the
                        // value, and each one is bound as SqlDbType.Int.
                        if (!intfldMSAMB.HasValue) {
                            cmd.Parameters.Add("@fldMSAMB", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAMB", SqlDbType.Int).Value = intfldMSAMB;
                        }
                        if (!intfldKillTrim.HasValue) {
                            cmd.Parameters.Add("@fldKillTrim", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillTrim", SqlDbType.Int).Value = intfldKillTrim;
                        }
                        if (!intfldKillDentition.HasValue) {
                            cmd.Parameters.Add("@fldKillDentition", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillDentition", SqlDbType.Int).Value = intfldKillDentition;
                        }
                        // Free-text notes are handled like every other null-checked string. A null
                        // note stores NULL, and a blank note stores an empty string.
                        if (strfldKillNote == null) {
                            cmd.Parameters.Add("@fldKillNote", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillNote", SqlDbType.NVarChar).Value = strfldKillNote;
                        }
                        if (!decfldPriceAdjust.HasValue) {
                            cmd.Parameters.Add("@fldPriceAdjust", SqlDbType.Money).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldPriceAdjust", SqlDbType.Money).Value = decfldPriceAdjust;
                        }
                        if (strfldMuscleScore == null) {
                            cmd.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar).Value = strfldMuscleScore;
                        }
                        // The lot identifier is bound as BigInt, the same type as the kill number,
                        // and stores NULL when no lot is given.
                        if (!lngfldLotID.HasValue) {
                            cmd.Parameters.Add("@fldLotID", SqlDbType.BigInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldLotID", SqlDbType.BigInt).Value = lngfldLotID;
                        }
                        // The right and left side weights are separate optional values. Either one
                        // can be stored as NULL while the other holds a weight, because nothing
                        // here links the two.
                        if (!decfldKillRightSideWeight.HasValue) {
                            cmd.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money).Value = decfldKillRightSideWeight;
                        }
                        if (!decfldKillLeftSideWeight.HasValue) {
                            cmd.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money).Value = decfldKillLeftSideWeight;
                        }
                        if (strfldMSABoningGroup == null) {
                            cmd.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar).Value = strfldMSABoningGroup;
                        }
                        if (strfldEarTag == null) {
                            cmd.Parameters.Add("@fldEarTag", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldEarTag", SqlDbType.NVarChar).Value = strfldEarTag;
                        }
                        if (strfldKillNLISUploadNo == null) {
                            cmd.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar).Value = strfldKillNLISUploadNo;
                        }
                        if (strfldKillLeftCondemedReason == null) {
                            cmd.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar).Value = strfldKillLeftCondemedReason;
                        }
                        if (strfldKillLeftCondemed == null) {
                            cmd.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar).Value = strfldKillLeftCondemed;
                        }
                        if (strfldKillRightCondemedReason == null) {
                            cmd.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar).Value = strfldKillRightCondemedReason;
                        }
                        if (strfldKillRightCondemed == null) {
                            cmd.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar).Value = strfldKillRightCondemed;
                        }
                        if (strfldKillTailtag == null) {
                            cmd.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar).Value = strfldKillTailtag;
                        }
                        // The tare weight is optional and bound as Money like the other weights.
                        // Nothing here subtracts it from any other weight, and it is stored as
                        // given.
                        if (!decfldKillTareWeight.HasValue) {
                            cmd.Parameters.Add("@fldKillTareWeight", SqlDbType.Money).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillTareWeight", SqlDbType.Money).Value = decfldKillTareWeight;
                        }
                        // The data-modified flag is stored as passed in, including NULL. The
                        // method sets no default for it.
                        if (!blnfldKillDataModified.HasValue) {
                            cmd.Parameters.Add("@fldKillDataModified", SqlDbType.Bit).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillDataModified", SqlDbType.Bit).Value = blnfldKillDataModified;
                        }
                        if (!shtfldMSAGradeCode.HasValue) {
                            cmd.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt).Value = shtfldMSAGradeCode;
                        }
                        if (!shtfldMSARib.HasValue) {
                            cmd.Parameters.Add("@fldMSARib", SqlDbType.SmallInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSARib", SqlDbType.SmallInt).Value = shtfldMSARib;
                        }
                        if (!shtfldMSARibFat.HasValue) {
                            cmd.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt).Value = shtfldMSARibFat;
                        }
                        if (!shtfldMSAEMA.HasValue) {
                            cmd.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt).Value = shtfldMSAEMA;
                        }
                        if (!shtfldMSAFatColour.HasValue) {
                            cmd.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt).Value = shtfldMSAFatColour;
                        }
                        // The loin temperature is bound as Money even though it is a temperature.
                        // It therefore keeps four decimal places, so 3.25 is stored as 3.2500.
                        if (!decfldMSALoinTemp.HasValue) {
                            cmd.Parameters.Add("@fldMSALoinTemp", SqlDbType.Money).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSALoinTemp", SqlDbType.Money).Value = decfldMSALoinTemp;
                        }
                        if (strfldMSAGrader == null) {
                            cmd.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar).Value = strfldMSAGrader;
                        }
                        if (strfldKillSex == null) {
                            cmd.Parameters.Add("@fldKillSex", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillSex", SqlDbType.NVarChar).Value = strfldKillSex;
                        }
                        if (!intfldMSAChainNo.HasValue) {
                            cmd.Parameters.Add("@fldMSAChainNo", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAChainNo", SqlDbType.Int).Value = intfldMSAChainNo;
                        }
                        if (!intfldMSAHidePullerDamage.HasValue) {
                            cmd.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int).Value = intfldMSAHidePullerDamage;
                        }
                        if (!intfldMSAFailMisc.HasValue) {
                            cmd.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int).Value = intfldMSAFailMisc;
                        }
                        if (strfldMSAButtShape == null) {
                            cmd.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar).Value = strfldMSAButtShape;
                        }
                        if (!intfldMSAWeightClass.HasValue) {
                            cmd.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int).Value = intfldMSAWeightClass;
                        }
                        if (!intfldMSAIndex.HasValue) {
                            cmd.Parameters.Add("@fldMSAIndex", SqlDbType.Int).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAIndex", SqlDbType.Int).Value = intfldMSAIndex;
                        }
                        if (strfldMSAFatClass == null) {
                            cmd.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar).Value = strfldMSAFatClass;
                        }
                        if (strfldKillDamageNote == null) {
                            cmd.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar).Value = strfldKillDamageNote;
                        }
                        if (!lngfldKillDestinationID.HasValue) {
                            cmd.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt).Value = lngfldKillDestinationID;
                        }
                        // The live weight is the only decimal bound as SqlDbType.Decimal rather
                        // than Money. No precision or scale is set on the parameter.
                        if (!decfldKillLiveWgt.HasValue) {
                            cmd.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal).Value = decfldKillLiveWgt;
                        }
                        // The right and left RFID parameters use the unprefixed names that appear
                        // in the query, @KillRFIDRight and @KillRFIDLeft, and must keep that
                        // spelling to match.
                        if (strKillRFIDRight == null) {
                            cmd.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar).Value = strKillRFIDRight;
                        }
                        if (strKillRFIDLeft == null) {
                            cmd.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar).Value = DBNull.Value;
                        } else {
                            cmd.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar).Value = strKillRFIDLeft;
                        }
                        // This single call runs the whole batch: IDENTITY_INSERT on, the INSERT,
                        // then IDENTITY_INSERT off. The count of affected rows that it returns is
                        // ignored.
                        cmd.ExecuteNonQuery();
                    }
                    // This line is reached only when the insert succeeds. If ExecuteNonQuery
                    // throws, it is skipped and only the using block's disposal runs.
                    cn.Close();
                }
            } catch (Exception e) {
                // Errors are not logged or turned into a return value, and every exception goes
                // back to the caller. Because the code uses throw e rather than a bare throw, the
                // stack trace restarts at this line.
                throw e;
            }
        }
    }
}
