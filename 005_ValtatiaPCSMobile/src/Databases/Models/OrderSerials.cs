/*
 * Holds one order's picking progress for serial and pallet scanning: the order's ID and number,
 * the serial numbers and pallet IDs gathered for it, and picked and validated counts. Only the two
 * counts raise PropertyChanged, so bound views refresh as those change.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class OrderSerials : INotifyPropertyChanged
    {
        private int m_intOrderPickedQty;
        private int m_intOrderValidatedQty;

        public event PropertyChangedEventHandler PropertyChanged;

        public int OrderID { get; set; }
        public string OrderNo { get; set; }
        public List<long> SerialNos { get; set; } = new List<long>();
        public List<Int64> PalletIDs { get; set; } = new List<Int64>();

        public string OrderDescription
        {
            get
            {
	            // Joins ID and number, e.g. OrderID 42 and OrderNo "A7" give "42 (A7)"; a null
	            // OrderNo yields "42 ()". No change event is raised for this property.
	            return this.OrderID.ToString() + " (" + this.OrderNo + ")";
            }
        }
        public int OrderPickedQty
        {
            get { return m_intOrderPickedQty; }
            set 
            { 
                m_intOrderPickedQty = value; 
                NotifyChanged("OrderPickedQty");
            }
        }
        public int OrderValidatedQty
        {
            get { return m_intOrderValidatedQty; }
            set 
            { 
                m_intOrderValidatedQty = value; 
                NotifyChanged("OrderValidatedQty");
            }
        }

        private void NotifyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
        }
        public OrderSerials()
        {
        }
    }
}
