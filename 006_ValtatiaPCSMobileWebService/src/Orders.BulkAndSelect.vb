' Moves batches of Orders records to and from SQL Server. For bulk deletes and merges, it fills a
' DataTable whose column names match a session temp table [#Source], pushes the rows with
' SqlBulkCopy on the caller's connection and transaction, and then runs a command that works
' against that table. The temp table has to exist before the copy and be dropped afterwards, on
' the same connection. Merge result rows are counted by action and also carry back generated
' OrderIDs, which are written onto the input array by position. Reads build a SELECT over [Orders]
' with optional AND-joined filters and sort terms, and turn each row into an Orders object.
Imports System.Data.SqlClient

Partial Friend Class Orders
	Implements ComponentModel.INotifyPropertyChanged

	''' <summary>
	''' Used both as SqlCommand.CommandTimeout and SqlBulkCopy.BulkCopyTimeout, which ADO.NET
	''' measures in seconds, so 30000 allows about 8.3 hours.
	''' </summary>
	Public Const SQLTIMEOUT As Integer = 30000

#Region " ModelBulk "

	''' <summary>
	''' Creates a one-column #Source, copies each record's key into it via SetRowDelete, and runs
	''' the command from CreateBulkDelete. It returns that command's ExecuteNonQuery count. The
	''' CREATE sits before the Try, so a failed create skips the DROP, while any failure after it
	''' still drops the table.
	''' </summary>
	Private Shared Function BulkDelete(atRecords As Orders(), scConnection As SqlConnection, stTransaction As SqlTransaction) As Integer
		CreateDeleteSourceTempTable(scConnection, stTransaction)
		Dim drNew As DataRow
		Try
			Using dtSource As DataTable = CreateBulkDeleteTable()
				For Each cmRecord In atRecords
					drNew = dtSource.NewRow
					cmRecord.SetRowDelete(drNew)
					dtSource.Rows.Add(drNew)
				Next
				' Passing the transaction puts the copied rows inside the caller's transaction.
				' Because #Source is local to the session, this must be the same open connection
				' that created it.
				Using sbcBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
					sbcBulkCopy.DestinationTableName = "#Source"
					' Columns are mapped by name, so the DataTable's column order does not have to
					' match the temp table's.
					For Each dcColumn As DataColumn In dtSource.Columns
						sbcBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
					Next
					sbcBulkCopy.WriteToServer(dtSource)
				End Using
			End Using
			Using scCommand As SqlCommand = CreateBulkDelete(scConnection, stTransaction)
				Return scCommand.ExecuteNonQuery
			End Using
		Finally
			DropSourceTempTable(scConnection, stTransaction)
		End Try
	End Function

	''' <summary>
	''' Expects each result row to hold a key in column 0, an action word in column 1, and an
	''' optional record position in column 2. Action words other than insert, update or delete are
	''' read but not counted. The totals are returned as a Changes object.
	''' </summary>
	Private Shared Function ProcessMerge(atRecords As Orders(), scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Changes
		Dim intInserted As Integer, intUpdated As Integer, intDeleted As Integer
		Using drReader As SqlDataReader = scMerge.ExecuteReader
			Try
				While drReader.Read
					If Not drReader.IsDBNull(2) Then
						' The position is used as a zero-based index into atRecords, matching the
						' IDENTITY(0, 1) numbering that #Source gives rows copied in array order.
						' For example, the row (57, "INSERT", 2) sets atRecords(2).OrderID to 57.
						' A position outside the array throws here while the reader is still open.
						atRecords(CInt(drReader.Item(2))).OrderID = CInt(drReader.Item(0))
					End If
					' Lower-casing makes the match case-insensitive, so "INSERT", "Insert" and
					' "insert" all count as inserts.
					Select Case CStr(drReader.Item(1)).ToLower
						Case "insert"
							intInserted += 1
						Case "update"
							intUpdated += 1
						Case "delete"
							intDeleted += 1
					End Select
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return New Changes(intInserted, intUpdated, intDeleted)
	End Function

	''' <summary>
	''' Copies every record, in array order, through SetRowMerge into #Source. It does not create or
	''' drop the table: CreateMergeSourceTempTable must already have run on this connection and
	''' transaction, and the caller still has to call DropSourceTempTable.
	''' </summary>
	Private Shared Sub UploadMergeRecordsToTemp(atRecords As Orders(), scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim drNew As DataRow
		Using dtSource As DataTable = CreateBulkMergeTable()
			For Each cmRecord In atRecords
				drNew = dtSource.NewRow
				cmRecord.SetRowMerge(drNew)
				dtSource.Rows.Add(drNew)
			Next
			Using sbcBulkCopy As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)
				sbcBulkCopy.DestinationTableName = "#Source"
				sbcBulkCopy.BulkCopyTimeout = SQLTIMEOUT
				' Name mapping matters here because #Source has an extra __RecordIndex__ column
				' with no counterpart in the DataTable. It is left unmapped, so the server fills
				' it as an identity value, numbering rows 0, 1, 2 in the order they arrive.
				For Each dcColumn As DataColumn In dtSource.Columns
					sbcBulkCopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
				Next
				sbcBulkCopy.WriteToServer(dtSource)
			End Using
		End Using
	End Sub

	''' <summary>
	''' Apart from __RecordIndex__, the columns must keep the same names as CreateBulkMergeTable,
	''' and their SQL types must accept the .NET values put there. Adding a field therefore means
	''' changing this statement, CreateBulkMergeTable, SetRowMerge and the SELECT list in
	''' CreateSelect together. Running it twice on one session without a DROP in between fails,
	''' because #Source already exists.
	''' </summary>
	Protected Shared Sub CreateMergeSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strSQL As String = "CREATE TABLE [#Source] ([OrderID] INT, [EmployeeID] INT, [OrderedDate] DATETIME, [OrderInstructions] NVARCHAR(MAX), [OrderPackaged] BIT, [OrderPickup] BIT, [OrderCheckoutDate] DATETIME, [OrderInactive] BIT, [OrderNo] NVARCHAR(MAX), [OrderHalfPackaged] BIT, [CompanyID] INT, [OrderNote] NVARCHAR(MAX), [OrderDelivery] BIT, [OrderExported] BIT, [OrderReady] BIT, [OrderHookCount] INT, [OrderCartonCount] INT, [OrderAccountID] NVARCHAR(MAX), [OrderSlip] BIT, [OrderLockDateTime] DATETIME, [OrderLocked] BIT, [OrdersLocationID] INT, [OrderPrinted] BIT, [CreditInvoiceNum] NVARCHAR(MAX), [CreditNote] NVARCHAR(MAX), [CreditReasonID] INT, [SalesRepID] INT, [FreightCompanyID] INT, [OrderDiscount] SMALLMONEY, [OrderUploaded] BIT, [OrderUpdatePackedDate] DATETIME, [OrderItemsOrdered] DECIMAL(29,9), [OrderItemsPicked] DECIMAL(29,9), [OrderTotal] DECIMAL(29,9), [OrderExportedDate] DATETIME, [OrderSource] NVARCHAR(MAX), [OrderTotalInc] DECIMAL(29,9), [OrderCreditID] DECIMAL(29,9), [OrderFreshCarton] INT, [OrderFrozenCarton] INT, [OrderPalletCount] INT, [OrderIsFromStore] BIT, [OrderIsSync] BIT, [OrderMYOBInv] NVARCHAR(MAX), [OrderCreatedSource] NVARCHAR(MAX), [OrderRemoteID] UNIQUEIDENTIFIER, [OrderCompanyDiscount] SMALLMONEY, [OrderPrintedDate] DATETIME, [OrderWeightPicked] DECIMAL(29,9), [OrderExportedProDoc] BIT, [OrderExportedDateProDoc] DATETIME, [OrderExportedSalesForce] BIT, [OrderExportedDateSalesForce] DATETIME, [OrderFirstPrintedDateTime] DATETIME, [SalesForceOrderSFID] NVARCHAR(MAX), [OrderPurchaseOrderNo] NVARCHAR(MAX), [OrderConNoteNo] NVARCHAR(MAX), [IsGroupInvoicing] BIT, [OrderPOAUploaded] BIT, [OrderASNUploaded] BIT, [OrderEmailedDate] DATETIME, [OrderUpdatedDate] DATETIME, [OrderCurrencyCode] NVARCHAR(MAX), [OrderExchangeRate] DECIMAL(29,9), [OrderExchangeRateDate] DATETIME, [OrderExchangeRateDealNumber] NVARCHAR(MAX), [OrderExchangeRateLocked] BIT, [OrderPOReceiveConfirmed] BIT, [OrderProcessed] BIT, [OrderProcessedDate] DATETIME, [OrderEmailed] BIT, [OrderASNNumber] NVARCHAR(MAX), [IncotermID] INT, [OrderEmailNotified] BIT, [OrderEmailNotifiedDate] DATETIME, [OrderApplyFreight] BIT, [OrderBuyerCode] NVARCHAR(MAX), [OrderSupplierCode] NVARCHAR(MAX), [OrderShipToDCCode] NVARCHAR(MAX), [OrderVersionNo] NVARCHAR(MAX), [OrderDeliveryDate] DATETIME, [OrderLockMachine] NVARCHAR(MAX), [OrderLockBy] NVARCHAR(MAX), [PaymentTermID] INT, [OrderCreditDays] NVARCHAR(MAX), [OrderPickSlipPrinted] BIT, [OrderPickSlipPrintedDate] DATETIME, [OrderExcludeReport] BIT, [OrderPriceReset] BIT, [OrderPriceResetDate] DATETIME, [ExternalOrderID] NVARCHAR(MAX), [OrderConfirmationSMS] BIT, [OrderConfirmationSMSDate] DATETIME, [OrderExportedBC] BIT, [OrderExportedBCDate] DATETIME, [OrderManualDiscount] DECIMAL(29,9), [OrderTypeID] INT, [LinkedOrderID] BIGINT, [PickUpLocation] NVARCHAR(MAX), [FuelLevyApplied] BIT, [ExportedQuickb2b] BIT, [ExportedQuickb2bDate] DATETIME2(7), [Quickb2bOrderLocked] BIT, [__RecordIndex__] BIGINT IDENTITY(0, 1))"
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Holds only the keys for BulkDelete. Like the merge table, it shares the #Source name, so
	''' only one of the two can exist at a time per session.
	''' </summary>
	Protected Shared Sub CreateDeleteSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strSQL As String = "CREATE TABLE [#Source] ([OrderID] INT)"
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Must run on the same connection and transaction that created #Source. Both BulkDelete's
	''' Finally and callers of UploadMergeRecordsToTemp depend on it to free the name for the next
	''' batch.
	''' </summary>
	Protected Shared Sub DropSourceTempTable(scConnection As SqlConnection, stTransaction As SqlTransaction)
		Dim strSQL As String = "DROP TABLE [#Source]"
		Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
			scCommand.CommandTimeout = SQLTIMEOUT
			scCommand.ExecuteNonQuery()
		End Using
	End Sub

	''' <summary>
	''' Column names are what the bulk-copy mapping matches, so each must equal a #Source column.
	''' The .NET types must also convert to the SQL types there: Decimal feeds SMALLMONEY (range
	''' about ±214,748.3647) and DECIMAL(29,9), Date feeds DATETIME and DATETIME2(7), and Int64
	''' feeds BIGINT. A value that does not fit fails the whole WriteToServer.
	''' </summary>
	Private Shared Function CreateBulkMergeTable() As DataTable
		Dim dtTable As New DataTable("Orders")
		With dtTable.Columns
			.Add("OrderID", GetType(Integer))
			.Add("EmployeeID", GetType(Integer))
			.Add("OrderedDate", GetType(Date))
			.Add("OrderInstructions", GetType(String))
			.Add("OrderPackaged", GetType(Boolean))
			.Add("OrderPickup", GetType(Boolean))
			.Add("OrderCheckoutDate", GetType(Date))
			.Add("OrderInactive", GetType(Boolean))
			.Add("OrderNo", GetType(String))
			.Add("OrderHalfPackaged", GetType(Boolean))
			.Add("CompanyID", GetType(Integer))
			.Add("OrderNote", GetType(String))
			.Add("OrderDelivery", GetType(Boolean))
			.Add("OrderExported", GetType(Boolean))
			.Add("OrderReady", GetType(Boolean))
			.Add("OrderHookCount", GetType(Integer))
			.Add("OrderCartonCount", GetType(Integer))
			.Add("OrderAccountID", GetType(String))
			.Add("OrderSlip", GetType(Boolean))
			.Add("OrderLockDateTime", GetType(Date))
			.Add("OrderLocked", GetType(Boolean))
			.Add("OrdersLocationID", GetType(Integer))
			.Add("OrderPrinted", GetType(Boolean))
			.Add("CreditInvoiceNum", GetType(String))
			.Add("CreditNote", GetType(String))
			.Add("CreditReasonID", GetType(Integer))
			.Add("SalesRepID", GetType(Integer))
			.Add("FreightCompanyID", GetType(Integer))
			.Add("OrderDiscount", GetType(Decimal))
			.Add("OrderUploaded", GetType(Boolean))
			.Add("OrderUpdatePackedDate", GetType(Date))
			.Add("OrderItemsOrdered", GetType(Decimal))
			.Add("OrderItemsPicked", GetType(Decimal))
			.Add("OrderTotal", GetType(Decimal))
			.Add("OrderExportedDate", GetType(Date))
			.Add("OrderSource", GetType(String))
			.Add("OrderTotalInc", GetType(Decimal))
			.Add("OrderCreditID", GetType(Decimal))
			.Add("OrderFreshCarton", GetType(Integer))
			.Add("OrderFrozenCarton", GetType(Integer))
			.Add("OrderPalletCount", GetType(Integer))
			.Add("OrderIsFromStore", GetType(Boolean))
			.Add("OrderIsSync", GetType(Boolean))
			.Add("OrderMYOBInv", GetType(String))
			.Add("OrderCreatedSource", GetType(String))
			' Guid maps to the UNIQUEIDENTIFIER column of the same name in #Source.
			.Add("OrderRemoteID", GetType(Guid))
			.Add("OrderCompanyDiscount", GetType(Decimal))
			.Add("OrderPrintedDate", GetType(Date))
			.Add("OrderWeightPicked", GetType(Decimal))
			.Add("OrderExportedProDoc", GetType(Boolean))
			.Add("OrderExportedDateProDoc", GetType(Date))
			.Add("OrderExportedSalesForce", GetType(Boolean))
			.Add("OrderExportedDateSalesForce", GetType(Date))
			.Add("OrderFirstPrintedDateTime", GetType(Date))
			.Add("SalesForceOrderSFID", GetType(String))
			.Add("OrderPurchaseOrderNo", GetType(String))
			.Add("OrderConNoteNo", GetType(String))
			.Add("IsGroupInvoicing", GetType(Boolean))
			.Add("OrderPOAUploaded", GetType(Boolean))
			.Add("OrderASNUploaded", GetType(Boolean))
			.Add("OrderEmailedDate", GetType(Date))
			.Add("OrderUpdatedDate", GetType(Date))
			.Add("OrderCurrencyCode", GetType(String))
			.Add("OrderExchangeRate", GetType(Decimal))
			.Add("OrderExchangeRateDate", GetType(Date))
			.Add("OrderExchangeRateDealNumber", GetType(String))
			.Add("OrderExchangeRateLocked", GetType(Boolean))
			.Add("OrderPOReceiveConfirmed", GetType(Boolean))
			.Add("OrderProcessed", GetType(Boolean))
			.Add("OrderProcessedDate", GetType(Date))
			.Add("OrderEmailed", GetType(Boolean))
			.Add("OrderASNNumber", GetType(String))
			.Add("IncotermID", GetType(Integer))
			.Add("OrderEmailNotified", GetType(Boolean))
			.Add("OrderEmailNotifiedDate", GetType(Date))
			.Add("OrderApplyFreight", GetType(Boolean))
			.Add("OrderBuyerCode", GetType(String))
			.Add("OrderSupplierCode", GetType(String))
			.Add("OrderShipToDCCode", GetType(String))
			.Add("OrderVersionNo", GetType(String))
			.Add("OrderDeliveryDate", GetType(Date))
			.Add("OrderLockMachine", GetType(String))
			.Add("OrderLockBy", GetType(String))
			.Add("PaymentTermID", GetType(Integer))
			.Add("OrderCreditDays", GetType(String))
			.Add("OrderPickSlipPrinted", GetType(Boolean))
			.Add("OrderPickSlipPrintedDate", GetType(Date))
			.Add("OrderExcludeReport", GetType(Boolean))
			.Add("OrderPriceReset", GetType(Boolean))
			.Add("OrderPriceResetDate", GetType(Date))
			.Add("ExternalOrderID", GetType(String))
			.Add("OrderConfirmationSMS", GetType(Boolean))
			.Add("OrderConfirmationSMSDate", GetType(Date))
			.Add("OrderExportedBC", GetType(Boolean))
			.Add("OrderExportedBCDate", GetType(Date))
			.Add("OrderManualDiscount", GetType(Decimal))
			.Add("OrderTypeID", GetType(Integer))
			.Add("LinkedOrderID", GetType(Int64))
			.Add("PickUpLocation", GetType(String))
			.Add("FuelLevyApplied", GetType(Boolean))
			.Add("ExportedQuickb2b", GetType(Boolean))
			.Add("ExportedQuickb2bDate", GetType(Date))
			.Add("Quickb2bOrderLocked", GetType(Boolean))
		End With
		Return dtTable
	End Function

	''' <summary>
	''' Only the key is needed for deletion, so SetRowDelete has a single column to fill and the
	''' delete copy maps just OrderID.
	''' </summary>
	Private Shared Function CreateBulkDeleteTable() As DataTable
		Dim dtTable As New DataTable("Orders")
		With dtTable.Columns
			.Add("OrderID", GetType(Integer))
		End With
		Return dtTable
	End Function

