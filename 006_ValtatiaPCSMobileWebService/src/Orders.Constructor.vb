' Builds an Orders object from the current row of a SqlDataReader by copying the 103 columns at
' ordinals 0 through 102 into backing fields, strictly by position. Columns that may hold SQL NULL
' are checked with IsDBNull first and stored as empty nullable values or Nothing. The remaining
' columns are converted directly. The reader must already be positioned on a row, and the query
' feeding it must return the columns in exactly this order. The class also implements
' INotifyPropertyChanged, and RaisePropertyChanged raises that event for a named property.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.ComponentModel
Imports Valtatia.Logging

Partial Friend Class Orders
    Implements INotifyPropertyChanged

#Region "Constructor"
    ''' <summary>
    ''' Protected constructor that is used to populate private member fields from a datareader.
    ''' </summary>
    ''' <remarks>
    ''' This constructor relies solely the ordinal location of columns within the data table. That is
    ''' the only way to guidarantee column aliasing
    ''' </remarks>
    Protected Sub New(drReader As SqlDataReader)
        ' Every read in this constructor is by ordinal against the current row, so the caller must
        ' have called Read and got True first; otherwise the reader throws
        ' InvalidOperationException. Columns 0 to 9 have no DBNull check, so each must be non-null
        ' in the result set, since CInt, CDate, CStr and CBool throw InvalidCastException on
        ' DBNull.
        Me.m_intOrderID = CInt(drReader(0))
        Me.m_intEmployeeID = CInt(drReader(1))
        Me.m_dOrderedDate = CDate(drReader(2))
        Me.m_strOrderInstructions = CStr(drReader(3))
        Me.m_blnOrderPackaged = CBool(drReader(4))
        Me.m_blnOrderPickup = CBool(drReader(5))
        Me.m_dOrderCheckoutDate = CDate(drReader(6))
        Me.m_blnOrderInactive = CBool(drReader(7))
        Me.m_strOrderNo = CStr(drReader(8))
        Me.m_blnOrderHalfPackaged = CBool(drReader(9))
        ' The If operator with an Integer branch and an Integer? branch yields Integer?, so a NULL
        ' company column becomes an empty value rather than zero. For example, a stored 42 gives
        ' 42, and NULL gives HasValue False. The same pattern is used for every nullable numeric,
        ' date and boolean field below.
        Me.m_intCompanyID = If(Not drReader.IsDBNull(10), CInt(drReader(10)), New Integer?)
        ' Columns 11 and 12 are read without a null check, like the first ten, so they too must
        ' never be NULL.
        Me.m_strOrderNote = CStr(drReader(11))
        Me.m_blnOrderDelivery = CBool(drReader(12))
        Me.m_blnOrderExported = If(Not drReader.IsDBNull(13), CBool(drReader(13)), New Boolean?)
        Me.m_blnOrderReady = If(Not drReader.IsDBNull(14), CBool(drReader(14)), New Boolean?)
        Me.m_intOrderHookCount = If(Not drReader.IsDBNull(15), CInt(drReader(15)), New Integer?)
        Me.m_intOrderCartonCount = If(Not drReader.IsDBNull(16), CInt(drReader(16)), New Integer?)
        ' For strings the null check sits inside CStr. If returns Object, so a NULL column passes
        ' Nothing to CStr, which returns Nothing. The field is then left as Nothing rather than an
        ' empty string.
        Me.m_strOrderAccountID = CStr(If(drReader.IsDBNull(17), Nothing, drReader(17)))
        Me.m_blnOrderSlip = If(Not drReader.IsDBNull(18), CBool(drReader(18)), New Boolean?)
        Me.m_dOrderLockDateTime = If(Not drReader.IsDBNull(19), CDate(drReader(19)), New Date?)
        Me.m_blnOrderLocked = If(Not drReader.IsDBNull(20), CBool(drReader(20)), New Boolean?)
        Me.m_intOrdersLocationID = If(Not drReader.IsDBNull(21), CInt(drReader(21)), New Integer?)
        Me.m_blnOrderPrinted = If(Not drReader.IsDBNull(22), CBool(drReader(22)), New Boolean?)
        Me.m_strCreditInvoiceNum = CStr(If(drReader.IsDBNull(23), Nothing, drReader(23)))
        Me.m_strCreditNote = CStr(If(drReader.IsDBNull(24), Nothing, drReader(24)))
        Me.m_intCreditReasonID = If(Not drReader.IsDBNull(25), CInt(drReader(25)), New Integer?)
        Me.m_intSalesRepID = If(Not drReader.IsDBNull(26), CInt(drReader(26)), New Integer?)
        Me.m_intFreightCompanyID = If(Not drReader.IsDBNull(27), CInt(drReader(27)), New Integer?)
        Me.m_decOrderDiscount = If(Not drReader.IsDBNull(28), CDec(drReader(28)), New Decimal?)
        Me.m_blnOrderUploaded = If(Not drReader.IsDBNull(29), CBool(drReader(29)), New Boolean?)
        Me.m_dOrderUpdatePackedDate = If(Not drReader.IsDBNull(30), CDate(drReader(30)), New Date?)
        Me.m_decOrderItemsOrdered = If(Not drReader.IsDBNull(31), CDec(drReader(31)), New Decimal?)
        Me.m_decOrderItemsPicked = If(Not drReader.IsDBNull(32), CDec(drReader(32)), New Decimal?)
        Me.m_decOrderTotal = If(Not drReader.IsDBNull(33), CDec(drReader(33)), New Decimal?)
        Me.m_dOrderExportedDate = If(Not drReader.IsDBNull(34), CDate(drReader(34)), New Date?)
        Me.m_strOrderSource = CStr(If(drReader.IsDBNull(35), Nothing, drReader(35)))
        Me.m_decOrderTotalInc = If(Not drReader.IsDBNull(36), CDec(drReader(36)), New Decimal?)
        Me.m_decOrderCreditID = If(Not drReader.IsDBNull(37), CDec(drReader(37)), New Decimal?)
        ' Carton and pallet counts are Integer?, so NULL stays distinct from a counted zero; a
        ' stored 0 gives HasValue True with Value 0.
        Me.m_intOrderFreshCarton = If(Not drReader.IsDBNull(38), CInt(drReader(38)), New Integer?)
        Me.m_intOrderFrozenCarton = If(Not drReader.IsDBNull(39), CInt(drReader(39)), New Integer?)
        Me.m_intOrderPalletCount = If(Not drReader.IsDBNull(40), CInt(drReader(40)), New Integer?)
        Me.m_blnOrderIsFromStore = If(Not drReader.IsDBNull(41), CBool(drReader(41)), New Boolean?)
        Me.m_blnOrderIsSync = If(Not drReader.IsDBNull(42), CBool(drReader(42)), New Boolean?)
        Me.m_strOrderMYOBInv = CStr(If(drReader.IsDBNull(43), Nothing, drReader(43)))
        Me.m_strOrderCreatedSource = CStr(If(drReader.IsDBNull(44), Nothing, drReader(44)))
        ' CType here unboxes the value rather than converting it, so the column must hold a
        ' uniqueidentifier; any other type throws InvalidCastException.
        Me.m_gOrderRemoteID = If(Not drReader.IsDBNull(45), CType(drReader(45), Guid), New Guid?)
        Me.m_decOrderCompanyDiscount = If(Not drReader.IsDBNull(46), CDec(drReader(46)), New Decimal?)
        Me.m_dOrderPrintedDate = If(Not drReader.IsDBNull(47), CDate(drReader(47)), New Date?)
        Me.m_decOrderWeightPicked = If(Not drReader.IsDBNull(48), CDec(drReader(48)), New Decimal?)
        Me.m_blnOrderExportedProDoc = If(Not drReader.IsDBNull(49), CBool(drReader(49)), New Boolean?)
        Me.m_dOrderExportedDateProDoc = If(Not drReader.IsDBNull(50), CDate(drReader(50)), New Date?)
        Me.m_blnOrderExportedSalesForce = If(Not drReader.IsDBNull(51), CBool(drReader(51)), New Boolean?)
        Me.m_dOrderExportedDateSalesForce = If(Not drReader.IsDBNull(52), CDate(drReader(52)), New Date?)
        Me.m_dOrderFirstPrintedDateTime = If(Not drReader.IsDBNull(53), CDate(drReader(53)), New Date?)
        Me.m_strSalesForceOrderSFID = CStr(If(drReader.IsDBNull(54), Nothing, drReader(54)))
        Me.m_strOrderPurchaseOrderNo = CStr(If(drReader.IsDBNull(55), Nothing, drReader(55)))
        Me.m_strOrderConNoteNo = CStr(If(drReader.IsDBNull(56), Nothing, drReader(56)))
        Me.m_blnIsGroupInvoicing = If(Not drReader.IsDBNull(57), CBool(drReader(57)), New Boolean?)
        Me.m_blnOrderPOAUploaded = If(Not drReader.IsDBNull(58), CBool(drReader(58)), New Boolean?)
        Me.m_blnOrderASNUploaded = If(Not drReader.IsDBNull(59), CBool(drReader(59)), New Boolean?)
        Me.m_dOrderEmailedDate = If(Not drReader.IsDBNull(60), CDate(drReader(60)), New Date?)
        Me.m_dOrderUpdatedDate = If(Not drReader.IsDBNull(61), CDate(drReader(61)), New Date?)
        Me.m_strOrderCurrencyCode = CStr(If(drReader.IsDBNull(62), Nothing, drReader(62)))
        Me.m_decOrderExchangeRate = If(Not drReader.IsDBNull(63), CDec(drReader(63)), New Decimal?)
        Me.m_dOrderExchangeRateDate = If(Not drReader.IsDBNull(64), CDate(drReader(64)), New Date?)
        Me.m_strOrderExchangeRateDealNumber = CStr(If(drReader.IsDBNull(65), Nothing, drReader(65)))
        Me.m_blnOrderExchangeRateLocked = If(Not drReader.IsDBNull(66), CBool(drReader(66)), New Boolean?)
        Me.m_blnOrderPOReceiveConfirmed = If(Not drReader.IsDBNull(67), CBool(drReader(67)), New Boolean?)
        Me.m_blnOrderProcessed = If(Not drReader.IsDBNull(68), CBool(drReader(68)), New Boolean?)
        Me.m_dOrderProcessedDate = If(Not drReader.IsDBNull(69), CDate(drReader(69)), New Date?)
        Me.m_blnOrderEmailed = If(Not drReader.IsDBNull(70), CBool(drReader(70)), New Boolean?)
        Me.m_strOrderASNNumber = CStr(If(drReader.IsDBNull(71), Nothing, drReader(71)))
        Me.m_intIncotermID = If(Not drReader.IsDBNull(72), CInt(drReader(72)), New Integer?)
        Me.m_blnOrderEmailNotified = If(Not drReader.IsDBNull(73), CBool(drReader(73)), New Boolean?)
        Me.m_dOrderEmailNotifiedDate = If(Not drReader.IsDBNull(74), CDate(drReader(74)), New Date?)
        Me.m_blnOrderApplyFreight = If(Not drReader.IsDBNull(75), CBool(drReader(75)), New Boolean?)
        Me.m_strOrderBuyerCode = CStr(If(drReader.IsDBNull(76), Nothing, drReader(76)))
        Me.m_strOrderSupplierCode = CStr(If(drReader.IsDBNull(77), Nothing, drReader(77)))
        Me.m_strOrderShipToDCCode = CStr(If(drReader.IsDBNull(78), Nothing, drReader(78)))
        Me.m_strOrderVersionNo = CStr(If(drReader.IsDBNull(79), Nothing, drReader(79)))
        Me.m_dOrderDeliveryDate = If(Not drReader.IsDBNull(80), CDate(drReader(80)), New Date?)
        Me.m_strOrderLockMachine = CStr(If(drReader.IsDBNull(81), Nothing, drReader(81)))
        Me.m_strOrderLockBy = CStr(If(drReader.IsDBNull(82), Nothing, drReader(82)))
        Me.m_intPaymentTermID = If(Not drReader.IsDBNull(83), CInt(drReader(83)), New Integer?)
        Me.m_strOrderCreditDays = CStr(If(drReader.IsDBNull(84), Nothing, drReader(84)))
        Me.m_blnOrderPickSlipPrinted = If(Not drReader.IsDBNull(85), CBool(drReader(85)), New Boolean?)
        Me.m_dOrderPickSlipPrintedDate = If(Not drReader.IsDBNull(86), CDate(drReader(86)), New Date?)
        ' Columns 87, 88, 91, 95, 96 and 99 are also read without IsDBNull, so the result set must
        ' supply non-null values for them. A NULL in any of them aborts construction with an
        ' InvalidCastException.
        Me.m_blnOrderExcludeReport = CBool(drReader(87))
        Me.m_blnOrderPriceReset = CBool(drReader(88))
        Me.m_dOrderPriceResetDate = If(Not drReader.IsDBNull(89), CDate(drReader(89)), New Date?)
        Me.m_strExternalOrderID = CStr(If(drReader.IsDBNull(90), Nothing, drReader(90)))
        Me.m_blnOrderConfirmationSMS = CBool(drReader(91))
        Me.m_dOrderConfirmationSMSDate = If(Not drReader.IsDBNull(92), CDate(drReader(92)), New Date?)
        Me.m_blnOrderExportedBC = If(Not drReader.IsDBNull(93), CBool(drReader(93)), New Boolean?)
        Me.m_dOrderExportedBCDate = If(Not drReader.IsDBNull(94), CDate(drReader(94)), New Date?)
        ' The manual discount and the type ID are plain Decimal and Integer fields, so they always
        ' hold a value after construction, unlike the nullable discount fields above.
        Me.m_decOrderManualDiscount = CDec(drReader(95))
        Me.m_intOrderTypeID = CInt(drReader(96))
        ' CLng reads this column into a 64-bit Long?, whereas the other ID fields here are Integer
        ' or Integer?.
        Me.m_lngLinkedOrderID = If(Not drReader.IsDBNull(97), CLng(drReader(97)), New Long?)
        Me.m_strPickUpLocation = CStr(If(drReader.IsDBNull(98), Nothing, drReader(98)))
        Me.m_blnFuelLevyApplied = CBool(drReader(99))
        Me.m_blnExportedQuickb2b = If(Not drReader.IsDBNull(100), CBool(drReader(100)), New Boolean?)
        Me.m_dExportedQuickb2bDate = If(Not drReader.IsDBNull(101), CDate(drReader(101)), New Date?)
        ' Column 102 is the last one read, so any further columns in the reader are ignored. A
        ' reader with fewer columns throws IndexOutOfRangeException at the first missing ordinal,
        ' before the IsNew flag is set.
        Me.m_blnQuickb2bOrderLocked = If(Not drReader.IsDBNull(102), CBool(drReader(102)), New Boolean?)
        ' A record read from the table is not new, so Save updates it.
        Me.m_blnIsNew = False
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Raises an event after a specific property has been changed.
    ''' </summary>
    ''' <param name="strPropertyName">The name of the property that was changed.</param>
    Protected Sub RaisePropertyChanged(strPropertyName As String)
        ' Raising the event when nothing is subscribed does nothing. The name passed should match
        ' the property that changed, because listeners such as data bindings use it to decide
        ' which value to re-read. An empty string or Nothing signals that all properties may have
        ' changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

#End Region

End Class
