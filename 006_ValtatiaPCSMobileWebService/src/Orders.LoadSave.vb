' Loads, saves and deletes Orders records against SQL Server through SqlCommand objects built by
' helper methods, with each call able to join an optional transaction. Single-record Save chooses
' between insert and update from the m_blnIsNew and m_blnIsDirty flags, then clears both flags.
' The list methods Save and Sync go through BulkMerge, which stages the records in a temp table,
' runs one merge command, drops the temp table and then resets each record's flags. SetRowMerge
' and SetRowDelete copy fields into a DataRow by column position.
Imports System.Data.SqlClient

Partial Friend Class Orders
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Writes fields by ordinal, so the row's table must have its columns in exactly this order,
    ''' from 0 to 102. Fields that may be Nothing go through If(x, DBNull.Value) so the column gets
    ''' a database null instead. For example, if m_intCompanyID is Nothing, column 10 gets
    ''' DBNull.Value, and if it is 5, column 10 gets 5. A few fields, such as columns 0 to 9, 87, 96
    ''' and 99, are assigned directly without this fallback.
    ''' </summary>
    Protected Sub SetRowMerge(drRow As DataRow)
        drRow(0) = m_intOrderID
        drRow(1) = m_intEmployeeID
        drRow(2) = m_dOrderedDate
        drRow(3) = m_strOrderInstructions
        drRow(4) = m_blnOrderPackaged
        drRow(5) = m_blnOrderPickup
        drRow(6) = m_dOrderCheckoutDate
        drRow(7) = m_blnOrderInactive
        drRow(8) = m_strOrderNo
        drRow(9) = m_blnOrderHalfPackaged
        drRow(10) = If(m_intCompanyID, DBNull.Value)
        drRow(11) = m_strOrderNote
        drRow(12) = m_blnOrderDelivery
        drRow(13) = If(m_blnOrderExported, DBNull.Value)
        drRow(14) = If(m_blnOrderReady, DBNull.Value)
        drRow(15) = If(m_intOrderHookCount, DBNull.Value)
        drRow(16) = If(m_intOrderCartonCount, DBNull.Value)
        drRow(17) = If(m_strOrderAccountID, DBNull.Value)
        drRow(18) = If(m_blnOrderSlip, DBNull.Value)
        drRow(19) = If(m_dOrderLockDateTime, DBNull.Value)
        drRow(20) = If(m_blnOrderLocked, DBNull.Value)
        drRow(21) = If(m_intOrdersLocationID, DBNull.Value)
        drRow(22) = If(m_blnOrderPrinted, DBNull.Value)
        drRow(23) = If(m_strCreditInvoiceNum, DBNull.Value)
        drRow(24) = If(m_strCreditNote, DBNull.Value)
        drRow(25) = If(m_intCreditReasonID, DBNull.Value)
        drRow(26) = If(m_intSalesRepID, DBNull.Value)
        drRow(27) = If(m_intFreightCompanyID, DBNull.Value)
        drRow(28) = If(m_decOrderDiscount, DBNull.Value)
        drRow(29) = If(m_blnOrderUploaded, DBNull.Value)
        drRow(30) = If(m_dOrderUpdatePackedDate, DBNull.Value)
        drRow(31) = If(m_decOrderItemsOrdered, DBNull.Value)
        drRow(32) = If(m_decOrderItemsPicked, DBNull.Value)
        drRow(33) = If(m_decOrderTotal, DBNull.Value)
        drRow(34) = If(m_dOrderExportedDate, DBNull.Value)
        drRow(35) = If(m_strOrderSource, DBNull.Value)
        drRow(36) = If(m_decOrderTotalInc, DBNull.Value)
        drRow(37) = If(m_decOrderCreditID, DBNull.Value)
        drRow(38) = If(m_intOrderFreshCarton, DBNull.Value)
        drRow(39) = If(m_intOrderFrozenCarton, DBNull.Value)
        drRow(40) = If(m_intOrderPalletCount, DBNull.Value)
        drRow(41) = If(m_blnOrderIsFromStore, DBNull.Value)
        drRow(42) = If(m_blnOrderIsSync, DBNull.Value)
        drRow(43) = If(m_strOrderMYOBInv, DBNull.Value)
        drRow(44) = If(m_strOrderCreatedSource, DBNull.Value)
        drRow(45) = If(m_gOrderRemoteID, DBNull.Value)
        drRow(46) = If(m_decOrderCompanyDiscount, DBNull.Value)
        drRow(47) = If(m_dOrderPrintedDate, DBNull.Value)
        drRow(48) = If(m_decOrderWeightPicked, DBNull.Value)
        drRow(49) = If(m_blnOrderExportedProDoc, DBNull.Value)
        drRow(50) = If(m_dOrderExportedDateProDoc, DBNull.Value)
        drRow(51) = If(m_blnOrderExportedSalesForce, DBNull.Value)
        drRow(52) = If(m_dOrderExportedDateSalesForce, DBNull.Value)
        drRow(53) = If(m_dOrderFirstPrintedDateTime, DBNull.Value)
        drRow(54) = If(m_strSalesForceOrderSFID, DBNull.Value)
        drRow(55) = If(m_strOrderPurchaseOrderNo, DBNull.Value)
        drRow(56) = If(m_strOrderConNoteNo, DBNull.Value)
        drRow(57) = If(m_blnIsGroupInvoicing, DBNull.Value)
        drRow(58) = If(m_blnOrderPOAUploaded, DBNull.Value)
        drRow(59) = If(m_blnOrderASNUploaded, DBNull.Value)
        drRow(60) = If(m_dOrderEmailedDate, DBNull.Value)
        drRow(61) = If(m_dOrderUpdatedDate, DBNull.Value)
        drRow(62) = If(m_strOrderCurrencyCode, DBNull.Value)
        drRow(63) = If(m_decOrderExchangeRate, DBNull.Value)
        drRow(64) = If(m_dOrderExchangeRateDate, DBNull.Value)
        drRow(65) = If(m_strOrderExchangeRateDealNumber, DBNull.Value)
        drRow(66) = If(m_blnOrderExchangeRateLocked, DBNull.Value)
        drRow(67) = If(m_blnOrderPOReceiveConfirmed, DBNull.Value)
        drRow(68) = If(m_blnOrderProcessed, DBNull.Value)
        drRow(69) = If(m_dOrderProcessedDate, DBNull.Value)
        drRow(70) = If(m_blnOrderEmailed, DBNull.Value)
        drRow(71) = If(m_strOrderASNNumber, DBNull.Value)
        drRow(72) = If(m_intIncotermID, DBNull.Value)
        drRow(73) = If(m_blnOrderEmailNotified, DBNull.Value)
        drRow(74) = If(m_dOrderEmailNotifiedDate, DBNull.Value)
        drRow(75) = If(m_blnOrderApplyFreight, DBNull.Value)
        drRow(76) = If(m_strOrderBuyerCode, DBNull.Value)
        drRow(77) = If(m_strOrderSupplierCode, DBNull.Value)
        drRow(78) = If(m_strOrderShipToDCCode, DBNull.Value)
        drRow(79) = If(m_strOrderVersionNo, DBNull.Value)
        drRow(80) = If(m_dOrderDeliveryDate, DBNull.Value)
        drRow(81) = If(m_strOrderLockMachine, DBNull.Value)
        drRow(82) = If(m_strOrderLockBy, DBNull.Value)
        drRow(83) = If(m_intPaymentTermID, DBNull.Value)
        drRow(84) = If(m_strOrderCreditDays, DBNull.Value)
        drRow(85) = If(m_blnOrderPickSlipPrinted, DBNull.Value)
        drRow(86) = If(m_dOrderPickSlipPrintedDate, DBNull.Value)
        drRow(87) = m_blnOrderExcludeReport
        drRow(88) = m_blnOrderPriceReset
        drRow(89) = If(m_dOrderPriceResetDate, DBNull.Value)
        drRow(90) = If(m_strExternalOrderID, DBNull.Value)
        drRow(91) = m_blnOrderConfirmationSMS
        drRow(92) = If(m_dOrderConfirmationSMSDate, DBNull.Value)
        drRow(93) = If(m_blnOrderExportedBC, DBNull.Value)
        drRow(94) = If(m_dOrderExportedBCDate, DBNull.Value)
        drRow(95) = m_decOrderManualDiscount
        drRow(96) = m_intOrderTypeID
        drRow(97) = If(m_lngLinkedOrderID, DBNull.Value)
        drRow(98) = If(m_strPickUpLocation, DBNull.Value)
        drRow(99) = m_blnFuelLevyApplied
        drRow(100) = If(m_blnExportedQuickb2b, DBNull.Value)
        drRow(101) = If(m_dExportedQuickb2bDate, DBNull.Value)
        drRow(102) = If(m_blnQuickb2bOrderLocked, DBNull.Value)
    End Sub

    ''' <summary>
    ''' Only column 0, the OrderID key, is filled, because the key is all that is needed to match
    ''' the row to remove.
    ''' </summary>
    Protected Sub SetRowDelete(drRow As DataRow)
        drRow(0) = m_intOrderID
    End Sub

    ''' <summary>
    ''' Passes Nothing for the condition array, the parameter array and the third argument, so the
    ''' select has no WHERE terms and every row is returned as a list.
    ''' </summary>
    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of Orders)

        Using cmdTemp As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return LoadFromCommandList(cmdTemp)
        End Using
    End Function

    ' Load record based on primary key
    Public Shared Function LoadByID(intOrderID As Int32, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Orders

        ' The condition text and its parameters are passed as parallel arrays; "@OrderID" in the
        ' condition must match the name given to CreateParam, which binds it as SqlDbType.Int.
        Using cmdTemp As SqlCommand = CreateSelect(New String() {"[OrderID] = @OrderID"}, New SqlParameter() {
                CreateParam("@OrderID", SqlDbType.Int, intOrderID)
            }, Nothing, scConnection, stTransaction)

            ' Uses LoadFromCommand rather than LoadFromCommandList, so the result is a single
            ' Orders rather than a list.
            Return LoadFromCommand(cmdTemp)
        End Using
    End Function

    ''' <summary>
    ''' Nothing runs when the record is neither new nor dirty, so saving an unchanged stored record
    ''' costs no round trip.
    ''' </summary>
    Public Sub Save(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        If m_blnIsNew Then
            ' The insert path casts the first column of the command's result to Int32 and assigns
            ' it to OrderID, so the insert SQL must return the generated key. For example, a
            ' returned 1042 makes this object carry OrderID 1042 from then on.
            Using insCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(insCommand)
                ' Run the SQL statement.
                OrderID = CType(insCommand.ExecuteScalar(), Int32)
                ' No longer a new Orders record.
                m_blnIsNew = False
                ' Both flags are cleared after the new key is assigned through the OrderID
                ' property, so the record ends in the saved, unchanged state.
                m_blnIsDirty = False
            End Using
        ElseIf m_blnIsDirty Then
            ' Runs only for a record that is already stored and has changes. Unlike an insert, no
            ' value is read back from the update.
            Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
                SetParamsUpdate(cmdUpdate)
                cmdUpdate.ExecuteNonQuery()
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        End If ' If m_bIsNew	
    End Sub

    ''' <summary>
    ''' A record that is still new has no database row, so the delete is skipped. The flags are left
    ''' as they are in either case.
    ''' </summary>
    Public Sub Delete(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing)

        If Not m_blnIsNew Then
            Using delCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(delCommand)
                delCommand.ExecuteNonQuery()
            End Using
        End If	' Not m_bIsNew	
    End Sub

    ''' <summary>
    ''' Collects only records that are new or dirty, then merges them with insert and update enabled
    ''' and delete disabled. An empty or fully clean list still calls BulkMerge, with an empty
    ''' array.
    ''' </summary>
    Public Shared Function Save(lstRecords As List(Of Orders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        Dim lstDirty As New LinkedList(Of Orders)
        For Each rec As Orders In lstRecords
            If rec.m_blnIsNew OrElse rec.m_blnIsDirty Then lstDirty.AddLast(rec)
        Next
        Return BulkMerge(lstDirty.ToArray, True, True, False, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Unlike the list Save, every record is sent whatever its flags, and the third flag,
    ''' blnDelete, is set to True.
    ''' </summary>
    Public Shared Function Sync(lstRecords As List(Of Orders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Changes

        Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' Returns the Integer that BulkDelete reports. The records' flags are not changed here.
    ''' </summary>
    Public Shared Function Delete(lstRecords As List(Of Orders), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Integer

        Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
    End Function

    ''' <summary>
    ''' The temp table is created before the Try, so if its creation throws, the Finally block that
    ''' drops it does not run.
    ''' </summary>
    Private Shared Function BulkMerge(atRecords As Orders(), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes

        ' Create the temp input table.
        CreateMergeSourceTempTable(scConnection, stTransaction)
        ' Declared outside the Try so the result is still in scope after the Finally block for the
        ' return.
        Dim changes As Changes
        Try
            ' Insert records into temp input table.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
            ' The merge command is built from the three flags, with Nothing as the fourth
            ' argument, and ProcessMerge receives the same records array that was uploaded.
            Using cmdMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
                changes = ProcessMerge(atRecords, cmdMerge, scConnection, stTransaction)
            End Using
        Finally
            ' Delete the input temp table.
            DropSourceTempTable(scConnection, stTransaction)
        End Try
        ' This loop is reached only when the merge did not throw, so a failed merge leaves every
        ' record's flags unchanged and the same records will be picked up by a later Save.
        For Each rec As Orders In atRecords
            rec.m_blnIsNew = False
            rec.m_blnIsDirty = False
        Next
        Return changes
    End Function
End Class
