/*
 * Works out the price a company pays for a product and checks a scanned price against it.
 * GetCompanyPrice opens one SQL Server connection and runs GetLevel, GetRetailPrice and
 * GetSellPrice on it in that order, because the sell-price lookup needs the retail level found
 * first. GetRetailPrice returns the lowest active special and GetSellPrice the price at the
 * company's level. GetCompanyPrice keeps the lower of whichever of those two are above zero.
 * ComparePrice rounds both prices to two places and reports whether they match, and each lookup
 * swallows its own errors and falls back to zero.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Data;

namespace Valtatia.PCS.Mobile.Models
{
    public class CompanyPrice
    {
        public int CompanyID { get; set; }
        public string ProductCode { get; set; }
        public decimal Price { get; set; }

        /// <summary>
        /// Reads the company's retail level with ExecuteScalar. With no matching row the scalar is
        /// null and Convert.ToInt32 turns it into 0. Any exception also leaves 0, such as a NULL
        /// column that fails to convert.
        /// </summary>
        public static int GetLevel(SqlConnection scConnection, int intCompanyID)
        {
            int intLevel = 0;

            try
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT " +
                                                        "fldProductRetailLevel " +
                                                        "FROM " +
                                                        "ProductRetail " +
                                                        "WHERE " +
                                                        "(fldProductRetailCompanyID = @fldProductRetailCompanyID)", scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@fldProductRetailCompanyID", intCompanyID));

                    intLevel = Convert.ToInt32(scCommand.ExecuteScalar());
                }
            }
            catch (Exception)
            {

            }

            return intLevel;
        }

        /// <summary>
        /// Returns the lowest price among active specials for this product and company. It scans
        /// first the specials that are not date dependent, then the date-dependent ones that are
        /// running now; 0 means no special was found. If anything throws, the minimum reached so
        /// far is returned.
        /// </summary>
        private static decimal GetRetailPrice(SqlConnection scConnection, long lngCompanyID, string strProduct)
        {
            var decMinPrice = decimal.Zero;


            try
            {
                DataTable dt;

                using (var scCommand = new SqlCommand("SELECT fldProductCode, fldProductRetailSpecialCompanyID, fldProductRetailSpecialStartDate, fldProductRetailSpecialEndDate, fldProductRetailSpecialPrice, fldProductRetailSpecialDateDependent, fldProductRetailSpecialActive, fldProductRetailSpecialCost, ProductRetailNormalPrice, ProductRetailNormalCost, ProductRetailSpecialPrice, ProductRetailSpecialCost, ProductRetailSpecialModified, ProductRetailSpecialID FROM ProductRetailSpecial WHERE (fldProductCode = @fldProductCode) And (fldProductRetailSpecialCompanyID = @fldProductRetailSpecialCompanyID) And (fldProductRetailSpecialActive = @fldProductRetailSpecialActive) And (fldProductRetailSpecialDateDependent = @fldProductRetailSpecialDateDependent)", scConnection))
                {
                    scCommand.Parameters.AddWithValue("@fldProductCode", strProduct);
                    scCommand.Parameters.AddWithValue("@fldProductRetailSpecialCompanyID", lngCompanyID);
                    scCommand.Parameters.AddWithValue("@fldProductRetailSpecialActive", true);
                    scCommand.Parameters.AddWithValue("@fldProductRetailSpecialDateDependent", false);

                    var sqlDa = new SqlDataAdapter(scCommand);

                    dt = new DataTable();
                    sqlDa.Fill(dt);
                }

                foreach (DataRow dr in dt.Rows)
                {
                    decimal curPrice = Convert.ToDecimal(dr["fldProductRetailSpecialPrice"]);

                    // A decMinPrice of 0 means "no price yet", so the first price always wins.
                    // Because of this, a special priced at 0 never holds as the minimum.
                    if ((decMinPrice > curPrice) || (decMinPrice == 0))
                    {
                        decMinPrice = curPrice;
                    }
                }

                // The first table is released here because dt is reassigned to the second query's
                // results.
                dt.Dispose();

                using (var scCommand = new SqlCommand("SELECT fldProductCode, fldProductRetailSpecialCompanyID, fldProductRetailSpecialStartDate, fldProductRetailSpecialEndDate, fldProductRetailSpecialPrice, fldProductRetailSpecialDateDependent, fldProductRetailSpecialActive, fldProductRetailSpecialCost, ProductRetailNormalPrice, ProductRetailNormalCost, ProductRetailSpecialPrice, ProductRetailSpecialCost, ProductRetailSpecialModified, ProductRetailSpecialID FROM ProductRetailSpecial WHERE (fldProductCode = @fldProductCode) And (fldProductRetailSpecialCompanyID = @fldProductRetailSpecialCompanyID) And (fldProductRetailSpecialActive = @fldProductRetailSpecialActive) And (fldProductRetailSpecialDateDependent = @fldProductRetailSpecialDateDependent)", scConnection))
                {
                    scCommand.Parameters.AddWithValue("@fldProductCode", strProduct);
                    scCommand.Parameters.AddWithValue("@fldProductRetailSpecialCompanyID", lngCompanyID);
                    scCommand.Parameters.AddWithValue("@fldProductRetailSpecialActive", true);
                    scCommand.Parameters.AddWithValue("@fldProductRetailSpecialDateDependent", true);

                    var sqlDa = new SqlDataAdapter(scCommand);

                    dt = new DataTable();
                    sqlDa.Fill(dt);
                }

                DateTime dtStartDate, dtEndDate;

                foreach (DataRow dr in dt.Rows)
                {
                    // The start is moved back to midnight and the end on to 23:59:59 of its own
                    // day, so a special runs for whole days. A start of day 2 at 14:00 and an end
                    // of day 5 at 09:00 give a window from day 2 at 00:00 to day 5 at 23:59:59.
                    DateTime dtStart = Convert.ToDateTime(dr["fldProductRetailSpecialStartDate"]);
                    dtStartDate = new DateTime(dtStart.Year, dtStart.Month, dtStart.Day, 0, 0, 0);

                    DateTime dtEnd = Convert.ToDateTime(dr["fldProductRetailSpecialEndDate"]);
                    dtEndDate = new DateTime(dtEnd.Year, dtEnd.Month, dtEnd.Day, 23, 59, 59);

                    // The start is inclusive and the end exclusive, and DateTime.Now is read
                    // separately for each bound.
                    if ((dtStartDate <= DateTime.Now) && (dtEndDate > DateTime.Now))
                    {
                        decimal curPrice = Convert.ToDecimal(dr["fldProductRetailSpecialPrice"]);

                        if ((decMinPrice > curPrice) || (decMinPrice == 0))
                        {
                            decMinPrice = curPrice;
                        }
                    }
                }

            }
            catch (Exception)
            {

            }

            return decMinPrice;
        }

        /// <summary>
        /// Looks up the active sell price at the given retail level. No row gives a null scalar
        /// that converts to 0, and any exception also returns 0.
        /// </summary>
        public static decimal GetSellPrice(SqlConnection scConnection, string strProductCode, int intRetailLevel)
        {
            decimal decSellPrice = 0;

            try
            {
                using (SqlCommand scCommand = new SqlCommand("SELECT ProductRetailPricingSell FROM ProductRetailPricing  " +
                                                        "WHERE (ProductRetailPricingActive = 1) And (fldProductCode = @fldProductCode) And (ProductRetailPricingLevel = @ProductRetailPricingLevel)",scConnection))
                {
                    scCommand.Parameters.Add(new SqlParameter("@fldProductCode", strProductCode));
                    scCommand.Parameters.Add(new SqlParameter("@ProductRetailPricingLevel", intRetailLevel));

                    decSellPrice = Convert.ToDecimal(scCommand.ExecuteScalar());
                }
            }
            catch (Exception)
            {

            }

            return decSellPrice;
        }

        public static CompanyPrice GetCompanyPrice(string strConnection, int intCompanyID, string strProductCode, decimal decProductPrice)
        {
            decimal decCompanyPrice;
            decimal decSalePrice;
            decimal decRetailPrice;
            int intRetailLevel;

            // Opening is outside any try, so a connection failure reaches the caller. Failures
            // inside the three lookups come back as zero prices instead.
            using (SqlConnection scConnection = new SqlConnection(strConnection))
            {
                scConnection.Open();
                // The level is read first because GetSellPrice filters on it; a failed level
                // lookup gives 0, and the sell price is then searched at level 0.
                intRetailLevel = GetLevel(scConnection, intCompanyID);
                decSalePrice = GetRetailPrice(scConnection, intCompanyID, strProductCode);
                decRetailPrice = GetSellPrice(scConnection, strProductCode, intRetailLevel);
                scConnection.Close();
            }

            // Starts from the special price, which is also the result when both are zero. Worked
            // example: special 4.50 and sell 5.00 give 4.50, special 0 and sell 5.00 give 5.00,
            // and both 0 give 0.
            decCompanyPrice = decSalePrice;

            // Check for Special and price set as that can be different
            if ((decSalePrice > 0) && (decRetailPrice > 0))
            {
                // Apply the lowest of the two prices
                if (decSalePrice < decRetailPrice)
                {
                    decCompanyPrice = decSalePrice;
                }
                else
                {
                    decCompanyPrice = decRetailPrice;
                }
            }
            else
            {
                // else take what prices I can get
                if ((decSalePrice > 0) && (decRetailPrice == 0))
                {
                    // With only one price above zero that price is used; the zero one counts as
                    // missing, not as cheaper.
                    decCompanyPrice = decSalePrice;
                }

                if ((decRetailPrice > 0) && (decSalePrice == 0))
                {
                    decCompanyPrice = decRetailPrice;
                }
            }

            CompanyPrice cpCompanyPrice = new CompanyPrice()
            {
                CompanyID = intCompanyID,
                ProductCode = strProductCode,
                Price = decCompanyPrice
            };

            return cpCompanyPrice;
        }

        /// <summary>
        /// Compares the barcode price with the company price after rounding both to two decimals.
        /// The rounded company price goes back through decCompanyPrice so the caller can show it.
        /// Math.Round here uses banker's rounding, so 4.505 becomes 4.50 and 4.515 becomes 4.52. A
        /// barcode price of 4.505 against a company price of 4.50 therefore matches.
        /// </summary>
        public static bool ComparePrice(string strConnection, int intCompanyID, string strProductCode, decimal decBarcodePrice, decimal decProductPrice, ref decimal decCompanyPrice)
        {
            CompanyPrice cpCompanyPrice = GetCompanyPrice(strConnection, intCompanyID, strProductCode, decProductPrice);

            if (cpCompanyPrice == null)
            {
                return true;
            }

            decimal decRoundedBarcodePrice = Math.Round(decBarcodePrice, 2);
            decCompanyPrice = Math.Round(cpCompanyPrice.Price, 2);

            return decRoundedBarcodePrice == decCompanyPrice;
        }
    }
}
