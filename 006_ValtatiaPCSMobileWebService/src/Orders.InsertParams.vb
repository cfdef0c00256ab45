' Copies one order's backing fields into the positional parameters of a caller-built SqlCommand,
' so that the command can insert the order row. The caller creates the command and adds its
' parameters. SetParamsInsert writes only values, by index 0 through 101, so the order of the
' collection must match the field order here exactly. Fields that can hold Nothing become DBNull,
' and a few required fields are copied as they stand. Running the command is left to the caller
' after this method returns.
Imports System.Data.SqlClient
Imports Valtatia.Logging

Partial Class Orders
    Implements System.ComponentModel.INotifyPropertyChanged


#Region " Methods "

    ''' <summary>
    ''' Expects scCommand to hold at least 102 parameters, already in the insert's column order.
    ''' Values are matched by position only, so adding or removing a parameter on the command
    ''' without changing these indexes moves every later value into the wrong column. The method
    ''' does not run, clear or rebuild the command.
    ''' </summary>
    Protected Sub SetParamsInsert(ByVal scCommand As SqlCommand)

        ' Indexes 0 to 8, 10 and 11 are assigned straight from their fields, with no check for
        ' Nothing, so each value goes to the parameter exactly as the field holds it.
        scCommand.Parameters(0).Value = m_intEmployeeID
        scCommand.Parameters(1).Value = m_dOrderedDate

        ' Instructions, order number and note, at indexes 2, 7 and 10, are strings copied without
        ' the Nothing-to-DBNull step used for the later string fields.
        scCommand.Parameters(2).Value = m_strOrderInstructions
        scCommand.Parameters(3).Value = m_blnOrderPackaged
        scCommand.Parameters(4).Value = m_blnOrderPickup
        scCommand.Parameters(5).Value = m_dOrderCheckoutDate
        scCommand.Parameters(6).Value = m_blnOrderInactive
        scCommand.Parameters(7).Value = m_strOrderNo
        scCommand.Parameters(8).Value = m_blnOrderHalfPackaged
        ' If(x, Convert.DBNull) returns x when it is not Nothing, and DBNull otherwise. For
        ' example, with m_intCompanyID holding 42 the parameter gets 42, and with no value it gets
        ' DBNull, so the column is stored as SQL NULL.
        scCommand.Parameters(9).Value = (If(m_intCompanyID, Convert.DBNull))
        scCommand.Parameters(10).Value = m_strOrderNote
        scCommand.Parameters(11).Value = m_blnOrderDelivery
        scCommand.Parameters(12).Value = (If(m_blnOrderExported, Convert.DBNull))
        scCommand.Parameters(13).Value = (If(m_blnOrderReady, Convert.DBNull))
        scCommand.Parameters(14).Value = (If(m_intOrderHookCount, Convert.DBNull))
        scCommand.Parameters(15).Value = (If(m_intOrderCartonCount, Convert.DBNull))
        ' String fields use DBNull.Value instead of Convert.DBNull. Both refer to the single
        ' shared DBNull instance, so the result is the same: a string that is Nothing becomes
        ' NULL, and any other string is sent as text.
        scCommand.Parameters(16).Value = (If(m_strOrderAccountID, DBNull.Value))
        scCommand.Parameters(17).Value = (If(m_blnOrderSlip, Convert.DBNull))
        scCommand.Parameters(18).Value = (If(m_dOrderLockDateTime, Convert.DBNull))
        scCommand.Parameters(19).Value = (If(m_blnOrderLocked, Convert.DBNull))
        scCommand.Parameters(20).Value = (If(m_intOrdersLocationID, Convert.DBNull))
        scCommand.Parameters(21).Value = (If(m_blnOrderPrinted, Convert.DBNull))
        scCommand.Parameters(22).Value = (If(m_strCreditInvoiceNum, DBNull.Value))
        scCommand.Parameters(23).Value = (If(m_strCreditNote, DBNull.Value))
        scCommand.Parameters(24).Value = (If(m_intCreditReasonID, Convert.DBNull))
        scCommand.Parameters(25).Value = (If(m_intSalesRepID, Convert.DBNull))
        scCommand.Parameters(26).Value = (If(m_intFreightCompanyID, Convert.DBNull))
        scCommand.Parameters(27).Value = (If(m_decOrderDiscount, Convert.DBNull))
        scCommand.Parameters(28).Value = (If(m_blnOrderUploaded, Convert.DBNull))
        scCommand.Parameters(29).Value = (If(m_dOrderUpdatePackedDate, Convert.DBNull))
        ' Decimal amounts and counts pass through unchanged when present. This method does no
        ' rounding or scaling of them.
        scCommand.Parameters(30).Value = (If(m_decOrderItemsOrdered, Convert.DBNull))
        scCommand.Parameters(31).Value = (If(m_decOrderItemsPicked, Convert.DBNull))
        scCommand.Parameters(32).Value = (If(m_decOrderTotal, Convert.DBNull))
        scCommand.Parameters(33).Value = (If(m_dOrderExportedDate, Convert.DBNull))
        scCommand.Parameters(34).Value = (If(m_strOrderSource, DBNull.Value))
        scCommand.Parameters(35).Value = (If(m_decOrderTotalInc, Convert.DBNull))
        scCommand.Parameters(36).Value = (If(m_decOrderCreditID, Convert.DBNull))
        scCommand.Parameters(37).Value = (If(m_intOrderFreshCarton, Convert.DBNull))
        scCommand.Parameters(38).Value = (If(m_intOrderFrozenCarton, Convert.DBNull))
        scCommand.Parameters(39).Value = (If(m_intOrderPalletCount, Convert.DBNull))
        scCommand.Parameters(40).Value = (If(m_blnOrderIsFromStore, Convert.DBNull))
        scCommand.Parameters(41).Value = (If(m_blnOrderIsSync, Convert.DBNull))
        scCommand.Parameters(42).Value = (If(m_strOrderMYOBInv, DBNull.Value))
        scCommand.Parameters(43).Value = (If(m_strOrderCreatedSource, DBNull.Value))
        ' A nullable Guid follows the same rule: a set identifier is sent as the Guid, and an
        ' unset one as NULL.
        scCommand.Parameters(44).Value = (If(m_gOrderRemoteID, Convert.DBNull))
        scCommand.Parameters(45).Value = (If(m_decOrderCompanyDiscount, Convert.DBNull))
        scCommand.Parameters(46).Value = (If(m_dOrderPrintedDate, Convert.DBNull))
        scCommand.Parameters(47).Value = (If(m_decOrderWeightPicked, Convert.DBNull))
        scCommand.Parameters(48).Value = (If(m_blnOrderExportedProDoc, Convert.DBNull))
        scCommand.Parameters(49).Value = (If(m_dOrderExportedDateProDoc, Convert.DBNull))
        scCommand.Parameters(50).Value = (If(m_blnOrderExportedSalesForce, Convert.DBNull))
        scCommand.Parameters(51).Value = (If(m_dOrderExportedDateSalesForce, Convert.DBNull))
        scCommand.Parameters(52).Value = (If(m_dOrderFirstPrintedDateTime, Convert.DBNull))
        scCommand.Parameters(53).Value = (If(m_strSalesForceOrderSFID, DBNull.Value))
        scCommand.Parameters(54).Value = (If(m_strOrderPurchaseOrderNo, DBNull.Value))
        scCommand.Parameters(55).Value = (If(m_strOrderConNoteNo, DBNull.Value))
        scCommand.Parameters(56).Value = (If(m_blnIsGroupInvoicing, Convert.DBNull))
        scCommand.Parameters(57).Value = (If(m_blnOrderPOAUploaded, Convert.DBNull))
        scCommand.Parameters(58).Value = (If(m_blnOrderASNUploaded, Convert.DBNull))
        scCommand.Parameters(59).Value = (If(m_dOrderEmailedDate, Convert.DBNull))
        scCommand.Parameters(60).Value = (If(m_dOrderUpdatedDate, Convert.DBNull))
        scCommand.Parameters(61).Value = (If(m_strOrderCurrencyCode, DBNull.Value))
        scCommand.Parameters(62).Value = (If(m_decOrderExchangeRate, Convert.DBNull))
        scCommand.Parameters(63).Value = (If(m_dOrderExchangeRateDate, Convert.DBNull))
        scCommand.Parameters(64).Value = (If(m_strOrderExchangeRateDealNumber, DBNull.Value))
        scCommand.Parameters(65).Value = (If(m_blnOrderExchangeRateLocked, Convert.DBNull))
        scCommand.Parameters(66).Value = (If(m_blnOrderPOReceiveConfirmed, Convert.DBNull))
        scCommand.Parameters(67).Value = (If(m_blnOrderProcessed, Convert.DBNull))
        scCommand.Parameters(68).Value = (If(m_dOrderProcessedDate, Convert.DBNull))
        scCommand.Parameters(69).Value = (If(m_blnOrderEmailed, Convert.DBNull))
        scCommand.Parameters(70).Value = (If(m_strOrderASNNumber, DBNull.Value))
        scCommand.Parameters(71).Value = (If(m_intIncotermID, Convert.DBNull))
        scCommand.Parameters(72).Value = (If(m_blnOrderEmailNotified, Convert.DBNull))
        scCommand.Parameters(73).Value = (If(m_dOrderEmailNotifiedDate, Convert.DBNull))
        scCommand.Parameters(74).Value = (If(m_blnOrderApplyFreight, Convert.DBNull))
        scCommand.Parameters(75).Value = (If(m_strOrderBuyerCode, DBNull.Value))
        scCommand.Parameters(76).Value = (If(m_strOrderSupplierCode, DBNull.Value))
        scCommand.Parameters(77).Value = (If(m_strOrderShipToDCCode, DBNull.Value))
        scCommand.Parameters(78).Value = (If(m_strOrderVersionNo, DBNull.Value))
        scCommand.Parameters(79).Value = (If(m_dOrderDeliveryDate, Convert.DBNull))
        scCommand.Parameters(80).Value = (If(m_strOrderLockMachine, DBNull.Value))
        scCommand.Parameters(81).Value = (If(m_strOrderLockBy, DBNull.Value))
        scCommand.Parameters(82).Value = (If(m_intPaymentTermID, Convert.DBNull))
        scCommand.Parameters(83).Value = (If(m_strOrderCreditDays, DBNull.Value))
        scCommand.Parameters(84).Value = (If(m_blnOrderPickSlipPrinted, Convert.DBNull))
        scCommand.Parameters(85).Value = (If(m_dOrderPickSlipPrintedDate, Convert.DBNull))
        ' Indexes 86, 87, 90, 94, 95 and 98 are again assigned directly, skipping the DBNull
        ' substitution applied to the parameters around them.
        scCommand.Parameters(86).Value = m_blnOrderExcludeReport
        scCommand.Parameters(87).Value = m_blnOrderPriceReset
        scCommand.Parameters(88).Value = (If(m_dOrderPriceResetDate, Convert.DBNull))
        scCommand.Parameters(89).Value = (If(m_strExternalOrderID, DBNull.Value))
        scCommand.Parameters(90).Value = m_blnOrderConfirmationSMS
        scCommand.Parameters(91).Value = (If(m_dOrderConfirmationSMSDate, Convert.DBNull))
        scCommand.Parameters(92).Value = (If(m_blnOrderExportedBC, Convert.DBNull))
        scCommand.Parameters(93).Value = (If(m_dOrderExportedBCDate, Convert.DBNull))
        scCommand.Parameters(94).Value = m_decOrderManualDiscount
        scCommand.Parameters(95).Value = m_intOrderTypeID
        ' The linked order identifier is a wider integer field, but it is handled like the other
        ' optional values, becoming NULL when unset.
        scCommand.Parameters(96).Value = (If(m_lngLinkedOrderID, Convert.DBNull))
        scCommand.Parameters(97).Value = (If(m_strPickUpLocation, DBNull.Value))
        scCommand.Parameters(98).Value = m_blnFuelLevyApplied
        scCommand.Parameters(99).Value = (If(m_blnExportedQuickb2b, Convert.DBNull))
        scCommand.Parameters(100).Value = (If(m_dExportedQuickb2bDate, Convert.DBNull))
        ' Index 101 is the last one written. If the command has more parameters, the extra ones
        ' keep whatever values they already held. If it has fewer than 102, the indexer throws at
        ' the first missing index, and the parameters set before that point keep their new values.
        scCommand.Parameters(101).Value = (If(m_blnQuickb2bOrderLocked, Convert.DBNull))
    End Sub 'SetParamsInsert

#End Region

End Class 'Orders
