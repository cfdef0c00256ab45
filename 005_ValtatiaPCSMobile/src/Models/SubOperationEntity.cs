/*
 * A SQLite row for one scanned item, keyed by a Guid. It records product details, quantity,
 * weight, operator, device and upload state. BarcodeScanned, Qty and Weight raise PropertyChanged
 * each time they are set, so bound views refresh when a scan or entry changes them. The other
 * columns are plain properties and send no notification.
 */
using System;
using System.ComponentModel;
using SQLite;

namespace Valtatia.PCS.Mobile.Models
{
    public class SubOperationEntity : INotifyPropertyChanged
    {
        private string m_strBarcodeScanned;
        private decimal m_decQty;
        private decimal m_decWeight;

        /// <summary>
        /// Nothing here generates the key, so callers must assign a unique Guid before inserting.
        /// Rows left at the default Guid would share the same key.
        /// </summary>
        [PrimaryKey]
        public Guid ID { get; set; }

        public string BarcodeScanned
        {
            get => m_strBarcodeScanned;
            set
            {
                m_strBarcodeScanned = value;
                RaisePropertyChanged(nameof(BarcodeScanned));
            }
        }

        public int ProductTypeID { get; set; }

        public string ProductCode { get; set; }

        public string ProductBarcode { get; set; }

        public string ProductDescription { get; set; }

        public string SerialNo { get; set; }

        public decimal Qty
        {
            get => m_decQty;
            set
            {
                m_decQty = value;
                RaisePropertyChanged(nameof(Qty));
            }
        }

        public decimal Weight
        {
            get => m_decWeight;
            set
            {
                m_decWeight = value;
                RaisePropertyChanged(nameof(Weight));
            }
        }

        public int OperatorCode { get; set; }

        public string DeviceName { get; set; }

        public bool IsUploaded { get; set; }

        /// <summary>
        /// The dates are nullable, so a row not yet entered or uploaded can store no date.
        /// </summary>
        public DateTime? DateEntered { get; set; }

        public DateTime? DateUploaded { get; set; }

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Fires on every set, even when the new value equals the old one.
        /// </summary>
        private void RaisePropertyChanged(string name)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }
    }
}
