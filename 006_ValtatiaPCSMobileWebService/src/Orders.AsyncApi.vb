' Provides asynchronous SQL Server access for Orders records: loading all rows or one by key,
' saving or deleting a single record, and bulk save, sync and delete over lists. The single-record
' paths choose their command from the record's m_blnIsNew and m_blnIsDirty flags, and clear both
' flags only after the write completes. The bulk paths turn a list into an array and pass it to
' BulkMergeAsync or BulkDeleteAsync. Every command is created on the caller's connection and
' optional transaction, so several calls can share one transaction that the caller commits.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Linq
Imports System.Threading.Tasks
Imports Valtatia.Logging

Partial Friend Class Orders
    Implements System.ComponentModel.INotifyPropertyChanged

#Region " Constants "

#End Region

#Region " BulkDelete "

    ''' <summary>
    ''' Builds a statement that deletes each Orders row whose OrderID matches a row in the temporary
    ''' table #Source. A #-prefixed temp table in SQL Server is visible only to the session that
    ''' created it, so #Source must already exist and be filled on this same connection before the
    ''' command runs. Passing stTransaction makes the delete part of the caller's transaction, so a
    ''' rollback undoes it.
    ''' </summary>
    Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, stTransaction As SqlTransaction) As SqlCommand
        Dim stSQL As String = "DELETE d" & vbNewLine _
         & "FROM [Orders] d" & vbNewLine _
         & "INNER JOIN [#Source] s ON d.[OrderID] = s.[OrderID]"
        Return New SqlCommand(stSQL, scConnection, stTransaction) With {.CommandTimeout = Orders.SQLTIMEOUT}
    End Function
#End Region

#Region " Ordinals "

    ''' <summary>
    ''' Holds named integer positions, one per column name, numbered consecutively from 0 to 102.
    ''' Adding a column between two existing ones means renumbering every later constant. The
    ''' private constructor and NotInheritable keep the class a pure constant holder that cannot be
    ''' created or derived from.
    ''' </summary>
    Protected NotInheritable Class Ordinals
        Public Const OrderID As Integer = 0
        Public Const EmployeeID As Integer = 1
        Public Const OrderedDate As Integer = 2
        Public Const OrderInstructions As Integer = 3
        Public Const OrderPackaged As Integer = 4
        Public Const OrderPickup As Integer = 5
        Public Const OrderCheckoutDate As Integer = 6
        Public Const OrderInactive As Integer = 7
        Public Const OrderNo As Integer = 8
        Public Const OrderHalfPackaged As Integer = 9
        Public Const CompanyID As Integer = 10
        Public Const OrderNote As Integer = 11
        Public Const OrderDelivery As Integer = 12
        Public Const OrderExported As Integer = 13
        Public Const OrderReady As Integer = 14
        Public Const OrderHookCount As Integer = 15
        Public Const OrderCartonCount As Integer = 16
        Public Const OrderAccountID As Integer = 17
        Public Const OrderSlip As Integer = 18
        Public Const OrderLockDateTime As Integer = 19
        Public Const OrderLocked As Integer = 20
        Public Const OrdersLocationID As Integer = 21
        Public Const OrderPrinted As Integer = 22
        Public Const CreditInvoiceNum As Integer = 23
        Public Const CreditNote As Integer = 24
        Public Const CreditReasonID As Integer = 25
        Public Const SalesRepID As Integer = 26
        Public Const FreightCompanyID As Integer = 27
        Public Const OrderDiscount As Integer = 28
        Public Const OrderUploaded As Integer = 29
        Public Const OrderUpdatePackedDate As Integer = 30
        Public Const OrderItemsOrdered As Integer = 31
        Public Const OrderItemsPicked As Integer = 32
        Public Const OrderTotal As Integer = 33
        Public Const OrderExportedDate As Integer = 34
        Public Const OrderSource As Integer = 35
        Public Const OrderTotalInc As Integer = 36
        Public Const OrderCreditID As Integer = 37
        Public Const OrderFreshCarton As Integer = 38
        Public Const OrderFrozenCarton As Integer = 39
        Public Const OrderPalletCount As Integer = 40
        Public Const OrderIsFromStore As Integer = 41
        Public Const OrderIsSync As Integer = 42
        Public Const OrderMYOBInv As Integer = 43
        Public Const OrderCreatedSource As Integer = 44
        Public Const OrderRemoteID As Integer = 45
        Public Const OrderCompanyDiscount As Integer = 46
        Public Const OrderPrintedDate As Integer = 47
        Public Const OrderWeightPicked As Integer = 48
        Public Const OrderExportedProDoc As Integer = 49
        Public Const OrderExportedDateProDoc As Integer = 50
        Public Const OrderExportedSalesForce As Integer = 51
        Public Const OrderExportedDateSalesForce As Integer = 52
        Public Const OrderFirstPrintedDateTime As Integer = 53
        Public Const SalesForceOrderSFID As Integer = 54
        Public Const OrderPurchaseOrderNo As Integer = 55
        Public Const OrderConNoteNo As Integer = 56
        Public Const IsGroupInvoicing As Integer = 57
        Public Const OrderPOAUploaded As Integer = 58
        Public Const OrderASNUploaded As Integer = 59
        Public Const OrderEmailedDate As Integer = 60
        Public Const OrderUpdatedDate As Integer = 61
        Public Const OrderCurrencyCode As Integer = 62
        Public Const OrderExchangeRate As Integer = 63
        Public Const OrderExchangeRateDate As Integer = 64
        Public Const OrderExchangeRateDealNumber As Integer = 65
        Public Const OrderExchangeRateLocked As Integer = 66
        Public Const OrderPOReceiveConfirmed As Integer = 67
        Public Const OrderProcessed As Integer = 68
        Public Const OrderProcessedDate As Integer = 69
        Public Const OrderEmailed As Integer = 70
        Public Const OrderASNNumber As Integer = 71
        Public Const IncotermID As Integer = 72
        Public Const OrderEmailNotified As Integer = 73
        Public Const OrderEmailNotifiedDate As Integer = 74
        Public Const OrderApplyFreight As Integer = 75
        Public Const OrderBuyerCode As Integer = 76
        Public Const OrderSupplierCode As Integer = 77
        Public Const OrderShipToDCCode As Integer = 78
        Public Const OrderVersionNo As Integer = 79
        Public Const OrderDeliveryDate As Integer = 80
        Public Const OrderLockMachine As Integer = 81
        Public Const OrderLockBy As Integer = 82
        Public Const PaymentTermID As Integer = 83
        Public Const OrderCreditDays As Integer = 84
        Public Const OrderPickSlipPrinted As Integer = 85
        Public Const OrderPickSlipPrintedDate As Integer = 86
        Public Const OrderExcludeReport As Integer = 87
        Public Const OrderPriceReset As Integer = 88
        Public Const OrderPriceResetDate As Integer = 89
        Public Const ExternalOrderID As Integer = 90
        Public Const OrderConfirmationSMS As Integer = 91
        Public Const OrderConfirmationSMSDate As Integer = 92
        Public Const OrderExportedBC As Integer = 93
        Public Const OrderExportedBCDate As Integer = 94
        Public Const OrderManualDiscount As Integer = 95
        Public Const OrderTypeID As Integer = 96
        Public Const LinkedOrderID As Integer = 97
        Public Const PickUpLocation As Integer = 98
        Public Const FuelLevyApplied As Integer = 99
        Public Const ExportedQuickb2b As Integer = 100
        Public Const ExportedQuickb2bDate As Integer = 101
        Public Const Quickb2bOrderLocked As Integer = 102

        Private Sub New()
        End Sub
    End Class

#End Region

#Region " Changes "

    ''' <summary>
    ''' Result of a bulk operation. Total is summed once in the constructor, so 3 inserted, 2
    ''' updated and 1 deleted gives Total 6. The fields are public and mutable, and Total is not
    ''' recalculated if any of them is changed later.
    ''' </summary>
    Public Structure Changes
        Public Total As Integer
        Public Inserted As Integer
        Public Updated As Integer
        Public Deleted As Integer

        Public Sub New(intInserted As Integer, intUpdated As Integer, intDeleted As Integer)
            Me.Total = intInserted + intUpdated + intDeleted
            Me.Inserted = intInserted
            Me.Updated = intUpdated
            Me.Deleted = intDeleted
        End Sub
    End Structure

