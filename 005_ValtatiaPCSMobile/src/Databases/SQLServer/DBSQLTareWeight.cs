/*
 * Loads the selectable tare weights for a weighing screen from key/value rows in the CONFIG table.
 * The form name picks a key prefix: KillRoomTare for "KillRoom", and BoningRoomTare for
 * "BoningRoom" or any other value. Matching keys are read in key order, and the prefix is cut off
 * each key to leave the tare label. Each value is converted to a decimal weight. The resulting
 * TareWeight list also carries a display text combining label and weight.
 */
using System;
using System.Collections.Generic;
using mpe = Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Views;
using Valtatia.PCS.Mobile.Helpers;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLTareWeight
    {
        /// <summary>
        /// Opens and closes its own connection. Returns an empty list when no keys match, and lets
        /// database or conversion exceptions reach the caller.
        /// </summary>
        public static List<TareWeight> GetTareWeight(string strConnection, string strCurrentTareForm)
        {
            string strSelect;
            List<TareWeight> lstTareWeight = new List<TareWeight>();

            try
            {
                using (mpe.SqlConnection cnn = new mpe.SqlConnection(strConnection))
                {
                    cnn.Open();
                    switch (strCurrentTareForm)
                    {
                        case "BoningRoom":
                            // The exclusions drop the exact key BoningRoomTareFormat and any key
                            // starting with BoningRoomTareBizerba or BoningRoomTareEspera, leaving
                            // only the tare choices. ORDER BY sorts keys as text, so a key ending
                            // in 10 comes before one ending in 2.
                            strSelect = "SELECT TOP 100 PERCENT fldConfigKey AS Tare, fldConfigValue AS Weight " +
                                    "FROM dbo.CONFIG " +
                                    "WHERE dbo.CONFIG.fldConfigKey Like 'BoningRoomTare%' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'BoningRoomTareFormat' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'BoningRoomTareBizerba%' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'BoningRoomTareEspera%' " +
                                    "ORDER BY fldConfigKey";
                            break;
                        case "KillRoom":
                            // Applies the same filter and ordering as the boning room query, using
                            // the KillRoomTare prefix and its matching exclusions.
                            strSelect = "SELECT TOP 100 PERCENT fldConfigKey AS Tare, fldConfigValue AS Weight " +
                                    "FROM dbo.CONFIG " +
                                    "WHERE dbo.CONFIG.fldConfigKey Like 'KillRoomTare%' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'KillRoomTareFormat' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'KillRoomTareBizerba%' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'KillRoomTareEspera%' " +
                                    "ORDER BY fldConfigKey";
                            break;
                        // Any unrecognised form name, including null, falls back to the boning
                        // room keys.
                        default:
                            strSelect = "SELECT TOP 100 PERCENT fldConfigKey AS Tare, fldConfigValue AS Weight " +
                                    "FROM dbo.CONFIG " +
                                    "WHERE dbo.CONFIG.fldConfigKey Like 'BoningRoomTare%' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'BoningRoomTareFormat' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'BoningRoomTareBizerba%' " +
                                    "AND dbo.CONFIG.fldConfigKey NOT LIKE 'BoningRoomTareEspera%' " +
                                    "ORDER BY fldConfigKey";
                            break;
                    }
                    using (mpe.SqlCommand cmd = new mpe.SqlCommand(strSelect, cnn))
                    {
                        using (mpe.SqlDataReader sdrReader = cmd.ExecuteReader())
                        {
                            try
                            {
                                if (sdrReader.HasRows)
                                {
                                    while (sdrReader.Read())
                                    {
                                        TareWeight twTareWeight = new TareWeight();
                                        // The offset equals the length of the prefix chosen above:
                                        // "BoningRoomTare" has 14 characters and "KillRoomTare"
                                        // has 12. A key BoningRoomTareBox therefore becomes the
                                        // label "Box". The WHERE clause makes every returned key
                                        // start with its prefix, so the offset never exceeds the
                                        // key length.
                                        switch (strCurrentTareForm)
                                        {
                                            case "BoningRoom":
                                                twTareWeight.Tare = sdrReader["Tare"].ToString().Substring(14);
                                                break;
                                            case "KillRoom":
                                                twTareWeight.Tare = sdrReader["Tare"].ToString().Substring(12);
                                                break;
                                            default:
                                                twTareWeight.Tare = sdrReader["Tare"].ToString().Substring(14);
                                                break;
                                        }
                                        // The weight is parsed from the stored text by
                                        // Converters.ConvertToDecimal.
                                        twTareWeight.Weight = Converters.ConvertToDecimal(sdrReader["Weight"].ToString());
                                        // The display text is the label followed by the weight in
                                        // parentheses, formatted by the device's number settings.
                                        // For example, a label "Box" with weight 1.5 gives "Box
                                        // (1.5)".
                                        twTareWeight.TareDesc = twTareWeight.Tare + " (" + twTareWeight.Weight.ToString() + ")";
                                        lstTareWeight.Add(twTareWeight);
                                    }
                                }
                            }
                            finally
                            {
                                sdrReader.Close();
                            }
                        }
                    }
                    cnn.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lstTareWeight;
        }
    }
}
