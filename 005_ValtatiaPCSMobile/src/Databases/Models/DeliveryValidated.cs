/*
 * Bindable row for checking the picked quantity of a product on an order against the validated
 * quantity, raising PropertyChanged so a list can refresh. Setting ValidatedQty recolours the row.
 * FindUnValidatedTransactions queries SQL Server for the transaction IDs of this product on an
 * order that are not yet tied to a validated delivery.
 */
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using Xamarin.Forms;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class DeliveryValidated : System.ComponentModel.INotifyPropertyChanged
    {
        private int m_intValidatedQty;

        private Color m_cTextColour;

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

        public DeliveryValidated()
        {
            // Black is the starting colour, the same colour ValidatedQty falls back to at zero or
            // below.
            m_cTextColour = Color.Black;
        }

        public int DeliveryID { get; set; }

        public int OrderID { get; set; }

        public long TransactionID { get; set; }

        public string ProductCode { get; set; }

        public string ProductDescription { get; set; }

        public DateTime? ValidatedDate { get; set; }

        public int PickedQty { get; set; }

        public int ValidatedQty
        {
            get { return m_intValidatedQty; }
            set
            {
                m_intValidatedQty = value;

                // Any positive quantity turns the text green, and zero or a negative quantity
                // turns it black. The TextColour setter raises its own change first, so listeners
                // see TextColour and then ValidatedQty.
                if (m_intValidatedQty > 0)
                    TextColour = Color.Green;
                else
                    TextColour = Color.Black;

                NotifyChanged();
            }
        }

        public List<long> SerialNos { get; set; }

        public Color TextColour
        {
            get { return m_cTextColour; }
            set
            {
                m_cTextColour = value;
                NotifyChanged();
            }
        }

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so each setter reports itself
        /// without a string literal.
        /// </summary>
        private void NotifyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(strCaller));
        }

        /// <summary>
        /// Returns up to intQty transaction IDs, matched on this instance's ProductCode and on the
        /// order given by lngOrderID rather than the OrderID property. For example, an intQty of 3
        /// with five unvalidated matches yields three IDs. The list is empty when nothing matches,
        /// and SerialNos is not set.
        /// </summary>
        public async Task<List<long>> FindUnValidatedTransactions(SqlConnection scConnection, int intQty, long lngOrderID)
        {
            List<long> lstSerials = new List<long>();

            string strSelect = string.Format("SELECT TOP({0}) t.[fldTransactionID] FROM [TRANSACTION] t ", intQty) +
                               "WHERE t.[fldProductCode] = @ProductCode AND t.fldTransactionOrderID = @OrderID AND t.[fldTransactionDeliveryValidatedDeliveryID] IS NULL;";

            using (SqlCommand scCommand = new SqlCommand(strSelect, scConnection))
            {
                scCommand.Parameters.Add("@ProductCode", System.Data.SqlDbType.NVarChar).Value = this.ProductCode;
                scCommand.Parameters.Add("@OrderID", System.Data.SqlDbType.BigInt).Value = lngOrderID;

                using (SqlDataReader sdrReader = await scCommand.ExecuteReaderAsync())
                {
                    try
                    {
                        if (sdrReader.HasRows == true)
                        {
                            while (sdrReader.Read())
                            {
                                lstSerials.Add(sdrReader.GetInt64(0));
                            }
                        }
                    }
                    finally
                    {
                        sdrReader.Close();
                    }
                }
            }

            return lstSerials;
        }
    }
}
