/*
 * Drives a carton re-assembly screen: a scanned or searched serial number becomes the current
 * carton in Barcode, and later bag scans are merged into it. Each scan goes from BarcodeScanned to
 * ProcessBarcode, then to ReAssemblePackets or ReAssembleBarcodes, chosen by AllowPackets on every
 * scan. Inner scans go through AddPacket or AddBarcode, which reset the carton on the first inner
 * scan and set ScanInnerBags. Re-assemble, print, new-carton and recalculate commands commit or
 * discard that work. Committing logs the old and new pieces and net weight, then copies the new
 * values into the Original fields as the next baseline.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Valtatia.PCS.Mobile.Views.Data_View
{
    using global::Xamarin.Forms;
    using FreshMvvm;

    // Custom
    using Valtatia.PCS.Mobile.Models;
    using Valtatia.PCS.Mobile.Interfaces;
    using Valtatia.PCS.Mobile.Exceptions;
    using Valtatia.PCS.Mobile.Databases.SQLServer;

    using Valtatia.PCS.Mobile.Helpers;
    using Valtatia.PCS.Mobile.Helpers.Barcode;
    using Valtatia.PCS.Mobile.Databases.Models;
    using Valtatia.PCS.Mobile.ViewModels;

    public class CartonReAssemblyPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Guards against handling overlapping scans; it is also forced true while the view is
        /// hidden, so scans are ignored then.
        /// </summary>
        bool m_blnScannerBusy;
        /// <summary>
        /// True between ViewIsDisappearing and ViewIsAppearing; BarcodeScanned reads it so a scan
        /// finishing off-screen leaves the scanner blocked.
        /// </summary>
        bool m_blnViewHidden;
        /// <summary>
        /// True once inner scans have started changing the current carton and the change is not yet
        /// committed by ReAssembleCarton or dropped by NewCarton.
        /// </summary>
        bool m_blnScanInnerBags;
        /// <summary>
        /// The current carton; null means the next scan or search picks or creates one.
        /// </summary>
        ProductBarcodeEntity m_pbeBarcode;
        bool m_blnCanReAssemble;
        bool m_blnCanConvertPacket;
        bool m_blnCanReCalculate;

        /// <summary>
        /// The busy flag is set before the await, so a second scan arriving while this one is
        /// processed is dropped rather than queued.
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
                    // Restores the flag from m_blnViewHidden rather than to false, so if the page
                    // disappeared mid-scan the scanner stays blocked until ViewIsAppearing clears
                    // it.
                    m_blnScannerBusy = m_blnViewHidden;
                }
            }
        }

        string m_strStatus = string.Empty;
        public string Status
        {
            get
            {
                return m_strStatus;
            }
            set
            {
                m_strStatus = value;
                base.RaisePropertyChanged("Status");
            }
        }

        public bool ScanInnerBags
        {
            get
            {
                return m_blnScanInnerBags;
            }
            set
            {
                m_blnScanInnerBags = value;
                // Recalculation is offered only when no uncommitted inner scans exist, so
                // CanReCalculate is always set to the opposite of this flag.
                if (m_blnScanInnerBags)
                    CanReCalculate = false;
                else
                    CanReCalculate = true;
                base.RaisePropertyChanged("ScanInnerBags");
            }
        }

        public ProductBarcodeEntity Barcode
        {
            get
            {
                return m_pbeBarcode;
            }
            set
            {
                m_pbeBarcode = value;
                // Any carton being present enables re-assembly; clearing Barcode to null disables
                // it and, through its getter, CanConvertPacket.
                CanReAssemble = m_pbeBarcode != null;
                base.RaisePropertyChanged("Barcode");
            }
        }

        public bool CanReAssemble
        {
            get
            {
                return m_blnCanReAssemble;
            }
            set
            {
                m_blnCanReAssemble = value;
                base.RaisePropertyChanged("CanReAssemble");
            }
        }

        public bool CanConvertPacket
        {
            get
            {
                // Conversion needs both a current carton and the stored flag, so setting the flag
                // alone does not enable it while Barcode is null.
                return CanReAssemble && m_blnCanConvertPacket;
            }
            set
            {
                m_blnCanConvertPacket = value;
                base.RaisePropertyChanged("CanConvertPacket");
            }
        }

        public bool AllowPackets
        {
            get
            {
                // Read on every scan by ProcessBarcode to choose between the packet path and the
                // plain barcode path.
                return AppSettings.Instance.PacketLogicActive && AppSettings.Instance.PacketLogicAllowed;
            }
        }

        public bool CanReCalculate
        {
            get
            {
                return m_blnCanReCalculate;
            }
            set
            {
                m_blnCanReCalculate = value;
                base.RaisePropertyChanged("CanReCalculate");
            }
        }

        public CartonReAssemblyPageModel()
        {
            SearchCommand = new Command<string>(Search);

            ReAssembleCommand = new Command(ReAssemble);

            PrintCommand = new Command(Print);

            NewCartonCommand = new Command(NewCarton);

            ReCalculateCartonCommand = new Command(ReCalculateCarton);
        }

        public Command SearchCommand
        {
            get;
        }

        async void Search(string strText)
        {
            await ScreenLoading("Loading...");
            try
            {
                if (string.IsNullOrWhiteSpace(strText))
                    throw new AlertException("Search Text is empty!");

                // A serial number can match several transactions; a single match is taken directly
                // and none is an alert.
                List<ProductBarcodeEntity> lstBarcodes = await ProductBarcodeEntity.FindTransactionBySerial(strText);
                if (lstBarcodes.Count > 1)
                {
                    List<string> lstSeriels = new List<string>();
                    foreach(ProductBarcodeEntity pbeEntity in lstBarcodes)
                    {
                        // Each option text is built as serial, then product code and production
                        // date when present, each followed by " | ", e.g. "12345 | ABC | ".
                        string strItem = pbeEntity.ProductSerialNo + " | ";
                        if(pbeEntity.ProductCode != null)
                            strItem += pbeEntity.ProductCode + " | ";
                        if(pbeEntity.ProductionDate != null)
                            strItem += string.Format("{0} | ", pbeEntity.ProductionDate.Value);
                        lstSeriels.Add(strItem);
                    }

                    string strResult = await CoreMethods.DisplayActionSheet("Duplicate Serial No's Found!", "Cancel", null, lstSeriels.ToArray());
                    if(strResult != "Cancel")
                    {
                        // The chosen text is mapped back to its entity by position in the same
                        // list; if two entries render identically, IndexOf returns the first, and
                        // text not in the list leaves Barcode unchanged.
                        int intIndex = lstSeriels.IndexOf(strResult);
                        if (intIndex < 0)
                            return;
                        Barcode = lstBarcodes[intIndex];
                    }
                }
                else if (lstBarcodes.Count == 1)
                {
                    Barcode = lstBarcodes[0];
                }
                else
                {
                    throw new AlertException("Serial No (" + strText + ") could not be found!");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Error has occured, please check the logs!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command ReAssembleCommand
        {
            get;
        }

        async void ReAssemble()
        {
            await ScreenLoading("Loading...");
            try
            {
                // The carton is committed before printing, so the printed carton reflects the
                // merged inner scans.
                await ReAssembleCarton();

                if (CanPrint)
                    await Barcode.PrintCarton();

                await SuccessAlert("Carton Re-Assembly", "Carton (" + Barcode.ProductSerialNo + ") has been re-assembled.");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Scanning has failed, please check the logs!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        async Task ReAssembleCarton()
        {
            // The log compares the Original fields with the current values, so it records only the
            // change since the last commit.
            await Barcode.AssembleCarton();
            await DBSQLLog.InsertPCSLogAsync("Transaction Update", "PCS Mobile Carton Re-Assembly: " + Barcode.ProductSerialNo + " " +
                string.Format("FIELD: fldTransactionPieces FROM: {0} TO: {1} ", Barcode.OriginalQty, Barcode.ProductQty) +
                string.Format("FIELD: fldTransactionNetWeight FROM: {0} TO: {1} ", Barcode.OriginalWeight, Barcode.ProductWeight)
            );
            // Copying the current values into the Original fields makes them the baseline for the
            // next log entry.
            Barcode.OriginalQty = Barcode.ProductQty;
            Barcode.OriginalWeight = Barcode.ProductWeight;
            // Clearing ScanInnerBags also turns CanReCalculate back on through its setter.
            ScanInnerBags = false;
            Status = "";
        }

        public Command PrintCommand
        {
            get;
        }

        async void Print()
        {
            await ScreenLoading("Loading...");
            try
            {
                // Pending inner scans are committed first, so the re-assembly is saved even when
                // the printer checks below then fail.
                if (ScanInnerBags)
                    await ReAssembleCarton();

                if (!AppSettings.Instance.MobilePrintingAvailable)
                    throw new AlertException("Mobile printing not available. Please contact Valtatia!");
                if (!AppSettings.Instance.MobilePrinterAvailable)
                    throw new AlertException("Mobile Printer not selected or available!");

                await Barcode.PrintCarton();
                await SuccessAlert("Carton Re-Assembly", "Carton (" + Barcode.ProductSerialNo + ") has been printed.");
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Printing has failed, please check the logs!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command NewCartonCommand
        {
            get;
        }

        async void NewCarton()
        {
            await ScreenLoading("Loading...");
            try
            {
                // The prompt only appears when inner scans are uncommitted; answering No discards
                // them because Barcode is cleared below.
                if (ScanInnerBags)
                {
                    if (await YesNoMessage("Carton Re-Assembly", "Do you wish to re-assemble (" + Barcode.ProductSerialNo + "), before a new carton?"))
                    {
                        await ReAssembleCarton();
                        if (CanPrint)
                            await Barcode.PrintCarton();
                    }
                }

                Barcode = null;
                // ScanInnerBags = false sets CanReCalculate to true through its setter, so the
                // next line must set it back to false, as no carton remains.
                ScanInnerBags = false;
                CanReCalculate = false;
                Status = "";
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured, please check the logs!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        public Command ReCalculateCartonCommand
        {
            get;
        }

        async void ReCalculateCarton()
        {
            await ScreenLoading("Loading...");
            try
            {
                // With no current carton the command does nothing and shows no alert.
                if(Barcode != null)
                {
                    await ReCalculate();
                    await SuccessAlert("Carton Re-Calculation", "Carton (" + Barcode.ProductSerialNo + ") has been re-calculated.");
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Scanning has failed, please check the logs!", true);
            }
            finally
            {
                ScreenFinished();
            }
        }

        async Task ReCalculate()
        {
            // Quantity and weight are recalculated before the carton, and the log and baseline use
            // the values left after both calls.
            await Barcode.ReCalculateQtyWgt();
            await Barcode.ReCalculateCarton();
            await DBSQLLog.InsertPCSLogAsync("Transaction Update", "PCS Mobile Carton Re-Calculate: " + Barcode.ProductSerialNo + " " +
                string.Format("FIELD: fldTransactionPieces FROM: {0} TO: {1} ", Barcode.OriginalQty, Barcode.ProductQty) +
                string.Format("FIELD: fldTransactionNetWeight FROM: {0} TO: {1} ", Barcode.OriginalWeight, Barcode.ProductWeight)
            );
            Barcode.OriginalQty = Barcode.ProductQty;
            Barcode.OriginalWeight = Barcode.ProductWeight;
        }

        async Task ProcessBarcode(string strBarcode, string strSymbolName)
        {
            await ScreenLoading("Loading...");
            try
            {
                if (AllowPackets)
                    await ReAssemblePackets(strBarcode, strSymbolName);
                else
                    await ReAssembleBarcodes(strBarcode, strSymbolName);
            }
            catch(ProductNotFoundException ex)
            {
                await ProductNotFound(ex, strBarcode, strSymbolName, "");
                return;
            }            
            catch (Exception ex)
            {
                await ManageExceptions(ex, "Scanning has failed, please check the logs!", true);
                return;
            }
            finally
            {
                ScreenFinished();
            }
        }

        async Task AddPacket(ProductBarcodeEntity pbeBarcode)
        {
            // The first inner scan resets the current carton before any bag is merged; later scans
            // skip this because ScanInnerBags is then true.
            if(!ScanInnerBags)
            {
                Barcode.ResetCarton();
                ScanInnerBags = true;
            }

            // A bag without a packet record is converted and reloaded; a full carton is only
            // converted when CanConvertPacket allows it, so its contents become an inner packet.
            if(pbeBarcode.IsCarton == false)
            {
                if(pbeBarcode.HasPacket == false)
                {
                    await pbeBarcode.ConvertToPacket();
                    await pbeBarcode.FindTransaction();
                }
            }
            else if(CanConvertPacket)
            {
                await pbeBarcode.ConvertToPacket();
                await pbeBarcode.FindTransaction();
            }

            if(pbeBarcode.Packet != null)
            {
                // Rejects a packet already in this carton; a packet assigned to another carton
                // (CartonID above -1) is moved only after the user agrees.
                if (Barcode.Packets.Exists(p => p.PaketID == pbeBarcode.Packet.PaketID))
                    throw new AlertException(String.Format("Bag ({0}) has already been scanned to Carton ({1})!", pbeBarcode.Packet.PaketID, Barcode.SerialNo));
                else if (pbeBarcode.Packet.CartonID > -1 && pbeBarcode.Packet.CartonID != Barcode.SerialNo)
                {
                    if (!await Alert("Alert", String.Format("Bag ({0}) is already assigned to ({1}), Do you wish to shift to this carton ({2})?",
                        pbeBarcode.Packet.PaketID, pbeBarcode.Packet.CartonID, Barcode.SerialNo), "Yes", "No"))
                        return;
                }
                Barcode.Packets.Add(pbeBarcode.Packet);
            }

            Barcode.ReAssembleCarton(pbeBarcode);
            EmitSuccess();
        }

        void AddBarcode(ProductBarcodeEntity pbeBarcode)
        {
            if (!ScanInnerBags)
            {
                Barcode.ResetCarton();
                ScanInnerBags = true;
            }
            Barcode.ReAssembleCarton(pbeBarcode);
            EmitSuccess();
        }

        async Task ReAssemblePackets(string strBarcode, string strSymbolName)
        {
            // The scan is parsed first and a null result means it could not be read as a product
            // barcode.
            ProductBarcodeEntity pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);

            if (pbeBarcode == null)
                throw new AlertException("Barcode is invalid!");

            // A sold serial must be brought back into stock before it can take part; declining
            // stops the scan with nothing changed.
            if(pbeBarcode.HasSerialNo)
            {
                await pbeBarcode.FindTransaction();
                if (pbeBarcode.TransactionSold)
                {
                    if(!await YesNoMessage("Carton Re-Assembly", (pbeBarcode.IsCarton ? "Carton" : "Bag") + " (" + pbeBarcode.ProductSerialNo + ") is Sold. Do you wish to continue? This will bring the " + (pbeBarcode.IsCarton ? "Carton" : "Bag") + " back into stock."))
                    {
                        return;
                    }

                    await pbeBarcode.UnsellCartonOrPacket();
                }
            }
            
            // With no current carton the scan decides what the carton is: a bag or a barcode with
            // no serial starts a new carton for that product and becomes its first inner packet,
            // while a carton scan becomes the current carton itself.
            if (Barcode == null)
            {
                if(!pbeBarcode.HasSerialNo)
                {
                    Barcode = await ProductBarcodeEntity.NewCarton(pbeBarcode.ProductCode, pbeBarcode.ProductEANBarcode);

                    Status = "Scan Inner Bags...";
                    // ScanInnerBags is set before AddPacket, so AddPacket skips ResetCarton on the
                    // newly created carton.
                    ScanInnerBags = true;

                    await AddPacket(pbeBarcode);
                }
                else if(!pbeBarcode.IsCarton)
                {
                    Barcode = await ProductBarcodeEntity.NewCarton(pbeBarcode.ProductCode, pbeBarcode.ProductEANBarcode);

                    Status = "Scan Inner Bags...";
                    ScanInnerBags = true;

                    await AddPacket(pbeBarcode);
                }
                else
                {
                    Barcode = pbeBarcode;
                    Status = "Scan Inner Bags...";
                    EmitSuccess();
                }
                // Set after the branches because ScanInnerBags = true above has just cleared it
                // through the setter.
                CanReCalculate = true;
            }
            else if (pbeBarcode.SerialNo != Barcode.SerialNo)
            {
                if(pbeBarcode.IsCarton)
                {
                    if(CanConvertPacket)
                    {
                        // Check Product, and add packets from the carton as inners
                        if (pbeBarcode.ProductCode != Barcode.ProductCode)
                        {
                            throw new AlertException("Bag scanned is a different Product (" + pbeBarcode.ProductCode + ")!");
                        }
                        else
                        {
                            await AddPacket(pbeBarcode);
                        }
                    }
                    else if (ScanInnerBags)
                    {
                        // Switching cartons with uncommitted inner scans asks first; if the user
                        // declines, the new carton scan is dropped and the current work stays.
                        if(await YesNoMessage("Carton Re-Assembly", "You have scanned a new Carton: " + pbeBarcode.ProductSerialNo + ". Do you wish to re-assemble before changing cartons?"))
                        {
                            await ReAssembleCarton();
                            if (CanPrint)
                                await Barcode.PrintCarton();
                            Barcode = null;
                            // With Barcode cleared, processing the same scan again takes the
                            // no-carton branch, so the scanned carton becomes the current one.
                            await ProcessBarcode(strBarcode, strSymbolName);
                        }
                    }
                    else
                    {
                        Barcode = null;
                        await ProcessBarcode(strBarcode, strSymbolName);
                    }
                }
                else
                {
                    // A bag must match the current carton's product code before it is added.
                    if (pbeBarcode.ProductCode != Barcode.ProductCode)
                    {
                        throw new AlertException("Bag scanned is a different Product (" + pbeBarcode.ProductCode + ")!");
                    }

                    await AddPacket(pbeBarcode);
                }
            }
        }

        async Task ReAssembleBarcodes(string strBarcode, string strSymbolName)
        {
            ProductBarcodeEntity pbeBarcode = BarcodeHelper.ParseBarcode(strBarcode, strSymbolName, true);

            if (pbeBarcode == null)
                throw new AlertException("Barcode is invalid!");

            // Unlike the packet path, the sold check runs only when no carton is current, and any
            // serial-numbered scan, bag or carton, becomes the current carton as is.
            if (Barcode == null)
            {
                if (pbeBarcode.HasSerialNo)
                {
                    await pbeBarcode.FindTransaction();
                    if (pbeBarcode.TransactionSold)
                    {
                        if (!await YesNoMessage("Carton Re-Assembly", (pbeBarcode.IsCarton ? "Carton" : "Bag") + " (" + pbeBarcode.ProductSerialNo + ") is Sold. Do you wish to continue? This will bring the " + (pbeBarcode.IsCarton ? "Carton" : "Bag") + " back into stock."))
                            return;
                        await pbeBarcode.UnsellCartonOrPacket();
                        // The transaction is looked up again after unselling so the entity taken
                        // as the carton reflects the unsold state.
                        await pbeBarcode.FindTransaction();
                    }  
                    Barcode = pbeBarcode;
                    EmitSuccess();
                }
                else
                {
                    Barcode = await ProductBarcodeEntity.NewCarton(pbeBarcode.ProductCode, pbeBarcode.ProductEANBarcode);
                    EmitSuccess();
                }
                Status = "Scan Inner Bags...";
            }
            else
            {
                // Check Product
                if (pbeBarcode.ProductCode != Barcode.ProductCode)
                {
                    throw new AlertException("Bag scanned is a different Product (" + pbeBarcode.ProductCode + ")!");
                }
                // Plain barcodes are merged without packet tracking, so the same bag can be merged
                // more than once.
                AddBarcode(pbeBarcode);
            }
        }

        protected override void ViewIsAppearing(object sender, EventArgs e)
        {
            m_blnViewHidden = false;
            // Re-enables scanning when the page is shown, including after a scan finished while it
            // was hidden.
            m_blnScannerBusy = false;
        }
        protected override void ViewIsDisappearing(object sender, EventArgs e)
        {
            m_blnViewHidden = true;
            // Marks the scanner busy so scans arriving while the page is hidden are ignored by
            // BarcodeScanned.
            m_blnScannerBusy = true;
        }
    }
}
