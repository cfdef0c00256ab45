Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Friend Class Orders
    Implements INotifyPropertyChanged

#Region "Methods"

    ''' <summary>
    ''' Fills the save command by position, not by parameter name. The command must already hold at
    ''' least 103 parameters (indices 0 through 102) in exactly this order. A missing index throws.
    ''' A shifted or reordered parameter list writes values into the wrong columns with no error, as
    ''' long as the types still convert.
    ''' </summary>
    Protected Sub SetParamsUpdate(ByVal scCommand As SqlCommand)
        ' The order ID sits at index 0 here and in SetParamsDelete, so both commands must declare
        ' it first.
        scCommand.Parameters(0).Value = m_intOrderID
        ' Indices 0 to 9, 11 and 12 take their fields as they are. Only the If(... Is Nothing ...)
        ' lines turn an unset value into a database null.
        scCommand.Parameters(1).Value = m_intEmployeeID
        ' Index 2 gets the field with no conversion, so the parameter's declared type decides how
        ' it is sent; a value the column cannot hold fails when the command runs, not on this
        ' line.
        scCommand.Parameters(2).Value = m_dOrderedDate
        ' A string is sent exactly as held, with no trimming or length check, so any length limit
        ' is enforced only by the database when the command runs.
        scCommand.Parameters(3).Value = m_strOrderInstructions
        scCommand.Parameters(4).Value = m_blnOrderPackaged
        ' Indices 4, 5, 7 and 9 all take flags the same way; keep each at its index, since two
        ' flags swapped in the command still convert and no error shows the swap.
        scCommand.Parameters(5).Value = m_blnOrderPickup
        scCommand.Parameters(6).Value = m_dOrderCheckoutDate
        scCommand.Parameters(7).Value = m_blnOrderInactive
        ' The order number at index 8 is written like any other column value; only the order ID at
        ' index 0 is shared with the delete command.
        scCommand.Parameters(8).Value = m_strOrderNo
        scCommand.Parameters(9).Value = m_blnOrderHalfPackaged
        ' This pattern covers every optional field from here on: an unset value becomes
        ' DBNull.Value, which stores a database null. If Value is left as Nothing instead,
        ' SqlClient treats the parameter as not supplied, and a stored procedure with no default
        ' for it fails. The CType to Object gives both branches of If a common type; without it,
        ' Option Strict finds no single result type for DBNull and the field. A field that holds a
        ' value is boxed as that plain value.
        scCommand.Parameters(10).Value = If(m_intCompanyID Is Nothing, DBNull.Value, CType(m_intCompanyID, Object))
        ' Index 11 sits between two DBNull-mapped indices but is assigned directly, so a field
        ' inserted near here must match the direct or mapped style of the column it feeds.
        scCommand.Parameters(11).Value = m_strOrderNote
        scCommand.Parameters(12).Value = m_blnOrderDelivery
        ' If m_blnOrderExported holds False, Is Nothing is False and the parameter gets a boxed
        ' False; the database therefore stores false, not null, so false and unset stay distinct.
        scCommand.Parameters(13).Value = If(m_blnOrderExported Is Nothing, DBNull.Value, CType(m_blnOrderExported, Object))
        scCommand.Parameters(14).Value = If(m_blnOrderReady Is Nothing, DBNull.Value, CType(m_blnOrderReady, Object))
        ' A hook count of 0 is sent as 0, and only an unset count becomes null; code that reads
        ' the order back can tell "no hooks" from "not counted".
        scCommand.Parameters(15).Value = If(m_intOrderHookCount Is Nothing, DBNull.Value, CType(m_intOrderHookCount, Object))
        scCommand.Parameters(16).Value = If(m_intOrderCartonCount Is Nothing, DBNull.Value, CType(m_intOrderCartonCount, Object))
        ' For a string field, Is Nothing tests only for a missing reference, so a string with zero
        ' characters is sent as that string, not as a database null.
        scCommand.Parameters(17).Value = If(m_strOrderAccountID Is Nothing, DBNull.Value, CType(m_strOrderAccountID, Object))
        scCommand.Parameters(18).Value = If(m_blnOrderSlip Is Nothing, DBNull.Value, CType(m_blnOrderSlip, Object))
        ' The lock time and the lock flag at index 20 are mapped independently, so one can be null
        ' while the other holds a value; nothing in this method keeps them consistent.
        scCommand.Parameters(19).Value = If(m_dOrderLockDateTime Is Nothing, DBNull.Value, CType(m_dOrderLockDateTime, Object))
        scCommand.Parameters(20).Value = If(m_blnOrderLocked Is Nothing, DBNull.Value, CType(m_blnOrderLocked, Object))
        ' An unset location ID becomes null here; the value is not checked against any location
        ' list before it is sent.
        scCommand.Parameters(21).Value = If(m_intOrdersLocationID Is Nothing, DBNull.Value, CType(m_intOrdersLocationID, Object))
        scCommand.Parameters(22).Value = If(m_blnOrderPrinted Is Nothing, DBNull.Value, CType(m_blnOrderPrinted, Object))
        scCommand.Parameters(23).Value = If(m_strCreditInvoiceNum Is Nothing, DBNull.Value, CType(m_strCreditInvoiceNum, Object))
        scCommand.Parameters(24).Value = If(m_strCreditNote Is Nothing, DBNull.Value, CType(m_strCreditNote, Object))
        scCommand.Parameters(25).Value = If(m_intCreditReasonID Is Nothing, DBNull.Value, CType(m_intCreditReasonID, Object))
        scCommand.Parameters(26).Value = If(m_intSalesRepID Is Nothing, DBNull.Value, CType(m_intSalesRepID, Object))
        scCommand.Parameters(27).Value = If(m_intFreightCompanyID Is Nothing, DBNull.Value, CType(m_intFreightCompanyID, Object))
        ' A discount of 0 is boxed and stored as 0, while an unset discount becomes null, so any
        ' total computed from these columns must handle both cases.
        scCommand.Parameters(28).Value = If(m_decOrderDiscount Is Nothing, DBNull.Value, CType(m_decOrderDiscount, Object))
        scCommand.Parameters(29).Value = If(m_blnOrderUploaded Is Nothing, DBNull.Value, CType(m_blnOrderUploaded, Object))
        scCommand.Parameters(30).Value = If(m_dOrderUpdatePackedDate Is Nothing, DBNull.Value, CType(m_dOrderUpdatePackedDate, Object))
        scCommand.Parameters(31).Value = If(m_decOrderItemsOrdered Is Nothing, DBNull.Value, CType(m_decOrderItemsOrdered, Object))
        scCommand.Parameters(32).Value = If(m_decOrderItemsPicked Is Nothing, DBNull.Value, CType(m_decOrderItemsPicked, Object))
        ' The order total at 33 and the inclusive total at 36 are sent as separate values; this
        ' method does not compute either from the other, so each must be set before saving.
        scCommand.Parameters(33).Value = If(m_decOrderTotal Is Nothing, DBNull.Value, CType(m_decOrderTotal, Object))
        scCommand.Parameters(34).Value = If(m_dOrderExportedDate Is Nothing, DBNull.Value, CType(m_dOrderExportedDate, Object))
        scCommand.Parameters(35).Value = If(m_strOrderSource Is Nothing, DBNull.Value, CType(m_strOrderSource, Object))
        scCommand.Parameters(36).Value = If(m_decOrderTotalInc Is Nothing, DBNull.Value, CType(m_decOrderTotalInc, Object))
        ' The credit ID is mapped like the other optional fields; whatever numeric value the field
        ' holds is sent without rounding or range checks.
        scCommand.Parameters(37).Value = If(m_decOrderCreditID Is Nothing, DBNull.Value, CType(m_decOrderCreditID, Object))
        scCommand.Parameters(38).Value = If(m_intOrderFreshCarton Is Nothing, DBNull.Value, CType(m_intOrderFreshCarton, Object))
        scCommand.Parameters(39).Value = If(m_intOrderFrozenCarton Is Nothing, DBNull.Value, CType(m_intOrderFrozenCarton, Object))
        scCommand.Parameters(40).Value = If(m_intOrderPalletCount Is Nothing, DBNull.Value, CType(m_intOrderPalletCount, Object))
        scCommand.Parameters(41).Value = If(m_blnOrderIsFromStore Is Nothing, DBNull.Value, CType(m_blnOrderIsFromStore, Object))
        scCommand.Parameters(42).Value = If(m_blnOrderIsSync Is Nothing, DBNull.Value, CType(m_blnOrderIsSync, Object))
        scCommand.Parameters(43).Value = If(m_strOrderMYOBInv Is Nothing, DBNull.Value, CType(m_strOrderMYOBInv, Object))
        scCommand.Parameters(44).Value = If(m_strOrderCreatedSource Is Nothing, DBNull.Value, CType(m_strOrderCreatedSource, Object))
        ' The remote ID at index 45 follows the same null rule; an unset ID is stored as null, so
        ' no placeholder value is sent.
        scCommand.Parameters(45).Value = If(m_gOrderRemoteID Is Nothing, DBNull.Value, CType(m_gOrderRemoteID, Object))
        scCommand.Parameters(46).Value = If(m_decOrderCompanyDiscount Is Nothing, DBNull.Value, CType(m_decOrderCompanyDiscount, Object))
        scCommand.Parameters(47).Value = If(m_dOrderPrintedDate Is Nothing, DBNull.Value, CType(m_dOrderPrintedDate, Object))
        scCommand.Parameters(48).Value = If(m_decOrderWeightPicked Is Nothing, DBNull.Value, CType(m_decOrderWeightPicked, Object))
        scCommand.Parameters(49).Value = If(m_blnOrderExportedProDoc Is Nothing, DBNull.Value, CType(m_blnOrderExportedProDoc, Object))
        scCommand.Parameters(50).Value = If(m_dOrderExportedDateProDoc Is Nothing, DBNull.Value, CType(m_dOrderExportedDateProDoc, Object))
        scCommand.Parameters(51).Value = If(m_blnOrderExportedSalesForce Is Nothing, DBNull.Value, CType(m_blnOrderExportedSalesForce, Object))
        ' Each exported flag and its matching date are separate parameters, for example 51 and 52;
        ' setting the flag without the date stores a null date beside it.
        scCommand.Parameters(52).Value = If(m_dOrderExportedDateSalesForce Is Nothing, DBNull.Value, CType(m_dOrderExportedDateSalesForce, Object))
        scCommand.Parameters(53).Value = If(m_dOrderFirstPrintedDateTime Is Nothing, DBNull.Value, CType(m_dOrderFirstPrintedDateTime, Object))
        scCommand.Parameters(54).Value = If(m_strSalesForceOrderSFID Is Nothing, DBNull.Value, CType(m_strSalesForceOrderSFID, Object))
        scCommand.Parameters(55).Value = If(m_strOrderPurchaseOrderNo Is Nothing, DBNull.Value, CType(m_strOrderPurchaseOrderNo, Object))
        scCommand.Parameters(56).Value = If(m_strOrderConNoteNo Is Nothing, DBNull.Value, CType(m_strOrderConNoteNo, Object))
        scCommand.Parameters(57).Value = If(m_blnIsGroupInvoicing Is Nothing, DBNull.Value, CType(m_blnIsGroupInvoicing, Object))
        scCommand.Parameters(58).Value = If(m_blnOrderPOAUploaded Is Nothing, DBNull.Value, CType(m_blnOrderPOAUploaded, Object))
        scCommand.Parameters(59).Value = If(m_blnOrderASNUploaded Is Nothing, DBNull.Value, CType(m_blnOrderASNUploaded, Object))
        scCommand.Parameters(60).Value = If(m_dOrderEmailedDate Is Nothing, DBNull.Value, CType(m_dOrderEmailedDate, Object))
        ' The updated date is sent only as held in the field; this method does not stamp the
        ' current time, so the caller must set it before saving if it should change.
        scCommand.Parameters(61).Value = If(m_dOrderUpdatedDate Is Nothing, DBNull.Value, CType(m_dOrderUpdatedDate, Object))
        scCommand.Parameters(62).Value = If(m_strOrderCurrencyCode Is Nothing, DBNull.Value, CType(m_strOrderCurrencyCode, Object))
        ' The exchange rate, its date at 64 and its deal number at 65 are each nullable on their
        ' own, so a partial set of these values can be stored.
        scCommand.Parameters(63).Value = If(m_decOrderExchangeRate Is Nothing, DBNull.Value, CType(m_decOrderExchangeRate, Object))
        scCommand.Parameters(64).Value = If(m_dOrderExchangeRateDate Is Nothing, DBNull.Value, CType(m_dOrderExchangeRateDate, Object))
        scCommand.Parameters(65).Value = If(m_strOrderExchangeRateDealNumber Is Nothing, DBNull.Value, CType(m_strOrderExchangeRateDealNumber, Object))
        scCommand.Parameters(66).Value = If(m_blnOrderExchangeRateLocked Is Nothing, DBNull.Value, CType(m_blnOrderExchangeRateLocked, Object))
        scCommand.Parameters(67).Value = If(m_blnOrderPOReceiveConfirmed Is Nothing, DBNull.Value, CType(m_blnOrderPOReceiveConfirmed, Object))
        scCommand.Parameters(68).Value = If(m_blnOrderProcessed Is Nothing, DBNull.Value, CType(m_blnOrderProcessed, Object))
        scCommand.Parameters(69).Value = If(m_dOrderProcessedDate Is Nothing, DBNull.Value, CType(m_dOrderProcessedDate, Object))
        scCommand.Parameters(70).Value = If(m_blnOrderEmailed Is Nothing, DBNull.Value, CType(m_blnOrderEmailed, Object))
        scCommand.Parameters(71).Value = If(m_strOrderASNNumber Is Nothing, DBNull.Value, CType(m_strOrderASNNumber, Object))
        ' The incoterm ID at index 72 is sent as held, and only an unset value maps to null; it is
        ' not validated here.
        scCommand.Parameters(72).Value = If(m_intIncotermID Is Nothing, DBNull.Value, CType(m_intIncotermID, Object))
        scCommand.Parameters(73).Value = If(m_blnOrderEmailNotified Is Nothing, DBNull.Value, CType(m_blnOrderEmailNotified, Object))
        scCommand.Parameters(74).Value = If(m_dOrderEmailNotifiedDate Is Nothing, DBNull.Value, CType(m_dOrderEmailNotifiedDate, Object))
        scCommand.Parameters(75).Value = If(m_blnOrderApplyFreight Is Nothing, DBNull.Value, CType(m_blnOrderApplyFreight, Object))
        scCommand.Parameters(76).Value = If(m_strOrderBuyerCode Is Nothing, DBNull.Value, CType(m_strOrderBuyerCode, Object))
        scCommand.Parameters(77).Value = If(m_strOrderSupplierCode Is Nothing, DBNull.Value, CType(m_strOrderSupplierCode, Object))
        scCommand.Parameters(78).Value = If(m_strOrderShipToDCCode Is Nothing, DBNull.Value, CType(m_strOrderShipToDCCode, Object))
        scCommand.Parameters(79).Value = If(m_strOrderVersionNo Is Nothing, DBNull.Value, CType(m_strOrderVersionNo, Object))
        scCommand.Parameters(80).Value = If(m_dOrderDeliveryDate Is Nothing, DBNull.Value, CType(m_dOrderDeliveryDate, Object))
        ' The lock machine and lock-by values at 81 and 82 are written on every save, so saving an
        ' order also rewrites its lock details with whatever these fields hold.
        scCommand.Parameters(81).Value = If(m_strOrderLockMachine Is Nothing, DBNull.Value, CType(m_strOrderLockMachine, Object))
        scCommand.Parameters(82).Value = If(m_strOrderLockBy Is Nothing, DBNull.Value, CType(m_strOrderLockBy, Object))
        scCommand.Parameters(83).Value = If(m_intPaymentTermID Is Nothing, DBNull.Value, CType(m_intPaymentTermID, Object))
        ' Credit days come from a string field, so the column receives text or null; any numeric
        ' conversion happens outside this method.
        scCommand.Parameters(84).Value = If(m_strOrderCreditDays Is Nothing, DBNull.Value, CType(m_strOrderCreditDays, Object))
        scCommand.Parameters(85).Value = If(m_blnOrderPickSlipPrinted Is Nothing, DBNull.Value, CType(m_blnOrderPickSlipPrinted, Object))
        scCommand.Parameters(86).Value = If(m_dOrderPickSlipPrintedDate Is Nothing, DBNull.Value, CType(m_dOrderPickSlipPrintedDate, Object))
        ' Indices 87, 88, 91, 95, 96 and 99 are set without the DBNull mapping, even though the
        ' optional fields around them use it. Whatever these fields hold is sent unchanged.
        scCommand.Parameters(87).Value = m_blnOrderExcludeReport
        ' Like index 87, this flag is assigned directly, so its value reaches the command with no
        ' null mapping.
        scCommand.Parameters(88).Value = m_blnOrderPriceReset
        scCommand.Parameters(89).Value = If(m_dOrderPriceResetDate Is Nothing, DBNull.Value, CType(m_dOrderPriceResetDate, Object))
        scCommand.Parameters(90).Value = If(m_strExternalOrderID Is Nothing, DBNull.Value, CType(m_strExternalOrderID, Object))
        ' The SMS flag is assigned directly while its date at index 92 uses the null mapping, so
        ' the flag and its date follow different rules when unset.
        scCommand.Parameters(91).Value = m_blnOrderConfirmationSMS
        scCommand.Parameters(92).Value = If(m_dOrderConfirmationSMSDate Is Nothing, DBNull.Value, CType(m_dOrderConfirmationSMSDate, Object))
        scCommand.Parameters(93).Value = If(m_blnOrderExportedBC Is Nothing, DBNull.Value, CType(m_blnOrderExportedBC, Object))
        scCommand.Parameters(94).Value = If(m_dOrderExportedBCDate Is Nothing, DBNull.Value, CType(m_dOrderExportedBCDate, Object))
        ' The manual discount is sent unchanged; a value of 0 reaches the database as 0, and no
        ' null mapping applies.
        scCommand.Parameters(95).Value = m_decOrderManualDiscount
        ' The order type ID at index 96 is passed as held, so a caller must set it before saving
        ' for the column to receive a meaningful value.
        scCommand.Parameters(96).Value = m_intOrderTypeID
        ' The linked order ID, when set, is boxed as its plain value; when unset it becomes null,
        ' meaning no linked order is stored.
        scCommand.Parameters(97).Value = If(m_lngLinkedOrderID Is Nothing, DBNull.Value, CType(m_lngLinkedOrderID, Object))
        scCommand.Parameters(98).Value = If(m_strPickUpLocation Is Nothing, DBNull.Value, CType(m_strPickUpLocation, Object))
        ' The fuel levy flag is the last directly assigned field, and like the others in that
        ' group it keeps whatever value the field holds.
        scCommand.Parameters(99).Value = m_blnFuelLevyApplied
        scCommand.Parameters(100).Value = If(m_blnExportedQuickb2b Is Nothing, DBNull.Value, CType(m_blnExportedQuickb2b, Object))
        scCommand.Parameters(101).Value = If(m_dExportedQuickb2bDate Is Nothing, DBNull.Value, CType(m_dExportedQuickb2bDate, Object))
        ' Index 102 is the highest set, so a new column means adding index 103 here and declaring
        ' its parameter in the same position in the command.
        scCommand.Parameters(102).Value = If(m_blnQuickb2bOrderLocked Is Nothing, DBNull.Value, CType(m_blnQuickb2bOrderLocked, Object))
    End Sub

    ''' <summary>
    ''' Only index 0 is set, with the order ID. Any other parameter the delete command declares
    ''' keeps whatever value it already has.
    ''' </summary>
    Protected Sub SetParamsDelete(ByVal scCommand As SqlCommand)
        ' An empty parameter collection makes this line throw; the value comes from the same field
        ' that SetParamsUpdate writes to index 0, so both commands target the same order.
        scCommand.Parameters(0).Value = m_intOrderID
    End Sub

#End Region

End Class
