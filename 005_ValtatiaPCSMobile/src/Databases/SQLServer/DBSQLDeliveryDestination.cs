/*
 * Loads every row of the DeliveryDestination table into a list of DeliveryDestination objects
 * holding the ID and name. It uses a connection that it opens from the connection string and
 * closes itself.
 */
using System.Collections.Generic;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLDeliveryDestination
    {
        /// <summary>
        /// An empty table gives an empty list, not null, because the list is created before the
        /// query and filled only when rows come back. Each ID is parsed from text by
        /// Converters.ConvertToLong; the name is taken as text.
        /// </summary>
        public static List<DeliveryDestination> GetDeliveryDestinations(string strConnection)
        {

            List<DeliveryDestination> lstDeliveryDestinations = new List<DeliveryDestination>();

            string strQuery = "SELECT [DeliveryDestinationID], [DeliveryDestinationName] FROM [DeliveryDestination]";

            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {

                    scConnection.Open();

                    using (SqlCommand scCommand = new SqlCommand(strQuery, scConnection))
                    {

                        using (SqlDataReader sdrReader = scCommand.ExecuteReader())
                        {

                            try
                            {

                                if (sdrReader.HasRows == true)
                                {

                                    while (sdrReader.Read() == true)
                                    {

                                        DeliveryDestination objDeliveryDestination = new DeliveryDestination
                                        {
                                            DeliveryDestinationID = Converters.ConvertToLong(sdrReader["DeliveryDestinationID"].ToString()),
                                            DeliveryDestinationName = sdrReader["DeliveryDestinationName"].ToString()
                                        };

                                        lstDeliveryDestinations.Add(objDeliveryDestination);

                                    }

                                }

                            }
                            finally
                            {

                                // Closing the reader in the finally releases it even when building
                                // a DeliveryDestination throws partway through the rows.
                                sdrReader.Close();

                            }

                        }

                    }

                    scConnection.Close();

                }

            }
            catch (System.Exception ex)
            {

                // The exception is passed on, so callers get an error rather than a partly filled
                // list.
                throw ex;

            }

            return lstDeliveryDestinations;

        }

    }
}
