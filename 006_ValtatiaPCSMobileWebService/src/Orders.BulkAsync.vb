Imports System.Data.SqlClient

Partial Friend Class Orders
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Bulk Merge"

	''' <summary>
	''' Validates and merges the record with the database.
	''' </summary>
    ''' <param name="atRecords">The records to merge.</param>
	''' <returns>The changes that occured if successful, otherwise throws an error.</returns>
	''' <remarks>Merges on [OrderID].</remarks>
	Private Shared Async Function BulkMergeAsync(atRecords As [Orders](), blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

		' Create the temp source table.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        ' This is only assigned inside Try; if anything there throws, the exception propagates
        ' after the drop and this value is never returned.
        Dim rcReturn As Changes
		' Both bulk paths create a table named #Source on this connection, so it is dropped in
		' Finally even on failure; otherwise a later CREATE on the same connection would fail
		' because the name is already taken.
		Try

			' Upload the merge records to the temp table.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

			' Create the merge command.
			Using scMerge As SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)

				' Process the command on the temp table.
                rcReturn = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

			End Using

		Finally

			' Drop the temp source table.
			DropSourceTempTable(scConnection, stTransaction)

		End Try

		' Set record not new or dirty.
        For Each I As [Orders] In atRecords
            ' The flags are cleared only after the merge and the drop both succeed, so a failed
            ' merge leaves every record in its prior state.
            I.m_blnIsNew = False
            I.m_blnIsDirty = False
        Next

		' Return the changes.
		Return rcReturn

    End Function

    ''' <summary>
    ''' Bulk deletes records from the database.
    ''' </summary>
    ''' <param name="atRecords">The records to delete to.</param>
    ''' <returns>The number of records deleted if successful, otherwise throws an error.</returns>
    Private Shared Async Function BulkDeleteAsync(atRecords As [Orders](), scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

        ' Create the delete source temp table.
        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        ' This holds the row count from ExecuteNonQueryAsync and is returned only after the temp
        ' table is dropped.
        Dim intDeleted As Integer
        Try

            ' Create a table of records to delete.
            Using dtDeletes As DataTable = CreateBulkDeleteTable()

                ' Add the records to the table.
                Dim drNew As DataRow
                Dim I As [Orders]
                For Each I In atRecords

                    ' Add the new row.
                    drNew = dtDeletes.NewRow
                    ' SetRowDelete fills the columns the delete needs, one row per record in
                    ' atRecords.
                    I.SetRowDelete(drNew)
                    dtDeletes.Rows.Add(drNew)

                Next

                ' Upload the delete records to the temp table.
                Using sbcDeletes As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    ' Set the temp table name.
                    sbcDeletes.DestinationTableName = "#Source"

                    ' Add the column mappings.
                    For Each dcColumn As DataColumn In dtDeletes.Columns
                        ' Mapping by name means the DataTable column order need not match #Source,
                        ' but every mapped name must exist in #Source or WriteToServer throws.
                        sbcDeletes.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                    Next

                    ' Upload the delete records.
                    sbcDeletes.WriteToServer(dtDeletes)

                End Using

            End Using

            ' Create the delete Command.
            Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                ' Get the number deleted.
                intDeleted = Await scCommand.ExecuteNonQueryAsync

            End Using

        Finally

            ' Drop the source temp table.
            DropSourceTempTable(scConnection, stTransaction)

        End Try

        ' An exception from the upload or the delete propagates instead, so reaching this line
        ' means the delete command ran.
        Return intDeleted

    End Function

    ''' <summary>
    ''' Processes the merge command executing the command and updating the records.
    ''' </summary>
    ''' <param name="atRecords">The array of records to process the merge on.</param>
    ''' <param name="scMerge">The [Orders] merge command.</param>
    ''' <param name="scConnection">The SQL connection.</param>
    ''' <param name="stTransaction">The SQL transaction.</param>
    ''' <returns>The changes that occured during the merge.</returns>
    ''' <remarks>Merges on [OrderID].</remarks>
    Private Shared Async Function ProcessMergeAsync(atRecords As [Orders](), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

		' Declare the changes variables.
		Dim intInserts As Integer
		' Counters start at 0, so an empty result gives Changes(0, 0, 0).
		Dim intUpdates As Integer
		Dim intDeleted As Integer

		' Execute the merge and read the results.
		Using srReader As SqlDataReader = Await scMerge.ExecuteReaderAsync

			' Process the rows while they exist.
			Try
				' Each result row carries the key in column 0, the action text in column 1 and, in
				' column 2, the zero-based position in atRecords. A null position means no key is
				' written back, but the action is still counted.
				While Await srReader.ReadAsync

					' Check if row is changed.
					If Not srReader.IsDBNull(2) Then

						' Update the record.
                        atRecords(CInt(srReader(2))).OrderID = CInt(srReader(0))

					End If

					' Count the change type if present.
					Select Case CStr(srReader(1)).ToLower

						' Lowercasing makes the match case-insensitive; any other action text is
						' ignored and not counted.
						Case "insert"
							intInserts +=1

						Case "update"
							intUpdates +=1

						Case "delete"
							intDeleted +=1

					End Select

				End While
			Finally

				' Close the reader.
				srReader.Close()

			End Try

		End Using

		' Return the changes.
		Return New Changes(intInserts, intUpdates, intDeleted)

	End Function

    ''' <summary>
    ''' Creates the temp source table used by the merge.
    ''' </summary>
    ''' <param name="scConnection">The SQL connection.</param>
    ''' <param name="stTransaction">The SQL transaction.</param>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Create the temp table command.
        Dim strCommand As String = "CREATE TABLE [#Source] ([OrderID] INT, [EmployeeID] INT, [OrderedDate] DATETIME, [OrderInstructions] NVARCHAR(MAX), [OrderPackaged] BIT, [OrderPickup] BIT, [OrderCheckoutDate] DATETIME, [OrderInactive] BIT, [OrderNo] NVARCHAR(MAX), [OrderHalfPackaged] BIT, [CompanyID] INT, [OrderNote] NVARCHAR(MAX), [OrderDelivery] BIT, [OrderExported] BIT, [OrderReady] BIT, [OrderHookCount] INT, [OrderCartonCount] INT, [OrderAccountID] NVARCHAR(MAX), [OrderSlip] BIT, [OrderLockDateTime] DATETIME, [OrderLocked] BIT, [OrdersLocationID] INT, [OrderPrinted] BIT, [CreditInvoiceNum] NVARCHAR(MAX), [CreditNote] NVARCHAR(MAX), [CreditReasonID] INT, [SalesRepID] INT, [FreightCompanyID] INT, [OrderDiscount] SMALLMONEY, [OrderUploaded] BIT, [OrderUpdatePackedDate] DATETIME, [OrderItemsOrdered] DECIMAL(29,9), [OrderItemsPicked] DECIMAL(29,9), [OrderTotal] DECIMAL(29,9), [OrderExportedDate] DATETIME, [OrderSource] NVARCHAR(MAX), [OrderTotalInc] DECIMAL(29,9), [OrderCreditID] DECIMAL(29,9), [OrderFreshCarton] INT, [OrderFrozenCarton] INT, [OrderPalletCount] INT, [OrderIsFromStore] BIT, [OrderIsSync] BIT, [OrderMYOBInv] NVARCHAR(MAX), [OrderCreatedSource] NVARCHAR(MAX), [OrderRemoteID] UNIQUEIDENTIFIER, [OrderCompanyDiscount] SMALLMONEY, [OrderPrintedDate] DATETIME, [OrderWeightPicked] DECIMAL(29,9), [OrderExportedProDoc] BIT, [OrderExportedDateProDoc] DATETIME, [OrderExportedSalesForce] BIT, [OrderExportedDateSalesForce] DATETIME, [OrderFirstPrintedDateTime] DATETIME, [SalesForceOrderSFID] NVARCHAR(MAX), [OrderPurchaseOrderNo] NVARCHAR(MAX), [OrderConNoteNo] NVARCHAR(MAX), [IsGroupInvoicing] BIT, [OrderPOAUploaded] BIT, [OrderASNUploaded] BIT, [OrderEmailedDate] DATETIME, [OrderUpdatedDate] DATETIME, [OrderCurrencyCode] NVARCHAR(MAX), [OrderExchangeRate] DECIMAL(29,9), [OrderExchangeRateDate] DATETIME, [OrderExchangeRateDealNumber] NVARCHAR(MAX), [OrderExchangeRateLocked] BIT, [OrderPOReceiveConfirmed] BIT, [OrderProcessed] BIT, [OrderProcessedDate] DATETIME, [OrderEmailed] BIT, [OrderASNNumber] NVARCHAR(MAX), [IncotermID] INT, [OrderEmailNotified] BIT, [OrderEmailNotifiedDate] DATETIME, [OrderApplyFreight] BIT, [OrderBuyerCode] NVARCHAR(MAX), [OrderSupplierCode] NVARCHAR(MAX), [OrderShipToDCCode] NVARCHAR(MAX), [OrderVersionNo] NVARCHAR(MAX), [OrderDeliveryDate] DATETIME, [OrderLockMachine] NVARCHAR(MAX), [OrderLockBy] NVARCHAR(MAX), [PaymentTermID] INT, [OrderCreditDays] NVARCHAR(MAX), [OrderPickSlipPrinted] BIT, [OrderPickSlipPrintedDate] DATETIME, [OrderExcludeReport] BIT, [OrderPriceReset] BIT, [OrderPriceResetDate] DATETIME, [ExternalOrderID] NVARCHAR(MAX), [OrderConfirmationSMS] BIT, [OrderConfirmationSMSDate] DATETIME, [OrderExportedBC] BIT, [OrderExportedBCDate] DATETIME, [OrderManualDiscount] DECIMAL(29,9), [OrderTypeID] INT, [LinkedOrderID] BIGINT, [PickUpLocation] NVARCHAR(MAX), [FuelLevyApplied] BIT, [ExportedQuickb2b] BIT, [ExportedQuickb2bDate] DATETIME2(7), [Quickb2bOrderLocked] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        ' The identity column numbers the uploaded rows from 0 upward in steps of 1, so they can
        ' line up with the zero-based array positions read back in ProcessMergeAsync.
        Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)

            ' Set the timeout.
            scCommand.CommandTimeout = SQLTIMEOUT

            ' Create the table.
            Await scCommand.ExecuteNonQueryAsync

        End Using

    End Function

    ''' <summary>
    ''' Creates the temp source table used by the bulk delete.
    ''' </summary>
    ''' <param name="scConnection">The SQL connection.</param>
    ''' <param name="stTransaction">The SQL transaction.</param>
    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Create the temp table command.
        Dim strCommand As String = "CREATE TABLE [#Source] ([OrderID] INT)"

        ' The delete source holds only [OrderID]. It must use the same connection and transaction
        ' as the upload and the delete, because a # table is only visible within its own session.
        Using scCommand As New SqlCommand(strCommand, scConnection, stTransaction)

            ' Set the timeout.
            scCommand.CommandTimeout = SQLTIMEOUT

            ' Create the table.
            Await scCommand.ExecuteNonQueryAsync

        End Using

    End Function

#End Region

End Class
