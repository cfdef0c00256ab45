Imports System.Data.SqlClient

Partial Friend Class Orders

    #Region "Private Shared Methods"

    ''' <summary>
    ''' Builds, but does not run, one MERGE that syncs the [#Source] temp table into [Orders] and
    ''' returns one row per affected row (OrderID, action, [__RecordIndex__]), the shape
    ''' ProcessMerge reads. The caller creates and fills [#Source] on this same connection. At least
    ''' one of blnInsert, blnUpdate or blnDelete must be True. When blnDelete is used with
    ''' partition fields, the caller adds one @&lt;field&gt; parameter per field.
    ''' </summary>
    Private Shared Function CreateBulkMerge(
            ByVal blnInsert As Boolean,
            ByVal blnUpdate As Boolean,
            ByVal blnDelete As Boolean,
            ByVal astrPartitionFields As String(),
            ByVal scConnection As SqlConnection,
            ByVal stTransaction As SqlTransaction) As SqlCommand

        ' The batch runs three statements in one command: it declares the @Output table variable,
        ' runs the MERGE, then selects from @Output. Rows are matched only on [OrderID]. A #Source
        ' row whose [OrderID] is NULL never matches, because NULL = NULL is not true in an ON
        ' clause, so it always falls to the NOT MATCHED BY TARGET branch. A source row whose
        ' [OrderID] is not found in [Orders] also lands there and is inserted under a new key
        ' rather than the one it carried. Each piece ends in vbCrLf so the appended clauses start
        ' on their own lines.
        Dim lstrBulkMerge As String = "" & _
            "DECLARE @Output TABLE([OrderID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
            "MERGE INTO [Orders] AS d" & vbCrLf & _
            "USING [#Source] AS s" & vbCrLf & _
            "ON (d.[OrderID] = s.[OrderID])" & vbCrLf

        ' Partition fields add extra equality terms to the ON clause, so a row matches only when
        ' its [OrderID] and every listed field agree. A row whose [OrderID] exists but whose
        ' partition value differs therefore counts as not matched, and is inserted if blnInsert is
        ' set. Nothing or an empty array adds no terms; BulkMergeAsync passes Nothing, so its
        ' merges match on [OrderID] alone. Each name is placed verbatim between square brackets,
        ' so it must be a column that exists in both [Orders] and [#Source].
        If ((Not (astrPartitionFields) Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
            ' The Join puts ") AND (" between the terms and the outer "(" and ")" close the ends.
            ' For example, {"CompanyID", "OrdersLocationID"} produces "AND (d.[CompanyID] =
            ' s.[CompanyID]) AND (d.[OrdersLocationID] = s.[OrdersLocationID])", and a single
            ' field produces one bracketed term with no joiner.
            lstrBulkMerge &= ("" & _
                    "AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select ("d.[" & strField & "] = s.[" & strField & "]")).ToArray) & ")" & vbCrLf)
        End If

        ' OrderID is left out of the column list, so each inserted row gets the key the table
        ' assigns; it reaches the caller through OUTPUT INSERTED.[OrderID].
        If blnInsert Then
            ' This branch covers every #Source row that found no [Orders] row under the ON clause,
            ' including new records uploaded with a NULL key. When blnInsert is False, such rows
            ' are skipped: they produce no output row, so their position in the caller's array
            ' gets no key written back.
            lstrBulkMerge &= "" & _
                    "WHEN NOT MATCHED BY TARGET" & vbCrLf
            ' The insert column list covers every #Source column except [OrderID] and
            ' [__RecordIndex__]. VALUES pairs with it purely by position, so both lists must keep
            ' the same order and length. A new column has to be added in five places to stay
            ' consistent: the CREATE TABLE for #Source, this list, the VALUES list, the change
            ' test and the UPDATE SET list.
            lstrBulkMerge &= "" & _
                    "    THEN INSERT ([EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup]," & _
                    " [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID]," & _
                    " [OrderNote], [OrderDelivery], [OrderExported], [OrderReady], [OrderHookCount]," & _
                    " [OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked]," & _
                    " [OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID]," & _
                    " [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrderUploaded], [OrderUpdatePackedDate]," & _
                    " [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource]," & _
                    " [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount]," & _
                    " [OrderIsFromStore], [OrderIsSync], [OrderMYOBInv], [OrderCreatedSource], [OrderRemoteID]," & _
                    " [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderExportedProDoc], [OrderExportedDateProDoc]," & _
                    " [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [OrderPurchaseOrderNo]," & _
                    " [OrderConNoteNo], [IsGroupInvoicing], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate]," & _
                    " [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber]," & _
                    " [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed]," & _
                    " [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight]," & _
                    " [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate]," & _
                    " [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays], [OrderPickSlipPrinted]," & _
                    " [OrderPickSlipPrintedDate], [OrderExcludeReport], [OrderPriceReset], [OrderPriceResetDate], [ExternalOrderID]," & _
                    " [OrderConfirmationSMS], [OrderConfirmationSMSDate], [OrderExportedBC], [OrderExportedBCDate], [OrderManualDiscount]," & _
                    " [OrderTypeID], [LinkedOrderID], [PickUpLocation], [FuelLevyApplied], [ExportedQuickb2b]," & _
                    " [ExportedQuickb2bDate], [Quickb2bOrderLocked])" & vbCrLf
            ' Each s.[...] value lands in the column at the same position in the list above. A
            ' swap between two entries of equal type would still run, but it would store values in
            ' the wrong columns. Because [__RecordIndex__] is not inserted, it stays only in
            ' #Source and comes back to the caller through OUTPUT.
            lstrBulkMerge &= "" & _
                    "    VALUES (s.[EmployeeID], s.[OrderedDate], s.[OrderInstructions], s.[OrderPackaged], s.[OrderPickup]," & _
                    " s.[OrderCheckoutDate], s.[OrderInactive], s.[OrderNo], s.[OrderHalfPackaged], s.[CompanyID]," & _
                    " s.[OrderNote], s.[OrderDelivery], s.[OrderExported], s.[OrderReady], s.[OrderHookCount]," & _
                    " s.[OrderCartonCount], s.[OrderAccountID], s.[OrderSlip], s.[OrderLockDateTime], s.[OrderLocked]," & _
                    " s.[OrdersLocationID], s.[OrderPrinted], s.[CreditInvoiceNum], s.[CreditNote], s.[CreditReasonID]," & _
                    " s.[SalesRepID], s.[FreightCompanyID], s.[OrderDiscount], s.[OrderUploaded], s.[OrderUpdatePackedDate]," & _
                    " s.[OrderItemsOrdered], s.[OrderItemsPicked], s.[OrderTotal], s.[OrderExportedDate], s.[OrderSource]," & _
                    " s.[OrderTotalInc], s.[OrderCreditID], s.[OrderFreshCarton], s.[OrderFrozenCarton], s.[OrderPalletCount]," & _
                    " s.[OrderIsFromStore], s.[OrderIsSync], s.[OrderMYOBInv], s.[OrderCreatedSource], s.[OrderRemoteID]," & _
                    " s.[OrderCompanyDiscount], s.[OrderPrintedDate], s.[OrderWeightPicked], s.[OrderExportedProDoc], s.[OrderExportedDateProDoc]," & _
                    " s.[OrderExportedSalesForce], s.[OrderExportedDateSalesForce], s.[OrderFirstPrintedDateTime], s.[SalesForceOrderSFID], s.[OrderPurchaseOrderNo]," & _
                    " s.[OrderConNoteNo], s.[IsGroupInvoicing], s.[OrderPOAUploaded], s.[OrderASNUploaded], s.[OrderEmailedDate]," & _
                    " s.[OrderUpdatedDate], s.[OrderCurrencyCode], s.[OrderExchangeRate], s.[OrderExchangeRateDate], s.[OrderExchangeRateDealNumber]," & _
                    " s.[OrderExchangeRateLocked], s.[OrderPOReceiveConfirmed], s.[OrderProcessed], s.[OrderProcessedDate], s.[OrderEmailed]," & _
                    " s.[OrderASNNumber], s.[IncotermID], s.[OrderEmailNotified], s.[OrderEmailNotifiedDate], s.[OrderApplyFreight]," & _
                    " s.[OrderBuyerCode], s.[OrderSupplierCode], s.[OrderShipToDCCode], s.[OrderVersionNo], s.[OrderDeliveryDate]," & _
                    " s.[OrderLockMachine], s.[OrderLockBy], s.[PaymentTermID], s.[OrderCreditDays], s.[OrderPickSlipPrinted]," & _
                    " s.[OrderPickSlipPrintedDate], s.[OrderExcludeReport], s.[OrderPriceReset], s.[OrderPriceResetDate], s.[ExternalOrderID]," & _
                    " s.[OrderConfirmationSMS], s.[OrderConfirmationSMSDate], s.[OrderExportedBC], s.[OrderExportedBCDate], s.[OrderManualDiscount]," & _
                    " s.[OrderTypeID], s.[LinkedOrderID], s.[PickUpLocation], s.[FuelLevyApplied], s.[ExportedQuickb2b]," & _
                    " s.[ExportedQuickb2bDate], s.[Quickb2bOrderLocked])" & vbCrLf
        End If

        ' NOT MATCHED BY SOURCE targets [Orders] rows that no #Source row matched. Without
        ' partition fields, that reaches every such row in the whole table, so the uploaded batch
        ' must hold every order that should remain. For a deleted row, the OUTPUT clause below
        ' yields a NULL INSERTED.[OrderID] and a NULL s.[__RecordIndex__]. ProcessMergeAsync
        ' therefore writes nothing back for it but still counts it as a delete.
        If blnDelete Then
            ' When partition fields are given, the delete is limited to target rows whose field
            ' equals a parameter rather than a source column, since a target-only row has no
            ' source values to compare against. The returned command carries no parameters, so
            ' executing it before the caller adds them fails with an undeclared-variable error
            ' from SQL Server.
            If ((Not (astrPartitionFields) Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
                ' For example, {"CompanyID"} produces "WHEN NOT MATCHED BY SOURCE AND
                ' (d.[CompanyID] = @CompanyID)". Only that company's unmatched rows are deleted,
                ' and rows of other companies are untouched even though the batch holds none of
                ' them. Several fields are joined with AND, so a row must equal every parameter to
                ' be removed.
                lstrBulkMerge &= ("" & _
                        "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select ("d.[" & strField & "] = @" & strField)).ToArray) & ")" & vbCrLf)
            Else
                ' With no partition filter, the delete condition is unconditional. Passing
                ' blnDelete True with a partial batch removes every order not in that batch.
                lstrBulkMerge &= "" & _
                        "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            ' THEN DELETE is appended once after either header, so both forms of the NOT MATCHED
            ' BY SOURCE clause share the same action.
            lstrBulkMerge &= "" & _
                    "    THEN DELETE" & vbCrLf
        End If

        ' A matched row is updated only when at least one column differs; two NULLs count as equal.
        If blnUpdate Then
            ' Each term is true only when the pair differs: one side NULL and the other not, or
            ' both set and unequal. For example, d NULL and s 5 makes both inner tests false, so
            ' NOT gives true and the row is updated; d 5 and s 5 makes the first test true, so
            ' that term is false. Text columns compare under COLLATE DATABASE_DEFAULT on both
            ' sides, so #Source text columns and [Orders] text columns compare under one
            ' collation. Under a case-insensitive collation, a change only in letter case is not
            ' seen as a difference.
            lstrBulkMerge &= "" & _
                    "WHEN MATCHED AND (" & _
                    "(NOT ((d.[EmployeeID] IS NOT NULL AND s.[EmployeeID] IS NOT NULL AND d.[EmployeeID] = s.[EmployeeID]) OR (d.[EmployeeID] IS NULL AND s.[EmployeeID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderedDate] IS NOT NULL AND s.[OrderedDate] IS NOT NULL AND d.[OrderedDate] = s.[OrderedDate]) OR (d.[OrderedDate] IS NULL AND s.[OrderedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderInstructions] IS NOT NULL AND s.[OrderInstructions] IS NOT NULL AND d.[OrderInstructions] COLLATE DATABASE_DEFAULT = s.[OrderInstructions] COLLATE DATABASE_DEFAULT) OR (d.[OrderInstructions] IS NULL AND s.[OrderInstructions] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPackaged] IS NOT NULL AND s.[OrderPackaged] IS NOT NULL AND d.[OrderPackaged] = s.[OrderPackaged]) OR (d.[OrderPackaged] IS NULL AND s.[OrderPackaged] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPickup] IS NOT NULL AND s.[OrderPickup] IS NOT NULL AND d.[OrderPickup] = s.[OrderPickup]) OR (d.[OrderPickup] IS NULL AND s.[OrderPickup] IS NULL)))" & _
                    " OR (NOT ((d.[OrderCheckoutDate] IS NOT NULL AND s.[OrderCheckoutDate] IS NOT NULL AND d.[OrderCheckoutDate] = s.[OrderCheckoutDate]) OR (d.[OrderCheckoutDate] IS NULL AND s.[OrderCheckoutDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderInactive] IS NOT NULL AND s.[OrderInactive] IS NOT NULL AND d.[OrderInactive] = s.[OrderInactive]) OR (d.[OrderInactive] IS NULL AND s.[OrderInactive] IS NULL)))" & _
                    " OR (NOT ((d.[OrderNo] IS NOT NULL AND s.[OrderNo] IS NOT NULL AND d.[OrderNo] COLLATE DATABASE_DEFAULT = s.[OrderNo] COLLATE DATABASE_DEFAULT) OR (d.[OrderNo] IS NULL AND s.[OrderNo] IS NULL)))" & _
                    " OR (NOT ((d.[OrderHalfPackaged] IS NOT NULL AND s.[OrderHalfPackaged] IS NOT NULL AND d.[OrderHalfPackaged] = s.[OrderHalfPackaged]) OR (d.[OrderHalfPackaged] IS NULL AND s.[OrderHalfPackaged] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyID] IS NOT NULL AND s.[CompanyID] IS NOT NULL AND d.[CompanyID] = s.[CompanyID]) OR (d.[CompanyID] IS NULL AND s.[CompanyID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderNote] IS NOT NULL AND s.[OrderNote] IS NOT NULL AND d.[OrderNote] COLLATE DATABASE_DEFAULT = s.[OrderNote] COLLATE DATABASE_DEFAULT) OR (d.[OrderNote] IS NULL AND s.[OrderNote] IS NULL)))" & _
                    " OR (NOT ((d.[OrderDelivery] IS NOT NULL AND s.[OrderDelivery] IS NOT NULL AND d.[OrderDelivery] = s.[OrderDelivery]) OR (d.[OrderDelivery] IS NULL AND s.[OrderDelivery] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExported] IS NOT NULL AND s.[OrderExported] IS NOT NULL AND d.[OrderExported] = s.[OrderExported]) OR (d.[OrderExported] IS NULL AND s.[OrderExported] IS NULL)))" & _
                    " OR (NOT ((d.[OrderReady] IS NOT NULL AND s.[OrderReady] IS NOT NULL AND d.[OrderReady] = s.[OrderReady]) OR (d.[OrderReady] IS NULL AND s.[OrderReady] IS NULL)))" & _
                    " OR (NOT ((d.[OrderHookCount] IS NOT NULL AND s.[OrderHookCount] IS NOT NULL AND d.[OrderHookCount] = s.[OrderHookCount]) OR (d.[OrderHookCount] IS NULL AND s.[OrderHookCount] IS NULL)))" & _
                    " OR (NOT ((d.[OrderCartonCount] IS NOT NULL AND s.[OrderCartonCount] IS NOT NULL AND d.[OrderCartonCount] = s.[OrderCartonCount]) OR (d.[OrderCartonCount] IS NULL AND s.[OrderCartonCount] IS NULL)))" & _
                    " OR (NOT ((d.[OrderAccountID] IS NOT NULL AND s.[OrderAccountID] IS NOT NULL AND d.[OrderAccountID] COLLATE DATABASE_DEFAULT = s.[OrderAccountID] COLLATE DATABASE_DEFAULT) OR (d.[OrderAccountID] IS NULL AND s.[OrderAccountID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderSlip] IS NOT NULL AND s.[OrderSlip] IS NOT NULL AND d.[OrderSlip] = s.[OrderSlip]) OR (d.[OrderSlip] IS NULL AND s.[OrderSlip] IS NULL)))" & _
                    " OR (NOT ((d.[OrderLockDateTime] IS NOT NULL AND s.[OrderLockDateTime] IS NOT NULL AND d.[OrderLockDateTime] = s.[OrderLockDateTime]) OR (d.[OrderLockDateTime] IS NULL AND s.[OrderLockDateTime] IS NULL)))" & _
                    " OR (NOT ((d.[OrderLocked] IS NOT NULL AND s.[OrderLocked] IS NOT NULL AND d.[OrderLocked] = s.[OrderLocked]) OR (d.[OrderLocked] IS NULL AND s.[OrderLocked] IS NULL)))" & _
                    " OR (NOT ((d.[OrdersLocationID] IS NOT NULL AND s.[OrdersLocationID] IS NOT NULL AND d.[OrdersLocationID] = s.[OrdersLocationID]) OR (d.[OrdersLocationID] IS NULL AND s.[OrdersLocationID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPrinted] IS NOT NULL AND s.[OrderPrinted] IS NOT NULL AND d.[OrderPrinted] = s.[OrderPrinted]) OR (d.[OrderPrinted] IS NULL AND s.[OrderPrinted] IS NULL)))" & _
                    " OR (NOT ((d.[CreditInvoiceNum] IS NOT NULL AND s.[CreditInvoiceNum] IS NOT NULL AND d.[CreditInvoiceNum] COLLATE DATABASE_DEFAULT = s.[CreditInvoiceNum] COLLATE DATABASE_DEFAULT) OR (d.[CreditInvoiceNum] IS NULL AND s.[CreditInvoiceNum] IS NULL)))" & _
                    " OR (NOT ((d.[CreditNote] IS NOT NULL AND s.[CreditNote] IS NOT NULL AND d.[CreditNote] COLLATE DATABASE_DEFAULT = s.[CreditNote] COLLATE DATABASE_DEFAULT) OR (d.[CreditNote] IS NULL AND s.[CreditNote] IS NULL)))" & _
                    " OR (NOT ((d.[CreditReasonID] IS NOT NULL AND s.[CreditReasonID] IS NOT NULL AND d.[CreditReasonID] = s.[CreditReasonID]) OR (d.[CreditReasonID] IS NULL AND s.[CreditReasonID] IS NULL)))" & _
                    " OR (NOT ((d.[SalesRepID] IS NOT NULL AND s.[SalesRepID] IS NOT NULL AND d.[SalesRepID] = s.[SalesRepID]) OR (d.[SalesRepID] IS NULL AND s.[SalesRepID] IS NULL)))" & _
                    " OR (NOT ((d.[FreightCompanyID] IS NOT NULL AND s.[FreightCompanyID] IS NOT NULL AND d.[FreightCompanyID] = s.[FreightCompanyID]) OR (d.[FreightCompanyID] IS NULL AND s.[FreightCompanyID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderDiscount] IS NOT NULL AND s.[OrderDiscount] IS NOT NULL AND d.[OrderDiscount] = s.[OrderDiscount]) OR (d.[OrderDiscount] IS NULL AND s.[OrderDiscount] IS NULL)))" & _
                    " OR (NOT ((d.[OrderUploaded] IS NOT NULL AND s.[OrderUploaded] IS NOT NULL AND d.[OrderUploaded] = s.[OrderUploaded]) OR (d.[OrderUploaded] IS NULL AND s.[OrderUploaded] IS NULL)))" & _
                    " OR (NOT ((d.[OrderUpdatePackedDate] IS NOT NULL AND s.[OrderUpdatePackedDate] IS NOT NULL AND d.[OrderUpdatePackedDate] = s.[OrderUpdatePackedDate]) OR (d.[OrderUpdatePackedDate] IS NULL AND s.[OrderUpdatePackedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderItemsOrdered] IS NOT NULL AND s.[OrderItemsOrdered] IS NOT NULL AND d.[OrderItemsOrdered] = s.[OrderItemsOrdered]) OR (d.[OrderItemsOrdered] IS NULL AND s.[OrderItemsOrdered] IS NULL)))" & _
                    " OR (NOT ((d.[OrderItemsPicked] IS NOT NULL AND s.[OrderItemsPicked] IS NOT NULL AND d.[OrderItemsPicked] = s.[OrderItemsPicked]) OR (d.[OrderItemsPicked] IS NULL AND s.[OrderItemsPicked] IS NULL)))" & _
                    " OR (NOT ((d.[OrderTotal] IS NOT NULL AND s.[OrderTotal] IS NOT NULL AND d.[OrderTotal] = s.[OrderTotal]) OR (d.[OrderTotal] IS NULL AND s.[OrderTotal] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExportedDate] IS NOT NULL AND s.[OrderExportedDate] IS NOT NULL AND d.[OrderExportedDate] = s.[OrderExportedDate]) OR (d.[OrderExportedDate] IS NULL AND s.[OrderExportedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderSource] IS NOT NULL AND s.[OrderSource] IS NOT NULL AND d.[OrderSource] COLLATE DATABASE_DEFAULT = s.[OrderSource] COLLATE DATABASE_DEFAULT) OR (d.[OrderSource] IS NULL AND s.[OrderSource] IS NULL)))" & _
                    " OR (NOT ((d.[OrderTotalInc] IS NOT NULL AND s.[OrderTotalInc] IS NOT NULL AND d.[OrderTotalInc] = s.[OrderTotalInc]) OR (d.[OrderTotalInc] IS NULL AND s.[OrderTotalInc] IS NULL)))" & _
                    " OR (NOT ((d.[OrderCreditID] IS NOT NULL AND s.[OrderCreditID] IS NOT NULL AND d.[OrderCreditID] = s.[OrderCreditID]) OR (d.[OrderCreditID] IS NULL AND s.[OrderCreditID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderFreshCarton] IS NOT NULL AND s.[OrderFreshCarton] IS NOT NULL AND d.[OrderFreshCarton] = s.[OrderFreshCarton]) OR (d.[OrderFreshCarton] IS NULL AND s.[OrderFreshCarton] IS NULL)))" & _
                    " OR (NOT ((d.[OrderFrozenCarton] IS NOT NULL AND s.[OrderFrozenCarton] IS NOT NULL AND d.[OrderFrozenCarton] = s.[OrderFrozenCarton]) OR (d.[OrderFrozenCarton] IS NULL AND s.[OrderFrozenCarton] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPalletCount] IS NOT NULL AND s.[OrderPalletCount] IS NOT NULL AND d.[OrderPalletCount] = s.[OrderPalletCount]) OR (d.[OrderPalletCount] IS NULL AND s.[OrderPalletCount] IS NULL)))" & _
                    " OR (NOT ((d.[OrderIsFromStore] IS NOT NULL AND s.[OrderIsFromStore] IS NOT NULL AND d.[OrderIsFromStore] = s.[OrderIsFromStore]) OR (d.[OrderIsFromStore] IS NULL AND s.[OrderIsFromStore] IS NULL)))" & _
                    " OR (NOT ((d.[OrderIsSync] IS NOT NULL AND s.[OrderIsSync] IS NOT NULL AND d.[OrderIsSync] = s.[OrderIsSync]) OR (d.[OrderIsSync] IS NULL AND s.[OrderIsSync] IS NULL)))" & _
                    " OR (NOT ((d.[OrderMYOBInv] IS NOT NULL AND s.[OrderMYOBInv] IS NOT NULL AND d.[OrderMYOBInv] COLLATE DATABASE_DEFAULT = s.[OrderMYOBInv] COLLATE DATABASE_DEFAULT) OR (d.[OrderMYOBInv] IS NULL AND s.[OrderMYOBInv] IS NULL)))" & _
                    " OR (NOT ((d.[OrderCreatedSource] IS NOT NULL AND s.[OrderCreatedSource] IS NOT NULL AND d.[OrderCreatedSource] COLLATE DATABASE_DEFAULT = s.[OrderCreatedSource] COLLATE DATABASE_DEFAULT) OR (d.[OrderCreatedSource] IS NULL AND s.[OrderCreatedSource] IS NULL)))" & _
                    " OR (NOT ((d.[OrderRemoteID] IS NOT NULL AND s.[OrderRemoteID] IS NOT NULL AND d.[OrderRemoteID] = s.[OrderRemoteID]) OR (d.[OrderRemoteID] IS NULL AND s.[OrderRemoteID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderCompanyDiscount] IS NOT NULL AND s.[OrderCompanyDiscount] IS NOT NULL AND d.[OrderCompanyDiscount] = s.[OrderCompanyDiscount]) OR (d.[OrderCompanyDiscount] IS NULL AND s.[OrderCompanyDiscount] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPrintedDate] IS NOT NULL AND s.[OrderPrintedDate] IS NOT NULL AND d.[OrderPrintedDate] = s.[OrderPrintedDate]) OR (d.[OrderPrintedDate] IS NULL AND s.[OrderPrintedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderWeightPicked] IS NOT NULL AND s.[OrderWeightPicked] IS NOT NULL AND d.[OrderWeightPicked] = s.[OrderWeightPicked]) OR (d.[OrderWeightPicked] IS NULL AND s.[OrderWeightPicked] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExportedProDoc] IS NOT NULL AND s.[OrderExportedProDoc] IS NOT NULL AND d.[OrderExportedProDoc] = s.[OrderExportedProDoc]) OR (d.[OrderExportedProDoc] IS NULL AND s.[OrderExportedProDoc] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExportedDateProDoc] IS NOT NULL AND s.[OrderExportedDateProDoc] IS NOT NULL AND d.[OrderExportedDateProDoc] = s.[OrderExportedDateProDoc]) OR (d.[OrderExportedDateProDoc] IS NULL AND s.[OrderExportedDateProDoc] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExportedSalesForce] IS NOT NULL AND s.[OrderExportedSalesForce] IS NOT NULL AND d.[OrderExportedSalesForce] = s.[OrderExportedSalesForce]) OR (d.[OrderExportedSalesForce] IS NULL AND s.[OrderExportedSalesForce] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExportedDateSalesForce] IS NOT NULL AND s.[OrderExportedDateSalesForce] IS NOT NULL AND d.[OrderExportedDateSalesForce] = s.[OrderExportedDateSalesForce]) OR (d.[OrderExportedDateSalesForce] IS NULL AND s.[OrderExportedDateSalesForce] IS NULL)))" & _
                    " OR (NOT ((d.[OrderFirstPrintedDateTime] IS NOT NULL AND s.[OrderFirstPrintedDateTime] IS NOT NULL AND d.[OrderFirstPrintedDateTime] = s.[OrderFirstPrintedDateTime]) OR (d.[OrderFirstPrintedDateTime] IS NULL AND s.[OrderFirstPrintedDateTime] IS NULL)))" & _
                    " OR (NOT ((d.[SalesForceOrderSFID] IS NOT NULL AND s.[SalesForceOrderSFID] IS NOT NULL AND d.[SalesForceOrderSFID] COLLATE DATABASE_DEFAULT = s.[SalesForceOrderSFID] COLLATE DATABASE_DEFAULT) OR (d.[SalesForceOrderSFID] IS NULL AND s.[SalesForceOrderSFID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPurchaseOrderNo] IS NOT NULL AND s.[OrderPurchaseOrderNo] IS NOT NULL AND d.[OrderPurchaseOrderNo] COLLATE DATABASE_DEFAULT = s.[OrderPurchaseOrderNo] COLLATE DATABASE_DEFAULT) OR (d.[OrderPurchaseOrderNo] IS NULL AND s.[OrderPurchaseOrderNo] IS NULL)))" & _
                    " OR (NOT ((d.[OrderConNoteNo] IS NOT NULL AND s.[OrderConNoteNo] IS NOT NULL AND d.[OrderConNoteNo] COLLATE DATABASE_DEFAULT = s.[OrderConNoteNo] COLLATE DATABASE_DEFAULT) OR (d.[OrderConNoteNo] IS NULL AND s.[OrderConNoteNo] IS NULL)))" & _
                    " OR (NOT ((d.[IsGroupInvoicing] IS NOT NULL AND s.[IsGroupInvoicing] IS NOT NULL AND d.[IsGroupInvoicing] = s.[IsGroupInvoicing]) OR (d.[IsGroupInvoicing] IS NULL AND s.[IsGroupInvoicing] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPOAUploaded] IS NOT NULL AND s.[OrderPOAUploaded] IS NOT NULL AND d.[OrderPOAUploaded] = s.[OrderPOAUploaded]) OR (d.[OrderPOAUploaded] IS NULL AND s.[OrderPOAUploaded] IS NULL)))" & _
                    " OR (NOT ((d.[OrderASNUploaded] IS NOT NULL AND s.[OrderASNUploaded] IS NOT NULL AND d.[OrderASNUploaded] = s.[OrderASNUploaded]) OR (d.[OrderASNUploaded] IS NULL AND s.[OrderASNUploaded] IS NULL)))" & _
                    " OR (NOT ((d.[OrderEmailedDate] IS NOT NULL AND s.[OrderEmailedDate] IS NOT NULL AND d.[OrderEmailedDate] = s.[OrderEmailedDate]) OR (d.[OrderEmailedDate] IS NULL AND s.[OrderEmailedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderUpdatedDate] IS NOT NULL AND s.[OrderUpdatedDate] IS NOT NULL AND d.[OrderUpdatedDate] = s.[OrderUpdatedDate]) OR (d.[OrderUpdatedDate] IS NULL AND s.[OrderUpdatedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderCurrencyCode] IS NOT NULL AND s.[OrderCurrencyCode] IS NOT NULL AND d.[OrderCurrencyCode] COLLATE DATABASE_DEFAULT = s.[OrderCurrencyCode] COLLATE DATABASE_DEFAULT) OR (d.[OrderCurrencyCode] IS NULL AND s.[OrderCurrencyCode] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExchangeRate] IS NOT NULL AND s.[OrderExchangeRate] IS NOT NULL AND d.[OrderExchangeRate] = s.[OrderExchangeRate]) OR (d.[OrderExchangeRate] IS NULL AND s.[OrderExchangeRate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExchangeRateDate] IS NOT NULL AND s.[OrderExchangeRateDate] IS NOT NULL AND d.[OrderExchangeRateDate] = s.[OrderExchangeRateDate]) OR (d.[OrderExchangeRateDate] IS NULL AND s.[OrderExchangeRateDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExchangeRateDealNumber] IS NOT NULL AND s.[OrderExchangeRateDealNumber] IS NOT NULL AND d.[OrderExchangeRateDealNumber] COLLATE DATABASE_DEFAULT = s.[OrderExchangeRateDealNumber] COLLATE DATABASE_DEFAULT) OR (d.[OrderExchangeRateDealNumber] IS NULL AND s.[OrderExchangeRateDealNumber] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExchangeRateLocked] IS NOT NULL AND s.[OrderExchangeRateLocked] IS NOT NULL AND d.[OrderExchangeRateLocked] = s.[OrderExchangeRateLocked]) OR (d.[OrderExchangeRateLocked] IS NULL AND s.[OrderExchangeRateLocked] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPOReceiveConfirmed] IS NOT NULL AND s.[OrderPOReceiveConfirmed] IS NOT NULL AND d.[OrderPOReceiveConfirmed] = s.[OrderPOReceiveConfirmed]) OR (d.[OrderPOReceiveConfirmed] IS NULL AND s.[OrderPOReceiveConfirmed] IS NULL)))" & _
                    " OR (NOT ((d.[OrderProcessed] IS NOT NULL AND s.[OrderProcessed] IS NOT NULL AND d.[OrderProcessed] = s.[OrderProcessed]) OR (d.[OrderProcessed] IS NULL AND s.[OrderProcessed] IS NULL)))" & _
                    " OR (NOT ((d.[OrderProcessedDate] IS NOT NULL AND s.[OrderProcessedDate] IS NOT NULL AND d.[OrderProcessedDate] = s.[OrderProcessedDate]) OR (d.[OrderProcessedDate] IS NULL AND s.[OrderProcessedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderEmailed] IS NOT NULL AND s.[OrderEmailed] IS NOT NULL AND d.[OrderEmailed] = s.[OrderEmailed]) OR (d.[OrderEmailed] IS NULL AND s.[OrderEmailed] IS NULL)))" & _
                    " OR (NOT ((d.[OrderASNNumber] IS NOT NULL AND s.[OrderASNNumber] IS NOT NULL AND d.[OrderASNNumber] COLLATE DATABASE_DEFAULT = s.[OrderASNNumber] COLLATE DATABASE_DEFAULT) OR (d.[OrderASNNumber] IS NULL AND s.[OrderASNNumber] IS NULL)))" & _
                    " OR (NOT ((d.[IncotermID] IS NOT NULL AND s.[IncotermID] IS NOT NULL AND d.[IncotermID] = s.[IncotermID]) OR (d.[IncotermID] IS NULL AND s.[IncotermID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderEmailNotified] IS NOT NULL AND s.[OrderEmailNotified] IS NOT NULL AND d.[OrderEmailNotified] = s.[OrderEmailNotified]) OR (d.[OrderEmailNotified] IS NULL AND s.[OrderEmailNotified] IS NULL)))" & _
                    " OR (NOT ((d.[OrderEmailNotifiedDate] IS NOT NULL AND s.[OrderEmailNotifiedDate] IS NOT NULL AND d.[OrderEmailNotifiedDate] = s.[OrderEmailNotifiedDate]) OR (d.[OrderEmailNotifiedDate] IS NULL AND s.[OrderEmailNotifiedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderApplyFreight] IS NOT NULL AND s.[OrderApplyFreight] IS NOT NULL AND d.[OrderApplyFreight] = s.[OrderApplyFreight]) OR (d.[OrderApplyFreight] IS NULL AND s.[OrderApplyFreight] IS NULL)))" & _
                    " OR (NOT ((d.[OrderBuyerCode] IS NOT NULL AND s.[OrderBuyerCode] IS NOT NULL AND d.[OrderBuyerCode] COLLATE DATABASE_DEFAULT = s.[OrderBuyerCode] COLLATE DATABASE_DEFAULT) OR (d.[OrderBuyerCode] IS NULL AND s.[OrderBuyerCode] IS NULL)))" & _
                    " OR (NOT ((d.[OrderSupplierCode] IS NOT NULL AND s.[OrderSupplierCode] IS NOT NULL AND d.[OrderSupplierCode] COLLATE DATABASE_DEFAULT = s.[OrderSupplierCode] COLLATE DATABASE_DEFAULT) OR (d.[OrderSupplierCode] IS NULL AND s.[OrderSupplierCode] IS NULL)))" & _
                    " OR (NOT ((d.[OrderShipToDCCode] IS NOT NULL AND s.[OrderShipToDCCode] IS NOT NULL AND d.[OrderShipToDCCode] COLLATE DATABASE_DEFAULT = s.[OrderShipToDCCode] COLLATE DATABASE_DEFAULT) OR (d.[OrderShipToDCCode] IS NULL AND s.[OrderShipToDCCode] IS NULL)))" & _
                    " OR (NOT ((d.[OrderVersionNo] IS NOT NULL AND s.[OrderVersionNo] IS NOT NULL AND d.[OrderVersionNo] COLLATE DATABASE_DEFAULT = s.[OrderVersionNo] COLLATE DATABASE_DEFAULT) OR (d.[OrderVersionNo] IS NULL AND s.[OrderVersionNo] IS NULL)))" & _
                    " OR (NOT ((d.[OrderDeliveryDate] IS NOT NULL AND s.[OrderDeliveryDate] IS NOT NULL AND d.[OrderDeliveryDate] = s.[OrderDeliveryDate]) OR (d.[OrderDeliveryDate] IS NULL AND s.[OrderDeliveryDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderLockMachine] IS NOT NULL AND s.[OrderLockMachine] IS NOT NULL AND d.[OrderLockMachine] COLLATE DATABASE_DEFAULT = s.[OrderLockMachine] COLLATE DATABASE_DEFAULT) OR (d.[OrderLockMachine] IS NULL AND s.[OrderLockMachine] IS NULL)))" & _
                    " OR (NOT ((d.[OrderLockBy] IS NOT NULL AND s.[OrderLockBy] IS NOT NULL AND d.[OrderLockBy] COLLATE DATABASE_DEFAULT = s.[OrderLockBy] COLLATE DATABASE_DEFAULT) OR (d.[OrderLockBy] IS NULL AND s.[OrderLockBy] IS NULL)))" & _
                    " OR (NOT ((d.[PaymentTermID] IS NOT NULL AND s.[PaymentTermID] IS NOT NULL AND d.[PaymentTermID] = s.[PaymentTermID]) OR (d.[PaymentTermID] IS NULL AND s.[PaymentTermID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderCreditDays] IS NOT NULL AND s.[OrderCreditDays] IS NOT NULL AND d.[OrderCreditDays] COLLATE DATABASE_DEFAULT = s.[OrderCreditDays] COLLATE DATABASE_DEFAULT) OR (d.[OrderCreditDays] IS NULL AND s.[OrderCreditDays] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPickSlipPrinted] IS NOT NULL AND s.[OrderPickSlipPrinted] IS NOT NULL AND d.[OrderPickSlipPrinted] = s.[OrderPickSlipPrinted]) OR (d.[OrderPickSlipPrinted] IS NULL AND s.[OrderPickSlipPrinted] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPickSlipPrintedDate] IS NOT NULL AND s.[OrderPickSlipPrintedDate] IS NOT NULL AND d.[OrderPickSlipPrintedDate] = s.[OrderPickSlipPrintedDate]) OR (d.[OrderPickSlipPrintedDate] IS NULL AND s.[OrderPickSlipPrintedDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExcludeReport] IS NOT NULL AND s.[OrderExcludeReport] IS NOT NULL AND d.[OrderExcludeReport] = s.[OrderExcludeReport]) OR (d.[OrderExcludeReport] IS NULL AND s.[OrderExcludeReport] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPriceReset] IS NOT NULL AND s.[OrderPriceReset] IS NOT NULL AND d.[OrderPriceReset] = s.[OrderPriceReset]) OR (d.[OrderPriceReset] IS NULL AND s.[OrderPriceReset] IS NULL)))" & _
                    " OR (NOT ((d.[OrderPriceResetDate] IS NOT NULL AND s.[OrderPriceResetDate] IS NOT NULL AND d.[OrderPriceResetDate] = s.[OrderPriceResetDate]) OR (d.[OrderPriceResetDate] IS NULL AND s.[OrderPriceResetDate] IS NULL)))" & _
                    " OR (NOT ((d.[ExternalOrderID] IS NOT NULL AND s.[ExternalOrderID] IS NOT NULL AND d.[ExternalOrderID] COLLATE DATABASE_DEFAULT = s.[ExternalOrderID] COLLATE DATABASE_DEFAULT) OR (d.[ExternalOrderID] IS NULL AND s.[ExternalOrderID] IS NULL)))" & _
                    " OR (NOT ((d.[OrderConfirmationSMS] IS NOT NULL AND s.[OrderConfirmationSMS] IS NOT NULL AND d.[OrderConfirmationSMS] = s.[OrderConfirmationSMS]) OR (d.[OrderConfirmationSMS] IS NULL AND s.[OrderConfirmationSMS] IS NULL)))" & _
                    " OR (NOT ((d.[OrderConfirmationSMSDate] IS NOT NULL AND s.[OrderConfirmationSMSDate] IS NOT NULL AND d.[OrderConfirmationSMSDate] = s.[OrderConfirmationSMSDate]) OR (d.[OrderConfirmationSMSDate] IS NULL AND s.[OrderConfirmationSMSDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExportedBC] IS NOT NULL AND s.[OrderExportedBC] IS NOT NULL AND d.[OrderExportedBC] = s.[OrderExportedBC]) OR (d.[OrderExportedBC] IS NULL AND s.[OrderExportedBC] IS NULL)))" & _
                    " OR (NOT ((d.[OrderExportedBCDate] IS NOT NULL AND s.[OrderExportedBCDate] IS NOT NULL AND d.[OrderExportedBCDate] = s.[OrderExportedBCDate]) OR (d.[OrderExportedBCDate] IS NULL AND s.[OrderExportedBCDate] IS NULL)))" & _
                    " OR (NOT ((d.[OrderManualDiscount] IS NOT NULL AND s.[OrderManualDiscount] IS NOT NULL AND d.[OrderManualDiscount] = s.[OrderManualDiscount]) OR (d.[OrderManualDiscount] IS NULL AND s.[OrderManualDiscount] IS NULL)))" & _
                    " OR (NOT ((d.[OrderTypeID] IS NOT NULL AND s.[OrderTypeID] IS NOT NULL AND d.[OrderTypeID] = s.[OrderTypeID]) OR (d.[OrderTypeID] IS NULL AND s.[OrderTypeID] IS NULL)))" & _
                    " OR (NOT ((d.[LinkedOrderID] IS NOT NULL AND s.[LinkedOrderID] IS NOT NULL AND d.[LinkedOrderID] = s.[LinkedOrderID]) OR (d.[LinkedOrderID] IS NULL AND s.[LinkedOrderID] IS NULL)))" & _
                    " OR (NOT ((d.[PickUpLocation] IS NOT NULL AND s.[PickUpLocation] IS NOT NULL AND d.[PickUpLocation] COLLATE DATABASE_DEFAULT = s.[PickUpLocation] COLLATE DATABASE_DEFAULT) OR (d.[PickUpLocation] IS NULL AND s.[PickUpLocation] IS NULL)))" & _
                    " OR (NOT ((d.[FuelLevyApplied] IS NOT NULL AND s.[FuelLevyApplied] IS NOT NULL AND d.[FuelLevyApplied] = s.[FuelLevyApplied]) OR (d.[FuelLevyApplied] IS NULL AND s.[FuelLevyApplied] IS NULL)))" & _
                    " OR (NOT ((d.[ExportedQuickb2b] IS NOT NULL AND s.[ExportedQuickb2b] IS NOT NULL AND d.[ExportedQuickb2b] = s.[ExportedQuickb2b]) OR (d.[ExportedQuickb2b] IS NULL AND s.[ExportedQuickb2b] IS NULL)))" & _
                    " OR (NOT ((d.[ExportedQuickb2bDate] IS NOT NULL AND s.[ExportedQuickb2bDate] IS NOT NULL AND d.[ExportedQuickb2bDate] = s.[ExportedQuickb2bDate]) OR (d.[ExportedQuickb2bDate] IS NULL AND s.[ExportedQuickb2bDate] IS NULL)))" & _
                    " OR (NOT ((d.[Quickb2bOrderLocked] IS NOT NULL AND s.[Quickb2bOrderLocked] IS NOT NULL AND d.[Quickb2bOrderLocked] = s.[Quickb2bOrderLocked]) OR (d.[Quickb2bOrderLocked] IS NULL AND s.[Quickb2bOrderLocked] IS NULL)))" & _
                    ")" & vbCrLf
            ' SET copies every column from #Source except [OrderID], which is the match key, and
            ' [__RecordIndex__]. It must list the same columns as the change test above. A column
            ' checked there but missing here would trigger an update that changes nothing; a
            ' column set here but not checked would only be written when some other column
            ' changed. A matched row that passes no test, or any matched row when blnUpdate is
            ' False, produces no output row and so is not counted.
            lstrBulkMerge &= "" & _
                    "    THEN UPDATE SET d.[EmployeeID] = s.[EmployeeID], d.[OrderedDate] = s.[OrderedDate], d.[OrderInstructions] = s.[OrderInstructions]," & _
                    " d.[OrderPackaged] = s.[OrderPackaged], d.[OrderPickup] = s.[OrderPickup], d.[OrderCheckoutDate] = s.[OrderCheckoutDate]," & _
                    " d.[OrderInactive] = s.[OrderInactive], d.[OrderNo] = s.[OrderNo], d.[OrderHalfPackaged] = s.[OrderHalfPackaged]," & _
                    " d.[CompanyID] = s.[CompanyID], d.[OrderNote] = s.[OrderNote], d.[OrderDelivery] = s.[OrderDelivery]," & _
                    " d.[OrderExported] = s.[OrderExported], d.[OrderReady] = s.[OrderReady], d.[OrderHookCount] = s.[OrderHookCount]," & _
                    " d.[OrderCartonCount] = s.[OrderCartonCount], d.[OrderAccountID] = s.[OrderAccountID], d.[OrderSlip] = s.[OrderSlip]," & _
                    " d.[OrderLockDateTime] = s.[OrderLockDateTime], d.[OrderLocked] = s.[OrderLocked], d.[OrdersLocationID] = s.[OrdersLocationID]," & _
                    " d.[OrderPrinted] = s.[OrderPrinted], d.[CreditInvoiceNum] = s.[CreditInvoiceNum], d.[CreditNote] = s.[CreditNote]," & _
                    " d.[CreditReasonID] = s.[CreditReasonID], d.[SalesRepID] = s.[SalesRepID], d.[FreightCompanyID] = s.[FreightCompanyID]," & _
                    " d.[OrderDiscount] = s.[OrderDiscount], d.[OrderUploaded] = s.[OrderUploaded], d.[OrderUpdatePackedDate] = s.[OrderUpdatePackedDate]," & _
                    " d.[OrderItemsOrdered] = s.[OrderItemsOrdered], d.[OrderItemsPicked] = s.[OrderItemsPicked], d.[OrderTotal] = s.[OrderTotal]," & _
                    " d.[OrderExportedDate] = s.[OrderExportedDate], d.[OrderSource] = s.[OrderSource], d.[OrderTotalInc] = s.[OrderTotalInc]," & _
                    " d.[OrderCreditID] = s.[OrderCreditID], d.[OrderFreshCarton] = s.[OrderFreshCarton], d.[OrderFrozenCarton] = s.[OrderFrozenCarton]," & _
                    " d.[OrderPalletCount] = s.[OrderPalletCount], d.[OrderIsFromStore] = s.[OrderIsFromStore], d.[OrderIsSync] = s.[OrderIsSync]," & _
                    " d.[OrderMYOBInv] = s.[OrderMYOBInv], d.[OrderCreatedSource] = s.[OrderCreatedSource], d.[OrderRemoteID] = s.[OrderRemoteID]," & _
                    " d.[OrderCompanyDiscount] = s.[OrderCompanyDiscount], d.[OrderPrintedDate] = s.[OrderPrintedDate], d.[OrderWeightPicked] = s.[OrderWeightPicked]," & _
                    " d.[OrderExportedProDoc] = s.[OrderExportedProDoc], d.[OrderExportedDateProDoc] = s.[OrderExportedDateProDoc], d.[OrderExportedSalesForce] = s.[OrderExportedSalesForce]," & _
                    " d.[OrderExportedDateSalesForce] = s.[OrderExportedDateSalesForce], d.[OrderFirstPrintedDateTime] = s.[OrderFirstPrintedDateTime], d.[SalesForceOrderSFID] = s.[SalesForceOrderSFID]," & _
                    " d.[OrderPurchaseOrderNo] = s.[OrderPurchaseOrderNo], d.[OrderConNoteNo] = s.[OrderConNoteNo], d.[IsGroupInvoicing] = s.[IsGroupInvoicing]," & _
                    " d.[OrderPOAUploaded] = s.[OrderPOAUploaded], d.[OrderASNUploaded] = s.[OrderASNUploaded], d.[OrderEmailedDate] = s.[OrderEmailedDate]," & _
                    " d.[OrderUpdatedDate] = s.[OrderUpdatedDate], d.[OrderCurrencyCode] = s.[OrderCurrencyCode], d.[OrderExchangeRate] = s.[OrderExchangeRate]," & _
                    " d.[OrderExchangeRateDate] = s.[OrderExchangeRateDate], d.[OrderExchangeRateDealNumber] = s.[OrderExchangeRateDealNumber], d.[OrderExchangeRateLocked] = s.[OrderExchangeRateLocked]," & _
                    " d.[OrderPOReceiveConfirmed] = s.[OrderPOReceiveConfirmed], d.[OrderProcessed] = s.[OrderProcessed], d.[OrderProcessedDate] = s.[OrderProcessedDate]," & _
                    " d.[OrderEmailed] = s.[OrderEmailed], d.[OrderASNNumber] = s.[OrderASNNumber], d.[IncotermID] = s.[IncotermID]," & _
                    " d.[OrderEmailNotified] = s.[OrderEmailNotified], d.[OrderEmailNotifiedDate] = s.[OrderEmailNotifiedDate], d.[OrderApplyFreight] = s.[OrderApplyFreight]," & _
                    " d.[OrderBuyerCode] = s.[OrderBuyerCode], d.[OrderSupplierCode] = s.[OrderSupplierCode], d.[OrderShipToDCCode] = s.[OrderShipToDCCode]," & _
                    " d.[OrderVersionNo] = s.[OrderVersionNo], d.[OrderDeliveryDate] = s.[OrderDeliveryDate], d.[OrderLockMachine] = s.[OrderLockMachine]," & _
                    " d.[OrderLockBy] = s.[OrderLockBy], d.[PaymentTermID] = s.[PaymentTermID], d.[OrderCreditDays] = s.[OrderCreditDays]," & _
                    " d.[OrderPickSlipPrinted] = s.[OrderPickSlipPrinted], d.[OrderPickSlipPrintedDate] = s.[OrderPickSlipPrintedDate], d.[OrderExcludeReport] = s.[OrderExcludeReport]," & _
                    " d.[OrderPriceReset] = s.[OrderPriceReset], d.[OrderPriceResetDate] = s.[OrderPriceResetDate], d.[ExternalOrderID] = s.[ExternalOrderID]," & _
                    " d.[OrderConfirmationSMS] = s.[OrderConfirmationSMS], d.[OrderConfirmationSMSDate] = s.[OrderConfirmationSMSDate], d.[OrderExportedBC] = s.[OrderExportedBC]," & _
                    " d.[OrderExportedBCDate] = s.[OrderExportedBCDate], d.[OrderManualDiscount] = s.[OrderManualDiscount], d.[OrderTypeID] = s.[OrderTypeID]," & _
                    " d.[LinkedOrderID] = s.[LinkedOrderID], d.[PickUpLocation] = s.[PickUpLocation], d.[FuelLevyApplied] = s.[FuelLevyApplied]," & _
                    " d.[ExportedQuickb2b] = s.[ExportedQuickb2b], d.[ExportedQuickb2bDate] = s.[ExportedQuickb2bDate], d.[Quickb2bOrderLocked] = s.[Quickb2bOrderLocked]" & vbCrLf
        End If

        ' For each affected row, the OUTPUT clause writes the key, $action ('INSERT', 'UPDATE' or
        ' 'DELETE') and the source row's [__RecordIndex__] into @Output. For an update,
        ' INSERTED.[OrderID] is the existing key, and for a delete it is NULL. Sending the rows
        ' INTO a table variable rather than straight to the client keeps working when [Orders] has
        ' enabled triggers, which SQL Server rejects for a plain OUTPUT. The semicolon ends the
        ' MERGE statement, which T-SQL requires.
        lstrBulkMerge &= "" & _
            "OUTPUT INSERTED.[OrderID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        ' SELECT * returns the @Output columns in their declared order: key, action, record index.
        ' ProcessMergeAsync reads them as ordinals 0, 1 and 2, so reordering the DECLARE would
        ' break it. The rows come back in no guaranteed order, which does not matter because each
        ' row carries its own array position.
        lstrBulkMerge &= "SELECT * FROM @Output"

        ' The command is built but not run. The caller owns it and disposes of it, as
        ' BulkMergeAsync does with Using. It is bound to the same connection and transaction that
        ' created #Source, because a # table is visible only in that session. The timeout comes
        ' from SQLTIMEOUT, the same value the temp-table commands use.
        Return (New SqlCommand(lstrBulkMerge, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT})
    End Function

    #End Region

End Class