#End Region

#Region " Load "

    ''' <summary>
    ''' Passing Nothing for the filter and parameter arguments builds a select with no conditions,
    ''' so every Orders row is read. The Using block disposes the command only after the awaited
    ''' load has finished reading.
    ''' </summary>
    Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of List(Of Orders))
        Using scCommand As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandListAsync(scCommand)
        End Using
    End Function

    ''' <summary>
    ''' Filters on the primary key through a typed Int parameter rather than by building the value
    ''' into the SQL text.
    ''' </summary>
    Public Shared Async Function LoadByIDAsync(ByVal intOrderID As Integer, ByVal scConnection As SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Orders)
        Using scCommand As SqlCommand = CreateSelect({"[OrderID] = @OrderID"}, {CreateParam("@OrderID", SqlDbType.Int, intOrderID)}, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using
    End Function

#End Region

#Region " Save "

    ''' <summary>
    ''' A new record is inserted, and a dirty existing record is updated. An existing record that is
    ''' not dirty sends nothing to the database.
    ''' </summary>
    Public Async Function SaveAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task
        If m_blnIsNew = True Then
            Using scCommand As SqlCommand = CreateInsert(scConnection, stTransaction)
                SetParamsInsert(scCommand)

                ' ExecuteScalarAsync returns the first column of the first row produced by the
                ' insert, which becomes the record's OrderID. Later updates and deletes for this
                ' record use that key.
                Me.OrderID = CInt(Await scCommand.ExecuteScalarAsync())

                ' The flags are cleared only after the awaited command succeeds. If the command
                ' throws, the record stays new or dirty and can be saved again.
                m_blnIsNew = False
                m_blnIsDirty = False
            End Using
        Else
            ' Updating only when dirty avoids a round trip for unchanged records.
            If m_blnIsDirty = True Then
                Using scCommand As SqlCommand = CreateUpdate(scConnection, stTransaction)
                    SetParamsUpdate(scCommand)

                    Await scCommand.ExecuteNonQueryAsync()

                    m_blnIsNew = False
                    m_blnIsDirty = False
                End Using
            End If
        End If
    End Function
#End Region

#Region " Delete "

    ''' <summary>
    ''' A record that was never inserted has no database row, so the delete is skipped for it. The
    ''' flags are not changed afterwards, so the object still looks like an existing, saved record.
    ''' </summary>
    Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task
        If Not m_blnIsNew Then
            Using scCommand As SqlCommand = CreateDelete(scConnection, stTransaction)
                SetParamsDelete(scCommand)

                Await scCommand.ExecuteNonQueryAsync()
            End Using
        End If
    End Function

#End Region

#Region " BulkSave "

    ''' <summary>
    ''' Only records that are new or dirty are collected, so unchanged records never reach the
    ''' merge. If none qualify, BulkMergeAsync is still called, with an empty array. This path does
    ''' not reset the records' flags itself.
    ''' </summary>
    Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of Orders), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        Dim llRecords As New LinkedList(Of Orders)

        For Each recItem In lstRecords
            If recItem.m_blnIsNew = True OrElse recItem.m_blnIsDirty = True Then
                llRecords.AddLast(recItem)
            End If
        Next

        ' The arguments True, True, False are the only difference from SyncAsync, which passes
        ' True for the third argument.
        Return Await BulkMergeAsync(llRecords.ToArray, True, True, False, scConnection, stTransaction)
    End Function

#End Region

#Region " BulkSync "

    Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of Orders), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Changes)
        ' Unlike the bulk SaveAsync, every record is passed regardless of its flags, and the third
        ' merge argument is True.
        Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
    End Function

#End Region

#Region " BulkDelete "

    ''' <summary>
    ''' Returns the integer produced by BulkDeleteAsync. Unlike the single-record DeleteAsync,
    ''' records are not filtered by m_blnIsNew here, so the whole list is passed on.
    ''' </summary>
    Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of Orders), ByVal scConnection As SqlConnection, Optional ByVal stTransaction As System.Data.SqlClient.SqlTransaction = Nothing) As Task(Of Integer)
        Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)
    End Function

#End Region

End Class
