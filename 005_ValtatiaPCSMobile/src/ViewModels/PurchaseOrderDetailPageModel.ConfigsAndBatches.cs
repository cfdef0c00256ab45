/*
 * Handles the receiving checks, configuration loading, batch choice and label printing for a
 * purchase order detail page. CheckOrderDetailAsync and CheckExpiryDateAsync ask the user whether
 * to continue when a scan would go past the ordered quantity or weight tolerance, or when the
 * scanned expiry date is earlier than the one selected. Both return true when no prompt is needed.
 * SetConfigsAsync fills the fields these methods read: PurchaseOrderTolerance, ExpiryDateCheck,
 * m_blnMoveToTopOfList, m_blnPurchasOrderBatchAutoAssign and others. CheckNewBatch resolves
 * SelectedBatch and the in/out batch IDs by trying, in order, the auto-assigned batch, the cached
 * BatchList, a server lookup by number, and finally inserting a new batch. SetAsChanged later
 * clears any auto-assigned batch so the next product gets its own resolution.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Exceptions;
using System.Data;
using Xamarin.Forms;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Databases.SQLServer.WebService;
using Valtatia.PCS.Mobile.Interfaces;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class PurchaseOrderDetailPageModel : BasePageModel, IBarcodeListener
    {
        #region Methods

        /// <summary>
        /// Checks if the tolerange is exceeded and asks if the user wants to add more products
        /// </summary>
        /// <param name="objOrderdetail">The current order detail</param>
        /// <param name="decProductQty">The qty scanned</param>
        /// <param name="decProductWeight">The weight scanned</param>
        private async Task<bool> CheckOrderDetailAsync(OrderDetail objOrderdetail, decimal decProductQty, decimal decProductWeight)
        {
            // Any exception is shown through Error, and the method then falls through to return
            // true, so a failed check lets the scan go ahead.
            try
            {

                // When m_blnIsNoPO is true, none of the checks run and the method returns true.
                if (!m_blnIsNoPO)
                {
                    // The item type is normalised first, so "Kilo", "kg" or a mapped abbreviation
                    // all land here. CTN and PCS both take the quantity branch below.
                    if (ReturnItemType(objOrderdetail.OrderDetailItemType) == "KG")
                    {
                        // OrderDetailPromptedExceed limits the prompt to once per order detail.
                        // After it is set, later scans on the same line pass without asking,
                        // whichever answer was given.
                        if (objOrderdetail.OrderDetailPromptedExceed == false)
                        {
                            // A tolerance of zero or below turns off the weight check completely,
                            // so such a KG line is never prompted, unlike the quantity branch,
                            // which has no tolerance switch.
                            if (PurchaseOrderTolerance > 0)
                            {
                                decimal dclOrderWeightTotalReceived = objOrderdetail.OrderDetailQtyWeightReceived + decProductWeight;
                                // Example: ordered 100 kg with a 10 percent tolerance gives 100 +
                                // 100 * (10 / 100) = 110. With 105 kg already received, a 6 kg
                                // scan makes 111, which is over 110, so the prompt is shown.
                                // Decimal division keeps the fractional percentage.
                                decimal dclOrderWeightTotalTolerance = (objOrderdetail.OrderDetailQty + objOrderdetail.OrderDetailQty * (PurchaseOrderTolerance / 100));
                                if (dclOrderWeightTotalReceived > dclOrderWeightTotalTolerance)
                                {
                                    // The flag is set before asking, so answering No still marks
                                    // the line as prompted.
                                    objOrderdetail.OrderDetailPromptedExceed = true;
                                    // The answer to the Yes/No alert becomes the method's result.
                                    return await Alert("Alert", "The Products (" + objOrderdetail.ProductCode + ") weight exceeds the current weight tolerance, Do you wish to add? ", "Yes", "No");
                                }
                            }
                        }
                    }
                    else
                    {
                        if (objOrderdetail.OrderDetailPromptedExceed == false)
                        {
                            // The comparison is strict and has no tolerance. With 10 ordered and 9
                            // received, a scan of 1 gives 10, which is not more than 10, so there
                            // is no prompt. A scan of 2 gives 11, which prompts.
                            if ((objOrderdetail.OrderDetailQtyReceived + decProductQty) > objOrderdetail.OrderDetailQty)
                            {
                                objOrderdetail.OrderDetailPromptedExceed = true;
                                return await Alert("Alert", "You have received more than you have ordered, Do you wish to continue?", "Yes", "No");
                            }
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                await Error("Error", "Checking Order Detail Error: " + ex.Message);
            }

            // Reached when no prompt was needed or when an exception was handled above.
            return true;
        }

        /// <summary>
        ///* Returns the correct full string of an abbreviated term 
        ///** KG
        ///** CTN
        ///*** else PCS
        /// </summary>
        /// <param name="strItemType">The item type</param>
        /// <returns></returns>
        private string ReturnItemType(string strItemType)
        {
            // strItemType must not be null, because ToUpper is called on it straight away. Every
            // later comparison is therefore case-insensitive.
            string strType = strItemType.ToUpper();
            // The input can match either the full or the abbreviated string of an entry in
            // m_lstAbbreviatedTypes. The first matching entry wins.
            xAbbreviatedType objType = m_lstAbbreviatedTypes.FirstOrDefault(c => c.FullString.ToUpper() == strType || c.AbbreviatedString.ToUpper() == strType);
            // The entry replaces the input only when its AbbreviatedType is not blank. Otherwise
            // the uppercased input itself goes to the switch.
            if ((objType != null) && (!String.IsNullOrWhiteSpace(objType.AbbreviatedType)))
            {
                strType = objType.AbbreviatedType;
            }
            // Example: "Kilo" becomes "KILO" and then "KG", and "Cartons" becomes "CTN". Any value
            // not listed here after the lookup is reported as "PCS".
            switch (strType.ToUpper())
            {
                case ("KG"):
                case ("KILO"):
                    return "KG";
                case ("CARTON"):
                case ("CTN"):
                case ("CARTONS"):
                case ("CTNS"):
                    return "CTN";
                default:
                    return "PCS";
            }
        }

        /// <summary>
        /// Checks the expiry dates
        /// </summary>
        private async Task<bool> CheckExpiryDateAsync()
        {
            try
            {
                // ExpiryDateCheck comes from the EnableExpiryDateCheck config, which defaults to
                // False when created, so this check is off unless configured.
                if (ExpiryDateCheck)
                {
                    // Only a strictly earlier scanned date prompts. Equal values pass, and the
                    // comparison includes the time of day.
                    if (ExpiryDate < ExpDate)
                    {
                        return await Alert("Alert", "The scanned expiry date (" + ExpiryDate.ToString("dd/MM/yyyy") + ") is less than the expiry date selected (" + ExpDate.ToString("dd/MM/yyyy") + "), Do you wish to continue?", "Yes", "No");
                    }
                }
            }
            catch (Exception ex)
            {
                // After the exception is handled, the method returns true, so the scan continues.
                await ManageExceptions(ex, "An error has occured checking expiry date!");
            }
            return true;
        }

        /// <summary>
        /// Checks the expiry dates before submiting the purchase order detail
        /// </summary>
        private void CheckExpProdDate()
        {
            // Unlike the checks above, this raises instead of prompting. An ExpDate equal to
            // ProdDate passes, and the caller receives the PurchaseOrderException with its
            // question text.
            if (ExpDate < ProdDate)
            {
                throw new PurchaseOrderException("Please Select an Expiry Date! Do you wish to select an expiry date?");
            }
        }

        /// <summary>
        /// Retrieves all configuration from SQLite and sets it to a variable
        /// </summary>
        private async Task SetConfigsAsync()
        {
            // Keys are loaded one after another. An exception at any key stops loading, so every
            // later field keeps its previous value, and the exception goes to ManageExceptions.
            try
            {
                // Each key follows one pattern: read it through App.Database.GetConfig, and if it
                // is missing, build a default and insert it through DBSQLConfig on
                // MyDeclaration.SQLConnectionString. The default is used for this session whether
                // or not the insert succeeds.
                Config objConfig = App.Database.GetConfig("ReceiveTolerancePercentage");

                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "ReceiveTolerancePercentage",
                        ConfigValue = "10",
                        ConfigDescription = "ReceiveTolerancePercentage - The tolerance percentage for the recieved purchase order weight."
                    };

                    // For the first three keys, a failed insert (result below 1) only shows an
                    // error and loading continues. From PalletUseByCartonExp on, a failed insert
                    // throws AlertException and ends loading.
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!");
                    }
                }
                // Convert.ToDecimal parses with the current culture. A non-numeric value throws,
                // which is caught below and leaves every later setting unloaded.
                PurchaseOrderTolerance = Convert.ToDecimal(objConfig.ConfigValue);
                objConfig = App.Database.GetConfig("DefaultPalletMixProductCode");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "DefaultPalletMixProductCode",
                        ConfigValue = "PALLET-MIX",
                        ConfigDescription = "Pallet Build - Default pallet mix description"
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!");
                    }
                }
                // DefaultPalletMix is taken as the raw string, with no conversion.
                DefaultPalletMix = objConfig.ConfigValue;

                objConfig = App.Database.GetConfig("EnableExpiryDateCheck");

                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "EnableExpiryDateCheck",
                        ConfigValue = "False",
                        ConfigDescription = "EnableExpiryDateCheck - Checks if the scanned expiry date is lower then the expiry date selected."
                    };

                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!");
                    }
                }
                // This flag gates the prompt in CheckExpiryDateAsync.
                ExpiryDateCheck = Helpers.Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("ReceiveExpDateOffset");

                if (objConfig == null)
                {
                    // A missing ReceiveExpDateOffset falls back to -1 and, unlike most keys, is
                    // not written back.
                    ReceiveExpDateOffset = -1;
                }
                else
                {
                    ReceiveExpDateOffset = Helpers.Converters.ConvertToInteger(objConfig.ConfigValue);
                }

                // Get the use by date from carton expiry date or transaction date.
                objConfig = App.Database.GetConfig("PalletUseByCartonExp");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "PalletUseByCartonExp",
                        ConfigValue = "TRUE",
                        ConfigDescription = "Pallet Build - Pallet Used by set via the transaction date or expiry date"
                    };
                    // From this key on, a failed insert aborts the rest of the load instead of
                    // only warning.
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                // The string is converted by Converters.ConvertToBoolean, as are the other flags
                // below. The stored defaults are "TRUE" or "FALSE" text.
                PalletUseByCartonExp = Converters.ConvertToBoolean(objConfig.ConfigValue);

                // Get if the pallet is printed on complete.
                objConfig = App.Database.GetConfig("GoodsReceivedPrintPalletOnComplete");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedPrintPalletOnComplete",
                        ConfigValue = "TRUE",
                        ConfigDescription = "Goods Received - If True the pallet is printed upon completion."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                GoodsReceivedPrintPalletOnComplete = Converters.ConvertToBoolean(objConfig.ConfigValue);

                // Get if prompt location is on
                objConfig = App.Database.GetConfig("GoodsReceivedPromptLocation");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedPromptLocation",
                        ConfigValue = "FALSE",
                        ConfigDescription = "Goods Received - If True prompts to enter location."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                IsPromptLocation = Converters.ConvertToBoolean(objConfig.ConfigValue);

                // Get the default location of the product
                objConfig = App.Database.GetConfig("DefaultTransactionLocation");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "DefaultTransactionLocation",
                        ConfigValue = "Stock",
                        ConfigDescription = "DefaultTransactionLocation - default location for transactions."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                // The default location is stored as text, with no conversion.
                m_strDefaultLocation = objConfig.ConfigValue;

                // Get the product category location
                objConfig = App.Database.GetConfig("GoodsReceivedLocationFromCategory");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedLocationFromCategory",
                        ConfigValue = "FALSE",
                        ConfigDescription = "Set stock location from Product category if Stock is selected."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                // Read together with m_strDefaultLocation when the stock location is chosen from
                // the product category.
                m_blnGoodsReceivedLocationFromCategory = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("KillNoStartValue");

                if (objConfig != null)
                {
                    m_lngKillStartvalue = Helpers.Converters.ConvertToLong(objConfig.ConfigValue);
                }
                else
                {
                    // As with ReceiveExpDateOffset, a missing KillNoStartValue gives -1 and is not
                    // inserted.
                    m_lngKillStartvalue = -1;
                }
                // Get if the prompt to print on scan is on
                objConfig = App.Database.GetConfig("GoodsReceivedPrintOnScan");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedPrintOnScan",
                        ConfigValue = "FALSE",
                        ConfigDescription = "PCS Mobile - Print carton label on receiving carton."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                IsPrintOnScan = Converters.ConvertToBoolean(objConfig.ConfigValue);

                // Get if the prompt to print on manual is on
                objConfig = App.Database.GetConfig("GoodsReceivedPrintOnManual");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedPrintOnManual",
                        ConfigValue = "FALSE",
                        ConfigDescription = "PCS Mobile - Print carton label on manually receiving carton."
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                PrintOnManual = Converters.ConvertToBoolean(objConfig.ConfigValue);

                // Get if the divide weight is on
                objConfig = App.Database.GetConfig("GoodsReceivedDivideWeightOnManual");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedDivideWeightOnManual",
                        ConfigValue = "TRUE",
                        ConfigDescription = "PCS Mobile - divide weight on manual entry across the qty. (DEFAULT TRUE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                // When true, a manual weight entry is spread across the quantity. This is the only
                // default here described as TRUE for manual entry.
                m_blnIsDivideWeightOnManual = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("GoodsReceivedMoveToTopOfList");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedMoveToTopOfList",
                        ConfigValue = "FALSE",
                        ConfigDescription = "PCS Mobile - move order detail item to list top. (DEFAULT FALSE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                // SetAsChanged reads this flag to decide whether to call MoveToTop.
                m_blnMoveToTopOfList = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("GoodsReceivedCacheScans");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedCacheScans",
                        ConfigValue = "FALSE",
                        ConfigDescription = "PCS Mobile - cache each scan before uploading at complete. (DEFAULT FALSE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                // This and the next two keys control scan caching. Their values are kept
                // separately from m_blnCompleteOrder and m_blnOrderInactive below.
                m_blnCacheScans = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("GoodsReceivedCacheScansCompleteOrder");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedCacheScansCompleteOrder",
                        ConfigValue = "TRUE",
                        ConfigDescription = "PCS Mobile - cache scan set order complete state. (DEFAULT TRUE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                m_blnCacheScansCompleteOrder = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("GoodsReceivedCacheScansOrderInactive");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedCacheScansOrderInactive",
                        ConfigValue = "TRUE",
                        ConfigDescription = "PCS Mobile - cache scan set order inactive state. (DEFAULT TRUE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                m_blnCacheScansOrderInactive = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("GoodsReceivedSetOrderComplete");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedSetOrderComplete",
                        ConfigValue = "TRUE",
                        ConfigDescription = "PCS Mobile - Set order complete. (DEFAULT TRUE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                m_blnCompleteOrder = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("GoodsReceivedSetOrderInactive");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedSetOrderInactive",
                        ConfigValue = "TRUE",
                        ConfigDescription = "PCS Mobile - Set order inactive state. (DEFAULT TRUE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                m_blnOrderInactive = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("GoodsReceivedFastBarcodeAssociation");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "GoodsReceivedFastBarcodeAssociation",
                        ConfigValue = "FALSE",
                        ConfigDescription = "PCS Mobile - Search or select product to associate. (DEFAULT FALSE)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                m_blnFastBarcodeAssociation = Converters.ConvertToBoolean(objConfig.ConfigValue);

                objConfig = App.Database.GetConfig("PurchasOrderBatchAutoAssign");

                // No default is inserted for this key. When it is missing,
                // m_blnPurchasOrderBatchAutoAssign keeps whatever value it already had.
                // CheckNewBatch and SetAsChanged both read it.
                if (objConfig != null)
                {
                    m_blnPurchasOrderBatchAutoAssign = Converters.ConvertToBoolean(objConfig.ConfigValue);
                }

                objConfig = App.Database.GetConfig("PCSMobileDefaultOrderUnitPrice");
                if (objConfig == null)
                {
                    objConfig = new Config()
                    {
                        ConfigKey = "PCSMobileDefaultOrderUnitPrice",
                        ConfigValue = "-1",
                        ConfigDescription = "PCSMobile - DefaultOrderUnitPrice. (DEFAULT -1)"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(MyDeclaration.SQLConnectionString, objConfig) < 1)
                    {
                        throw new AlertException("Config table was not updated!");
                    }
                }
                // The stored default of -1 is converted like any other value, so a missing key
                // yields a unit price of -1.
                m_decDefaultOrderDetailsUnitPrice = Converters.ConvertToDecimal(objConfig.ConfigValue);

                objConfig = null;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured retrieving configuration data!");
            }
        }

        /// <summary>
        /// Sets the initial batch that goes with the purchase order detail
        /// </summary>
        private async void SetInitialBatch()
        {
            // As an async void method, its caller cannot await it or see its exceptions, so every
            // failure is handled here.
            try
            {
                // BatchNo "0" converts to batch number 0, which is the batch looked up and, if
                // missing, created below.
                BatchDate = DateTime.Now;
                BatchNo = "0";
                long lngBatchNo = Helpers.Converters.ConvertToLong(BatchNo);

                // This uses a synchronous server lookup on its own connection string, unlike
                // CheckNewBatch, which uses a shared open connection.
                SelectedBatch = DBSQLBatch.GetBatchByNo(MyDeclaration.SQLConnectionString, lngBatchNo);

                // When batch 0 does not exist, a placeholder with "N/A" text and a zero count is
                // created and inserted.
                if (SelectedBatch == null)
                {
                    SelectedBatch = new Batch();
                    SelectedBatch.BatchNo = lngBatchNo;
                    SelectedBatch.BatchDate = DateTime.Now;
                    SelectedBatch.BatchComment = "N/A";
                    SelectedBatch.BatchCount = 0;
                    SelectedBatch.BatchDescription = "N/A";

                    // An ID of -1 means the insert failed. The AlertException is then handled
                    // below, and SelectedBatch stays the new, unsaved Batch without an ID.
                    long lngBatchID = DBSQLBatch.InsertBatch(MyDeclaration.SQLConnectionString, SelectedBatch);
                    if (lngBatchID == -1)
                    {
                        throw new AlertException("Batch was not inserted!");
                    }
                    SelectedBatch.BatchID = lngBatchID;
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured generating an initial batch!");
            }
        }

        /// <summary>
        /// Checks if a new batch is entered by the user.
        /// </summary>
        private async Task CheckNewBatch(string strProductCode = null)
        {
            // Opens one connection for the overload below and closes it in finally, so it is
            // closed even if that overload throws. SqlConnection here is the WebService type from
            // the imported namespace.
            using (SqlConnection scConnection = new SqlConnection(MyDeclaration.SQLConnectionString))
            {
                await scConnection.OpenAsync();

                try
                {
                    await CheckNewBatch(scConnection, strProductCode);
                }
                finally
                {
                    scConnection.Close();
                }
            }
        }
        /// <summary>
        /// Takes an already open connection, so a caller can reuse one connection for the lookup
        /// and a possible insert. strProductCode is needed only for auto-assignment.
        /// </summary>
        private async Task CheckNewBatch(Databases.SQLServer.WebService.SqlConnection scConnection, string strProductCode = null)
        {
            try
            {
                // A result of -1 from ConvertToLong is treated as an invalid entry, which also
                // rejects a typed "-1".
                if (Helpers.Converters.ConvertToLong(BatchNo) == -1)
                {
                    throw new AlertException("The Batch Number entered is invalid, Please enter a valid Batch Number!");
                }

                Batch tempBatch;
                // Checks if the batch automation is on. If its on it checks what batch is todays and sets it as the correct batch for the product selected.
                if ((m_blnPurchasOrderBatchAutoAssign) && (strProductCode != null))
                {
                    // AutoAssignBatch also stores its result in m_bAutoAssignBatch, which the
                    // out-ID rule below reads.
                    tempBatch = await AutoAssignBatch(scConnection, strProductCode);

                    if (tempBatch == null)
                    {
                        //probably towards the end of the day - use the default one loaded in
                        tempBatch = BatchList.Where(i => i.BatchNo == Helpers.Converters.ConvertToLong(BatchNo)).FirstOrDefault();
                    }
                }
                else
                {
                    // Without auto-assignment, or without a product code, the batch number is
                    // looked up only in the cached BatchList first.
                    tempBatch = BatchList.Where(i => i.BatchNo == Helpers.Converters.ConvertToLong(BatchNo)).FirstOrDefault();
                }
                // The batch is resolved in this order: auto-assigned or cached, then the server by
                // number, then a newly inserted batch.
                if (tempBatch == null)
                {
                    tempBatch = await DBSQLBatch.GetBatchByNoAsync(scConnection, Helpers.Converters.ConvertToLong(BatchNo));

                    if (tempBatch == null)
                    {
                        tempBatch = new Batch();
                        tempBatch.BatchNo = Helpers.Converters.ConvertToLong(BatchNo);
                        tempBatch.BatchDate = DateTime.Now;
                        tempBatch.BatchComment = "Received";
                        tempBatch.BatchCount = 0;
                        // The description joins the two strings with no separator. For example,
                        // batch "12" and order "4501" give "124501".
                        tempBatch.BatchDescription = BatchNo + PurchaseOrderNo;

                        long lngBatchID = await DBSQLBatch.InsertBatchAsync(scConnection, tempBatch);
                        // -1 marks a failed insert. The exception skips the ID assignments below,
                        // so lngBatchInID and lngBatchOutID keep their earlier values.
                        if (lngBatchID == -1)
                        {
                            throw new AlertException("Batch was not inserted!");
                        }
                        tempBatch.BatchID = lngBatchID;
                    }
                    SelectedBatch = tempBatch;
                }
                else
                {
                    SelectedBatch = tempBatch;
                }

                // Both IDs start as the resolved batch's ID, and the out ID may then be cleared.
                lngBatchInID = SelectedBatch.BatchID;
                lngBatchOutID = SelectedBatch.BatchID;

                // The out ID becomes 0 when not in NormalMode, or when an auto-assigned batch is
                // held. That includes one left from an earlier call, until ResetAutoAssignedBatch
                // clears it.
                if ((NormalMode == false) || (m_bAutoAssignBatch != null))
                {
                    lngBatchOutID = 0;
                }

                tempBatch = null;
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured checking for a new batch!");
            }
        }

        /// <summary>
        /// Checks if there is a batch with a matching date and the scanned product code to assign to the order
        /// </summary>
        /// <param name="scConnection">The database connection</param>
        /// <param name="strProductCode">The scanned products product code</param>
        private async Task<Batch> AutoAssignBatch(Databases.SQLServer.WebService.SqlConnection scConnection, string strProductCode)
        {
            // The time is captured once, so the cached search and the server search compare
            // against the same day.
            DateTime dtNow = DateTime.Now;
            // Cleared first, so a failed match leaves the field null and does not keep the
            // previous product's batch.
            m_bAutoAssignBatch = null;

            // A match needs the product code in the batch's ProductCodes and a BatchDate on
            // today's date. The first match in BatchList wins.
            m_bAutoAssignBatch = BatchList.Where(i => i.ProductCodes.Contains(strProductCode) && i.BatchDate.Date == dtNow.Date).FirstOrDefault();

            if (m_bAutoAssignBatch == null)
            {
                // Falls back to the server's batches for today. The same filter is applied again,
                // because the list can hold batches for other products.
                List<Batch> lstBatch = await DBSQLBatch.GetBatchByDateAsync(scConnection, dtNow);
                m_bAutoAssignBatch = lstBatch.Where(i => i.ProductCodes.Contains(strProductCode) && i.BatchDate.Date == dtNow.Date).FirstOrDefault();
            }

            // The result is both returned and kept in m_bAutoAssignBatch. Null means no batch
            // matched today.
            return m_bAutoAssignBatch;
        }

        /// <summary>
        /// Resets the auto assigned batch back to null and sets the batch number back to 0
        /// </summary>
        private void ResetAutoAssignedBatch()
        {
            // Acts only when a batch was auto-assigned, so a batch the user chose is left alone.
            if (m_bAutoAssignBatch != null)
            {
                BatchNo = "0";
                SelectedBatch = null;
                m_bAutoAssignBatch = null;
            }
        }

        /// <summary>
        /// when the list item is selected the row object is sent to determine the colour of the row and calculat total is called to determine in real time the qtys and weights
        /// </summary>
        /// <param name="objOrderDetail">a row object received from swipe or single tap</param>
        private void SetAsChanged(Databases.Models.OrderDetail objOrderDetail)
        {
            // A null row is allowed. Only the colouring and the move are skipped, and the totals
            // and batch reset still run.
            if (objOrderDetail != null)
            {
                objOrderDetail.RowColour = (System.Drawing.Color)Color.Green;

                if (m_blnMoveToTopOfList)
                {
                    // Runs only when GoodsReceivedMoveToTopOfList is configured true.
                    MoveToTop(objOrderDetail);
                }
            }

            CalculateTotal();

            // Resetting after each change means the next scanned product resolves its own batch
            // instead of reusing this one.
            if (m_blnPurchasOrderBatchAutoAssign)
            {
                ResetAutoAssignedBatch();
            }
        }

        /// <summary>
        /// move item to top of list
        /// </summary>
        /// <param name="objOrderDetail">the selected order detail</param>
        private void MoveToTop(OrderDetail objOrderDetail)
        {
            // Reorders a copy of the list, not the bound collection itself.
            List<OrderDetail> lstOrderDetails = OrderDetailList.ToList();
            // objOrderDetail must be in the list. If it is not, IndexOf gives -1 and RemoveAt
            // throws ArgumentOutOfRangeException.
            int iCurrentPos = lstOrderDetails.IndexOf(objOrderDetail);
            lstOrderDetails.RemoveAt(iCurrentPos);
            lstOrderDetails.Insert(0, objOrderDetail);
            // Assigns a new collection instead of moving the item within the existing one.
            OrderDetailList = new ObservableRangeCollection<OrderDetail>(lstOrderDetails);
        }

        /// <summary>
        /// Prints barcode label
        /// </summary>
        /// <param name="lngTransactionID">The transaction id of the transaction to print a label for.</param>
        private async void PrintLabel(long lngTransactionID)
        {
            // An async void method, so print failures are reported here and never reach the
            // caller.
            try
            {
                // Prints only when both mobile printing and a mobile printer are available.
                // Otherwise it returns silently, without an alert.
                if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                {
                    // Sends the transaction ID with the "CartonLabel" label and PrintQty copies. A
                    // result below 1 is treated as not printed.
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, lngTransactionID, "CartonLabel", PrintQty) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured printing a label!");
            }
        }
        /// <summary>
        /// Same as above, but the caller chooses the ID string and the label name.
        /// </summary>
        private async void PrintLabel(string strID, string strLabelName)
        {
            try
            {
                if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                {
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, strID, strLabelName, PrintQty) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured printing a label!");
            }
        }
        private async void PrintStockLabel(string strID, string strLabelName)
        {
            try
            {
                // Unlike the other print methods, this checks only MobilePrintingAvailable and
                // sends the job to the stock label printer ID.
                if (AppSettings.Instance.MobilePrintingAvailable)
                {
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileStockLabelPrinterID, strID, strLabelName, PrintQty) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured printing a label!");
            }
        }
        private async void PrintCustomerOrderLabel(string strIDs)
        {
            try
            {
                if (AppSettings.Instance.MobilePrintingAvailable && AppSettings.Instance.MobilePrinterAvailable)
                {
                    // strIDs is passed through unchanged with the "CustomerOrder" label name.
                    if (DBSQLMobileLabelPrinter.PrintLabel(MyDeclaration.SQLConnectionString, AppSettings.Instance.MobileLabelPrinterID, strIDs, "CustomerOrder", PrintQty) < 1)
                    {
                        throw new AlertException("Label was not printed!");
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured printing a label!");
            }
        }

        /// <summary>
        /// shows the location selector
        /// </summary>
        private void SelectLocation()
        {
            PopupShow(5);
        }
        #endregion
    }
}
