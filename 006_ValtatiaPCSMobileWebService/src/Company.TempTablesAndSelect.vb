' Supplies the SQL Server plumbing for the partial Company class: staging temp tables, DataTable
' schemas that mirror them, readers that turn query results into Company objects, and builders for
' parameterized SELECT and INSERT commands. The staging path runs in a fixed order on one
' connection and transaction: create #Source with the merge or the delete layout, work with it,
' then drop it with DropSourceTempTable. Both layouts use the same session-scoped name #Source, so
' only one can exist at a time on a connection. The merge DataTable, the merge temp table, the
' SELECT list and the INSERT list all name the Company columns in the same order, so a column
' change has to be made in every one of them. Every command built here takes its CommandTimeout
' from the class-wide SQLTIMEOUT.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Friend Class Company
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Builds the merge staging table with one column per Company column, each with the SQL type of
    ''' that column, plus a trailing [__RecordIndex__] BIGINT IDENTITY(0, 1). The server numbers
    ''' rows 0, 1, 2 and so on in the order they are inserted, so the source can load rows without
    ''' that column. A '#' name makes the table local to this connection's session, and it is not
    ''' visible to other connections.
    ''' </summary>
    Protected Shared Sub CreateMergeSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSource As String = "CREATE TABLE [#Source] ([CompanyID] INT, [SuburbID] INT, [CompanyName] NVARCHAR(MAX), [CompanyAddress] NVARCHAR(MAX), [StateID] INT, [CompanyPricingLevel] SMALLINT, [CompanyInactive] BIT, [CompanyWebsite] NVARCHAR(MAX), [CompanyTruckRunNo] INT, [CompanyDeliveryPriority] INT, [CompanyTerminalNo] BIGINT, [CompanyTypeID] SMALLINT, [CompanyCode] NVARCHAR(MAX), [CompanyPostalAddress] NVARCHAR(MAX), [CompanyStatus] SMALLINT, [CompanyEditDate] DATETIME, [CompanyRebate] SMALLMONEY, [GroupID] INT, [CompanyCreditDays] NVARCHAR(MAX), [CompanyRequiresOrderNo] BIT, [CompanyEmailAddress] NVARCHAR(MAX), [CompanyFax] NVARCHAR(MAX), [CompanyTel] NVARCHAR(MAX), [CompanyCustomText3] NVARCHAR(MAX), [CompanyCustomText2] NVARCHAR(MAX), [CompanyCustomText1] NVARCHAR(MAX), [CompanyCustomText5] NVARCHAR(MAX), [CompanyCustomText4] NVARCHAR(MAX), [CompanyStandingOrderNoDate] DATETIME, [CompanyStandingOrderNo] NVARCHAR(MAX), [CompanyNote] NVARCHAR(MAX), [HooksOnLoan] INT, [CompanyReferenceCode] NVARCHAR(MAX), [CompanyDiscount] SMALLMONEY, [CompanyOrderNote] NVARCHAR(MAX), [CompanySalesNote] NVARCHAR(MAX), [CompanyEntity] NVARCHAR(MAX), [CompanyPostcode] NVARCHAR(MAX), [CompanyContact] NVARCHAR(MAX), [CompanyIsSynch] BIT, [CompanyIsEnableCarton] BIT, [HQID] INT, [CountryID] UNIQUEIDENTIFIER, [ExcludeExport] BIT, [CompanyNotifyBackOrder] BIT, [CompanyReqCtnPacking] BIT, [CompanyModified] DATETIME, [CompanyEmailOnExport] BIT, [CompanyMargin] DECIMAL(29,9), [CompanyExoAccNo] NVARCHAR(MAX), [CompanyConsumerKey] NVARCHAR(MAX), [CompanyConsumerSecret] NVARCHAR(MAX), [CompanyABN] NVARCHAR(MAX), [CompanyEnableBatchLot] BIT, [FreightCompanyID] INT, [SiteID] INT, [VendorNo] NVARCHAR(MAX), [VendorName] NVARCHAR(MAX), [SalesForceAccountSFID] NVARCHAR(MAX), [SaleManager] NVARCHAR(MAX), [ExcludeEmailInvoice] BIT, [CompanyCurrencyCode] NVARCHAR(MAX), [IsDistributionCentre] BIT, [PaymentTermID] INT, [IncotermID] INT, [MinDeliveryDays] INT, [IntegrationSystemCompanyID] NVARCHAR(MAX), [CompanyExcludeReport] BIT, [CompanyDeliveryNote] NVARCHAR(MAX), [CompanyShopKey] NVARCHAR(MAX), [CompanyOpeningTime] NVARCHAR(MAX), [FuelLevyMode] INT, [FuelLevyCost] DECIMAL(29,9), [IntegrationSystemCompanySource] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1))"

        Using scCommand As New SqlCommand(strSource, scConnection, stTransaction)
            ' DDL runs under the same SQLTIMEOUT limit as the other commands and is enlisted in
            ' stTransaction, so it sees, and is undone with, that transaction's work.
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' The delete staging layout holds only the key column. It reuses the name #Source, so creating
    ''' it while the merge table still exists on the same connection fails with an "object already
    ''' exists" error, and the reverse fails the same way.
    ''' </summary>
    Protected Shared Sub CreateDeleteSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSource As String = "CREATE TABLE [#Source] ([CompanyID] INT)"

        Using scCommand As New SqlCommand(strSource, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' Must run on the connection and transaction that created #Source, because a temp table is
    ''' invisible to other sessions. Executing it when no #Source exists raises a SQL error instead
    ''' of doing nothing.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSource As String = "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strSource, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns an empty table whose column names and order match the merge #Source, minus the
    ''' identity column. The CLR types pair with the SQL types as follows: Short is SMALLINT, Long
    ''' is BIGINT, Guid is UNIQUEIDENTIFIER, Date is DATETIME, and Decimal covers both SMALLMONEY
    ''' and DECIMAL(29,9).
    ''' </summary>
    Private Shared Function CreateBulkMergeTable() As DataTable
        Dim dtReturn As New DataTable("Company")
        With dtReturn.Columns
            .Add("CompanyID", GetType(Integer))
            .Add("SuburbID", GetType(Integer))
            .Add("CompanyName", GetType(String))
            .Add("CompanyAddress", GetType(String))
            .Add("StateID", GetType(Integer))
            .Add("CompanyPricingLevel", GetType(Short))
            .Add("CompanyInactive", GetType(Boolean))
            .Add("CompanyWebsite", GetType(String))
            .Add("CompanyTruckRunNo", GetType(Integer))
            .Add("CompanyDeliveryPriority", GetType(Integer))
            .Add("CompanyTerminalNo", GetType(Long))
            .Add("CompanyTypeID", GetType(Short))
            .Add("CompanyCode", GetType(String))
            .Add("CompanyPostalAddress", GetType(String))
            .Add("CompanyStatus", GetType(Short))
            ' A SQL DATETIME cannot hold Date.MinValue, so an unset date in this column must be
            ' DBNull or a date inside the DATETIME range, or the server rejects the row.
            .Add("CompanyEditDate", GetType(Date))
            ' The target column is SMALLMONEY, which holds only about plus or minus 214,748.3647
            ' with four decimals. A Decimal such as 300000 fits here but overflows when it reaches
            ' the server.
            .Add("CompanyRebate", GetType(Decimal))
            .Add("GroupID", GetType(Integer))
            .Add("CompanyCreditDays", GetType(String))
            .Add("CompanyRequiresOrderNo", GetType(Boolean))
            .Add("CompanyEmailAddress", GetType(String))
            .Add("CompanyFax", GetType(String))
            .Add("CompanyTel", GetType(String))
            .Add("CompanyCustomText3", GetType(String))
            .Add("CompanyCustomText2", GetType(String))
            .Add("CompanyCustomText1", GetType(String))
            .Add("CompanyCustomText5", GetType(String))
            .Add("CompanyCustomText4", GetType(String))
            .Add("CompanyStandingOrderNoDate", GetType(Date))
            .Add("CompanyStandingOrderNo", GetType(String))
            .Add("CompanyNote", GetType(String))
            .Add("HooksOnLoan", GetType(Integer))
            .Add("CompanyReferenceCode", GetType(String))
            .Add("CompanyDiscount", GetType(Decimal))
            .Add("CompanyOrderNote", GetType(String))
            .Add("CompanySalesNote", GetType(String))
            .Add("CompanyEntity", GetType(String))
            .Add("CompanyPostcode", GetType(String))
            .Add("CompanyContact", GetType(String))
            .Add("CompanyIsSynch", GetType(Boolean))
            .Add("CompanyIsEnableCarton", GetType(Boolean))
            .Add("HQID", GetType(Integer))
            .Add("CountryID", GetType(Guid))
            .Add("ExcludeExport", GetType(Boolean))
            .Add("CompanyNotifyBackOrder", GetType(Boolean))
            .Add("CompanyReqCtnPacking", GetType(Boolean))
            .Add("CompanyModified", GetType(Date))
            .Add("CompanyEmailOnExport", GetType(Boolean))
            ' DECIMAL(29,9) leaves 20 integer digits and 9 fractional digits. A value such as
            ' 1.1234567891 is rounded to 1.123456789 on the server side.
            .Add("CompanyMargin", GetType(Decimal))
            .Add("CompanyExoAccNo", GetType(String))
            .Add("CompanyConsumerKey", GetType(String))
            .Add("CompanyConsumerSecret", GetType(String))
            .Add("CompanyABN", GetType(String))
            .Add("CompanyEnableBatchLot", GetType(Boolean))
            .Add("FreightCompanyID", GetType(Integer))
            .Add("SiteID", GetType(Integer))
            .Add("VendorNo", GetType(String))
            .Add("VendorName", GetType(String))
            .Add("SalesForceAccountSFID", GetType(String))
            .Add("SaleManager", GetType(String))
            .Add("ExcludeEmailInvoice", GetType(Boolean))
            .Add("CompanyCurrencyCode", GetType(String))
            .Add("IsDistributionCentre", GetType(Boolean))
            .Add("PaymentTermID", GetType(Integer))
            .Add("IncotermID", GetType(Integer))
            .Add("MinDeliveryDays", GetType(Integer))
            .Add("IntegrationSystemCompanyID", GetType(String))
            .Add("CompanyExcludeReport", GetType(Boolean))
            .Add("CompanyDeliveryNote", GetType(String))
            .Add("CompanyShopKey", GetType(String))
            .Add("CompanyOpeningTime", GetType(String))
            .Add("FuelLevyMode", GetType(Integer))
            .Add("FuelLevyCost", GetType(Decimal))
            .Add("IntegrationSystemCompanySource", GetType(String))
        End With
        Return dtReturn
    End Function
    ''' <summary>
    ''' Matches the single-column delete #Source, so it carries only the keys of the rows to act on.
    ''' </summary>
    Private Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtReturn As New DataTable("Company")
        dtReturn.Columns.Add("CompanyID", GetType(Integer))
        Return dtReturn
    End Function

    ''' <summary>
    ''' Returns the Company built from the first row only. Any further rows are never read, and a
    ''' result with no rows yields Nothing, so callers must check for Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As Company
        Dim cReturn As Company = Nothing

        Using srReader As SqlDataReader = scCommand.ExecuteReader
            Try
                If srReader.Read Then
                    ' The reader is already positioned on the row by Read, which the Company
                    ' constructor relies on when it reads the current record.
                    cReturn = New Company(srReader)
                End If
            Finally
                ' Closing in Finally releases the reader even if the constructor throws, so the
                ' connection is free for the next command in the same transaction.
                srReader.Close()
            End Try
        End Using

        Return cReturn
    End Function
    ''' <summary>
    ''' Materializes every row in result order. When there are no rows, the result is an empty list
    ''' and never Nothing.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of Company)
        Dim dclReturn As New List(Of Company)

        Using srReader As SqlDataReader = scCommand.ExecuteReader
            Try
                Do While srReader.Read
                    dclReturn.Add(New Company(srReader))
                Loop
            Finally
                srReader.Close()
            End Try
        End Using

        Return dclReturn
    End Function

    ''' <summary>
    ''' Fixes the SQL type explicitly instead of letting it be inferred from objValue, so a value
    ''' like 0 is sent as the intended SqlDbType.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {.Value = objValue}
    End Function
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSelect As String = "SELECT [CompanyID], [SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [HooksOnLoan], [CompanyReferenceCode], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [SiteID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays], [IntegrationSystemCompanyID], [CompanyExcludeReport], [CompanyDeliveryNote], [CompanyShopKey], [CompanyOpeningTime], [FuelLevyMode], [FuelLevyCost], [IntegrationSystemCompanySource]" & vbNewLine &
                                      "FROM [Company]"
        ' A Nothing array and an empty array are treated alike and add no WHERE clause, so the
        ' query returns every row of [Company].
        If astrWhere IsNot Nothing AndAlso astrWhere.Length > 0 Then
            strSelect &= vbNewLine & "WHERE (" & String.Join(")" & vbNewLine & "AND (", astrWhere) & ")"
        End If
        ' Each sort entry is a raw ORDER BY term such as "[CompanyName] DESC". Without any
        ' entries, the row order is whatever the server returns.
        If astrSort IsNot Nothing AndAlso astrSort.Length > 0 Then
            strSelect &= vbNewLine & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scReturn As New SqlCommand(strSelect, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' A SqlParameter can belong to only one parameter collection at a time, so the same
        ' parameter objects cannot be added to a second command while this one holds them.
        If aspParams IsNot Nothing AndAlso aspParams.Length > 0 Then scReturn.Parameters.AddRange(aspParams)
        Return scReturn
    End Function
    Private Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strInsert As String = "DECLARE @Output TABLE([CompanyID] INT);" & vbNewLine &
                                      "INSERT INTO [Company] ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel], [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority], [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus], [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo], [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2], [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate], [CompanyStandingOrderNo], [CompanyNote], [HooksOnLoan], [CompanyReferenceCode], [CompanyDiscount], [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact], [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CountryID], [ExcludeExport], [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin], [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot], [FreightCompanyID], [SiteID], [VendorNo], [VendorName], [SalesForceAccountSFID], [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID], [IncotermID], [MinDeliveryDays], [IntegrationSystemCompanyID], [CompanyExcludeReport], [CompanyDeliveryNote], [CompanyShopKey], [CompanyOpeningTime], [FuelLevyMode], [FuelLevyCost], [IntegrationSystemCompanySource])" & vbNewLine &
                                      "OUTPUT INSERTED.[CompanyID] INTO @Output" & vbNewLine &
                                      "VALUES (@SuburbID, @CompanyName, @CompanyAddress, @StateID, @CompanyPricingLevel, @CompanyInactive, @CompanyWebsite, @CompanyTruckRunNo, @CompanyDeliveryPriority, @CompanyTerminalNo, @CompanyTypeID, @CompanyCode, @CompanyPostalAddress, @CompanyStatus, @CompanyEditDate, @CompanyRebate, @GroupID, @CompanyCreditDays, @CompanyRequiresOrderNo, @CompanyEmailAddress, @CompanyFax, @CompanyTel, @CompanyCustomText3, @CompanyCustomText2, @CompanyCustomText1, @CompanyCustomText5, @CompanyCustomText4, @CompanyStandingOrderNoDate, @CompanyStandingOrderNo, @CompanyNote, @HooksOnLoan, @CompanyReferenceCode, @CompanyDiscount, @CompanyOrderNote, @CompanySalesNote, @CompanyEntity, @CompanyPostcode, @CompanyContact, @CompanyIsSynch, @CompanyIsEnableCarton, @HQID, @CountryID, @ExcludeExport, @CompanyNotifyBackOrder, @CompanyReqCtnPacking, @CompanyModified, @CompanyEmailOnExport, @CompanyMargin, @CompanyExoAccNo, @CompanyConsumerKey, @CompanyConsumerSecret, @CompanyABN, @CompanyEnableBatchLot, @FreightCompanyID, @SiteID, @VendorNo, @VendorName, @SalesForceAccountSFID, @SaleManager, @ExcludeEmailInvoice, @CompanyCurrencyCode, @IsDistributionCentre, @PaymentTermID, @IncotermID, @MinDeliveryDays, @IntegrationSystemCompanyID, @CompanyExcludeReport, @CompanyDeliveryNote, @CompanyShopKey, @CompanyOpeningTime, @FuelLevyMode, @FuelLevyCost, @IntegrationSystemCompanySource);" & vbNewLine &
                                      "SELECT * FROM @Output"
        Dim scReturn As New SqlCommand(strInsert, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' Parameters are declared here with their types only, and the caller must assign every
        ' .Value, using DBNull for nulls, before executing the command. Their names must match the
        ' VALUES placeholders one for one. Because the declarations are kept apart from the
        ' values, the same command can be executed again by reassigning the values.
        With scReturn.Parameters
            .Add("@SuburbID", SqlDbType.Int)
            ' No size is given for the NVarChar parameters, so ADO.NET derives each size from the
            ' assigned string, while the target columns are NVARCHAR(MAX).
            .Add("@CompanyName", SqlDbType.NVarChar)
            .Add("@CompanyAddress", SqlDbType.NVarChar)
            .Add("@StateID", SqlDbType.Int)
            .Add("@CompanyPricingLevel", SqlDbType.SmallInt)
            .Add("@CompanyInactive", SqlDbType.Bit)
            .Add("@CompanyWebsite", SqlDbType.NVarChar)
            .Add("@CompanyTruckRunNo", SqlDbType.Int)
            .Add("@CompanyDeliveryPriority", SqlDbType.Int)
            .Add("@CompanyTerminalNo", SqlDbType.BigInt)
            .Add("@CompanyTypeID", SqlDbType.SmallInt)
            .Add("@CompanyCode", SqlDbType.NVarChar)
            .Add("@CompanyPostalAddress", SqlDbType.NVarChar)
            .Add("@CompanyStatus", SqlDbType.SmallInt)
            .Add("@CompanyEditDate", SqlDbType.DateTime)
            ' SMALLMONEY carries the same range limit as the rebate column in the DataTable
            ' schema, so an out-of-range value fails on the server and not in .NET.
            .Add("@CompanyRebate", SqlDbType.SmallMoney)
            .Add("@GroupID", SqlDbType.Int)
            .Add("@CompanyCreditDays", SqlDbType.NVarChar)
            .Add("@CompanyRequiresOrderNo", SqlDbType.Bit)
            .Add("@CompanyEmailAddress", SqlDbType.NVarChar)
            .Add("@CompanyFax", SqlDbType.NVarChar)
            .Add("@CompanyTel", SqlDbType.NVarChar)
            .Add("@CompanyCustomText3", SqlDbType.NVarChar)
            .Add("@CompanyCustomText2", SqlDbType.NVarChar)
            .Add("@CompanyCustomText1", SqlDbType.NVarChar)
            .Add("@CompanyCustomText5", SqlDbType.NVarChar)
            .Add("@CompanyCustomText4", SqlDbType.NVarChar)
            .Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime)
            .Add("@CompanyStandingOrderNo", SqlDbType.NVarChar)
            .Add("@CompanyNote", SqlDbType.NVarChar)
            .Add("@HooksOnLoan", SqlDbType.Int)
            .Add("@CompanyReferenceCode", SqlDbType.NVarChar)
            .Add("@CompanyDiscount", SqlDbType.SmallMoney)
            .Add("@CompanyOrderNote", SqlDbType.NVarChar)
            .Add("@CompanySalesNote", SqlDbType.NVarChar)
            .Add("@CompanyEntity", SqlDbType.NVarChar)
            .Add("@CompanyPostcode", SqlDbType.NVarChar)
            .Add("@CompanyContact", SqlDbType.NVarChar)
            .Add("@CompanyIsSynch", SqlDbType.Bit)
            .Add("@CompanyIsEnableCarton", SqlDbType.Bit)
            .Add("@HQID", SqlDbType.Int)
            ' The UniqueIdentifier parameter expects a Guid value, matching the Guid column in
            ' CreateBulkMergeTable.
            .Add("@CountryID", SqlDbType.UniqueIdentifier)
            .Add("@ExcludeExport", SqlDbType.Bit)
            .Add("@CompanyNotifyBackOrder", SqlDbType.Bit)
            .Add("@CompanyReqCtnPacking", SqlDbType.Bit)
            .Add("@CompanyModified", SqlDbType.DateTime)
            .Add("@CompanyEmailOnExport", SqlDbType.Bit)
            .Add("@CompanyMargin", SqlDbType.Decimal)
            .Add("@CompanyExoAccNo", SqlDbType.NVarChar)
            .Add("@CompanyConsumerKey", SqlDbType.NVarChar)
            .Add("@CompanyConsumerSecret", SqlDbType.NVarChar)
            .Add("@CompanyABN", SqlDbType.NVarChar)
            .Add("@CompanyEnableBatchLot", SqlDbType.Bit)
            .Add("@FreightCompanyID", SqlDbType.Int)
            .Add("@SiteID", SqlDbType.Int)
            .Add("@VendorNo", SqlDbType.NVarChar)
            .Add("@VendorName", SqlDbType.NVarChar)
            .Add("@SalesForceAccountSFID", SqlDbType.NVarChar)
            .Add("@SaleManager", SqlDbType.NVarChar)
            .Add("@ExcludeEmailInvoice", SqlDbType.Bit)
            .Add("@CompanyCurrencyCode", SqlDbType.NVarChar)
            .Add("@IsDistributionCentre", SqlDbType.Bit)
            .Add("@PaymentTermID", SqlDbType.Int)
            .Add("@IncotermID", SqlDbType.Int)
            .Add("@MinDeliveryDays", SqlDbType.Int)
            .Add("@IntegrationSystemCompanyID", SqlDbType.NVarChar)
            .Add("@CompanyExcludeReport", SqlDbType.Bit)
            .Add("@CompanyDeliveryNote", SqlDbType.NVarChar)
            .Add("@CompanyShopKey", SqlDbType.NVarChar)
            .Add("@CompanyOpeningTime", SqlDbType.NVarChar)
            .Add("@FuelLevyMode", SqlDbType.Int)
            .Add("@FuelLevyCost", SqlDbType.Decimal)
            .Add("@IntegrationSystemCompanySource", SqlDbType.NVarChar)
        End With
        ' The returned command is still bound to scConnection and stTransaction, so it has to be
        ' executed before that transaction is committed or rolled back.
        Return scReturn
    End Function

End Class
