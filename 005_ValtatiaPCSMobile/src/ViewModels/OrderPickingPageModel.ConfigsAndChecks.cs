/*
 * Loads the order-picking page's settings and applies the rules that decide when an order line,
 * and then a whole order, counts as picked. SetConfigsAsync reads each setting from the local
 * App.Database, writes a default row through DBSQLConfig when one is missing, and stores the value
 * in fields. The check methods read those fields, so their results depend on SetConfigsAsync
 * having run first. CheckOrderPicked compares picked weight or quantity with the ordered amount,
 * marks the line complete in SQL and updates OrderDetailList, then calls CheckOrderComplete, which
 * deactivates a finished order and can queue an invoice print. ReturnItemType normalises unit
 * names for those checks, while EmailNoProduct and the note helpers build text for out-of-stock
 * emails and serial notes.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Valtatia.PCS.Mobile.Databases.Models;
using Valtatia.PCS.Mobile.Databases.SQLServer;
using Valtatia.PCS.Mobile.Exceptions;
using Valtatia.PCS.Mobile.Helpers;
using Valtatia.PCS.Mobile.Interfaces;
using Valtatia.PCS.Mobile.Models;
using Xamarin.CommunityToolkit.ObjectModel;
using Xamarin.Forms;
using ZXing;

namespace Valtatia.PCS.Mobile.ViewModels
{
    public partial class OrderPickingPageModel : BasePageModel, IBarcodeListener
    {
        /// <summary>
        /// Reads are made against the local App.Database, but missing defaults are inserted through
        /// scConnection. When a key is absent, the new default object is still used locally, so the
        /// page works with the default even if the insert fails. The settings are handled in a
        /// fixed order, and a failure partway leaves every later field at its previous value.
        /// </summary>
        private async Task SetConfigsAsync(Databases.SQLServer.WebService.SqlConnection scConnection)
        {
            // Only a missing row triggers the default here; an existing row is used as is, even
            // with an empty value, and goes straight to Convert.ToDecimal.
            Config objConfig = App.Database.GetConfig("PICKWGTTOLERANCE");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PICKWGTTOLERANCE",
                    ConfigValue = "0",
                    ConfigDescription = "PICKWGTTOLERANCE - Order picking wgt tolerance in percentage.."
                };
                // For this early group of keys, a failed insert only shows an error dialog and
                // loading carries on with the default.
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            // The tolerance is a percentage of the ordered quantity; CheckOrderPicked uses it to
            // lower the weight needed for a KG line to count as picked.
            PickWeightTolerance = Convert.ToDecimal(objConfig.ConfigValue);

            // A CartonCountMode in AppSettings takes precedence over the config table; the table
            // is read only when the app setting is blank.
            if (string.IsNullOrWhiteSpace(AppSettings.Instance.CartonCountMode))
            {
                objConfig = App.Database.GetConfig("CartonCountMode");
                if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
                {
                    objConfig = new Config
                    {
                        ConfigKey = "CartonCountMode",
                        ConfigValue = "CARTON,HOOK",
                        ConfigDescription = "CartonCountMode: The order the carton counts are entered into an order"
                    };
                    if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                    {
                        await Error("Error", "Config table was not updated!", "OK");
                    }
                }

                // The comma list becomes an array in entry order, for example "CARTON,HOOK" gives
                // ["CARTON", "HOOK"]; no trimming is done, so spaces after commas stay in the
                // entries.
                CartonCountMode = objConfig.ConfigValue.Split(',');
            }
            else
            {
                CartonCountMode = AppSettings.Instance.CartonCountMode.Split(',');
            }

            objConfig = App.Database.GetConfig("CartonCountSuppressIfZero");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                objConfig = new Config
                {
                    ConfigKey = "CartonCountSuppressIfZero",
                    ConfigValue = "False",
                    ConfigDescription = "Carton Count Suppress If Zero"
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            // The stored value is text, so booleans are parsed from strings such as "False" or
            // "TRUE".
            CartonCountSuppressIfZero = Converters.ConvertToBoolean(objConfig.ConfigValue);

            objConfig = App.Database.GetConfig("PickingOrderInvoicePrintQty");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderInvoicePrintQty",
                    ConfigValue = "1",
                    ConfigDescription = "PickingOrderInvoicePrintQty: quantity of how many invoices to printer after completed picking."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            // The invoice print quantity and label type set here are passed to
            // DBSQLMobileLabelPrinter.PrintLabel in CheckOrderComplete when an order finishes.
            m_intPickingOrderInvoicePrintQty = Converters.ConvertToInteger(objConfig.ConfigValue);

            objConfig = App.Database.GetConfig("PickingOrderInvoicePrintLabel");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderInvoicePrintLabel",
                    ConfigValue = "OrderInvoice",
                    ConfigDescription = "PickingOrderInvoicePrintLabel: Label Type for invoice report."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            m_strPickingOrderInvoicePrintLabel = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("PrintInvoiceAfterOrderPicked");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PrintInvoiceAfterOrderPicked",
                    ConfigValue = "False",
                    ConfigDescription = "PrintInvoiceAfterOrderPicked: if order completed print invoice."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            // This flag is the first condition checked before CheckOrderComplete queues an invoice
            // print job.
            m_blnPrintInvoiceAfterOrderPicked = Converters.ConvertToBoolean(objConfig.ConfigValue);

            // Unlike the keys above, this one and the SMTP keys below get no default row; when
            // absent, the matching field keeps whatever value it already had.
            objConfig = App.Database.GetConfig("DefaultOrdersBackOrderNoProduct");
            if (objConfig != null)
                m_blnDefaultOrdersBackOrderNoProduct = Converters.ConvertToBoolean(objConfig.ConfigValue);

            // The SMTP values gathered here are passed unchanged as parameters to
            // PCSApi.SendEmailNoProduct in EmailNoProduct.
            objConfig = App.Database.GetConfig("SMTPUserNoProduct");
            if (objConfig != null)
                m_strSmtpUser = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("SMTPPasswordNoProduct");
            if (objConfig != null)
                m_strSmtpPassword = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("SMTPPort");
            if (objConfig != null)
                m_strSmtpPort = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("SMTPServer");
            if (objConfig != null)
                m_strSmtpServer = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("SMTPEmailFROMNoProduct");
            if (objConfig != null)
                m_strSmtpFrom = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("SMTPEnableSSL");
            if (objConfig != null)
                m_strSmtpSSL = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("SMTPEmailToNoProduct");
            if (objConfig != null)
                m_strTo = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("PickingOrderCustomerLabelPrintLabel");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderCustomerLabelPrintLabel",
                    ConfigValue = "CustomerLabel",
                    ConfigDescription = "PickingOrderCustomerLabelPrintLabel: the customer label type."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            m_strPickingOrderCustomerLabelPrintLabel = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("PickingOrderCustomerLabel2PrintLabel");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderCustomerLabel2PrintLabel",
                    ConfigValue = "CustomerLabel2",
                    ConfigDescription = "PickingOrderCustomerLabel2PrintLabel: the customer label type."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            m_strPickingOrderCustomerLabel2PrintLabel = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("PickingOrderProductionRequestPrintLabel");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderProductionRequestPrintLabel",
                    ConfigValue = "ProductionRequestLabel",
                    ConfigDescription = "PickingOrderProductionRequestPrintLabel: the Production Request label type."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            m_strPickingOrderProductionRequestPrintLabel = objConfig.ConfigValue;
            objConfig = App.Database.GetConfig("PickingOrderPromptPrintQty");
            if (objConfig == null || objConfig.ConfigValue == null || objConfig.ConfigValue == "")
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderPromptPrintQty",
                    ConfigValue = "TRUE",
                    ConfigDescription = "PickingOrderPromptPrintQty: prompt print qty."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    await Error("Error", "Config table was not updated!", "OK");
                }
            }

            // Convert.ToBoolean accepts "true" or "false" in any letter case, so the "TRUE"
            // default parses to true; any other text, including an empty stored value, makes it
            // throw.
            m_blnPromptPrintQty = Convert.ToBoolean(objConfig.ConfigValue);

            //PickingOrdersShowInitials
            objConfig = App.Database.GetConfig("PickingOrdersShowInitials");
            // From here on, only a null row triggers the default, so a row with an empty value is
            // kept and parsed as it stands.
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrdersShowInitials",
                    ConfigValue = "FALSE",
                    ConfigDescription = "PickingOrdersShowInitials - show sales initials."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    // From this key onward a failed insert throws AlertException instead of
                    // showing a dialog, so the caller sees the failure and none of the remaining
                    // settings are loaded.
                    throw new AlertException("Config table was not updated!");
                }
            }

            IsShowInitials = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //PickingOrderSelectCustomerLabel
            objConfig = App.Database.GetConfig("PickingOrderSelectCustomerLabel");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderSelectCustomerLabel",
                    ConfigValue = "FALSE",
                    ConfigDescription = "PickingOrderSelectCustomerLabel: Select CARTONWHOLE,CARTONMIXED or Customer Only printing."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            m_blnSelectCustomerLabel = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //PickingOrderBinNoLocation
            objConfig = App.Database.GetConfig("PickingOrderBinNoLocation");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderBinNoLocation",
                    ConfigValue = "Warehouse",
                    ConfigDescription = "PickingOrderBinNoLocation: Product location for bin no."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            m_strPickingOrderBinNoLocation = objConfig.ConfigValue;

            objConfig = App.Database.GetConfig("PickingOrderPrintOnManual");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PickingOrderPrintOnManual",
                    ConfigValue = "FALSE",
                    ConfigDescription = "PickingOrderPrintOnManual: Picking orders print on manual."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            m_blnPrintOnManual = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //Options
            objConfig = App.Database.GetConfig("CartonCountIncrementEACH");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "CartonCountIncrementEACH",
                    ConfigValue = "FALSE",
                    ConfigDescription = "CartonCountIncrementEACH: increment carton count on each."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            m_blnCartonCountIncrement = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //exclude product code from order picking
            objConfig = App.Database.GetConfig("OrderPickingExcludeCodeFromPick");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "OrderPickingExcludeCodeFromPick",
                    ConfigValue = "",
                    ConfigDescription = "OrderPickingExcludeCodeFromPick: exclude product code from pick."
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            // Splitting on commas yields the codes as a list, for example "ABC,DEF" gives ["ABC",
            // "DEF"]. The empty default yields a single empty string, so only a product with an
            // empty ProductCode would match it.
            m_lstExcludeCodeFromPick = objConfig.ConfigValue.Split(',').ToList();

            //PICKMAXWGTTOLERANCE
            objConfig = App.Database.GetConfig("PICKMAXWGTTOLERANCE");
            // The maximum weight tolerance is never inserted as a default; a missing key simply
            // leaves it at 0.
            if (objConfig != null)
            {
                PickMaxWgtTolerance = Converters.ConvertToInteger(objConfig.ConfigValue);
            }
            else
            {
                PickMaxWgtTolerance = 0;
            }

            //DISPLAY ORDER ATTACHMENTS
            objConfig = App.Database.GetConfig("PCSMobilePickingOrderAttachments");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PCSMobilePickingOrderAttachments",
                    ConfigValue = "FALSE",
                    ConfigDescription = "PCSMobilePickingOrderAttachments: Attach files to order. (DEFAULT FALSE)"
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            IsOrderAttachments = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //SHOW PICKED ITEMS ON ORDER LINE ITEMS
            objConfig = App.Database.GetConfig("PCSMobileShowPickedItems");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PCSMobileShowPickedItems",
                    ConfigValue = "FALSE",
                    ConfigDescription = "PCSMobileShowPickedItems: Show picked items in order picking. (DEFAULT FALSE)"
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            //set show picked items in order picking
            m_blnShowPickedItems = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //PCS Mobile Customer Price Check
            objConfig = App.Database.GetConfig("PCSMobileCustomerPriceCheck");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PCSMobileCustomerPriceCheck",
                    ConfigValue = "FALSE",
                    ConfigDescription = "PCSMobileCustomerPriceCheck: Compare barcode price against company price (DEFAULT FALSE)"
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            //set / compare barcode price against company price
            m_blnCustomerPriceCheck = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //PCS Mobile Customer Price Check Prompt Yes No
            objConfig = App.Database.GetConfig("PCSMobileCustomerPriceCheckPromptYesNo");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PCSMobileCustomerPriceCheckPromptYesNo",
                    ConfigValue = "TRUE",
                    ConfigDescription = "PCSMobileCustomerPriceCheckPromptYesNo: Prompts YES/NO in price check (DEFAULT TRUE)"
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            //set prompt if customer price check in barcode
            m_blnCustomerPriceCheckPromptYesNo = Converters.ConvertToBoolean(objConfig.ConfigValue);

            //PCSMobilePickByProductPromptLineDone
            objConfig = App.Database.GetConfig("PCSMobilePickByProductPromptLineDone");
            if (objConfig == null)
            {
                //Insert config..
                objConfig = new Config
                {
                    ConfigKey = "PCSMobilePickByProductPromptLineDone",
                    ConfigValue = "TRUE",
                    ConfigDescription =
                        "PCSMobilePickByProductPromptLineDone: Prompt if line order complete (DEFAULT TRUE)"
                };
                if (await DBSQLConfig.InsertConfigAsync(scConnection, objConfig) < 1)
                {
                    throw new AlertException("Config table was not updated!");
                }
            }

            //set prompt line done if order line complete
            m_blnPromptLineDone = Converters.ConvertToBoolean(objConfig.ConfigValue);

            // Manual carton counting is allowed only when AppSettings does not ask for carton
            // counts to be recalculated.
            AllowCartonCount = !AppSettings.Instance.OrderPickingRecalcCartonCount;
        }

        #region "Private methods..."

        //Check if order picked..
        private void CheckOrderPicked(SMSOrderDetail objOrderDetail)
        {
            //Check if no so used..
            if (!m_blnIsNoSO)
            {
                // Weight lines are judged on OrderItemWeight less the tolerance; every other unit
                // is judged on picked quantity with no tolerance.
                if (ReturnItemType(objOrderDetail) == "KG")
                {
                    // Worked example: ItemQuantity 10 and PickWeightTolerance 5 give 10 - (10 * 5
                    // / 100) = 9.5, so a picked weight of 9.6 completes the line while 9.4 does
                    // not. With a tolerance of 0 the full weight is needed.
                    decimal decMinToPick = objOrderDetail.ItemQuantity -
                                           ((objOrderDetail.ItemQuantity * PickWeightTolerance) / 100);
                    if (objOrderDetail.OrderItemWeight >= decMinToPick)
                    {
                        // The line is marked complete in the SMS database before any change on
                        // screen; if no row is updated, the exception stops the method before the
                        // local state changes.
                        if (DBSQLSMSOrderDetail.Complete(
                                MyDeclaration.SQLSMSConnectionString,
                                objOrderDetail.OrderID,
                                objOrderDetail.ProductID) < 1)
                        {
                            throw new AlertException("Unable to pick the Order Detail row!");
                        }

                        // The local flag is set only after the database update succeeds, so the
                        // screen never shows a line as picked that SQL has not stored.
                        objOrderDetail.ProductPick = true;

                        //check show picked items if true
                        if (!m_blnShowPickedItems)
                        {
                            // Removing the line before SelectFirstIndex runs means the selection
                            // is chosen from the list that no longer contains it.
                            OrderDetailList.Remove(objOrderDetail);
                        }

                        SelectFirstIndex();

                        //check if multiple orders is true
                        if (IsMultipleOrders)
                        {
                            // When several orders are open, the picker is also told that this line
                            // is done.
                            PromptPickDone(objOrderDetail);
                        }
                    }
                }
                else if (objOrderDetail.OrderItemQuantity >= objOrderDetail.ItemQuantity)
                {
                    if (DBSQLSMSOrderDetail.Complete(
                            MyDeclaration.SQLSMSConnectionString,
                            objOrderDetail.OrderID,
                            objOrderDetail.ProductID) < 1)
                    {
                        throw new AlertException("Unable to pick the Order Detail row!");
                    }

                    objOrderDetail.ProductPick = true;

                    //check show picked items if true
                    if (!m_blnShowPickedItems)
                    {
                        OrderDetailList.Remove(objOrderDetail);
                    }

                    SelectFirstIndex();

                    //check if multiple orders is true
                    if (IsMultipleOrders)
                    {
                        PromptPickDone(objOrderDetail);
                    }
                }

                // CheckOrderComplete runs after every check, even when this line was not
                // completed, because the order-level state is read from SQL and not from this
                // line.
                CheckOrderComplete();
            }

            // Carton totals and the fully-picked state are refreshed in every case, including when
            // m_blnIsNoSO skips the order checks above.
            TotalCartonCount();
            CheckIfFullyPicked();
        }

        //check order picked if product in exclude from pick
        private void CheckOrderPicked(SMSOrderDetail objOrderDetail, List<string> lstExcludeCodes)
        {
            // With m_blnIsNoSO set, no line or order is completed in SQL; only the carton total
            // and the fully-picked state are refreshed.
            if (!m_blnIsNoSO)
            {
                if (ReturnItemType(objOrderDetail) == "KG")
                {
                    decimal decMinToPick = objOrderDetail.ItemQuantity -
                                           ((objOrderDetail.ItemQuantity * PickWeightTolerance) / 100);
                    if (objOrderDetail.OrderItemWeight >= decMinToPick)
                    {
                        if (DBSQLSMSOrderDetail.Complete(
                                MyDeclaration.SQLSMSConnectionString,
                                objOrderDetail.OrderID,
                                objOrderDetail.ProductID) < 1)
                        {
                            throw new AlertException("Unable to pick the Order Detail row!");
                        }

                        objOrderDetail.ProductPick = true;

                        //check show picked items if true
                        if (!m_blnShowPickedItems && !lstExcludeCodes.Contains(objOrderDetail.ProductCode))
                        {
                            OrderDetailList.Remove(objOrderDetail);
                        }

                        SelectFirstIndex();

                        //check if multiple orders is true
                        if (IsMultipleOrders)
                        {
                            PromptPickDone(objOrderDetail);
                        }
                    }
                }
                else if (objOrderDetail.OrderItemQuantity >= objOrderDetail.ItemQuantity)
                {
                    if (DBSQLSMSOrderDetail.Complete(
                            MyDeclaration.SQLSMSConnectionString,
                            objOrderDetail.OrderID,
                            objOrderDetail.ProductID) < 1)
                    {
                        throw new AlertException("Unable to pick the Order Detail row!");
                    }

                    objOrderDetail.ProductPick = true;

                    //check show picked items if true
                    if (!m_blnShowPickedItems && !lstExcludeCodes.Contains(objOrderDetail.ProductCode))
                    {
                        OrderDetailList.Remove(objOrderDetail);
                    }

                    SelectFirstIndex();

                    //check if multiple orders is true
                    if (IsMultipleOrders)
                    {
                        PromptPickDone(objOrderDetail);
                    }
                }

                CheckOrderComplete();
            }

            TotalCartonCount();
            CheckIfFullyPicked();
        }

        private void CheckOrderComplete()
        {
            // The completion test is made in SQL against every detail row of SelectedOrder, not
            // against the rows shown in OrderDetailList.
            if (DBSQLSMSOrderDetail.CheckOrderPicked(MyDeclaration.SQLSMSConnectionString, SelectedOrder.OrderID))
            {
                // Only a negative result counts as failure here, unlike the line updates, where
                // anything below 1 throws.
                if (DBSQLSMSOrder.SetOrderInActive(
                        MyDeclaration.SQLSMSConnectionString,
                        SelectedOrder.OrderID, true) < 0)
                {
                    throw new AlertException("SQL Error: Unable to set order as inactive!");
                }

                //check if print invoice after order picked
                if (m_blnPrintInvoiceAfterOrderPicked && AppSettings.Instance.MobilePrintingAvailable &&
                    AppSettings.Instance.MobileReportPrinterAvailable && DBSQLMobileLabelPrinter.PrintLabel(
                        MyDeclaration.SQLConnectionString,
                        AppSettings.Instance.MobileReportPrinterID,
                        SelectedOrder.OrderID, m_strPickingOrderInvoicePrintLabel, m_intPickingOrderInvoicePrintQty) <
                    0)
                {
                    throw new AlertException("SQL Error: Unable to insert mobile printer job for invoice!");
                }
            }
        }

        /// <summary>
        /// Sends an out-of-stock notice for one product on one order through the PCS web service.
        /// Every exception, including the AlertException raised for an error in the response, is
        /// caught and passed to ManageExceptions, so callers never see a failure from this method.
        /// </summary>
        private async Task EmailNoProduct(BackOrderOption intNoProductStatus, long lngOrderID, long lngProductID,
            DateTime dtCheckoutDate)
        {
            string strBodyMessage = "";
            string strCompleteEmailBody = "";

            Dictionary<string, object> objectData = null;

            // The short delay runs before anything else, so the email work starts after the
            // caller's current step has carried on.
            await Task.Delay(300);

            try
            {
                // Without both a web service URL and an API key nothing is sent and nothing is
                // reported.
                if (!string.IsNullOrWhiteSpace(AppSettings.Instance.PCSWebServiceUrl) &&
                    !string.IsNullOrWhiteSpace(AppSettings.Instance.PCSWebServiceApiKey))
                {
                    switch (intNoProductStatus)
                    {
                        case BackOrderOption.DEFAULT:
                            strBodyMessage = "";
                            break;
                        case BackOrderOption.SameDayDelivery:
                            strBodyMessage = "!!! PRODUCT DEALYED AND PLACED ON BACKORDER FOR TODAY !!!";
                            break;
                        case BackOrderOption.NextDayDelivery:
                            strBodyMessage = "!!! PRODUCT PLACED ON BACKORDER FOR NEXT WORKING DAY !!!";
                            break;
                        case BackOrderOption.ContactWhenAvailable:
                            strBodyMessage = "!!! PRODUCT CANCELLED - NO DELIVERY PLANNED !!!";
                            break;
                        // Only the SelectedDate option uses dtCheckoutDate; it is written as
                        // day/month/two-digit year.
                        case BackOrderOption.SelectedDate:
                            strBodyMessage = "!!! PRODUCT PLACED ON BACKORDER FOR " +
                                             dtCheckoutDate.ToString("dd/MM/yy") + " !!!";
                            break;
                        default:
                            strBodyMessage = "";
                            break;
                    }

                    objectData = DBSQLSMSOrder.GetOrdersData(MyDeclaration.SQLSMSConnectionString,
                        lngProductID, lngOrderID);

                    // With no order data returned, no email is built or sent.
                    if (objectData != null && objectData.Count > 0)
                    {
                        // Each line of the body is a label, a tab and a value, joined with CRLF.
                        // The price is formatted as currency with two decimals in the en-AU
                        // culture; quantities and weight use the "n2" format, so 3.5 appears as
                        // "3.50".
                        strCompleteEmailBody = strBodyMessage + "\r\n\r\n" +
                                               "ORDER NO : \t" + lngOrderID.ToString() + "\r\n" +
                                               "CUSTOMER: \t" + objectData["CompanyName"].ToString() + "\r\n" +
                                               "TEL: \t\t" + objectData["CompanyTel"].ToString() + "\r\n" +
                                               "PRODUCT: \t" + objectData["ProductPLUCode"].ToString() + " - " +
                                               objectData["ProductDescription"].ToString() +
                                               " - IS NOT AVAILABLE !!!" + "\r\n" +
                                               "PRICE: \t\t" + Converters.ConvertToDecimal(
                                                   objectData["ItemUnitPrice"].ToString()).ToString("C2",
                                                   System.Globalization.CultureInfo.CreateSpecificCulture("en-AU"))
                                               + "\r\n" +
                                               "NOTE: \t\t" + objectData["OrderItemNote"].ToString() + "\r\n" +
                                               "ORD QTY: \t" +
                                               string.Format("{0:n2}",
                                                   Converters.ConvertToDecimal(objectData["ItemQuantity"].ToString())) +
                                               "\r\n" +
                                               "UNIT: \t\t" + objectData["OrderItemType"].ToString() + "\r\n" +
                                               "PICK QTY: \t" +
                                               string.Format("{0:n2}",
                                                   Converters.ConvertToDecimal(
                                                       objectData["OrderItemQuantity"].ToString())) + "\r\n" +
                                               "PICK WGT: \t" +
                                               string.Format("{0:n2}",
                                                   Converters.ConvertToDecimal(
                                                       objectData["OrderItemWeight"].ToString())) + "\r\n" +
                                               "OPERATOR: \t" + AppSettings.Instance.Operator.OperatorName + "\r\n\r\n" +
                                               "Please Contact Customer To Discuss Matter.";

                        var objParams = new System.Collections.Specialized.NameValueCollection();
                        objParams.Add("SmtpUser", m_strSmtpUser);
                        objParams.Add("SmtpPassword", m_strSmtpPassword);
                        objParams.Add("SmtpPort", m_strSmtpPort);
                        objParams.Add("SmtpServer", m_strSmtpServer);
                        objParams.Add("SmtpSSL", m_strSmtpSSL);
                        objParams.Add("To", m_strTo);
                        objParams.Add("SmtpFrom", m_strSmtpFrom);
                        // The subject is the whole body flattened onto one line: tabs become
                        // spaces first, then each CRLF becomes a tab.
                        objParams.Add("Subject", strCompleteEmailBody.Replace("\t", " ").Replace("\r\n", "\t"));
                        objParams.Add("Message", strCompleteEmailBody);

                        var objData = PCSApi.SendEmailNoProduct(AppSettings.Instance.PCSWebServiceUrl,
                            AppSettings.Instance.PCSWebServiceApiKey, objParams);

                        // A non-empty "Error" entry in the reply is raised as an AlertException,
                        // which the catch below passes to ManageExceptions.
                        if (objData.ContainsKey("Error") && objData["Error"].ToString() != "") throw new AlertException(objData["Error"].ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                await ManageExceptions(ex, "An error has occured!", true);
            }
        }

        /// <summary>
        /// Maps an order line's unit name to a canonical type. "KG" marks weight lines in
        /// CheckOrderPicked, "CTN" marks cartons, and "PCS" marks pieces-dependent products; any
        /// other unit comes back uppercased or as its mapped abbreviation.
        /// </summary>
        private string ReturnItemType(SMSOrderDetail objOrderDetail)
        {
            string strType = objOrderDetail.OrderItemType.ToUpper();
            // Common kilo and carton spellings are normalised first so they return without a
            // lookup; for example "Kilo" becomes "KILO" and then "KG".
            switch (strType)
            {
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
            }

            if (strType == "CTN")
            {
                return strType;
            }

            if (strType == "KG")
            {
                return strType;
            }

            // Other units are matched case-insensitively against either the full or the
            // abbreviated string in m_lstAbbreviatedTypes, and the first match with a non-blank
            // AbbreviatedType replaces the unit.
            var objFirstOrDefault =
                m_lstAbbreviatedTypes.FirstOrDefault(c =>
                    c.FullString.ToUpper() == strType || c.AbbreviatedString.ToUpper() == strType);
            if (objFirstOrDefault != null && !string.IsNullOrWhiteSpace(objFirstOrDefault.AbbreviatedType))
            {
                strType = objFirstOrDefault.AbbreviatedType;
            }

            // The mapped value goes through the same normalisation again, so a mapping to "KILO"
            // or "CARTONS" still ends as "KG" or "CTN".
            switch (strType)
            {
                case "KG":
                case "KILO":
                    strType = "KG";
                    break;
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    strType = "CTN";
                    break;
                default:
                    // An unknown unit becomes "PCS" only for pieces-dependent products; otherwise
                    // the uppercased or mapped unit is returned, for example "BOX" with no mapping
                    // stays "BOX".
                    if (objOrderDetail.ProductPiecesDependant)
                    {
                        strType = "PCS";
                    }

                    break;
            }

            return strType;
        }

        /// <summary>
        /// Works from a unit string and a flag instead of an order line, with the abbreviation
        /// lookup first and no early return. Unlike the other overload, any type that is not kilo,
        /// carton or pieces-dependent falls back to "CTN", so "BOX" with no mapping and a false
        /// flag returns "CTN".
        /// </summary>
        private string ReturnItemType(string strOrderItemType, bool blnProductPiecesDependant)
        {
            string strType = strOrderItemType.ToUpper();
            var objFirstOrDefault =
                m_lstAbbreviatedTypes.FirstOrDefault(c =>
                    c.FullString.ToUpper() == strType || c.AbbreviatedString.ToUpper() == strType);
            if (objFirstOrDefault != null && !string.IsNullOrWhiteSpace(objFirstOrDefault.AbbreviatedType))
            {
                strType = objFirstOrDefault.AbbreviatedType;
            }

            switch (strType)
            {
                case "KG":
                case "KILO":
                    return "KG";
                case "CARTON":
                case "CTN":
                case "CARTONS":
                case "CTNS":
                    return "CTN";
                default:
                    if (blnProductPiecesDependant)
                    {
                        return "PCS";
                    }

                    break;
            }

            return "CTN";
        }

        /// <summary>
        /// Adds a value after a key inside a note, putting the newest value first when the key is
        /// already present.
        /// </summary>
        private string AppendSerialNoteByKey(string strKey, string strOrderNote, string strValue)
        {
            string strReturn = strOrderNote;
            // The position is the first index of the key plus its length plus one, to skip the
            // separator after it; it is used only when the key is found.
            int intInsertPosition = strReturn.IndexOf(strKey) + (strKey.Length + 1);
            if (strReturn.Contains(strKey))
            {
                // Worked example: note "SN: A1", key "SN:" and value "B2" give position 0 + 3 + 1
                // = 4, so the result is "SN: B2, A1". Only the first occurrence of the key is
                // extended.
                return strReturn.Insert(intInsertPosition, strValue + ", ");
            }
            else
            {
                // When the key is absent, key and value go at the end, with a separating space
                // only if the note already has text; an empty note with key "SN:" and value "B2"
                // becomes "SN: B2".
                if (strReturn.Length > 0)
                {
                    return strReturn + " " + strKey + " " + strValue;
                }
                else
                {
                    return strReturn + strKey + " " + strValue;
                }
            }
        }

        /// <summary>
        /// Cuts the note at the first occurrence of the key and drops everything from there on,
        /// trimming the rest. For example "Leave at door SN: A1, B2" with key "SN:" gives "Leave at
        /// door"; without the key, the note is returned trimmed.
        /// </summary>
        private string ClearNoteByKey(string strNote, string strKey)
        {
            int intSerialIndex = strNote.IndexOf(strKey);
            if (strNote.Contains(strKey)) return strNote.Substring(0, intSerialIndex).Trim();
            return strNote.Trim();
        }

        #endregion "Private methods..."
    }
}
