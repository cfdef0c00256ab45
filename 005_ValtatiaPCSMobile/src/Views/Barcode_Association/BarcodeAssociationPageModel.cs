/*
 * Drives a page that links an extra EAN barcode, with a supplier and a supplier product code, to
 * an existing product. A scan, or the page's start data, is parsed into Barcode. The user picks a
 * product, whose alternate barcodes are then loaded from App.Database, and picks a supplier. Add
 * checks that the barcode is neither a product's EAN nor an existing alternate, then writes the
 * link and a product-supplier row to SQL Server; Delete removes the alternate barcode at
 * ItemIndex. Each command turns itself off while it runs, so a second tap cannot start it twice.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using FreshMvvm;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.ViewModels;
using Acr.UserDialogs;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Helpers.Barcode;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;

namespace Valtatia.PCS.Mobile.Views.Barcode_Association
{
    public class BarcodeAssociationPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Set while a scan is being processed; scans that arrive in the meantime are dropped, not
        /// queued.
        /// </summary>
        private bool m_blnScannerBusy;
        private string m_strBarcode = string.Empty;
        private ObservableCollection<Product> m_lstProducts = new ObservableCollection<Product>();
        ObservableCollection<Supplier> m_lstSuppliers = new ObservableCollection<Supplier>();
        string m_strSupplierProductCode = string.Empty;
        List<ProductBarcode> m_lstProductBarcodes = new List<ProductBarcode>();

        /// <summary>
        /// The finally clears the busy flag even when processing throws, so a failed scan never
        /// blocks later scans.
        /// </summary>
        public async void BarcodeScanned(string strBarcode, string strSymbologyName)
        {
            if (!m_blnScannerBusy)
            {
                m_blnScannerBusy = true;
                try
                {
                    await ProcessBarcode(strBarcode, strSymbologyName);
                }
                finally
                {
                    m_blnScannerBusy = false;
                }
            }
        }

        private async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            await ScreenLoading("Please wait");

            try
            {
                // The parsed EAN, not the raw scan text, goes into Barcode. A scan that cannot be
                // parsed gives null and is reported through ManageExceptions like any other error.
                var eBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);
                if (eBarcode == null)
                {
                    throw new AlertException("Invalid Barcode!");
                }

                Barcode = eBarcode.ProductEANBarcode;
            }
            catch (Exception e)
            {
                await ManageExceptions(e, "An error has occured processing barcode!", true);
            }
            finally
            {
                // Runs in finally so the loading screen shown at the start is always cleared.
                ScreenFinished();
            }
        }

        /// <summary>
        /// The position in ProductBarcodes that Delete acts on. An index outside the list makes
        /// Delete throw, and that error goes to ManageExceptions.
        /// </summary>
        int m_intItemIndex;
        public int ItemIndex
        {
            get { return m_intItemIndex ; }
            set
            {
                m_intItemIndex = value;
                RaisePropertyChanged("ItemIndex");
            }
        }

        bool m_blnIsShowSupplier;
        public bool IsShowSupplier
        {
            get { return m_blnIsShowSupplier; }
            set
            {
                m_blnIsShowSupplier = value;
                RaisePropertyChanged("IsShowSupplier");
            }
        }

        public string Barcode
        {
            get { return m_strBarcode; }
            set
            {
                m_strBarcode = value;
                RaisePropertyChanged("Barcode");
            }
        }

        Product m_pSelectedProduct;
        public Product SelectedProduct
        {
            get { return m_pSelectedProduct; }
            set
            {
                m_pSelectedProduct = value;

                // Choosing a product reloads its alternate barcodes; clearing the selection to
                // null keeps the previous list.
                if (m_pSelectedProduct != null)
                {
                    ProductBarcodes = App.Database.GetProductBarcodes(m_pSelectedProduct.ProductCode);
                }

                RaisePropertyChanged("SelectedProduct");
            }
        }

        public ObservableCollection<Product> Products
        {
            get { return m_lstProducts; }
            set
            {
                m_lstProducts = value;
                RaisePropertyChanged("Products");
            }
        }

        Supplier m_sSelectedSupplier;
        public Supplier SelectedSupplier
        {
            get { return m_sSelectedSupplier; }
            set
            {
                m_sSelectedSupplier = value;
                RaisePropertyChanged("SelectedSupplier");
            }
        }

        public ObservableCollection<Supplier> Suppliers
        {
            get { return m_lstSuppliers; }
            set
            {
                m_lstSuppliers = value;
                RaisePropertyChanged("Suppliers");
            }

        }

        public string SupplierProductCode
        {
            get { return m_strSupplierProductCode; }
            set
            {
                m_strSupplierProductCode = value;
                RaisePropertyChanged("SupplierProductCode");
            }
        }

        public List<ProductBarcode> ProductBarcodes
        {
            get { return m_lstProductBarcodes; }
            set
            {
                m_lstProductBarcodes = value;
                RaisePropertyChanged("ProductBarcodes");
            }
        }

        /// <summary>
        /// Each command pairs a flag like this with the canExecute lambda set in the constructor.
        /// Its handler clears the flag and calls ChangeCanExecute at the start, then restores it in
        /// finally.
        /// </summary>
        bool m_blnDeleteCommandCanExecute = true;
        public Command DeleteCommand
        {
            get;
        }

        async void Delete()
        {
            m_blnDeleteCommandCanExecute = false;
            DeleteCommand.ChangeCanExecute();

            try
            {
                // Read before the confirm dialog so the message afterwards can name the removed
                // barcode.
                var strBarcode = ProductBarcodes[ItemIndex].ProductAltEANBarcode;

                var confirm = await Alert("Product Barcode", "Are you sure you wish to remove?", "Yes", "No");
                if (confirm)
                {
                    // Deletes on SQL Server, then reloads ProductBarcodes from App.Database for
                    // the selected product.
                    await DBSQLProductBarcode.DeleteProductBarcode(MyDeclaration.SQLConnectionString, ProductBarcodes[ItemIndex]);

                    if (SelectedProduct != null)
                    {
                        ProductBarcodes = App.Database.GetProductBarcodes(SelectedProduct.ProductCode);
                    }


                    await Alert("Product Barcode", $"Product Barcode ({strBarcode}) Removed!", "Ok");
                }
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "", true);
            }
            finally
            {
                m_blnDeleteCommandCanExecute = true;
                DeleteCommand.ChangeCanExecute();
            }
        }

        bool m_blnCancelCommandCanExecute = true;
        public Command CancelCommand
        {
            get;
        }

        async void Cancel()
        {
            m_blnCancelCommandCanExecute = false;
            CancelCommand.ChangeCanExecute();

            try
            {
                // Pops this page non-modally and with animation.
                await CoreMethods.PopPageModel(false, true);
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "", true);
            }
            finally
            {
                m_blnCancelCommandCanExecute = true;
                CancelCommand.ChangeCanExecute();
            }
        }

        bool m_blnAddCommandCanExecute = true;
        public Command AddCommand
        {
            get;
        }

        private async void Add()
        {
            m_blnAddCommandCanExecute = false;
            AddCommand.ChangeCanExecute();

            try
            {
                // Checks run in the order barcode, product, supplier. The first failure raises an
                // AlertException that ManageExceptions shows, and nothing is written.
                if (string.IsNullOrWhiteSpace(Barcode))
                {
                    throw new AlertException("Barcode is invalid or null!");
                }

                if (SelectedProduct == null)
                {
                    throw new AlertException($"Product has not been Selected!");
                }

                if (SelectedSupplier == null)
                {
                    throw new AlertException($"Supplier has not been selected!");
                }

                // The barcode must be neither a product's own EAN nor an alternate already held on
                // the server. Either clash stops the add and names the product that owns it.
                var checkBarcode = DBSQLProduct.GetProductByEAN(Barcode);
                if (checkBarcode != null)
                {
                    throw new AlertException($"Barcode {Barcode} has already been assigned to {checkBarcode.ProductCode}!");
                }

                var getBarcode = DBSQLProductBarcode.GetProductBarcode(MyDeclaration.SQLConnectionString, Barcode);
                if (getBarcode != null)
                {
                    throw new AlertException($"Barcode {Barcode} has already been associated to {getBarcode.ProductCode}!");
                }

                // The barcode row stores the supplier's name, while the product-supplier row below
                // is keyed by its SupplierCode.
                var prodBarcode = new ProductBarcode
                {
                    ProductCode = SelectedProduct.ProductCode,
                    ProductAltEANBarcode = Barcode,
                    ProductAltSupplier = SelectedSupplier.SupplierName,
                    ProductAltSupplierCode = SupplierProductCode
                };

                await DBSQLProductBarcode.InsertProductBarcode(MyDeclaration.SQLConnectionString, prodBarcode);
                DBSQLProductSuppliers.InsertProductSuppliers(MyDeclaration.SQLConnectionString, prodBarcode.ProductCode, SelectedSupplier.SupplierCode, 1, SupplierProductCode, true);


                await Alert("Alert", "Barcode has been added successfully!", "OK");

                // After success only the barcode and supplier code are cleared, so the chosen
                // product and supplier stay set for the next association.
                Barcode = "";
                SupplierProductCode = "";
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "", true);
            }
            finally
            {
                m_blnAddCommandCanExecute = true;
                AddCommand.ChangeCanExecute();
            }
        }

        public BarcodeAssociationPageModel()
        {
            // The commands are built here because their properties are get-only; each canExecute
            // lambda reads the matching flag at call time.
            DeleteCommand = new Command(Delete, () => m_blnDeleteCommandCanExecute);
            CancelCommand = new Command(Cancel, () => m_blnCancelCommandCanExecute);
            AddCommand = new Command(Add, () => m_blnAddCommandCanExecute);
        }

        public override async void Init(object initData)
        {
            base.Init(initData);

            try
            {
                // A FullBarcode passed in is processed before the lists load, so Barcode is filled
                // as the page opens.
                if (initData is FullBarcode fb)
                {
                    await ProcessBarcode(fb.Barcode, fb.SymbolName);
                }

                // Each list is loaded and then replaced by a copy sorted by description or by
                // name, and each replacement raises PropertyChanged.
                this.Products = new ObservableCollection<Product>(App.Database.GetProducts());
                this.Products = new ObservableCollection<Product>(this.Products.OrderBy(p => p.ProductDescription).ToList());

                this.Suppliers = new ObservableCollection<Supplier>(App.Database.GetSuppliers());
                this.Suppliers = new ObservableCollection<Supplier>(this.Suppliers.OrderBy(s => s.SupplierName).ToList());

                // Defaults to the first supplier by name, if there is any.
                if (this.Suppliers.Count > 0)
                {
                    SelectedSupplier = this.Suppliers[0];
                }

                // When IsCyreBex is true the supplier picker is hidden and the supplier with code
                // "0" is chosen instead. If no supplier has that code, SelectedSupplier becomes
                // null and Add rejects with "Supplier has not been selected!".
                IsShowSupplier = !IsCyreBex;
                if (!IsShowSupplier)
                    SelectedSupplier = this.Suppliers.FirstOrDefault(s => s.SupplierCode == "0");
            }
            catch (Exception exc)
            {
                await ManageExceptions(exc, "An error has occured initial load!", true);
            }
        }
    }
}
