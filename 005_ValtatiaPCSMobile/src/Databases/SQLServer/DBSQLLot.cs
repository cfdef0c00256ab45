/*
 * Reads and updates the MSA fields of a single LOT row, found by its ID. Both methods take a
 * connection string, open their own connection for one command and close it before returning.
 * Column values are turned into strings and run through Converters to become integers or booleans
 * when read. The breed percentage string goes through the same converter before it is written.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    /// <summary>
    /// Holds no state; every member is static.
    /// </summary>
    public class DBSQLLot
    {
        /// <summary>
        /// Returns null when no LOT row has the ID. LotID is set from the argument because the
        /// SELECT does not return fldLotID.
        /// </summary>
        public static Lot GetLot(string strConnection, long lngLotID)
        {
            string commandText = "SELECT [fldMSAHungMethod], [fldMSAHGPStatus], [fldMSABreedPerc], [fldMSAMilkFedVealer], [fldMSARinseFlush], [fldMSASaleyard], [fldLotNumber], [fldDate] FROM [LOT] WHERE [fldLotID] = @LotID;";
            Lot lotModel = null;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                    {
                        sqlCommand.Parameters.Add("@LotID", SqlDbType.BigInt).Value = lngLotID;

                        using (SqlDataReader sqlDataReader = sqlCommand.ExecuteReader())
                        {
                            try
                            {
                                if (sqlDataReader.HasRows && sqlDataReader.Read())
                                {

                                    // fldDate is passed straight to Convert.ToDateTime. Every
                                    // other column is turned into a string and handed to
                                    // Converters: LotNumber and BreedPercentage become integers,
                                    // and the four flag columns become booleans.
                                    lotModel = new Lot
                                    {
                                        LotID = lngLotID,
                                        LotDate = Convert.ToDateTime(sqlDataReader["fldDate"]),
                                        LotNumber = Converters.ConvertToInteger(sqlDataReader["fldLotNumber"].ToString()),
                                        HungMethod = sqlDataReader["fldMSAHungMethod"].ToString(),
                                        HGP = Converters.ConvertToBoolean(sqlDataReader["fldMSAHGPStatus"].ToString()),
                                        BreedPercentage = Converters.ConvertToInteger(sqlDataReader["fldMSABreedPerc"].ToString()),
                                        MilkFedVealer = Converters.ConvertToBoolean(sqlDataReader["fldMSAMilkFedVealer"].ToString()),
                                        Rinse = Converters.ConvertToBoolean(sqlDataReader["fldMSARinseFlush"].ToString()),
                                        Saleyard = Converters.ConvertToBoolean(sqlDataReader["fldMSASaleyard"].ToString()),
                                    };
                                }
                            }
                            finally
                            {
                                // always call Close when done reading.
                                sqlDataReader.Close();
                            }
                        }
                    }

                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return lotModel;
        }
        
        /// <summary>
        /// Writes the six MSA columns of one lot and returns the row count the UPDATE reports, so 0
        /// means the ID matched no row. fldLotNumber and fldDate are left unchanged.
        /// </summary>
        public static int UpdateLot(string strConnection, long lngLotID, string strBreed, string strHung, bool blHGP, bool blMilkFed, bool blRinse, bool blSaleyard)
        {
            string commandText = "UPDATE [LOT] SET [fldMSAHungMethod] = @HungMethod, [fldMSAHGPStatus] = @HGP, [fldMSABreedPerc] = @Breed, [fldMSAMilkFedVealer] = @MFV, [fldMSARinseFlush] = @Rinse, [fldMSASaleyard] = @Saleyard WHERE [fldLotID] = @LotID;";
            // Only ExecuteNonQuery assigns this value. Because the catch always throws, the return
            // is reached only after that assignment has happened.
            int intResult;

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();

                    using (SqlCommand sqlCommand = new SqlCommand(commandText, scConnection))
                    {

                        sqlCommand.Parameters.Add("@LotID", SqlDbType.BigInt).Value = lngLotID;
                        sqlCommand.Parameters.Add("@HungMethod", SqlDbType.NVarChar).Value = strHung;
                        sqlCommand.Parameters.Add("@HGP", SqlDbType.Bit).Value = blHGP;
                        // The converted breed value is sent as SmallInt, so it must fit that
                        // type's range of -32768 to 32767.
                        sqlCommand.Parameters.Add("@Breed", SqlDbType.SmallInt).Value = Converters.ConvertToInteger(strBreed);
                        sqlCommand.Parameters.Add("@MFV", SqlDbType.Bit).Value = blMilkFed;
                        sqlCommand.Parameters.Add("@Rinse", SqlDbType.Bit).Value = blRinse;
                        sqlCommand.Parameters.Add("@Saleyard", SqlDbType.Bit).Value = blSaleyard;

                        intResult = sqlCommand.ExecuteNonQuery();
                    }
                    scConnection.Close();
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }

            return intResult;
        }
    }
}
