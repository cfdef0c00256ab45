' Pushes arrays of Company records to SQL Server in bulk by staging them in a session temp table
' named #Source and running one set-based command against it. A merge stages full rows, each
' numbered by a zero-based __RecordIndex__ identity, and runs the merge command. It then reads the
' command's output rows to copy generated ids back onto the matching array elements and to count
' inserts, updates and deletes. A delete stages only CompanyID values and returns the affected row
' count. Each path creates #Source first and drops it in a Finally block, all on the caller's
' connection and transaction, so the name can be created again later on that connection.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Friend Class Company
    Implements INotifyPropertyChanged


#Region " Query methods "

#Region " Bulk "

    ''' <summary>
    ''' The three flags go to CreateBulkMerge, which builds the merge command, and Nothing is passed
    ''' through as its fourth argument.
    ''' </summary>
    Private Shared Async Function BulkMergeAsync(atRecords() As Company, blnInsert As Boolean, blnUpdate As Boolean, blnDelete As Boolean, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        ' The temp table is created before the Try, so if creation fails there is no #Source to
        ' drop.
        Await CreateMergeSourceTempTableAsync(scConnection, stTransaction)

        Dim atChanges As Changes

        Try

            ' Rows must be staged before the merge command runs, because that command reads from
            ' #Source.
            UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)

            Dim scMerge As SqlCommand = CreateBulkMerge(blnInsert,
                                                        blnUpdate,
                                                        blnDelete,
                                                        Nothing,
                                                        scConnection, stTransaction)

            Try

                atChanges = Await ProcessMergeAsync(atRecords, scMerge, scConnection, stTransaction)

            Finally

                ' The command is disposed even if reading the results throws, and the outer
                ' Finally then still drops #Source.
                If scMerge IsNot Nothing Then scMerge.Dispose()

            End Try

        Finally

            ' Without this drop, a later CreateMergeSourceTempTableAsync or
            ' CreateDeleteSourceTempTableAsync on the same connection would fail, because a
            ' #Source table would still exist in the session.
            DropSourceTempTable(scConnection, stTransaction)

        End Try

        ' Flags are cleared only after the merge and the drop both succeed. If anything throws,
        ' control leaves before this loop and the records keep their new and dirty state.
        For Each atRecord As Company In atRecords

            atRecord.m_blnIsNew = False
            atRecord.m_blnIsDirty = False

        Next

        Return atChanges

    End Function


    ''' <summary>
    ''' Returns the row count reported by the delete command. An empty array stages no rows but
    ''' still runs the command.
    ''' </summary>
    Private Shared Async Function BulkDeleteAsync(atRecords() As Company, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Integer)

        Await CreateDeleteSourceTempTableAsync(scConnection, stTransaction)

        Try

            ' CreateBulkDeleteTable supplies the column layout and SetRowDelete fills one row per
            ' record, so the DataTable holds the records in array order.
            Using dtSource As DataTable = CreateBulkDeleteTable()

                For Each atRecord As Company In atRecords

                    Dim nrNew As DataRow = dtSource.NewRow

                    atRecord.SetRowDelete(nrNew)

                    dtSource.Rows.Add(nrNew)

                Next

                Using sbc As New SqlBulkCopy(scConnection, SqlBulkCopyOptions.Default, stTransaction)

                    sbc.DestinationTableName = "#Source"

                    ' Columns are mapped by name, not position, so each DataTable column name must
                    ' match a #Source column such as CompanyID.
                    For Each scColumnSource As DataColumn In dtSource.Columns

                        sbc.ColumnMappings.Add(scColumnSource.ColumnName, scColumnSource.ColumnName)

                    Next

                    ' WriteToServer runs synchronously inside stTransaction, so the staged rows
                    ' are visible to the delete command that follows on the same transaction.
                    sbc.WriteToServer(dtSource)

                End Using

            End Using

            Using scBulkDelete As SqlCommand = CreateBulkDelete(scConnection, stTransaction)

                ' Returning from inside Using and Try still disposes the command and drops #Source
                ' before the count reaches the caller.
                Return Await scBulkDelete.ExecuteNonQueryAsync

            End Using

        Finally

            DropSourceTempTable(scConnection, stTransaction)

        End Try

    End Function

