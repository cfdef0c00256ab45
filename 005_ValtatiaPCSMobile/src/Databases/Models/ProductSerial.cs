/*
 * Carries one serial-numbered product item as a bindable object, with its product, dates, weight,
 * sale state, batch and pallet. Clone gives a separate object that can be edited without changing
 * the original's fields.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Valtatia.PCS.Mobile.Databases.Models
{
    public class ProductSerial : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        public long ProductSerialNo { get; set; }
        public string ProductCode { get; set; }
        public string ProductDescription { get; set; }
        public DateTime TransactionDate { get; set; }
        public DateTime ProductExpiryDate { get; set; }
        public decimal ProductWeight { get; set; }
        public bool TransactionSold { get; set; }
        public string TransactionCustomer { get; set; }
        public long BatchID { get; set; }
        public string TransactionStateDescription { get; set; }
        public bool PiecesDependant { get; set; }
        public bool IsUploaded { get; set; }

        private void NotifyChanged([CallerMemberName] string strCaller = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(strCaller));
        }

        /// <summary>
        /// MemberwiseClone copies fields without running property initializers, so the copy keeps
        /// the original's ProductSerialGuid instead of getting a new one.
        /// </summary>
        public ProductSerial Clone()
        {
            return (ProductSerial)MemberwiseClone();
        }

        public Guid ProductSerialGuid { get; set; } = Guid.NewGuid();
        public int Pieces { get; set; } = 1;
        public long PalletID { get; set; } = -1;
        public string FullBarcode { get; set; } = string.Empty;
    }
}
