/*
 * Reads order templates from SQL Server, opening and closing a fresh connection from a connection
 * string on every call. GetTemplateID finds the single active template for a company. GetTemplates
 * expands a template ID into SMSOrderDetail lines that carry product, price, suggested quantity
 * and item type. On each line the order quantity, weight and note start empty for the user to fill
 * in.
 */
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using System;
using System.Collections.Generic;
using System.Data;

namespace Valtatia.PCS.Mobile.Databases.SQLServer
{
    public class DBSQLOrderTemplateDetails
    {
        /// <summary>
        /// Returns the lines of one template as SMSOrderDetail objects, or an empty list when it
        /// has none. Inner joins drop lines whose template or product row is missing. There is no
        /// ORDER BY, so line order is whatever the server returns.
        /// </summary>
        public static List<SMSOrderDetail> GetTemplates(string strConnection, long lngTemplateID)
        {
            List<SMSOrderDetail> lstSMSOrderDetail = new List<SMSOrderDetail>();
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand objSQLCommand = new SqlCommand("SELECT Product.ProductPLUCode, Product.ProductDescription, OrderTemplatesDetails.OrderTemplatePrice, " +
                                                                                                       "OrderTemplatesDetails.OrderTemplateQty, OrderTemplatesDetails.OrderTemplateItemType " +
                                                                              "FROM OrderTemplatesDetails " +
                                                                              "INNER JOIN OrderTemplates ON OrderTemplatesDetails.OrderTemplateID = OrderTemplates.OrderTemplateID " +
                                                                              "INNER JOIN Product ON OrderTemplatesDetails.ProductID = Product.ProductID " +
                                                                              "WHERE (OrderTemplatesDetails.OrderTemplateID = @OrderTemplateID);", scConnection))
                    {
                        objSQLCommand.Parameters.Add("@OrderTemplateID", SqlDbType.Int).Value = lngTemplateID;
                        using (SqlDataReader dbDataReader = objSQLCommand.ExecuteReader())
                        {
                            try
                            {
                                if (dbDataReader.HasRows)
                                {
                                    while (dbDataReader.Read())
                                    {
                                        // ProductCode is filled from the product's PLU code, not
                                        // an internal ID. The order quantity, weight and note
                                        // start at zero or empty so that only ItemQuantity carries
                                        // the template's suggested amount.
                                        SMSOrderDetail objSMSOrderDetail = new SMSOrderDetail()
                                        {
                                            ProductCode = dbDataReader["ProductPLUCode"].ToString(),
                                            ProductDescription = dbDataReader["ProductDescription"].ToString(),
                                            ItemUnitPrice = Converters.ConvertToDecimal(dbDataReader["OrderTemplatePrice"].ToString()),
                                            ItemQuantity = Converters.ConvertToDecimal(dbDataReader["OrderTemplateQty"].ToString()),
                                            OrderItemType = dbDataReader["OrderTemplateItemType"].ToString(),
                                            OrderItemQuantity = 0,
                                            OrderItemWeight = 0,
                                            OrderItemNote = "",
                                        };
                                        lstSMSOrderDetail.Add(objSMSOrderDetail);
                                    }
                                }
                            }
                            finally
                            {
                                dbDataReader.Close();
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
            return lstSMSOrderDetail;
        }

        /// <summary>
        /// Returns how many active templates the company has and reports the chosen ID through
        /// lngOrderTemplateID. With no active template the ref value is left as the caller passed
        /// it. With exactly one it is set to that template's ID. With more than one it is reset to
        /// 0, so callers should check the returned count before using the ID.
        /// </summary>
        public static int GetTemplateID(string strConnection, long lngCompanyID, ref long lngOrderTemplateID)
        {
            int intCount = 0;
            try
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    scConnection.Open();
                    using (SqlCommand objSQLCommand = new SqlCommand("SELECT OrderTemplateID, CompanyID FROM OrderTemplates WHERE (CompanyID = @CompanyID) AND (OrderTemplateActive = 1);", scConnection))
                    {
                        objSQLCommand.Parameters.Add("@CompanyID", SqlDbType.BigInt).Value = lngCompanyID;
                        using (SqlDataReader dbDataReader = objSQLCommand.ExecuteReader())
                        {
                            try
                            {
                                if (dbDataReader.HasRows)
                                {
                                    while (dbDataReader.Read())
                                    {
                                        intCount++;
                                        // Each row overwrites the previous ID; for example,
                                        // templates 11 and 12 leave 12 here until the check below.
                                        lngOrderTemplateID = Converters.ConvertToLong(dbDataReader["OrderTemplateID"].ToString());
                                    }
                                }
                            }
                            finally
                            {
                                dbDataReader.Close();
                            }
                        }
                    }
                    scConnection.Close();
                }
                // Several active templates make the choice ambiguous, so the ID is cleared while
                // the count still tells the caller how many were found.
                if (intCount > 1)
                {
                    lngOrderTemplateID = 0;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            return intCount;
        }
    }
}