#End Region

#Region " BaseDataAccess "

	''' <summary>
	''' Returns Nothing when the command yields no rows. Otherwise it builds an Orders from the
	''' first row only and ignores any further rows.
	''' </summary>
	Protected Shared Function LoadFromCommand(scCommand As SqlCommand) As Orders
		Dim cmLoaded As Orders = Nothing
		Using drReader As SqlDataReader = scCommand.ExecuteReader
			Try
				If drReader.Read Then
					cmLoaded = New Orders(drReader)
				End If
			Finally
				drReader.Close()
			End Try
		End Using
		Return cmLoaded
	End Function

	''' <summary>
	''' Returns an empty list, not Nothing, when no rows come back. Orders appear in reader order,
	''' which follows any ORDER BY given to CreateSelect.
	''' </summary>
	Protected Shared Function LoadFromCommandList(scCommand As SqlCommand) As List(Of Orders)
		Dim lstLoaded As New List(Of Orders)
		Using drReader As SqlDataReader = scCommand.ExecuteReader
			Try
				While drReader.Read
					lstLoaded.Add(New Orders(drReader))
				End While
			Finally
				drReader.Close()
			End Try
		End Using
		Return lstLoaded
	End Function

	''' <summary>
	''' The SqlDbType is set explicitly instead of being inferred from the value, and the value is
	''' assigned exactly as passed.
	''' </summary>
	Protected Shared Function CreateParam(strName As String, sdtType As SqlDbType, objValue As Object) As SqlParameter
		Return New SqlParameter(strName, sdtType) With {.Value = objValue}
	End Function

	''' <summary>
	''' Builds the command but does not execute or dispose it, so the caller owns it. A SqlParameter
	''' can belong to only one command's collection at a time, so the same aspParams array cannot be
	''' reused on a second command while this one still holds it.
	''' </summary>
	Protected Shared Function CreateSelect(astrWhere As String(), aspParams As SqlParameter(), astrSort As String(), scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
		Dim strSQL As String = "SELECT [OrderID], [EmployeeID], [OrderedDate], [OrderInstructions], [OrderPackaged], [OrderPickup], [OrderCheckoutDate], [OrderInactive], [OrderNo], [OrderHalfPackaged], [CompanyID], [OrderNote], [OrderDelivery], [OrderExported], [OrderReady], [OrderHookCount], [OrderCartonCount], [OrderAccountID], [OrderSlip], [OrderLockDateTime], [OrderLocked], [OrdersLocationID], [OrderPrinted], [CreditInvoiceNum], [CreditNote], [CreditReasonID], [SalesRepID], [FreightCompanyID], [OrderDiscount], [OrderUploaded], [OrderUpdatePackedDate], [OrderItemsOrdered], [OrderItemsPicked], [OrderTotal], [OrderExportedDate], [OrderSource], [OrderTotalInc], [OrderCreditID], [OrderFreshCarton], [OrderFrozenCarton], [OrderPalletCount], [OrderIsFromStore], [OrderIsSync], [OrderMYOBInv], [OrderCreatedSource], [OrderRemoteID], [OrderCompanyDiscount], [OrderPrintedDate], [OrderWeightPicked], [OrderExportedProDoc], [OrderExportedDateProDoc], [OrderExportedSalesForce], [OrderExportedDateSalesForce], [OrderFirstPrintedDateTime], [SalesForceOrderSFID], [OrderPurchaseOrderNo], [OrderConNoteNo], [IsGroupInvoicing], [OrderPOAUploaded], [OrderASNUploaded], [OrderEmailedDate], [OrderUpdatedDate], [OrderCurrencyCode], [OrderExchangeRate], [OrderExchangeRateDate], [OrderExchangeRateDealNumber], [OrderExchangeRateLocked], [OrderPOReceiveConfirmed], [OrderProcessed], [OrderProcessedDate], [OrderEmailed], [OrderASNNumber], [IncotermID], [OrderEmailNotified], [OrderEmailNotifiedDate], [OrderApplyFreight], [OrderBuyerCode], [OrderSupplierCode], [OrderShipToDCCode], [OrderVersionNo], [OrderDeliveryDate], [OrderLockMachine], [OrderLockBy], [PaymentTermID], [OrderCreditDays], [OrderPickSlipPrinted], [OrderPickSlipPrintedDate], [OrderExcludeReport], [OrderPriceReset], [OrderPriceResetDate], [ExternalOrderID], [OrderConfirmationSMS], [OrderConfirmationSMSDate], [OrderExportedBC], [OrderExportedBCDate], [OrderManualDiscount], [OrderTypeID], [LinkedOrderID], [PickUpLocation], [FuelLevyApplied], [ExportedQuickb2b], [ExportedQuickb2bDate], [Quickb2bOrderLocked]" & vbCrLf &
			"FROM [Orders]"
		If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
			' Each fragment is wrapped in its own parentheses before the AND join, so an OR inside
			' one fragment stays grouped. For example, {"CompanyID = @c", "OrderReady = 1 OR
			' OrderPrinted = 1"} yields WHERE (CompanyID = @c) AND (OrderReady = 1 OR OrderPrinted
			' = 1). Fragments are inserted verbatim, and values arrive through aspParams under the
			' matching placeholder names.
			strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
		End If
		If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
			' Sort terms are inserted verbatim and joined with commas; for example,
			' {"[OrderedDate] DESC", "[OrderID]"} gives ORDER BY [OrderedDate] DESC, [OrderID].
			' With no terms, the row order is whatever the server returns.
			strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
		End If
		Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
		' Applies the same long timeout as the bulk operations, so a slow query waits rather than
		' failing after the default 30 seconds.
		scCommand.CommandTimeout = SQLTIMEOUT
		If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then
			' Parameters are attached only when some are supplied. A placeholder used in a
			' fragment with no matching parameter fails when the command executes, not here.
			scCommand.Parameters.AddRange(aspParams)
		End If
		Return scCommand
	End Function

#End Region

End Class