#Region " Process "

    ''' <summary>
    ''' Each output row of the merge is read by position: column 0 is a company id, column 1 is an
    ''' action name, and column 2 is a position in atRecords or DBNull.
    ''' </summary>
    Private Shared Async Function ProcessMergeAsync(atRecords() As Company, scMerge As SqlCommand, scConnection As SqlConnection, stTransaction As SqlTransaction) As Task(Of Changes)

        Dim intInserts% = 0
        Dim intUpdates% = 0
        Dim intDeletes% = 0

        Using drVersions As SqlDataReader = Await scMerge.ExecuteReaderAsync

            Try

                ' Id
                ' Action

                Do While Await drVersions.ReadAsync

                    ' For example, an output row of 57, "INSERT", 3 sets atRecords(3).CompanyID to
                    ' 57 and counts one insert. A row with DBNull in column 2 changes no record
                    ' but is still counted.
                    If Not drVersions.IsDBNull(2) Then atRecords(CInt(drVersions(2))).CompanyID = CInt(drVersions(0))

                    ' The action is lowercased before matching, so "INSERT" and "insert" both
                    ' count. Text other than insert, update or delete is counted nowhere.
                    Select Case CStr(drVersions(1)).ToLower

                        Case "insert" : intInserts += 1
                        Case "update" : intUpdates += 1
                        Case "delete" : intDeletes += 1

                    End Select

                Loop

            Finally

                drVersions.Close()

            End Try

        End Using

        Return New Changes(intInserts, intUpdates, intDeletes)

    End Function

#End Region

