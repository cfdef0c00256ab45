/*
 * Serves product-related master data for one partial of the database class: settings, operators,
 * products, expiry rules, SMS products, alternate barcodes, product types, level checks and
 * stocktake locations. Most reads never query SQLite. They scan cached lists, or index keyed
 * lookups and take FirstOrDefault, which gives null when nothing matches. Every write to a cached
 * table goes to m_dbSQLite first and then awaits the matching Refresh call. Settings and product
 * level checks have no refresh here, and level-check reads query the table directly.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Newtonsoft.Json;
using SQLite;
using Xamarin.Essentials;
using Valtatia.PCS.Mobile.ViewModels;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.SQLite
{
    public partial class PCSDatabase
    {
        #region "DBSettings"
        /// <summary>
        /// Clears every row but keeps the table and its schema; DropCreateSettings also rebuilds
        /// the schema.
        /// </summary>
        public async Task DeleteAllSettings()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM DBSettings");
        }
        /// <summary>
        /// The drop is what empties the table: CreateTableAsync alone on an existing table keeps
        /// its rows and only adds missing columns.
        /// </summary>
        public async Task DropCreateSettings()
        {
            //Drop and Create DBSettings to have fresh empty table
            await m_dbSQLite.DropTableAsync<DBSettings>();
            await m_dbSQLite.CreateTableAsync<DBSettings>();
        }
        #endregion
        #region "Operator"
        /// <summary>
        /// Returns the cached list itself rather than a copy, so a caller that modifies it changes
        /// what later callers see.
        /// </summary>
        public List<Operator> GetOperators()
        {
            return m_lstOperatorList;
        }
        public Operator GetOperator(int intCode)
        {
            return m_lOperatorByCode[intCode].FirstOrDefault();
        }
        /// <summary>
        /// The name is uppercased before the lookup, so only names keyed in upper case can match; a
        /// null name throws.
        /// </summary>
        public Operator GetOperator(string strName)
        {
            return m_lOperatorByName[strName.ToUpper()].FirstOrDefault();
        }
        /// <summary>
        /// If InsertAsync throws, the exception leaves the method before the refresh, so the cache
        /// is rebuilt only after a successful write.
        /// </summary>
        public async Task InsertOperator(Operator objOperator)
        {
            await m_dbSQLite.InsertAsync(objOperator);
            await RefreshOperatorLookups();
        }
        /// <summary>
        /// The true argument runs the whole batch in one transaction, so one failing row rolls back
        /// all of them.
        /// </summary>
        public async Task InsertOperators(List<Operator> lstOperators)
        {
            await m_dbSQLite.InsertAllAsync(lstOperators, true);
            await RefreshOperatorLookups();
        }
        public async Task DeleteAllOperators()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Operator");
            await RefreshOperatorLookups();
        }
        #endregion
        #region "Product"
        /// <summary>
        /// Builds a new dictionary by a full scan on every call. Add throws if two cached products
        /// share a ProductCode. Keys keep their stored case, while GetProductByCode uppercases its
        /// argument.
        /// </summary>
        public Dictionary<string, Product> GetProductDictionary()
        {
            Dictionary<string, Product> dictProd = new Dictionary<string, Product>();
            foreach (Product p in m_lstProductList)
            {
                dictProd.Add(p.ProductCode, p);
            }
            return dictProd;
        }
        public List<Product> GetProducts()
        {
            return m_lstProductList;
        }
        /// <summary>
        /// Matches code and description by case-insensitive substring, and the EAN only exactly. An
        /// empty filter is contained in every string, so it returns every product; a null filter
        /// throws. Example: filter "ab" matches code "XAB1" and description "Tab cleaner".
        /// </summary>
        public List<Product> SearchProducts(string strFilter)
        {
            return (m_lstProductList.Where(c => c.ProductCode.ToUpper().Contains(strFilter.ToUpper()) || c.ProductEANBarcode == strFilter || c.ProductDescription.ToUpper().Contains(strFilter.ToUpper()))).ToList();
        }
        /// <summary>
        /// Runs the same match as SearchProducts, then adds products reached through alternate
        /// barcodes equal to the filter. Example: filter "5012" matches no product directly but is
        /// stored as an alternate barcode of "P10", so P10 is added.
        /// </summary>
        public List<Product> QueryProducts(string strFilter)
        {
            List<Product> lstProd = (m_lstProductList.Where(c => c.ProductCode.ToUpper().Contains(strFilter.ToUpper()) || c.ProductEANBarcode == strFilter || c.ProductDescription.ToUpper().Contains(strFilter.ToUpper()))).ToList();
            foreach (ProductBarcode pbBarcode in m_lProductBarcodeByEAN[strFilter].ToList())
            {
                // Skips codes already in the result so a product found both ways appears once.
                if (lstProd.FirstOrDefault(p => p.ProductCode == pbBarcode.ProductCode) == null)
                {
                    // A barcode row whose product code has no cached product is passed over rather
                    // than adding null.
                    Product prod = m_lProductByCode[pbBarcode.ProductCode].FirstOrDefault();
                    if (prod != null)
                    {
                        lstProd.Add(prod);
                    }
                }
            }
            return lstProd;
        }
        /// <summary>
        /// Stricter than SearchProducts: the code must match whole (ignoring case) and the EAN is
        /// compared with the uppercased filter; only the description is a substring match.
        /// </summary>
        public List<Product> GetProducts(string strFilter)
        {
            return m_lstProductList.Where(c => c.ProductCode.ToUpper() == strFilter.ToUpper()  || c.ProductEANBarcode == strFilter.ToUpper() || c.ProductDescription.ToUpper().Contains(strFilter.ToUpper())).ToList();
        }
        /// <summary>
        /// Resolves a scanned or typed code in a fixed order: product code (uppercased), then the
        /// product's own EAN, then, if allowed, the alternate barcode table mapped back to its
        /// product code. The first hit wins, so a value that is both a code and an EAN returns the
        /// code match. Returns null when IsEmpty reports the code empty or nothing matches.
        /// </summary>
        public Product GetProduct(string strCode, bool blnIncludeExternalCode = true)
        {
            Product pReturn = null;

            if (!strCode.IsEmpty())
            {
                pReturn = m_lProductByCode[strCode.ToUpper()].FirstOrDefault();

                if (pReturn != null)
                {
                    return pReturn;
                }

                //Find EAN Inside Current List (Should be default of everything is loaded)
                pReturn = m_lProductByEAN[strCode].FirstOrDefault();
                if (pReturn != null)
                {
                    return pReturn;
                }

                // Passing false limits the search to the product table itself and ignores
                // alternate barcodes.
                if (blnIncludeExternalCode == true)
                {
                    ProductBarcode pbProductBarcode = m_lProductBarcodeByEAN[strCode].FirstOrDefault();
                    if (pbProductBarcode != null)
                    {
                        // Returns here even if this is null, ending the search; an alternate
                        // barcode pointing at an uncached product code gives null.
                        pReturn = m_lProductByCode[pbProductBarcode.ProductCode.ToUpper()].FirstOrDefault();
                        return pReturn;
                    }                    
                }
            }
            return pReturn;
        }
        /// <summary>
        /// Checks the key exactly as passed; no uppercasing is applied here.
        /// </summary>
        public bool ProductCodeExists(string strCode)
        {
            return m_lProductByCode.Contains(strCode);
        }

        public Product GetProductByCode(string strCode)
        {
            return m_lProductByCode[strCode.ToUpper()].FirstOrDefault();
        }
        public Product GetProductByEAN(string strEANCode)
        {
            return m_lProductByEAN[strEANCode].FirstOrDefault();
        }
        public Product GetProductByDesc(string strDesc)
        {
            return m_lProductByDescription[strDesc.ToUpper()].FirstOrDefault();
        }
        public Product GetProductByCustCode(string strCode)
        {
            return m_lProductByCustCode[strCode.ToUpper()].FirstOrDefault();
        }
        /// <summary>
        /// Compares only the first 12 characters of each family barcode with strCode. Example:
        /// "1234567890128" is cut to "123456789012" and matches that value, so a strCode longer
        /// than 12 characters never matches. A product with a null family barcode throws on Length.
        /// </summary>
        public List<Product> GetProductsByFamily(string strCode)
        {
            List<Product> lstFamilyProducts = new List<Product>();
            foreach (Product p in m_lstProductList)
            {
                string strFamilyBarcode = p.ProductFamilyBarcode;
                if (strFamilyBarcode.Length > 12)
                {
                    strFamilyBarcode = strFamilyBarcode.Substring(0, 12);
                }
                if (strFamilyBarcode == strCode)
                {
                    lstFamilyProducts.Add(p);
                }
            }
            return lstFamilyProducts;
        }
        /// <summary>
        /// Builds the full family list just to test its count, so it costs the same scan as
        /// GetProductsByFamily.
        /// </summary>
        public bool HasProductsByFamily(string strCode)
        {
            return GetProductsByFamily(strCode).Count > 0;
        }
        public async Task InsertProduct(Product objProduct)
        {
            await m_dbSQLite.InsertAsync(objProduct);
            await RefreshProductLookups();
        }
        public async Task InsertProducts(List<Product> lstProducts)
        {
            await m_dbSQLite.InsertAllAsync(lstProducts, true);
            await RefreshProductLookups();
        }
        /// <summary>
        /// Replaces any existing row with the same primary key instead of failing on it.
        /// </summary>
        public async Task InsertOrReplaceProduct(Product objProduct)
        {
            await m_dbSQLite.InsertOrReplaceAsync(objProduct);
            await RefreshProductLookups();
        }
        /// <summary>
        /// UpdateAsync matches the row by primary key; an object whose key is not in the table
        /// changes no row.
        /// </summary>
        public async Task UpdateProduct(Product objProduct)
        {
            await m_dbSQLite.UpdateAsync(objProduct);
            await RefreshProductLookups();
        }
        public async Task DeleteAllProducts()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM Product");
            await RefreshProductLookups();
        }
        /// <summary>
        /// Returns the piece count only for piece-dependent products with a positive count,
        /// otherwise 1. Example: dependent with 6 gives 6; dependent with 0 gives 1; not dependent
        /// with 6 gives 1; unknown code gives 1.
        /// </summary>
        public int GetProductPieces(string strProductCode)
        {
            int intReturn = 1;
            Product pTarget = m_lProductByCode[strProductCode.ToUpper()].FirstOrDefault();
            if (pTarget != null)
            {
                if (pTarget.ProductPiecesDependent && pTarget.ProductPieces > 0)
                {
                    intReturn = pTarget.ProductPieces;
                }
            }
            return intReturn;
        }
        /// <summary>
        /// False both for an unknown code and for a product that is not piece-dependent; the two
        /// cases can't be told apart here.
        /// </summary>
        public bool GetProductPiecesDependant(string strProductCode)
        {
            bool blnReturn = false;
            Product pTarget = m_lProductByCode[strProductCode.ToUpper()].FirstOrDefault();
            if (pTarget != null)
            {
                blnReturn = pTarget.ProductPiecesDependent;
            }
            return blnReturn;
        }
        /// <summary>
        /// Gives 0 when the code is unknown or the price is null, the same value as a product
        /// priced at zero.
        /// </summary>
        public decimal GetProductPrice(string strProductCode)
        {
            decimal decReturn = 0;
            Product pTarget = m_lProductByCode[strProductCode.ToUpper()].FirstOrDefault();
            if (pTarget != null)
            {
                if(pTarget.ProductPrice != null)
                {
                    decReturn = (decimal)pTarget.ProductPrice;
                }
            }
            return decReturn;
        }
        #endregion
        #region ProductExpiry
        /// <summary>
        /// Keys by code, fresh flag and package exactly as stored, without the uppercasing
        /// GetProductExpiry applies; Add throws if two rows share a triple. Tuple keys compare by
        /// value.
        /// </summary>
        public Dictionary<Tuple<string, bool, string>, ProductExpiry> GetProductExpiryDictionary()
        {
            Dictionary<Tuple<string, bool, string>, ProductExpiry> dictExpiry = new Dictionary<Tuple<string, bool, string>, ProductExpiry>();
            foreach (ProductExpiry p in m_lstProductExpiryList)
            {
                dictExpiry.Add(Tuple.Create<string, bool, string>(p.fldProductCode, p.fldProductFresh, p.fldPackageCode), p);
            }
            return dictExpiry;
        }
        public List<ProductExpiry> GetProductExpiries()
        {
            return m_lstProductExpiryList;
        }
        public List<ProductExpiry> GetProductExpiries(string strProductCode)
        {
            // Case-insensitive full scan; FindAll returns a new list, empty rather than null when
            // nothing matches.
            return m_lstProductExpiryList.FindAll(i => i.fldProductCode.ToUpper() == strProductCode.ToUpper());
        }
        /// <summary>
        /// Derives the fresh flag as the inverse of ProductFrozen, so a frozen product looks up the
        /// row with fldProductFresh false. Code and package are uppercased to match the lookup key;
        /// a null package throws.
        /// </summary>
        public ProductExpiry GetProductExpiry(Product pProduct)
        {
            return m_lProductExpiryByProduct[Tuple.Create<string, bool, string>(pProduct.ProductCode.ToUpper(), !pProduct.ProductFrozen, pProduct.ProductPackage.ToUpper())].FirstOrDefault();
        }
        public ProductExpiry GetProductExpiry(string strProductCode, bool blnFresh, string strPackage)
        {
            return m_lProductExpiryByProduct[Tuple.Create<string, bool, string>(strProductCode.ToUpper(), blnFresh, strPackage.ToUpper())].FirstOrDefault();
        }

        /// <summary>
        /// True when a row with the same code, fresh flag and package (ignoring case of code and
        /// package) is cached, whatever its other fields hold.
        /// </summary>
        public bool ProductExpiryExist(ProductExpiry peProduct)
        {
            ProductExpiry pExpiry = m_lProductExpiryByProduct[Tuple.Create<string, bool, string>(peProduct.fldProductCode.ToUpper(), peProduct.fldProductFresh, peProduct.fldPackageCode.ToUpper())].FirstOrDefault();
            return pExpiry != null;
        }

        public async Task InsertProductExpiry(ProductExpiry pProductExpiry)
        {
            // Like the other single inserts, this refreshes the expiry lookups, so
            // GetProductExpiry and ProductExpiryExist see the new row.
            await m_dbSQLite.InsertOrReplaceAsync(pProductExpiry);
            await RefreshProductExpiryLookups();
        }
        public async Task InsertProductExpirys(List<ProductExpiry> lstProductExpirys)
        {
            await m_dbSQLite.InsertAllAsync(lstProductExpirys, true);
            await RefreshProductExpiryLookups();
        }
        public async Task DeleteAllProductExpirys()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM ProductExpiry");
            await RefreshProductExpiryLookups();
        }
        #endregion
        #region "SMSProduct"
        public List<SMSProduct> GetSMSProducts()
        {
            return m_lstSMSProductList;
        }
        /// <summary>
        /// PLU code must match whole ignoring case, EAN exactly, and description by
        /// case-insensitive substring.
        /// </summary>
        public List<SMSProduct> GetSMSProducts(string strFilter)
        {
            return (m_lstSMSProductList.Where(c => c.ProductPLUCode.ToUpper() == strFilter.ToUpper() || c.ProductEANBarcode == strFilter || c.ProductDescription.ToUpper().Contains(strFilter.ToUpper()))).ToList();
        }
        /// <summary>
        /// Unlike GetProduct, the alternate barcode mapping runs first and replaces strCode with
        /// its product code before the code and EAN lookups. Example: alternate barcode "501" for
        /// "P10" looks up P10 by code, then by EAN "P10" if no SMS product has that code.
        /// </summary>
        public SMSProduct GetSMSProduct(string strCode, bool blnIncludeExternalCode = true)
        {
            if (blnIncludeExternalCode == true)
            {
                ProductBarcode pbProductBarcode = m_lProductBarcodeByEAN[strCode].FirstOrDefault();
                if (pbProductBarcode != null)
                {
                    strCode = pbProductBarcode.ProductCode;
                }
            }
            SMSProduct pProduct = m_lSMSProductByCode[strCode.ToUpper()].FirstOrDefault();
            if (pProduct == null)
            {
                pProduct = m_lSMSProductByEAN[strCode].FirstOrDefault();
            }
            return pProduct;
        }

        public SMSProduct GetSMSProductByEAN(string strEANCode)
        {
            return m_lSMSProductByEAN[strEANCode].FirstOrDefault();
        }
        public async Task InsertSMSProduct(SMSProduct objProduct)
        {
            await m_dbSQLite.InsertAsync(objProduct);
            await RefreshSMSProductLookups();
        }
        public async Task InsertSMSProducts(List<SMSProduct> lstProducts)
        {
            await m_dbSQLite.InsertAllAsync(lstProducts, true);
            await RefreshSMSProductLookups();
        }
        public async Task InsertOrReplaceSMSProduct(SMSProduct objProduct)
        {
            await m_dbSQLite.InsertOrReplaceAsync(objProduct);
            await RefreshSMSProductLookups();
        }
        public async Task DeleteAllSMSProducts()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM SMSProduct");
            await RefreshSMSProductLookups();
        }
        #endregion
        #region "Product Barcode"

        public List<ProductBarcode> GetProductBarcodes()
        {
            return m_lstProductBarcodeList;
        }
        /// <summary>
        /// Returns all alternate barcodes of one product code, copied into a new list from the
        /// lookup.
        /// </summary>
        public List<ProductBarcode> GetProductBarcodes(string strCode)
        {
            return m_lProductBarcodeByCode[strCode.ToUpper()].ToList();
        }
        public ProductBarcode GetProductBarcode(string strBarcode)
        {
            return m_lProductBarcodeByEAN[strBarcode].FirstOrDefault(); ;
        }
        /// <summary>
        /// Deletes by the product code and barcode pair through bound parameters rather than by
        /// primary key, so every row with that pair is removed.
        /// </summary>
        public async Task DeleteProductBarcode(ProductBarcode objProductBarcode)
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM ProductBarcode WHERE ProductCode = ? AND ProductAltEANBarcode = ?;", objProductBarcode.ProductCode, objProductBarcode.ProductAltEANBarcode);
            await RefreshProductBarcodeLookups();
        }
        public async Task InsertProductBarcode(ProductBarcode objProductBarcode)
        {
            await m_dbSQLite.InsertAsync(objProductBarcode);
            await RefreshProductBarcodeLookups();
        }
        public async Task InsertProductBarcodes(List<ProductBarcode> lstProductBarcodes)
        {
            await m_dbSQLite.InsertAllAsync(lstProductBarcodes, true);
            await RefreshProductBarcodeLookups();
        }
        public async Task InsertOrReplaceProductBarcode(ProductBarcode objProductBarcode)
        {
            await m_dbSQLite.InsertOrReplaceAsync(objProductBarcode);
            await RefreshProductBarcodeLookups();
        }
        public async Task DeleteAllProductBarcodes()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM ProductBarcode");
            await RefreshProductBarcodeLookups();
        }
        #endregion
        #region "Product Type"
        public List<ProductType> GetProductTypes()
        {
            return m_lstProductTypeList;
        }
        /// <summary>
        /// Returns a new list sorted by ID; the cached list's order is untouched.
        /// </summary>
        public List<ProductType> GetProductTypesByID()
        {
            return (m_lstProductTypeList.OrderBy(c => c.ProductTypeID)).ToList();
        }
        public ProductType GetProductType(int intID)
        {
            return m_lProductTypeByID[intID].FirstOrDefault();
        }
        /// <summary>
        /// Returns 0 when no type has that description, so 0 is also the not-found value.
        /// </summary>
        public int GetProductTypeID(string strDesc)
        {
            int intReturn = 0;
            ProductType ptFound = m_lProductTypeByDesc[strDesc.ToUpper()].FirstOrDefault();
            if (ptFound != null)
            {
                intReturn = ptFound.ProductTypeID;
            }
            return intReturn;
        }
        public async Task InsertProductTypes(List<ProductType> lstProductTypes)
        {
            await m_dbSQLite.InsertAllAsync(lstProductTypes, true);
            await RefreshProductTypeLookups();
        }
        public async Task DeleteAllProductTypes()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM ProductType");
            await RefreshProductTypeLookups();
        }
        #endregion
        #region "Product Level Checks"
        /// <summary>
        /// Level checks have no cache: every read here queries SQLite, and the writes below refresh
        /// nothing.
        /// </summary>
        public async Task<List<ProductLevelCheck>> GetProductLevelChecks()
        {
            return await m_dbSQLite.Table<ProductLevelCheck>().ToListAsync();
        }
        /// <summary>
        /// Both sides are uppercased inside the query expression, so the product code match ignores
        /// case.
        /// </summary>
        public async Task<List<ProductLevelCheck>> GetProductLevelChecks(string strProductCode)
        {
            return await m_dbSQLite.Table<ProductLevelCheck>().Where(i => i.ProductCode.ToUpper() == strProductCode.ToUpper()).ToListAsync();
        }
        public async Task<List<ProductLevelCheck>> GetProductLevelChecks(string strProductCode, long lngLocationID)
        {
            return await m_dbSQLite.Table<ProductLevelCheck>().Where(i => i.ProductCode.ToUpper() == strProductCode.ToUpper() && i.LocationID == lngLocationID).ToListAsync();
        }
        /// <summary>
        /// FindAsync returns the first matching row, or null when none matches.
        /// </summary>
        public async Task<ProductLevelCheck> GetProductLevelCheck(Guid guidID)
        {
            return await m_dbSQLite.FindAsync<ProductLevelCheck>(c => c.ID == guidID);
        }
        public async Task<ProductLevelCheck> GetProductLevelCheckBySerialNo(string strSerialNo)
        {
            return await m_dbSQLite.FindAsync<ProductLevelCheck>(c => c.SerialNo.ToUpper() == strSerialNo.ToUpper());
        }
        public async Task<ProductLevelCheck> GetProductLevelCheckByScannedBarcode(string strBarcodeScanned)
        {
            return await m_dbSQLite.FindAsync<ProductLevelCheck>(c => c.BarcodeScanned.ToUpper() == strBarcodeScanned.ToUpper());
        }
        /// <summary>
        /// With rows for several locations, this returns whichever match the query yields first,
        /// since no order is given.
        /// </summary>
        public async Task<ProductLevelCheck> GetProductLevelCheckByCode(string strProductCode)
        {
            return await m_dbSQLite.FindAsync<ProductLevelCheck>(c => c.ProductCode.ToUpper() == strProductCode.ToUpper());
        }
        public async Task<ProductLevelCheck> GetProductLevelCheckByCode(string strProductCode, long lngLocationID)
        {
            return await m_dbSQLite.FindAsync<ProductLevelCheck>(c => c.ProductCode.ToUpper() == strProductCode.ToUpper() && c.LocationID == lngLocationID);
        }
        /// <summary>
        /// Same query as GetProductLevelCheckByScannedBarcode, reduced to whether a row was found.
        /// </summary>
        public async Task<bool> ProductLevelCheckByScannedBarcode(string strBarcodeScanned)
        {
            ProductLevelCheck pTarget = await m_dbSQLite.FindAsync<ProductLevelCheck>(c => c.BarcodeScanned.ToUpper() == strBarcodeScanned.ToUpper());
            return pTarget != null;
        }
        public async Task InsertProductLevelCheck(ProductLevelCheck objProductLevelCheck)
        {
            await m_dbSQLite.InsertAsync(objProductLevelCheck);
        }
        public async Task UpdateProductLevelCheck(ProductLevelCheck objProductLevelCheck)
        {
            await m_dbSQLite.UpdateAsync(objProductLevelCheck);
        }
        /// <summary>
        /// DeleteAsync removes the row by the object's primary key.
        /// </summary>
        public async Task DeleteProductLevelCheck(ProductLevelCheck objProductLevelCheck)
        {
            await m_dbSQLite.DeleteAsync(objProductLevelCheck);
        }
        /// <summary>
        /// The code is bound as passed, without the uppercasing the getters above apply.
        /// </summary>
        public async Task DeleteProductLevelChecks(string strProductCode)
        { 
            await m_dbSQLite.ExecuteAsync("DELETE FROM ProductLevelCheck WHERE ProductCode = ?", strProductCode);
        }
        public async Task DeleteAllProductLevelChecks()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM ProductLevelCheck");
        }
        #endregion
        #region "Stock Take Location"
        /// <summary>
        /// Sorts a new copy by description on every call.
        /// </summary>
        public List<StocktakeLocation> GetStocktakeLocations()
        {
            return (m_lstStocktakeLocationsList.OrderBy(p => p.StockTakeLocationDescription)).ToList();
        }
        public StocktakeLocation GetStocktakeLocation(long lngID)
        {
            return m_lStocktakeLocationByID[lngID].FirstOrDefault();
        }
        public StocktakeLocation GetStocktakeLocation(string strDesc)
        {
            return m_lStocktakeLocationByDesc[strDesc.ToUpper()].FirstOrDefault();
        }
        public async Task InsertStocktakeLocation(StocktakeLocation objStocktakeLocation)
        {
            await m_dbSQLite.InsertAsync(objStocktakeLocation);
            await RefreshStocktakeLocationLookups();
        }
        public async Task InsertStocktakeLocations(List<StocktakeLocation> lstStocktakeLocations)
        {
            await m_dbSQLite.InsertAllAsync(lstStocktakeLocations, true);
            await RefreshStocktakeLocationLookups();
        }

        /// <summary>
        /// Deletes every row without dropping the table; the refresh that follows runs only if the
        /// delete succeeds.
        /// </summary>
        public async Task DeleteAllStocktakeLocations()
        {
            await m_dbSQLite.ExecuteAsync("DELETE FROM StocktakeLocation");
            await RefreshStocktakeLocationLookups();
        }
        #endregion
    }

}
