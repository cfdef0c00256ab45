using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Runtime.CompilerServices;
using System.ComponentModel;
using System.Data;
using System.Drawing;

using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Models;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    /// <summary>
    /// Class to store a single Order Detail Item
    /// </summary>
    public class OrderDetail : DataModel, INotifyPropertyChanged
    {
        /// <summary>
        /// Order Detail ID assigned when saving to the PCS Database [OrderDetail]
        /// This value will be passed back to the device when the order is marked as Active
        /// </summary>
        [SqlColumn("OrderDetailID")]
        public Guid OrderDetailID { get; set; }

        /// <summary>
        /// Passed from the OrderHeader
        /// </summary>
        [SqlColumn("OrderID")]
        public Guid OrderID { get; set; }

        /// <summary>
        /// Product Code
        /// </summary>
        [SqlColumn("ProductCode")]
        public string ProductCode { get; set; }

        /// <summary>
        /// Description of the product - retrieved from the Joining of another column
        /// </summary>
        [SqlColumn("fldProductDescription")]
        public string ProductDescription { get; set; }

        /// <summary>
        /// USed for all types of transaction
        /// </summary>
        [SqlColumn("OrderDetailsUnitPrice")]
        public decimal OrderDetailUnitPrice { get; set; }
        
        private decimal m_decOrderDetailQty;
        /// <summary>
        /// Quantity of this product for this order
        /// </summary>
        [SqlColumn("OrderDetailsQTY")]
        public decimal OrderDetailQty
        {
            get { return m_decOrderDetailQty; }
            // The change event fires on every assignment, even when the value is the same, so
            // bound views refresh each time.
            set 
            { 
                m_decOrderDetailQty = value; 
                NotifyChanged("OrderDetailQty");
            }
        }

        private decimal m_decOrderDetailQtyReceived;
        /// <summary>
        /// Quantity received qty
        /// </summary>
        [SqlColumn("OrderDetailsQtyReceived")]
        public decimal OrderDetailQtyReceived
        {
            get { return m_decOrderDetailQtyReceived; }
            set 
            { 
                m_decOrderDetailQtyReceived = value; 
                NotifyChanged("OrderDetailQtyReceived");
            }
        }

        private decimal m_decOrderDetailQtyWeightReceived;
        /// <summary>
        /// Quantity received weight (kg) if a weigh based item, otherwise 0.00
        /// </summary>
        [SqlColumn("OrderDetailsQtyWeightReceived")]
        public decimal OrderDetailQtyWeightReceived
        {
            get { return m_decOrderDetailQtyWeightReceived; }
            set 
            { 
                m_decOrderDetailQtyWeightReceived = value; 
                NotifyChanged("OrderDetailQtyWeightReceived");
            }
        }

        /// <summary>
        /// Item type PrPk or Pack
        /// </summary>
        [SqlColumn("OrderDetailsItemType")]
        public string OrderDetailItemType { get; set; }

        /// <summary>
        /// Flag if an Item is sold and received by weight
        /// </summary>
        [SqlColumn("OrderDetailsItemWeightBase")]
        public bool OrderDetailWeightBase { get; set; } = false;

        /// <summary>
        /// Flag Indicating if this has been partially picked
        /// </summary>
        [SqlColumn("OrderDetailComplete")]
        public bool OrderDetailComplete { get; set; }
        /// <summary>
        /// Starts black until a caller assigns another colour through RowColour.
        /// </summary>
        private Color m_RowColour = Color.Black;

        /// <summary>
        /// Flag to indicate we have promted if this order exceed the expected quantity
        /// </summary>
        public bool OrderDetailPromptedExceed { get; set; }

        /// <summary>
        /// The query reads ProductTraceble and aliases it to ProductTraceable, falling back to 1
        /// when it is null, so this default of true matches that fallback.
        /// </summary>
        [SqlColumn("ProductTraceable")]
        public bool ProductTraceable { get; set; } = true;
        public Color RowColour
        {
            get
            {
                return m_RowColour;
            }
            set
            {
                m_RowColour = value;
                NotifyChanged("RowColour");
            }
        }

        /// <summary>
        /// Not mapped to a column; only the reader constructor sets it, from the flag passed to
        /// GetOrderDetails.
        /// </summary>
        public bool HideWeight  { get; set; }
        
        /// <summary>
        /// Indicate which palett this is to be allocated to - only for orders "For Processing"
        /// </summary>
        [SqlColumn("SaleOrderID")]
        public long SaleOrderID { get; set; }

        /// <summary>
        /// Capture temp when scanning by barcode for "For Shipping" orders, so it can be used for subsequent items placed into pallets
        /// </summary>
        [SqlColumn("OrderDetailTempurature")]
        public decimal OrderDetailTempurature { get; set; }

        /// <summary>
        /// Link to batch
        /// </summary>
        [SqlColumn("BatchID")]
        public string BatchID { get; set; }

        /// <summary>
        /// Batch Number
        /// </summary>
        [SqlColumn("fldBatchNo", typeof(string))]
        public string BatchNo { get; set; }

        /// <summary>
        /// Not mapped to a column, so it stays null after loading until a caller sets it.
        /// </summary>
        public ProductExpiry CurrentProductExpiry { get; set; }

        public OrderDetail(){}

        /// <summary>
        /// The reader must already be on a row. Only properties whose SqlColumn names match the
        /// query's column names or aliases are filled.
        /// </summary>
        public OrderDetail(SqlDataReader sdr, bool blnHideWeight)
        {
            SetFromAttrributes(sdr);
            HideWeight = blnHideWeight;
        }

        #region NotifyChanged
        private void NotifyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
        }

        public event PropertyChangedEventHandler PropertyChanged;
        #endregion NotifyChanged

        #region Clone
        /// <summary>
        /// Create a copy - useful to when scanning
        /// </summary>
        public OrderDetail Clone()
        {
            // The copy is shallow: CurrentProductExpiry and the PropertyChanged subscribers are
            // shared with the original, so setters on the copy notify the original's listeners.
            return (OrderDetail)MemberwiseClone();
        }
        #endregion Clone

        #region Retrieve
        /// <summary>
        /// The connection must already be open. An order with no lines gives an empty collection,
        /// never null.
        /// </summary>
        public static ObservableRangeCollection<OrderDetail> GetOrderDetails(SqlConnection scConnection, Guid guiOrderID, bool blnHideWeight = false)
        {
            List<OrderDetail> oOrderDetails = new List<OrderDetail>();
            // The inner joins leave out any line whose product has no PRODUCT or ProductAdditional
            // row. The left join keeps lines with no batch, leaving BatchNo null. Lines come back
            // in the order they were added.
            String strSql = "SELECT od.[OrderDetailID], od.[OrderID], od.[ProductCode], p.[fldProductDescription], od.[OrderDetailsUnitPrice], od.[OrderDetailsQTY], od.[OrderDetailsQTYReceived], od.[OrderDetailsQTYWeightReceived], od.[OrderDetailsItemType], od.[OrderDetailsItemWeightBase], od.[OrderDetailComplete], ISNULL(pa.[ProductTraceble], 1) AS [ProductTraceable], od.[SaleOrderID], od.[OrderDetailTempurature], od.[BatchID], b.[fldBatchNo] "
                          + "FROM [OrderDetail] od INNER JOIN [PRODUCT] p ON p.[fldProductCode] = od.[ProductCode] INNER JOIN [ProductAdditional] pa ON pa.[ProductCode] = od.[ProductCode] LEFT JOIN [Batch] b ON b.[fldBatchID] = od.[BatchID] WHERE od.[OrderID] = @OrderID ORDER BY od.[OrderDetailDate] ASC;";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.Add("@OrderID", SqlDbType.UniqueIdentifier).Value = guiOrderID;

                using (SqlDataReader sdr = scCommand.ExecuteReader())
                {
                    try
                    {
                        if (sdr.HasRows)
                        {
                            while (sdr.Read())
                            {
                                OrderDetail oOrderDetail = new OrderDetail(sdr, blnHideWeight);
                                oOrderDetails.Add(oOrderDetail);
                            }
                        }
                    }//end try
                    finally
                    {
                        sdr.Close();
                    }
                }//end using SqlDataReader

            }//end using SqlCommand

            return new ObservableRangeCollection<OrderDetail>(oOrderDetails);
        }
        #endregion Retrieve

        #region Update

        /// <summary>
        /// Nothing is written and -1 is returned unless BatchNo converts to a value above -1.
        /// Otherwise it returns the rows affected by the update.
        /// </summary>
        public async Task<int> SaveBatch(String strConnection, String strPO)
        {
            int intRowsAffected = -1;

            Int64 lngBatchNo = BatchNo.ConvertToLong();
            if (lngBatchNo > -1)
            {
                using (SqlConnection scConnection = new SqlConnection(strConnection))
                {
                    await scConnection.OpenAsync();

                    // Finds the batch with this number or creates one, using the PO text as the
                    // new batch's description.
                    Int64 lngBatchID = await CheckForBatchNoAsync(scConnection, lngBatchNo, strPO);

                    if (lngBatchID > -1)
                    {
                        // BatchID is set on this object before the update runs, so it keeps the
                        // new ID even if the update affects no rows.
                        BatchID = lngBatchID.ToString();
                        // Update receives the connection string, not the connection opened above.
                        intRowsAffected = await Update(strConnection, "OrderDetail", new SqlParameter[] { new SqlParameter("@OrderDetailID", OrderDetailID) }, new SqlParameter[] { new SqlParameter("@BatchID", BatchID) });
                    }

                    scConnection.Close();
                }
            }//end if BatchNo > -1
            
            return intRowsAffected;
        }

        /// <summary>
        /// Returns the existing batch ID for the number, or inserts a batch and returns its new
        /// identity. The description is used only when inserting. Returns -1 when there is no
        /// result.
        /// </summary>
        public static async Task<Int64> CheckForBatchNoAsync(SqlConnection scConnection, Int64 lngCheckBatchNo, String strDesc)
        {
            Int64 lngBatchID = -1;

            // If more than one batch has the same number, the first row returned is used.
            String strSql = "IF EXISTS (SELECT * FROM [Batch] WHERE [fldBatchNo] = @BatchNo) "
                + "BEGIN "
                + "SELECT [fldBatchID] FROM [Batch] WHERE [fldBatchNo] = @BatchNo "
                + "END "
                + "ELSE "
                + "BEGIN "
                + "INSERT INTO [Batch] ([fldBatchNo], [fldBatchDate], [fldBatchDescription], [fldBatchComment], [fldBatchService], [fldSpecieCode], [fldBatchCount], [fldBatchWeight], [fldBatchProcessed], [fldBatchFreight], [fldBatchLocationID], [fldBatchColour], [fldBatchActive], [fldBatchOperator]) "
                + "VALUES(@BatchNo, CURRENT_TIMESTAMP, @BatchDescription, '', 0, 0, 0, 0.00, 0, 0.0000, 0, 0, 1, @OperatorCode); SELECT SCOPE_IDENTITY(); END";

            using (SqlCommand scCommand = new SqlCommand(strSql, scConnection))
            {
                scCommand.Parameters.Add("@OperatorCode", SqlDbType.BigInt).Value = AppSettings.Instance.Operator.OperatorCode;
                scCommand.Parameters.Add("@BatchNo", SqlDbType.BigInt).Value = lngCheckBatchNo;
                scCommand.Parameters.Add("@BatchDescription", SqlDbType.NVarChar).Value = strDesc;

                Object oNewBatchID = await scCommand.ExecuteScalarAsync();
                if (oNewBatchID != null)
                {
                    // Converts through the string form, whatever type the scalar comes back as.
                    lngBatchID = oNewBatchID.ToString().ConvertToLong();
                }
            }//end using SqlCommand

            return lngBatchID;
        }

        /// <summary>
        /// Writes only the temperature, to the row with this OrderDetailID.
        /// </summary>
        public async Task<int> SaveTemp(String strConnection)
        {
            return await Update(strConnection, "OrderDetail", new SqlParameter[] { new SqlParameter("@OrderDetailID", OrderDetailID) }, new SqlParameter[] { new SqlParameter("@OrderDetailTempurature", OrderDetailTempurature) });
        }

        #endregion Update

    }//end class OrderDetail
}