#Region " Source table "

    ''' <summary>Creates a temp table with the same definition as a source table used for bulk statements.</summary>
    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Create the #Source table. 

        Using scCreate As New SqlCommand(
                "CREATE TABLE [#Source] (" &
                "[CompanyID] INT, " &
                "[SuburbID] INT, " &
                "[CompanyName] NVARCHAR(MAX), " &
                "[CompanyAddress] NVARCHAR(MAX), " &
                "[StateID] INT, " &
                "[CompanyPricingLevel] SMALLINT, " &
                "[CompanyInactive] BIT, " &
                "[CompanyWebsite] NVARCHAR(MAX), " &
                "[CompanyTruckRunNo] INT, " &
                "[CompanyDeliveryPriority] INT, " &
                "[CompanyTerminalNo] BIGINT, " &
                "[CompanyTypeID] SMALLINT, " &
                "[CompanyCode] NVARCHAR(MAX), " &
                "[CompanyPostalAddress] NVARCHAR(MAX), " &
                "[CompanyStatus] SMALLINT, " &
                "[CompanyEditDate] DATETIME, " &
                "[CompanyRebate] SMALLMONEY, " &
                "[GroupID] INT, " &
                "[CompanyCreditDays] NVARCHAR(MAX), " &
                "[CompanyRequiresOrderNo] BIT, " &
                "[CompanyEmailAddress] NVARCHAR(MAX), " &
                "[CompanyFax] NVARCHAR(MAX), " &
                "[CompanyTel] NVARCHAR(MAX), " &
                "[CompanyCustomText3] NVARCHAR(MAX), " &
                "[CompanyCustomText2] NVARCHAR(MAX), " &
                "[CompanyCustomText1] NVARCHAR(MAX), " &
                "[CompanyCustomText5] NVARCHAR(MAX), " &
                "[CompanyCustomText4] NVARCHAR(MAX), " &
                "[CompanyStandingOrderNoDate] DATETIME, " &
                "[CompanyStandingOrderNo] NVARCHAR(MAX), " &
                "[CompanyNote] NVARCHAR(MAX), " &
                "[HooksOnLoan] INT, " &
                "[CompanyReferenceCode] NVARCHAR(MAX), " &
                "[CompanyDiscount] SMALLMONEY, " &
                "[CompanyOrderNote] NVARCHAR(MAX), " &
                "[CompanySalesNote] NVARCHAR(MAX), " &
                "[CompanyEntity] NVARCHAR(MAX), " &
                "[CompanyPostcode] NVARCHAR(MAX), " &
                "[CompanyContact] NVARCHAR(MAX), " &
                "[CompanyIsSynch] BIT, " &
                "[CompanyIsEnableCarton] BIT, " &
                "[HQID] INT, " &
                "[CountryID] UNIQUEIDENTIFIER, " &
                "[ExcludeExport] BIT, " &
                "[CompanyNotifyBackOrder] BIT, " &
                "[CompanyReqCtnPacking] BIT, " &
                "[CompanyModified] DATETIME, " &
                "[CompanyEmailOnExport] BIT, " &
                "[CompanyMargin] DECIMAL(29,9), " &
                "[CompanyExoAccNo] NVARCHAR(MAX), " &
                "[CompanyConsumerKey] NVARCHAR(MAX), " &
                "[CompanyConsumerSecret] NVARCHAR(MAX), " &
                "[CompanyABN] NVARCHAR(MAX), " &
                "[CompanyEnableBatchLot] BIT, " &
                "[FreightCompanyID] INT, " &
                "[SiteID] INT, " &
                "[VendorNo] NVARCHAR(MAX), " &
                "[VendorName] NVARCHAR(MAX), " &
                "[SalesForceAccountSFID] NVARCHAR(MAX), " &
                "[SaleManager] NVARCHAR(MAX), " &
                "[ExcludeEmailInvoice] BIT, " &
                "[CompanyCurrencyCode] NVARCHAR(MAX), " &
                "[IsDistributionCentre] BIT, " &
                "[PaymentTermID] INT, " &
                "[IncotermID] INT, " &
                "[MinDeliveryDays] INT, " &
                "[IntegrationSystemCompanyID] NVARCHAR(MAX), " &
                "[CompanyExcludeReport] BIT, " &
                "[CompanyDeliveryNote] NVARCHAR(MAX), " &
                "[CompanyShopKey] NVARCHAR(MAX), " &
                "[CompanyOpeningTime] NVARCHAR(MAX), " &
                "[FuelLevyMode] INT, " &
                "[FuelLevyCost] DECIMAL(29,9), " &
                "[IntegrationSystemCompanySource] NVARCHAR(MAX), " &
                "[__RecordIndex__] BIGINT IDENTITY(0, 1))", scConnection, stTransaction)

            ' The trailing __RecordIndex__ IDENTITY(0, 1) numbers staged rows 0, 1, 2 and so on in
            ' insert order. This matches the zero-based array positions that ProcessMergeAsync
            ' reads from column 2 when rows are uploaded in array order. The single # makes
            ' #Source a local temp table, seen only by this connection.
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync

        End Using

    End Function


    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        ' Create the #Source table. 

        Using scCreate As New SqlCommand(
            "CREATE TABLE [#Source] ([CompanyID] INT)", scConnection, stTransaction)

            ' This narrower #Source holds only the CompanyID values that SetRowDelete writes, so
            ' the bulk delete stages far less data than a merge.
            scCreate.CommandTimeout = SQLTIMEOUT
            Await scCreate.ExecuteNonQueryAsync

        End Using

    End Function


    ''' <summary>
    ''' DROP TABLE raises an error if #Source does not exist, so a drop must follow a successful
    ''' create on the same connection.
    ''' </summary>
    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task

        Using scDrop As New SqlCommand(
            "DROP TABLE [#Source]", scConnection, stTransaction)

            scDrop.CommandTimeout = SQLTIMEOUT
            Await scDrop.ExecuteNonQueryAsync

        End Using

    End Function

#End Region

#End Region

#End Region

End Class
