' Builds the three parameterized SQL Server commands that write rows of the Orders table: an
' insert that returns the key the database generated, a full-row update keyed by OrderID, and a
' delete keyed by OrderID. Each factory binds its command to the given connection and transaction,
' applies the shared SQLTIMEOUT, and declares typed parameters with no values. The caller must
' assign every parameter's Value before executing. The insert and update name the same columns
' with the same parameter types, so a column added to one needs its placeholder and parameter
' added to the other too.
Imports System.Data.SqlTypes

Partial Friend Class Orders

    ''' <summary>
    ''' Returns an unexecuted insert command whose result set is a single OrderID column. Executing
    ''' it, for example with ExecuteScalar, gives the key of the row just inserted. No rows are
    ''' written until the caller fills the parameters and executes.
    ''' </summary>
    Private Shared Function CreateInsert(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        ' OrderID is left out of the column list, so the database supplies it. OUTPUT INSERTED
        ' copies the key it got into the @Output table variable, and the final SELECT hands that
        ' key back as a one-row result. SQL Server rejects an OUTPUT clause without INTO on a
        ' table that has enabled triggers, so routing through a table variable keeps this
        ' statement valid either way.
        Dim strSQL As String = "DECLARE @Output TABLE([OrderID] INT);
INSERT INTO [Orders] ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderExported], [OrderReady], [OrderHookCount], [OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderIsSync], [OrderMYOBInv], [OrderCreatedSource], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [OrderPurchaseOrderNo], [OrderConNoteNo], [IsGroupInvoicing], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays], [OrderPickSlipPrinted], [OrderPickSlipPrintedDate], [OrderExcludeReport], [OrderPriceReset], [OrderPriceResetDate], [ExternalOrderID], [OrderConfirmationSMS], [OrderConfirmationSMSDate], [OrderExportedBC], [OrderExportedBCDate], [OrderManualDiscount], [OrderTypeID], [LinkedOrderID], [PickUpLocation], [FuelLevyApplied], [ExportedQuickb2b], [ExportedQuickb2bDate], [Quickb2bOrderLocked])
OUTPUT INSERTED.[OrderID] INTO @Output
VALUES (@EmployeeID, @OrderedDate, @OrderInstructions, @OrderPackaged, @OrderPickup, @OrderCheckoutDate, @OrderInactive, @OrderNo, @OrderHalfPackaged, @CompanyID, @OrderNote, @OrderDelivery, @OrderExported, @OrderReady, @OrderHookCount, @OrderCartonCount, @OrderAccountID, @OrderSlip, @OrderLockDateTime, @OrderLocked, @OrdersLocationID, @OrderPrinted, @CreditInvoiceNum, @CreditNote, @CreditReasonID, @SalesRepID, @FreightCompanyID, @OrderDiscount, @OrderUploaded, @OrderUpdatePackedDate, @OrderItemsOrdered, @OrderItemsPicked, @OrderTotal, @OrderExportedDate, @OrderSource, @OrderTotalInc, @OrderCreditID, @OrderFreshCarton, @OrderFrozenCarton, @OrderPalletCount, @OrderIsFromStore, @OrderIsSync, @OrderMYOBInv, @OrderCreatedSource, @OrderRemoteID, @OrderCompanyDiscount, @OrderPrintedDate, @OrderWeightPicked, @OrderExportedProDoc, @OrderExportedDateProDoc, @OrderExportedSalesForce, @OrderExportedDateSalesForce, @OrderFirstPrintedDateTime, @SalesForceOrderSFID, @OrderPurchaseOrderNo, @OrderConNoteNo, @IsGroupInvoicing, @OrderPOAUploaded, @OrderASNUploaded, @OrderEmailedDate, @OrderUpdatedDate, @OrderCurrencyCode, @OrderExchangeRate, @OrderExchangeRateDate, @OrderExchangeRateDealNumber, @OrderExchangeRateLocked, @OrderPOReceiveConfirmed, @OrderProcessed, @OrderProcessedDate, @OrderEmailed, @OrderASNNumber, @IncotermID, @OrderEmailNotified, @OrderEmailNotifiedDate, @OrderApplyFreight, @OrderBuyerCode, @OrderSupplierCode, @OrderShipToDCCode, @OrderVersionNo, @OrderDeliveryDate, @OrderLockMachine, @OrderLockBy, @PaymentTermID, @OrderCreditDays, @OrderPickSlipPrinted, @OrderPickSlipPrintedDate, @OrderExcludeReport, @OrderPriceReset, @OrderPriceResetDate, @ExternalOrderID, @OrderConfirmationSMS, @OrderConfirmationSMSDate, @OrderExportedBC, @OrderExportedBCDate, @OrderManualDiscount, @OrderTypeID, @LinkedOrderID, @PickUpLocation, @FuelLevyApplied, @ExportedQuickb2b, @ExportedQuickb2bDate, @Quickb2bOrderLocked);
SELECT * FROM @Output"

        ' Passing the transaction here matters because SqlClient refuses to execute a command on a
        ' connection with a pending local transaction unless the command carries that same
        ' transaction. Nothing is valid only when the connection has no open transaction. The
        ' timeout in seconds comes from the shared SQLTIMEOUT value rather than the provider
        ' default.
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' SqlClient binds these parameters by name, not position, so their order need not follow
        ' the VALUES list. Each name must still match a placeholder exactly, and a placeholder
        ' with no declared parameter fails at execution. A parameter whose Value stays Nothing is
        ' treated as not supplied and also fails. Assign DBNull.Value to store a NULL.
        With scCommand.Parameters
            .Add("@EmployeeID", SqlDbType.Int)
            .Add("@OrderedDate", SqlDbType.DateTime)
            ' No size is given for the VarChar and NVarChar parameters, so SqlClient sizes each
            ' one from the string it holds at execution. A string longer than the column then
            ' fails on the server instead of being cut short here.
            .Add("@OrderInstructions", SqlDbType.VarChar)
            .Add("@OrderPackaged", SqlDbType.Bit)
            .Add("@OrderPickup", SqlDbType.Bit)
            .Add("@OrderCheckoutDate", SqlDbType.DateTime)
            .Add("@OrderInactive", SqlDbType.Bit)
            .Add("@OrderNo", SqlDbType.VarChar)
            .Add("@OrderHalfPackaged", SqlDbType.Bit)
            .Add("@CompanyID", SqlDbType.Int)
            .Add("@OrderNote", SqlDbType.VarChar)
            .Add("@OrderDelivery", SqlDbType.Bit)
            .Add("@OrderExported", SqlDbType.Bit)
            .Add("@OrderReady", SqlDbType.Bit)
            .Add("@OrderHookCount", SqlDbType.Int)
            .Add("@OrderCartonCount", SqlDbType.Int)
            .Add("@OrderAccountID", SqlDbType.VarChar)
            .Add("@OrderSlip", SqlDbType.Bit)
            .Add("@OrderLockDateTime", SqlDbType.DateTime)
            .Add("@OrderLocked", SqlDbType.Bit)
            .Add("@OrdersLocationID", SqlDbType.Int)
            .Add("@OrderPrinted", SqlDbType.Bit)
            .Add("@CreditInvoiceNum", SqlDbType.VarChar)
            .Add("@CreditNote", SqlDbType.VarChar)
            .Add("@CreditReasonID", SqlDbType.Int)
            .Add("@SalesRepID", SqlDbType.Int)
            .Add("@FreightCompanyID", SqlDbType.Int)
            ' SmallMoney holds four decimal places between about minus and plus 214,748.3647. A
            ' discount of 12.5 is stored as 12.5000, while a value past that range overflows when
            ' the command runs.
            .Add("@OrderDiscount", SqlDbType.SmallMoney)
            .Add("@OrderUploaded", SqlDbType.Bit)
            .Add("@OrderUpdatePackedDate", SqlDbType.DateTime)
            ' The Decimal parameters get no Precision or Scale, so SqlClient derives them from
            ' each assigned value. The column's own declared scale then decides the rounding done
            ' on the server.
            .Add("@OrderItemsOrdered", SqlDbType.Decimal)
            .Add("@OrderItemsPicked", SqlDbType.Decimal)
            .Add("@OrderTotal", SqlDbType.Decimal)
            .Add("@OrderExportedDate", SqlDbType.DateTime)
            .Add("@OrderSource", SqlDbType.NVarChar)
            .Add("@OrderTotalInc", SqlDbType.Decimal)
            .Add("@OrderCreditID", SqlDbType.Decimal)
            .Add("@OrderFreshCarton", SqlDbType.Int)
            .Add("@OrderFrozenCarton", SqlDbType.Int)
            .Add("@OrderPalletCount", SqlDbType.Int)
            .Add("@OrderIsFromStore", SqlDbType.Bit)
            .Add("@OrderIsSync", SqlDbType.Bit)
            .Add("@OrderMYOBInv", SqlDbType.NVarChar)
            .Add("@OrderCreatedSource", SqlDbType.NVarChar)
            ' A UniqueIdentifier parameter expects a Guid value, not a string.
            .Add("@OrderRemoteID", SqlDbType.UniqueIdentifier)
            .Add("@OrderCompanyDiscount", SqlDbType.SmallMoney)
            .Add("@OrderPrintedDate", SqlDbType.DateTime)
            .Add("@OrderWeightPicked", SqlDbType.Decimal)
            .Add("@OrderExportedProDoc", SqlDbType.Bit)
            .Add("@OrderExportedDateProDoc", SqlDbType.DateTime)
            .Add("@OrderExportedSalesForce", SqlDbType.Bit)
            .Add("@OrderExportedDateSalesForce", SqlDbType.DateTime)
            .Add("@OrderFirstPrintedDateTime", SqlDbType.DateTime)
            .Add("@SalesForceOrderSFID", SqlDbType.NVarChar)
            .Add("@OrderPurchaseOrderNo", SqlDbType.NVarChar)
            .Add("@OrderConNoteNo", SqlDbType.NVarChar)
            .Add("@IsGroupInvoicing", SqlDbType.Bit)
            .Add("@OrderPOAUploaded", SqlDbType.Bit)
            .Add("@OrderASNUploaded", SqlDbType.Bit)
            .Add("@OrderEmailedDate", SqlDbType.DateTime)
            .Add("@OrderUpdatedDate", SqlDbType.DateTime)
            .Add("@OrderCurrencyCode", SqlDbType.VarChar)
            .Add("@OrderExchangeRate", SqlDbType.Decimal)
            .Add("@OrderExchangeRateDate", SqlDbType.DateTime)
            .Add("@OrderExchangeRateDealNumber", SqlDbType.VarChar)
            .Add("@OrderExchangeRateLocked", SqlDbType.Bit)
            .Add("@OrderPOReceiveConfirmed", SqlDbType.Bit)
            .Add("@OrderProcessed", SqlDbType.Bit)
            .Add("@OrderProcessedDate", SqlDbType.DateTime)
            .Add("@OrderEmailed", SqlDbType.Bit)
            .Add("@OrderASNNumber", SqlDbType.VarChar)
            .Add("@IncotermID", SqlDbType.Int)
            .Add("@OrderEmailNotified", SqlDbType.Bit)
            .Add("@OrderEmailNotifiedDate", SqlDbType.DateTime)
            .Add("@OrderApplyFreight", SqlDbType.Bit)
            .Add("@OrderBuyerCode", SqlDbType.VarChar)
            .Add("@OrderSupplierCode", SqlDbType.VarChar)
            .Add("@OrderShipToDCCode", SqlDbType.VarChar)
            .Add("@OrderVersionNo", SqlDbType.VarChar)
            .Add("@OrderDeliveryDate", SqlDbType.DateTime)
            .Add("@OrderLockMachine", SqlDbType.VarChar)
            .Add("@OrderLockBy", SqlDbType.VarChar)
            .Add("@PaymentTermID", SqlDbType.Int)
            .Add("@OrderCreditDays", SqlDbType.VarChar)
            .Add("@OrderPickSlipPrinted", SqlDbType.Bit)
            .Add("@OrderPickSlipPrintedDate", SqlDbType.DateTime)
            .Add("@OrderExcludeReport", SqlDbType.Bit)
            .Add("@OrderPriceReset", SqlDbType.Bit)
            .Add("@OrderPriceResetDate", SqlDbType.DateTime)
            .Add("@ExternalOrderID", SqlDbType.NVarChar)
            .Add("@OrderConfirmationSMS", SqlDbType.Bit)
            .Add("@OrderConfirmationSMSDate", SqlDbType.DateTime)
            .Add("@OrderExportedBC", SqlDbType.Bit)
            .Add("@OrderExportedBCDate", SqlDbType.DateTime)
            .Add("@OrderManualDiscount", SqlDbType.Decimal)
            .Add("@OrderTypeID", SqlDbType.Int)
            ' BigInt carries a 64-bit Long, unlike the Int key columns that take a 32-bit Integer.
            .Add("@LinkedOrderID", SqlDbType.BigInt)
            .Add("@PickUpLocation", SqlDbType.NVarChar)
            .Add("@FuelLevyApplied", SqlDbType.Bit)
            .Add("@ExportedQuickb2b", SqlDbType.Bit)
            ' This is the only date parameter typed DateTime2. DateTime2 takes a wider date range
            ' and finer fractional seconds than DateTime. The DateTime parameters round to steps
            ' of about three milliseconds, so 23:59:59.999 becomes midnight of the next day.
            .Add("@ExportedQuickb2bDate", SqlDbType.DateTime2)
            .Add("@Quickb2bOrderLocked", SqlDbType.Bit)
        End With
        ' The command is handed back unexecuted and still attached to the connection and
        ' transaction, so executing, committing and disposing it stay with the caller.
        Return scCommand
    End Function
    ''' <summary>
    ''' Returns an unexecuted update command that overwrites every listed column of one order row
    ''' with the parameter values. It does not change only the fields that differ. A caller must
    ''' load all current values into the parameters first, or untouched columns are overwritten too.
    ''' </summary>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        ' The WHERE clause restricts the write to the single row whose key equals @OrderID. When
        ' no row has that key, the statement succeeds with zero rows affected instead of raising
        ' an error. Callers that need to detect a missing order must check the count
        ' ExecuteNonQuery returns. OrderID itself is never assigned, so the key cannot change
        ' through this statement.
        Dim strSQL As String = "UPDATE [Orders]
