/*
 * Holds one product on the device and loads product data from the SQL Server tables into it.
 * GetProductTableAsync reads every active product, with its category and additional data, into a
 * DataTable. A caller builds one Ordinals from that table and passes it with each DataRow to the
 * row constructor, so column names are resolved once per table and each row is then read by index.
 * GetProductAsync follows the same path for a single product found by barcode or code. The same
 * class is also an SQLite table keyed by ProductCode, and Compare checks two copies field by
 * field.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using SQLite;
using System;
using System.Data;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;
using System.ComponentModel;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Only ProductEANBarcode raises PropertyChanged; every other property is a plain
    /// auto-property, so a binding to one of them is not refreshed when it changes after
    /// construction.
    /// </summary>
    public class Product : DBSQLGeneral, INotifyPropertyChanged
    {
        /// <summary>
        /// Backing field for ProductEANBarcode, so that its setter can raise a change notification.
        /// </summary>
        private string m_strProductEANBarcode;

        /// <summary>
        /// Raised only through NotifyChanged, which only the ProductEANBarcode setter calls.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        // Primary Key
        [PrimaryKey]
        public string ProductCode { get; set; }

        public string ProductEANBarcode
        {
            get => m_strProductEANBarcode;
            set
            {
                m_strProductEANBarcode = value;
                // Runs on every assignment, including the one in the row constructor, and raises
                // PropertyChanged with the name "ProductEANBarcode".
                NotifyChanged();
            }
        }

        public string ProductDescription { get; set; }
        public string ProductCustCode { get; set; }
        public string ProductGrade { get; set; }
        public string ProductPackage { get; set; }
        public bool? ProductWeightBase { get; set; }
        public decimal? ProductFixWeight { get; set; }
        public decimal? ProductMinWeight { get; set; }
        public decimal? ProductPrice { get; set; }
        public decimal? ProductCost { get; set; }
        public int ProductPieces { get; set; }
        public decimal? PriceRetailPrice1 { get; set; }
        public decimal? PriceRetailPrice2 { get; set; }
        public decimal? PriceRetailPrice3 { get; set; }
        public decimal? PriceRetailPrice4 { get; set; }
        public decimal? PriceRetailPrice5 { get; set; }
        public decimal? PriceRetailPrice6 { get; set; }
        public decimal? PriceRetailPrice7 { get; set; }
        public decimal? PriceRetailPrice8 { get; set; }
        public decimal? PriceRetailPrice9 { get; set; }
        public decimal? PriceRetailPrice10 { get; set; }
        /// <summary>
        /// SupplierCode and SupplierName are neither read by the row constructor nor checked by
        /// Compare, so they stay null unless set elsewhere.
        /// </summary>
        public string SupplierCode { get; set; }
        public string SupplierName { get; set; }
        /// <summary>
        /// Starts as true for objects made with the parameterless constructor; the row constructor
        /// overwrites it from the ProductTraceble column.
        /// </summary>
        public bool ProductTraceble { get; set; } = true;
        public int ProductWarningDays { get; set; }
        public decimal ProductTareWeight { get; set; }
        public bool ProductPiecesDependent { get; set; }
        /// <summary>
        /// The row constructor never assigns this, so products read from SQL Server keep the
        /// default of true.
        /// </summary>
        public bool SupplyAsTraceable { get; set; } = true;
        public int SpeciesCode { get; set; }
        public string ProductCategoryDescription { get; set; }
        public string ProductExport { get; set; }
        public bool ProductFrozen { get; set; }
        /// <summary>
        /// -1 means the product has no location of its own. GetLocationID treats any value above
        /// -1, including 0, as a real location and falls back to the database default otherwise.
        /// </summary>
        public long ProductDefaultLocationID { get; set; } = -1;
        public int ProductTypeID { get; set; }
        public bool ProductTaxable { get; set; }
        /// <summary>
        /// Starts as an empty string rather than null and is not filled from the row.
        /// </summary>
        public string ProductBinNo { get; set; } = string.Empty;
        public string ProductFamilyBarcode { get; set; }

        // Computed properties
        public string Display => ProductCode + " | " + ProductDescription;
        /// <summary>
        /// A null ProductWeightBase counts as not weight based: null gives false, true gives true,
        /// false gives false.
        /// </summary>
        public bool IsWeightBased => ProductWeightBase ?? false;
        /// <summary>
        /// A stored value, not computed: it is filled from the ProductIsContainer column, which the
        /// query sets to 0 when the product has no ProductAdditional row.
        /// </summary>
        public bool ProductIsContainer { get; set; }

        // Constructor
        public Product() { }

        /// <summary>
        /// Fills the product from one row, using column positions from an Ordinals built from the
        /// same table. How a NULL cell becomes each property's value is up to the Get helpers this
        /// class inherits.
        /// </summary>
        public Product(DataRow drRow, Ordinals oOrds)
        {
            ProductCode = GetString(drRow, oOrds.ProductCode);
            ProductEANBarcode = GetString(drRow, oOrds.ProductEANBarcode);
            ProductDescription = GetString(drRow, oOrds.ProductDescription);
            ProductCustCode = GetString(drRow, oOrds.ProductCustCode);
            ProductGrade = GetString(drRow, oOrds.ProductGrade);
            ProductPackage = GetString(drRow, oOrds.ProductPackage);
            ProductWeightBase = GetBoolean(drRow, oOrds.ProductWeightBase);
            ProductFixWeight = GetDecimal(drRow, oOrds.ProductFixWeight);
            ProductMinWeight = GetDecimal(drRow, oOrds.ProductMinWeight);
            ProductPrice = GetDecimal(drRow, oOrds.ProductPrice);
            ProductCost = GetDecimal(drRow, oOrds.ProductCost);
            ProductPieces = GetInt(drRow, oOrds.ProductPieces);
            PriceRetailPrice1 = GetDecimal(drRow, oOrds.PriceRetailPrice1);
            PriceRetailPrice2 = GetDecimal(drRow, oOrds.PriceRetailPrice2);
            PriceRetailPrice3 = GetDecimal(drRow, oOrds.PriceRetailPrice3);
            PriceRetailPrice4 = GetDecimal(drRow, oOrds.PriceRetailPrice4);
            PriceRetailPrice5 = GetDecimal(drRow, oOrds.PriceRetailPrice5);
            PriceRetailPrice6 = GetDecimal(drRow, oOrds.PriceRetailPrice6);
            PriceRetailPrice7 = GetDecimal(drRow, oOrds.PriceRetailPrice7);
            PriceRetailPrice8 = GetDecimal(drRow, oOrds.PriceRetailPrice8);
            PriceRetailPrice9 = GetDecimal(drRow, oOrds.PriceRetailPrice9);
            PriceRetailPrice10 = GetDecimal(drRow, oOrds.PriceRetailPrice10);
            ProductWarningDays = GetInt(drRow, oOrds.ProductWarningDays);
            // The query wraps this column in ISNULL(..., 0), so the non-nullable decimal property
            // always receives a number from the row.
            ProductTareWeight = GetDecimal(drRow, oOrds.ProductTareWeight);
            ProductPiecesDependent = GetBoolean(drRow, oOrds.ProductPiecesDependent);
            // Read as a short from the fldSpecieCode column and widened to int.
            SpeciesCode = GetShort(drRow, oOrds.SpeciesCode);
            ProductTraceble = GetBoolean(drRow, oOrds.ProductTraceble);
            ProductCategoryDescription = GetString(drRow, oOrds.ProductCategoryDescription);
            // Comes from ProductAdditional through a left outer join, so a product without that
            // row has a NULL cell here. GetLocationID falls back to the database default only when
            // the stored value is below 0.
            ProductDefaultLocationID = GetLong(drRow, oOrds.ProductDefaultLocationID);
            ProductExport = GetString(drRow, oOrds.ProductExport);
            ProductFrozen = GetBoolean(drRow, oOrds.ProductFrozen);
            ProductTypeID = GetInt(drRow, oOrds.ProductTypeID);
            ProductTaxable = GetBoolean(drRow, oOrds.ProductTaxable);
            ProductIsContainer = GetBoolean(drRow, oOrds.ProductIsContainer);
            ProductFamilyBarcode = GetString(drRow, oOrds.ProductFamilyBarcode);
        }

        /// <summary>
        /// CallerMemberName supplies the calling property's name, so the ProductEANBarcode setter
        /// raises the event with "ProductEANBarcode". The null-conditional call skips the raise
        /// when no handler is attached.
        /// </summary>
        private void NotifyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
        }

        // Ordinals class
        public class Ordinals
        {
            /// <summary>
            /// Each field holds the column index of the matching property in one DataTable. An
            /// Ordinals is tied to that table's column layout, so build it from the same table
            /// whose rows it is used to read.
            /// </summary>
            public readonly int ProductCode;
            public readonly int ProductEANBarcode;
            public readonly int ProductDescription;
            public readonly int ProductCustCode;
            public readonly int ProductGrade;
            public readonly int ProductPackage;
            public readonly int ProductWeightBase;
            public readonly int ProductFixWeight;
            public readonly int ProductMinWeight;
            public readonly int ProductPrice;
            public readonly int ProductCost;
            public readonly int ProductPieces;
            public readonly int PriceRetailPrice1;
            public readonly int PriceRetailPrice2;
            public readonly int PriceRetailPrice3;
            public readonly int PriceRetailPrice4;
            public readonly int PriceRetailPrice5;
            public readonly int PriceRetailPrice6;
            public readonly int PriceRetailPrice7;
            public readonly int PriceRetailPrice8;
            public readonly int PriceRetailPrice9;
            public readonly int PriceRetailPrice10;
            public readonly int ProductWarningDays;
            public readonly int ProductTareWeight;
            public readonly int ProductPiecesDependent;
            public readonly int SpeciesCode;
            public readonly int ProductTraceble;
            public readonly int ProductCategoryDescription;
            public readonly int ProductDefaultLocationID;
            public readonly int ProductExport;
            public readonly int ProductFrozen;
            public readonly int ProductTypeID;
            public readonly int ProductTaxable;
            public readonly int ProductIsContainer;
            public readonly int ProductFamilyBarcode;

            /// <summary>
            /// Looks each column up by name. Most names carry the fld prefix, but ProductTraceble,
            /// ProductDefaultLocationID, ProductIsContainer and ProductFamilyBarcode match the
            /// unprefixed names or aliases in the SELECT. Renaming a column or alias in the query
            /// needs the matching change here.
            /// </summary>
            public Ordinals(DataTable dtTable)
            {
                ProductCode = GetOrdinal(dtTable, "fldProductCode");
                ProductEANBarcode = GetOrdinal(dtTable, "fldProductEANBarcode");
                ProductDescription = GetOrdinal(dtTable, "fldProductDescription");
                ProductCustCode = GetOrdinal(dtTable, "fldProductCustCode");
                ProductGrade = GetOrdinal(dtTable, "fldProductGrade");
                ProductPackage = GetOrdinal(dtTable, "fldProductPackage");
                ProductWeightBase = GetOrdinal(dtTable, "fldProductWeightBase");
                ProductFixWeight = GetOrdinal(dtTable, "fldProductFixWeight");
                ProductMinWeight = GetOrdinal(dtTable, "fldProductMinWeight");
                ProductPrice = GetOrdinal(dtTable, "fldProductPrice");
                // ProductCost is read from the fldProductValue column.
                ProductCost = GetOrdinal(dtTable, "fldProductValue");
                ProductPieces = GetOrdinal(dtTable, "fldProductPieces");
                PriceRetailPrice1 = GetOrdinal(dtTable, "fldPriceRetailPrice1");
                PriceRetailPrice2 = GetOrdinal(dtTable, "fldPriceRetailPrice2");
                PriceRetailPrice3 = GetOrdinal(dtTable, "fldPriceRetailPrice3");
                PriceRetailPrice4 = GetOrdinal(dtTable, "fldPriceRetailPrice4");
                PriceRetailPrice5 = GetOrdinal(dtTable, "fldPriceRetailPrice5");
                PriceRetailPrice6 = GetOrdinal(dtTable, "fldPriceRetailPrice6");
                PriceRetailPrice7 = GetOrdinal(dtTable, "fldPriceRetailPrice7");
                PriceRetailPrice8 = GetOrdinal(dtTable, "fldPriceRetailPrice8");
                PriceRetailPrice9 = GetOrdinal(dtTable, "fldPriceRetailPrice9");
                PriceRetailPrice10 = GetOrdinal(dtTable, "fldPriceRetailPrice10");
                ProductWarningDays = GetOrdinal(dtTable, "fldProductWarningDays");
                ProductTareWeight = GetOrdinal(dtTable, "fldProductTareWeight");
                ProductPiecesDependent = GetOrdinal(dtTable, "fldProductPiecesDependent");
                // The source column is fldSpecieCode, singular.
                SpeciesCode = GetOrdinal(dtTable, "fldSpecieCode");
                ProductTraceble = GetOrdinal(dtTable, "ProductTraceble");
                ProductCategoryDescription = GetOrdinal(dtTable, "fldProductCategoryDescription");
                ProductDefaultLocationID = GetOrdinal(dtTable, "ProductDefaultLocationID");
                ProductExport = GetOrdinal(dtTable, "fldProductExport");
                ProductFrozen = GetOrdinal(dtTable, "fldProductFrozen");
                ProductTypeID = GetOrdinal(dtTable, "fldProductTypeID");
                // ProductTaxable is read from the fldProductTax column.
                ProductTaxable = GetOrdinal(dtTable, "fldProductTax");
                ProductIsContainer = GetOrdinal(dtTable, "ProductIsContainer");
                ProductFamilyBarcode = GetOrdinal(dtTable, "ProductFamilyBarcode");
            }
        }

        // Compare method
        public bool Compare(Product pProduct)
        {
            // True when every listed field matches. Nullable numbers use lifted equality, so two
            // nulls are equal and null against any value is unequal; strings compare by value.
            // ProductCost, ProductTypeID, ProductFamilyBarcode, SupplierCode, SupplierName,
            // SupplyAsTraceable and ProductBinNo are not checked, so products that differ only
            // there count as equal. Passing null throws a NullReferenceException.
            return  ProductCode == pProduct.ProductCode && 
                    ProductEANBarcode == pProduct.ProductEANBarcode && 
                    ProductDescription == pProduct.ProductDescription && 
                    ProductCustCode == pProduct.ProductCustCode && 
                    ProductGrade == pProduct.ProductGrade && 
                    ProductPackage == pProduct.ProductPackage && 
                    ProductWeightBase == pProduct.ProductWeightBase && 
                    ProductFixWeight == pProduct.ProductFixWeight && 
                    ProductMinWeight == pProduct.ProductMinWeight && 
                    ProductPrice == pProduct.ProductPrice && 
                    ProductPieces == pProduct.ProductPieces && 
                    PriceRetailPrice1 == pProduct.PriceRetailPrice1 && 
                    PriceRetailPrice2 == pProduct.PriceRetailPrice2 && 
                    PriceRetailPrice3 == pProduct.PriceRetailPrice3 && 
                    PriceRetailPrice4 == pProduct.PriceRetailPrice4 && 
                    PriceRetailPrice5 == pProduct.PriceRetailPrice5 && 
                    PriceRetailPrice6 == pProduct.PriceRetailPrice6 && 
                    PriceRetailPrice7 == pProduct.PriceRetailPrice7 && 
                    PriceRetailPrice8 == pProduct.PriceRetailPrice8 && 
                    PriceRetailPrice9 == pProduct.PriceRetailPrice9 && 
                    PriceRetailPrice10 == pProduct.PriceRetailPrice10 && 
                    ProductWarningDays == pProduct.ProductWarningDays &&
                    ProductTareWeight == pProduct.ProductTareWeight &&
                    ProductPiecesDependent == pProduct.ProductPiecesDependent &&
                    SpeciesCode == pProduct.SpeciesCode &&
                    ProductTraceble == pProduct.ProductTraceble &&
                    ProductCategoryDescription == pProduct.ProductCategoryDescription &&
                    ProductDefaultLocationID == pProduct.ProductDefaultLocationID &&
                    ProductExport == pProduct.ProductExport &&
                    ProductFrozen == pProduct.ProductFrozen &&
                    ProductTaxable == pProduct.ProductTaxable &&
                    ProductIsContainer == pProduct.ProductIsContainer;
        }

        // GetProductTableAsync method
        public static async Task<DataTable> GetProductTableAsync(SqlConnection cnn)
        {
            DataTable dtTable = new DataTable("Product");
            // Reads only active products. Both joins are outer, so a product without a category or
            // ProductAdditional row is still returned, with NULLs from those tables. ISNULL turns
            // a missing tare weight or container flag into 0 and a missing family barcode into an
            // empty string. Column names and aliases here must match the names Ordinals looks up.
            string strSql = @"SELECT fldProductCode, fldProductEANBarcode, fldProductDescription, fldProductPrice, fldProductValue, fldProductCustCode, fldProductGrade, fldProductPackage, fldProductWeightBase, fldPriceRetailPrice1, fldPriceRetailPrice2, fldPriceRetailPrice3, fldPriceRetailPrice4, fldPriceRetailPrice5, fldPriceRetailPrice6, fldPriceRetailPrice7, fldPriceRetailPrice8, fldPriceRetailPrice9, fldPriceRetailPrice10, fldProductFixWeight, fldProductMinWeight, fldProductPieces, fldProductWarningDays, ISNULL(fldProductTareWeight, 0) AS fldProductTareWeight, fldProductPiecesDependent, fldSpecieCode, fldProductCategoryDescription,ProductTraceble, fldProductExport, fldProductFrozen, ProductAdditional.ProductDefaultLocationID, fldProductTypeID, fldProductTax, ISNULL(ProductAdditional.ProductIsContainer, 0) AS ProductIsContainer, ISNULL(ProductFamilyBarcode, '') AS ProductFamilyBarcode FROM PRODUCT LEFT JOIN ProductCategory ON ProductCategory.fldProductCategoryID = PRODUCT.fldProductCategoryID LEFT OUTER JOIN ProductAdditional ON ProductAdditional.ProductCode = PRODUCT.fldProductCode WHERE fldProductActive = 1";

            using (SqlCommand cmd = new SqlCommand(strSql, cnn, null))
            {
                // Gives the full product read a timeout of 60; the single-product lookup below
                // leaves its command at the default.
                cmd.CommandTimeout = 60;
                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            // Returns the raw table; callers build one Ordinals and then a Product for each row
            // from it.
            return dtTable;
        }

        // GetProductAsync method
        public static async Task<Product> GetProductAsync(SqlConnection cnn, string strBarcode)
        {
            // Stays null when no active product matches.
            Product pProduct = null;
            DataTable dtTable = new DataTable("Product");
            // The single @Barcode value is matched against both the EAN barcode and the product
            // code, so either one finds the product. Only three columns are selected, so only
            // those values come from this query.
            string strSql = @"SELECT [fldProductCode], [fldProductDescription], [fldProductEANBarcode] FROM PRODUCT WHERE [fldProductActive] = 1 AND ([fldProductEANBarcode] = @Barcode OR [fldProductCode] = @Barcode);";

            using (SqlCommand cmd = new SqlCommand(strSql, cnn, null))
            {
                // The barcode is passed as a parameter value rather than joined into the SQL text.
                cmd.Parameters.Add("@Barcode", strBarcode);

                using (SqlDataAdapter daAdapter = new SqlDataAdapter(cmd))
                {
                    await daAdapter.FillAsync(dtTable);
                }
            }

            // The query has no ORDER BY, so when several active rows match, the first row returned
            // is used; for example, one product's EAN may equal another product's code. With no
            // rows, null is returned.
            if (dtTable.Rows.Count > 0)
                pProduct = new Product(dtTable.Rows[0], new Ordinals(dtTable));

            return pProduct;
        }
        /// <summary>
        /// Returns the product's own default location when set, otherwise the database-wide default
        /// pallet location. For example, 12 returns 12 and 0 returns 0, while -1, the initial
        /// value, calls App.Database.GetDefaultPalletLocationID().
        /// </summary>
        public long GetLocationID()
        {
            if(ProductDefaultLocationID > -1)
            {
                return ProductDefaultLocationID;
            }

            return App.Database.GetDefaultPalletLocationID();
        }
    }
}
