/*
 * Represents one product line of an order saved on the device, stored through SQLite with a Guid
 * key. The instantiation constructor copies quantity, item type, weight basis, estimated unit,
 * price and note from an OrderTemplate and links the line to its saved order. The six order-detail
 * properties raise PropertyChanged when set, so bound views refresh on edit; the identifying
 * properties do not.
 */
using SQLite;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class SavedOrderDetail : INotifyPropertyChanged
    {
        // Events
        public event PropertyChangedEventHandler PropertyChanged;

        // Constructor
        public SavedOrderDetail()
        {
        }

        // Instantiation constructor
        public SavedOrderDetail(Guid gSavedOrderID, OrderTemplate otTemplate, string strProductDesc)
        {
            // otTemplate must not be null; the description is passed separately because none of
            // the template properties read here holds it.
            SavedOrderID = gSavedOrderID;
            ProductCode = otTemplate.OrderTemplateProductCode;
            ProductDescription = strProductDesc;
            OrderDetailQty = otTemplate.OrderTemplateQtyWgt;
            OrderDetailItemType = otTemplate.OrderTemplateItemType;
            OrderDetailWeightBase = otTemplate.OrderTemplateItemWeightBase;
            OrderDetailEstUnit = otTemplate.OrderTemplateEstUnit;
            OrderDetailUnitPrice = otTemplate.OrderTemplateUnitPrice;
            OrderDetailItemNote = otTemplate.OrderTemplateNote;
        }

        // Private fields
        decimal m_decOrderDetailQty;
        string m_strOrderDetailItemType;
        bool m_blnOrderDetailWeightBase;
        decimal m_decOrderDetailEstUnit;
        decimal m_decOrderDetailUnitPrice;
        string m_strOrderDetailItemNote;

        // Auto-generate unique ID when instantiated
        [PrimaryKey]
        public Guid SavedOrderDetailID { get; set; } = Guid.NewGuid();
        /// <summary>
        /// Each instance gets a fresh key from its initializer, so lines built from the same
        /// template stay distinct; SavedOrderID groups them under their parent order and, like
        /// ProductCode and ProductDescription, raises no notification.
        /// </summary>
        public Guid SavedOrderID { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription { get; set; }
        public decimal OrderDetailQty
        {
            get { return m_decOrderDetailQty; }
            set
            {
                // The event is raised on every assignment, even when the new value equals the old
                // one.
                m_decOrderDetailQty = value;
                RaisePropertyChanged();
            }
        }
        public string OrderDetailItemType
        {
            get { return m_strOrderDetailItemType; }
            set
            {
                m_strOrderDetailItemType = value;
                RaisePropertyChanged();
            }
        }
        public bool OrderDetailWeightBase
        {
            get { return m_blnOrderDetailWeightBase; }
            set
            {
                m_blnOrderDetailWeightBase = value;
                RaisePropertyChanged();
            }
        }
        public decimal OrderDetailEstUnit
        {
            get { return m_decOrderDetailEstUnit; }
            set
            {
                m_decOrderDetailEstUnit = value;
                RaisePropertyChanged();
            }
        }
        public decimal OrderDetailUnitPrice
        {
            get { return m_decOrderDetailUnitPrice; }
            set
            {
                m_decOrderDetailUnitPrice = value;
                RaisePropertyChanged();
            }
        }
        public string OrderDetailItemNote
        {
            get { return m_strOrderDetailItemNote; }
            set
            {
                m_strOrderDetailItemNote = value;
                RaisePropertyChanged();
            }
        }

        /// <summary>
        /// CallerMemberName fills strCaller with the calling property's name, so each setter
        /// reports itself without a string literal; the null-conditional call skips raising when
        /// nobody is subscribed.
        /// </summary>
        private void RaisePropertyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this,
                                    new PropertyChangedEventArgs(strCaller));
        }
    }
}