SET [EmployeeID] = @EmployeeID, [OrderedDate] = @OrderedDate, [OrderInstructions] = @OrderInstructions, [OrderPackaged] = @OrderPackaged, [OrderPickup] = @OrderPickup, [OrderCheckoutDate] = @OrderCheckoutDate, [OrderInactive] = @OrderInactive, [OrderNo] = @OrderNo, [OrderHalfPackaged] = @OrderHalfPackaged, [CompanyID] = @CompanyID, [OrderNote] = @OrderNote, [OrderDelivery] = @OrderDelivery, [OrderExported] = @OrderExported, [OrderReady] = @OrderReady, [OrderHookCount] = @OrderHookCount, [OrderCartonCount] = @OrderCartonCount, [OrderAccountID] = @OrderAccountID, [OrderSlip] = @OrderSlip, [OrderLockDateTime] = @OrderLockDateTime, [OrderLocked] = @OrderLocked, [OrdersLocationID] = @OrdersLocationID, [OrderPrinted] = @OrderPrinted, [CreditInvoiceNum] = @CreditInvoiceNum, [CreditNote] = @CreditNote, [CreditReasonID] = @CreditReasonID, [SalesRepID] = @SalesRepID, [FreightCompanyID] = @FreightCompanyID, [OrderDiscount] = @OrderDiscount, [OrderUploaded] = @OrderUploaded, [OrderUpdatePackedDate] = @OrderUpdatePackedDate, [OrderItemsOrdered] = @OrderItemsOrdered, [OrderItemsPicked] = @OrderItemsPicked, [OrderTotal] = @OrderTotal, [OrderExportedDate] = @OrderExportedDate, [OrderSource] = @OrderSource, [OrderTotalInc] = @OrderTotalInc, [OrderCreditID] = @OrderCreditID, [OrderFreshCarton] = @OrderFreshCarton, [OrderFrozenCarton] = @OrderFrozenCarton, [OrderPalletCount] = @OrderPalletCount, [OrderIsFromStore] = @OrderIsFromStore, [OrderIsSync] = @OrderIsSync, [OrderMYOBInv] = @OrderMYOBInv, [OrderCreatedSource] = @OrderCreatedSource, [OrderRemoteID] = @OrderRemoteID, [OrderCompanyDiscount] = @OrderCompanyDiscount, [OrderPrintedDate] = @OrderPrintedDate, [OrderWeightPicked] = @OrderWeightPicked, [OrderExportedProDoc] = @OrderExportedProDoc, [OrderExportedDateProDoc] = @OrderExportedDateProDoc, [OrderExportedSalesForce] = @OrderExportedSalesForce, [OrderExportedDateSalesForce] = @OrderExportedDateSalesForce, [OrderFirstPrintedDateTime] = @OrderFirstPrintedDateTime, [SalesForceOrderSFID] = @SalesForceOrderSFID, [OrderPurchaseOrderNo] = @OrderPurchaseOrderNo, [OrderConNoteNo] = @OrderConNoteNo, [IsGroupInvoicing] = @IsGroupInvoicing, [OrderPOAUploaded] = @OrderPOAUploaded, [OrderASNUploaded] = @OrderASNUploaded, [OrderEmailedDate] = @OrderEmailedDate, [OrderUpdatedDate] = @OrderUpdatedDate, [OrderCurrencyCode] = @OrderCurrencyCode, [OrderExchangeRate] = @OrderExchangeRate, [OrderExchangeRateDate] = @OrderExchangeRateDate, [OrderExchangeRateDealNumber] = @OrderExchangeRateDealNumber, [OrderExchangeRateLocked] = @OrderExchangeRateLocked, [OrderPOReceiveConfirmed] = @OrderPOReceiveConfirmed, [OrderProcessed] = @OrderProcessed, [OrderProcessedDate] = @OrderProcessedDate, [OrderEmailed] = @OrderEmailed, [OrderASNNumber] = @OrderASNNumber, [IncotermID] = @IncotermID, [OrderEmailNotified] = @OrderEmailNotified, [OrderEmailNotifiedDate] = @OrderEmailNotifiedDate, [OrderApplyFreight] = @OrderApplyFreight, [OrderBuyerCode] = @OrderBuyerCode, [OrderSupplierCode] = @OrderSupplierCode, [OrderShipToDCCode] = @OrderShipToDCCode, [OrderVersionNo] = @OrderVersionNo, [OrderDeliveryDate] = @OrderDeliveryDate, [OrderLockMachine] = @OrderLockMachine, [OrderLockBy] = @OrderLockBy, [PaymentTermID] = @PaymentTermID, [OrderCreditDays] = @OrderCreditDays, [OrderPickSlipPrinted] = @OrderPickSlipPrinted, [OrderPickSlipPrintedDate] = @OrderPickSlipPrintedDate, [OrderExcludeReport] = @OrderExcludeReport, [OrderPriceReset] = @OrderPriceReset, [OrderPriceResetDate] = @OrderPriceResetDate, [ExternalOrderID] = @ExternalOrderID, [OrderConfirmationSMS] = @OrderConfirmationSMS, [OrderConfirmationSMSDate] = @OrderConfirmationSMSDate, [OrderExportedBC] = @OrderExportedBC, [OrderExportedBCDate] = @OrderExportedBCDate, [OrderManualDiscount] = @OrderManualDiscount, [OrderTypeID] = @OrderTypeID, [LinkedOrderID] = @LinkedOrderID, [PickUpLocation] = @PickUpLocation, [FuelLevyApplied] = @FuelLevyApplied, [ExportedQuickb2b] = @ExportedQuickb2b, [ExportedQuickb2bDate] = @ExportedQuickb2bDate, [Quickb2bOrderLocked] = @Quickb2bOrderLocked
WHERE ([OrderID] = @OrderID)"

        ' The command uses the same connection, transaction and timeout rules as the insert.
        ' Running the update inside the caller's transaction lets it be committed or rolled back
        ' together with other writes on that connection.
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        With scCommand.Parameters
            ' The key parameter is declared first only for readability. Binding is by name, so
            ' placing it elsewhere would not change which row is matched. Its Int type must agree
            ' with the OrderID value returned by the insert.
            .Add("@OrderID", SqlDbType.Int)
            ' These declarations repeat the insert's names and SqlDbType choices one for one. A
            ' type changed in only one command would let the same order value be stored
            ' differently depending on whether it was inserted or updated.
            .Add("@EmployeeID", SqlDbType.Int)
            .Add("@OrderedDate", SqlDbType.DateTime)
            .Add("@OrderInstructions", SqlDbType.VarChar)
            .Add("@OrderPackaged", SqlDbType.Bit)
            .Add("@OrderPickup", SqlDbType.Bit)
            .Add("@OrderCheckoutDate", SqlDbType.DateTime)
            .Add("@OrderInactive", SqlDbType.Bit)
            .Add("@OrderNo", SqlDbType.VarChar)
            .Add("@OrderHalfPackaged", SqlDbType.Bit)
            .Add("@CompanyID", SqlDbType.Int)
            .Add("@OrderNote", SqlDbType.VarChar)
            .Add("@OrderDelivery", SqlDbType.Bit)
            .Add("@OrderExported", SqlDbType.Bit)
            .Add("@OrderReady", SqlDbType.Bit)
            .Add("@OrderHookCount", SqlDbType.Int)
            .Add("@OrderCartonCount", SqlDbType.Int)
            .Add("@OrderAccountID", SqlDbType.VarChar)
            .Add("@OrderSlip", SqlDbType.Bit)
            .Add("@OrderLockDateTime", SqlDbType.DateTime)
            .Add("@OrderLocked", SqlDbType.Bit)
            .Add("@OrdersLocationID", SqlDbType.Int)
            .Add("@OrderPrinted", SqlDbType.Bit)
            .Add("@CreditInvoiceNum", SqlDbType.VarChar)
            .Add("@CreditNote", SqlDbType.VarChar)
            .Add("@CreditReasonID", SqlDbType.Int)
            .Add("@SalesRepID", SqlDbType.Int)
            .Add("@FreightCompanyID", SqlDbType.Int)
            .Add("@OrderDiscount", SqlDbType.SmallMoney)
            .Add("@OrderUploaded", SqlDbType.Bit)
            .Add("@OrderUpdatePackedDate", SqlDbType.DateTime)
            .Add("@OrderItemsOrdered", SqlDbType.Decimal)
            .Add("@OrderItemsPicked", SqlDbType.Decimal)
            .Add("@OrderTotal", SqlDbType.Decimal)
            .Add("@OrderExportedDate", SqlDbType.DateTime)
            .Add("@OrderSource", SqlDbType.NVarChar)
            .Add("@OrderTotalInc", SqlDbType.Decimal)
            .Add("@OrderCreditID", SqlDbType.Decimal)
            .Add("@OrderFreshCarton", SqlDbType.Int)
            .Add("@OrderFrozenCarton", SqlDbType.Int)
            .Add("@OrderPalletCount", SqlDbType.Int)
            .Add("@OrderIsFromStore", SqlDbType.Bit)
            .Add("@OrderIsSync", SqlDbType.Bit)
            .Add("@OrderMYOBInv", SqlDbType.NVarChar)
            .Add("@OrderCreatedSource", SqlDbType.NVarChar)
            .Add("@OrderRemoteID", SqlDbType.UniqueIdentifier)
            .Add("@OrderCompanyDiscount", SqlDbType.SmallMoney)
            .Add("@OrderPrintedDate", SqlDbType.DateTime)
            .Add("@OrderWeightPicked", SqlDbType.Decimal)
            .Add("@OrderExportedProDoc", SqlDbType.Bit)
            .Add("@OrderExportedDateProDoc", SqlDbType.DateTime)
            .Add("@OrderExportedSalesForce", SqlDbType.Bit)
            .Add("@OrderExportedDateSalesForce", SqlDbType.DateTime)
            .Add("@OrderFirstPrintedDateTime", SqlDbType.DateTime)
            .Add("@SalesForceOrderSFID", SqlDbType.NVarChar)
            .Add("@OrderPurchaseOrderNo", SqlDbType.NVarChar)
            .Add("@OrderConNoteNo", SqlDbType.NVarChar)
            .Add("@IsGroupInvoicing", SqlDbType.Bit)
            .Add("@OrderPOAUploaded", SqlDbType.Bit)
            .Add("@OrderASNUploaded", SqlDbType.Bit)
            .Add("@OrderEmailedDate", SqlDbType.DateTime)
            .Add("@OrderUpdatedDate", SqlDbType.DateTime)
            ' OrderCurrencyCode and the other unsized VarChar parameters are sized from the
            ' assigned value, as in the insert.
            .Add("@OrderCurrencyCode", SqlDbType.VarChar)
            .Add("@OrderExchangeRate", SqlDbType.Decimal)
            .Add("@OrderExchangeRateDate", SqlDbType.DateTime)
            .Add("@OrderExchangeRateDealNumber", SqlDbType.VarChar)
            .Add("@OrderExchangeRateLocked", SqlDbType.Bit)
            .Add("@OrderPOReceiveConfirmed", SqlDbType.Bit)
            .Add("@OrderProcessed", SqlDbType.Bit)
            .Add("@OrderProcessedDate", SqlDbType.DateTime)
            .Add("@OrderEmailed", SqlDbType.Bit)
            .Add("@OrderASNNumber", SqlDbType.VarChar)
            .Add("@IncotermID", SqlDbType.Int)
            .Add("@OrderEmailNotified", SqlDbType.Bit)
            .Add("@OrderEmailNotifiedDate", SqlDbType.DateTime)
            .Add("@OrderApplyFreight", SqlDbType.Bit)
            .Add("@OrderBuyerCode", SqlDbType.VarChar)
            .Add("@OrderSupplierCode", SqlDbType.VarChar)
            .Add("@OrderShipToDCCode", SqlDbType.VarChar)
            .Add("@OrderVersionNo", SqlDbType.VarChar)
            .Add("@OrderDeliveryDate", SqlDbType.DateTime)
            .Add("@OrderLockMachine", SqlDbType.VarChar)
            .Add("@OrderLockBy", SqlDbType.VarChar)
            .Add("@PaymentTermID", SqlDbType.Int)
            .Add("@OrderCreditDays", SqlDbType.VarChar)
            .Add("@OrderPickSlipPrinted", SqlDbType.Bit)
            .Add("@OrderPickSlipPrintedDate", SqlDbType.DateTime)
            .Add("@OrderExcludeReport", SqlDbType.Bit)
            .Add("@OrderPriceReset", SqlDbType.Bit)
            .Add("@OrderPriceResetDate", SqlDbType.DateTime)
            .Add("@ExternalOrderID", SqlDbType.NVarChar)
            .Add("@OrderConfirmationSMS", SqlDbType.Bit)
            .Add("@OrderConfirmationSMSDate", SqlDbType.DateTime)
            .Add("@OrderExportedBC", SqlDbType.Bit)
            .Add("@OrderExportedBCDate", SqlDbType.DateTime)
            .Add("@OrderManualDiscount", SqlDbType.Decimal)
            .Add("@OrderTypeID", SqlDbType.Int)
            .Add("@LinkedOrderID", SqlDbType.BigInt)
            .Add("@PickUpLocation", SqlDbType.NVarChar)
            .Add("@FuelLevyApplied", SqlDbType.Bit)
            .Add("@ExportedQuickb2b", SqlDbType.Bit)
            ' Kept as DateTime2 to match the insert, so this timestamp keeps the same range and
            ' precision on both paths.
            .Add("@ExportedQuickb2bDate", SqlDbType.DateTime2)
            .Add("@Quickb2bOrderLocked", SqlDbType.Bit)
        End With
        ' As with the insert, the caller owns executing and disposing the returned command.
        Return scCommand
    End Function
    Private Shared Function CreateDelete(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As SqlClient.SqlCommand

        ' Only the row matching the key is removed. A key that matches nothing deletes nothing and
        ' reports zero rows affected instead of an error. Nothing here deletes dependent rows, so
        ' any foreign key from other tables to this order is enforced by the database at
        ' execution.
        Dim strSQL As String = "DELETE FROM [Orders]
WHERE [OrderID] = @OrderID"

        ' Built with the same connection, transaction and timeout as the other two commands, so a
        ' delete can share one transaction with inserts and updates on that connection.
        Dim scCommand As New SqlClient.SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        With scCommand.Parameters
            ' The key uses the same Int type as in the update. If its Value stays Nothing,
            ' execution fails because the parameter counts as not supplied.
            .Add("@OrderID", SqlDbType.Int)
        End With
        ' Returned unexecuted, with execution and disposal left to the caller like the other two
        ' commands.
        Return scCommand
    End Function

End Class
