/*
 * Holds one order line being validated and tells bound views when its quantity, weight, item count
 * or validated flag changes. Only those four properties raise PropertyChanged, through
 * NotifyChanged; the other properties change without notice.
 */
using System;
using System.Collections.Generic;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ValidateSMSOrders : System.ComponentModel.INotifyPropertyChanged
    {
        private decimal m_decValidatedQty;
        private decimal m_decValidatedWeight;
        private decimal m_decItemQty;
        private bool m_blnValidated;

        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Replaces Product Codes
        /// </summary>
        public List<string> ProductReplacementCodes { get; set; } = new List<string>();
        public int OrderID { get; set; }
        public int ProductID { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription { get; set; }
        public string ItemType { get; set; }

        /// <summary>
        /// Each of these four setters raises the event even when the new value equals the old one.
        /// </summary>
        public decimal ValidatedQty
        {
            get => m_decValidatedQty;
            set
            {
                m_decValidatedQty = value;
                NotifyChanged();
            }
        }

        public decimal ValidatedWeight
        {
            get => m_decValidatedWeight;
            set
            { 
                m_decValidatedWeight = value;
                NotifyChanged();
            }
        }

        public decimal ItemQty
        {
            get => m_decItemQty;
            set
            {
                m_decItemQty = value;
                NotifyChanged();
            }
        }

        public bool Validated
        {
            get => m_blnValidated;
            set
            {
                m_blnValidated = value;
                NotifyChanged();
            }
        }

        public DateTime ValidateOrdersDateTime { get; set; }
        public int OperatorCode { get; set; }

        /// <summary>
        /// MemberwiseClone makes a shallow copy. The clone shares the same ProductReplacementCodes
        /// list and the same PropertyChanged handlers, so a code added through the clone shows up
        /// in the original's list, and a change on the clone reaches the original's subscribers.
        /// </summary>
        public ValidateSMSOrders Clone()
        {
            return (ValidateSMSOrders)this.MemberwiseClone();
        }

        /// <summary>
        /// CallerMemberName fills strCaller with the name of the calling property, for example
        /// ValidatedQty, so the setters pass no argument.
        /// </summary>
        private void NotifyChanged([System.Runtime.CompilerServices.CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(strCaller));
        }
    }
}
