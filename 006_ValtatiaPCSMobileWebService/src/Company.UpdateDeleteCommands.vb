' Builds the parameterized SQL commands that overwrite or remove a single Company row, chosen by
' CompanyID, on a connection and transaction the caller supplies. Both factories only declare the
' parameters with their SQL types and leave every value unset, so the caller must fill each one
' before executing. Because each command is enlisted in the given transaction, its effect commits
' or rolls back together with the caller's other work in that transaction. Both share the
' SQLTIMEOUT command timeout.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

Partial Friend Class Company
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Returns an UPDATE that assigns every listed column from its own parameter, so all of them
    ''' must be given a value. A parameter left as Nothing makes SqlClient throw at execution, while
    ''' DBNull.Value writes a NULL. Columns missing from the SET list keep their stored values.
    ''' </summary>
    Private Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' The vbCrLf breaks only lay the statement out and do not change how it runs. If no row
        ' has the given CompanyID, the WHERE matches nothing and ExecuteNonQuery returns 0 rather
        ' than raising an error, so callers that need to detect a missing row must check that
        ' count.
        Dim commandSQL As String = "UPDATE [Company]" & vbCrLf & _
                                   "SET [SuburbID] = @SuburbID, [CompanyName] = @CompanyName, [CompanyAddress] = @CompanyAddress, [StateID] = @StateID, [CompanyPricingLevel] = @CompanyPricingLevel, [CompanyInactive] = @CompanyInactive, [CompanyWebsite] = @CompanyWebsite, [CompanyTruckRunNo] = @CompanyTruckRunNo, [CompanyDeliveryPriority] = @CompanyDeliveryPriority, [CompanyTerminalNo] = @CompanyTerminalNo, [CompanyTypeID] = @CompanyTypeID, [CompanyCode] = @CompanyCode, [CompanyPostalAddress] = @CompanyPostalAddress, [CompanyStatus] = @CompanyStatus, [CompanyEditDate] = @CompanyEditDate, [CompanyRebate] = @CompanyRebate, [GroupID] = @GroupID, [CompanyCreditDays] = @CompanyCreditDays, [CompanyRequiresOrderNo] = @CompanyRequiresOrderNo, [CompanyEmailAddress] = @CompanyEmailAddress, [CompanyFax] = @CompanyFax, [CompanyTel] = @CompanyTel, [CompanyCustomText3] = @CompanyCustomText3, [CompanyCustomText2] = @CompanyCustomText2, [CompanyCustomText1] = @CompanyCustomText1, [CompanyCustomText5] = @CompanyCustomText5, [CompanyCustomText4] = @CompanyCustomText4, [CompanyStandingOrderNoDate] = @CompanyStandingOrderNoDate, [CompanyStandingOrderNo] = @CompanyStandingOrderNo, [CompanyNote] = @CompanyNote, [HooksOnLoan] = @HooksOnLoan, [CompanyReferenceCode] = @CompanyReferenceCode, [CompanyDiscount] = @CompanyDiscount, [CompanyOrderNote] = @CompanyOrderNote, [CompanySalesNote] = @CompanySalesNote, [CompanyEntity] = @CompanyEntity, [CompanyPostcode] = @CompanyPostcode, [CompanyContact] = @CompanyContact, [CompanyIsSynch] = @CompanyIsSynch, [CompanyIsEnableCarton] = @CompanyIsEnableCarton, [HQID] = @HQID, [CountryID] = @CountryID, [ExcludeExport] = @ExcludeExport, [CompanyNotifyBackOrder] = @CompanyNotifyBackOrder, [CompanyReqCtnPacking] = @CompanyReqCtnPacking, [CompanyModified] = @CompanyModified, [CompanyEmailOnExport] = @CompanyEmailOnExport, [CompanyMargin] = @CompanyMargin, [CompanyExoAccNo] = @CompanyExoAccNo, [CompanyConsumerKey] = @CompanyConsumerKey, [CompanyConsumerSecret] = @CompanyConsumerSecret, [CompanyABN] = @CompanyABN, [CompanyEnableBatchLot] = @CompanyEnableBatchLot, [FreightCompanyID] = @FreightCompanyID, [SiteID] = @SiteID, [VendorNo] = @VendorNo, [VendorName] = @VendorName, [SalesForceAccountSFID] = @SalesForceAccountSFID, [SaleManager] = @SaleManager, [ExcludeEmailInvoice] = @ExcludeEmailInvoice, [CompanyCurrencyCode] = @CompanyCurrencyCode, [IsDistributionCentre] = @IsDistributionCentre, [PaymentTermID] = @PaymentTermID, [IncotermID] = @IncotermID, [MinDeliveryDays] = @MinDeliveryDays, [IntegrationSystemCompanyID] = @IntegrationSystemCompanyID, [CompanyExcludeReport] = @CompanyExcludeReport, [CompanyDeliveryNote] = @CompanyDeliveryNote, [CompanyShopKey] = @CompanyShopKey, [CompanyOpeningTime] = @CompanyOpeningTime, [FuelLevyMode] = @FuelLevyMode, [FuelLevyCost] = @FuelLevyCost, [IntegrationSystemCompanySource] = @IntegrationSystemCompanySource" & vbCrLf & _
                                   "WHERE ([CompanyID] = @CompanyID)"

        ' SqlClient requires the command's transaction to be the one pending on the connection.
        ' Passing Nothing works only when the connection has no open transaction.
        Dim newCmd As New SqlCommand(commandSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' The key is added first although it appears last in the SQL. SqlClient binds parameters
        ' by name, so the order of these Add calls has no effect.
        newCmd.Parameters.Add("@CompanyID", SqlDbType.Int)
        newCmd.Parameters.Add("@SuburbID", SqlDbType.Int)
        ' No Size is given for the NVarChar parameters, so SqlClient takes the length from each
        ' value when the command runs.
        newCmd.Parameters.Add("@CompanyName", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyAddress", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@StateID", SqlDbType.Int)
        newCmd.Parameters.Add("@CompanyPricingLevel", SqlDbType.SmallInt)
        newCmd.Parameters.Add("@CompanyInactive", SqlDbType.Bit)
        newCmd.Parameters.Add("@CompanyWebsite", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyTruckRunNo", SqlDbType.Int)
        newCmd.Parameters.Add("@CompanyDeliveryPriority", SqlDbType.Int)
        ' Bound as BigInt, so the value must fit in a 64-bit integer (Long).
        newCmd.Parameters.Add("@CompanyTerminalNo", SqlDbType.BigInt)
        newCmd.Parameters.Add("@CompanyTypeID", SqlDbType.SmallInt)
        newCmd.Parameters.Add("@CompanyCode", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyPostalAddress", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyStatus", SqlDbType.SmallInt)
        ' SQL datetime starts at 1753-01-01. A .NET DateTime.MinValue (year 1) therefore fails
        ' here and must be sent as DBNull.Value instead.
        newCmd.Parameters.Add("@CompanyEditDate", SqlDbType.DateTime)
        ' SmallMoney holds only -214,748.3648 to 214,748.3647. A rebate of 300000, for example,
        ' fails when the command executes.
        newCmd.Parameters.Add("@CompanyRebate", SqlDbType.SmallMoney)
        newCmd.Parameters.Add("@GroupID", SqlDbType.Int)
        ' Bound as NVarChar rather than a numeric type, so the caller passes text for this column.
        newCmd.Parameters.Add("@CompanyCreditDays", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyRequiresOrderNo", SqlDbType.Bit)
        newCmd.Parameters.Add("@CompanyEmailAddress", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyFax", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyTel", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyCustomText3", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyCustomText2", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyCustomText1", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyCustomText5", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyCustomText4", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyStandingOrderNoDate", SqlDbType.DateTime)
        newCmd.Parameters.Add("@CompanyStandingOrderNo", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyNote", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@HooksOnLoan", SqlDbType.Int)
        newCmd.Parameters.Add("@CompanyReferenceCode", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyDiscount", SqlDbType.SmallMoney)
        newCmd.Parameters.Add("@CompanyOrderNote", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanySalesNote", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyEntity", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyPostcode", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyContact", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyIsSynch", SqlDbType.Bit)
        newCmd.Parameters.Add("@CompanyIsEnableCarton", SqlDbType.Bit)
        newCmd.Parameters.Add("@HQID", SqlDbType.Int)
        ' Bound as UniqueIdentifier, so the value is a Guid, unlike the Int keys around it.
        newCmd.Parameters.Add("@CountryID", SqlDbType.UniqueIdentifier)
        newCmd.Parameters.Add("@ExcludeExport", SqlDbType.Bit)
        newCmd.Parameters.Add("@CompanyNotifyBackOrder", SqlDbType.Bit)
        newCmd.Parameters.Add("@CompanyReqCtnPacking", SqlDbType.Bit)
        ' The SQL sets this column only from the parameter and has no server-side clock, so the
        ' caller decides what modification time is stored.
        newCmd.Parameters.Add("@CompanyModified", SqlDbType.DateTime)
        newCmd.Parameters.Add("@CompanyEmailOnExport", SqlDbType.Bit)
        ' No Precision or Scale is set on this Decimal parameter, so SqlClient derives them from
        ' the value being sent.
        newCmd.Parameters.Add("@CompanyMargin", SqlDbType.Decimal)
        newCmd.Parameters.Add("@CompanyExoAccNo", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyConsumerKey", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyConsumerSecret", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyABN", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyEnableBatchLot", SqlDbType.Bit)
        newCmd.Parameters.Add("@FreightCompanyID", SqlDbType.Int)
        newCmd.Parameters.Add("@SiteID", SqlDbType.Int)
        newCmd.Parameters.Add("@VendorNo", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@VendorName", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@SalesForceAccountSFID", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@SaleManager", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@ExcludeEmailInvoice", SqlDbType.Bit)
        newCmd.Parameters.Add("@CompanyCurrencyCode", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@IsDistributionCentre", SqlDbType.Bit)
        newCmd.Parameters.Add("@PaymentTermID", SqlDbType.Int)
        newCmd.Parameters.Add("@IncotermID", SqlDbType.Int)
        newCmd.Parameters.Add("@MinDeliveryDays", SqlDbType.Int)
        newCmd.Parameters.Add("@IntegrationSystemCompanyID", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyExcludeReport", SqlDbType.Bit)
        newCmd.Parameters.Add("@CompanyDeliveryNote", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyShopKey", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@CompanyOpeningTime", SqlDbType.NVarChar)
        newCmd.Parameters.Add("@FuelLevyMode", SqlDbType.Int)
        ' Same unsized Decimal handling as CompanyMargin.
        newCmd.Parameters.Add("@FuelLevyCost", SqlDbType.Decimal)
        newCmd.Parameters.Add("@IntegrationSystemCompanySource", SqlDbType.NVarChar)

        ' The command is returned unexecuted. The caller owns it, fills the values, executes it
        ' and disposes it.
        Return newCmd
    End Function

    ''' <summary>
    ''' Returns a DELETE for the one row whose CompanyID matches, sharing the connection,
    ''' transaction and timeout rules of CreateUpdate.
    ''' </summary>
    Private Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim commandSQL As String = "DELETE FROM [Company]" & vbCrLf & _
                                   "WHERE [CompanyID] = @CompanyID"

        ' Enlisting in the caller's transaction lets a failure later in the same unit of work roll
        ' this delete back.
        Dim newCmd As New SqlCommand(commandSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}
        ' This is the only parameter and it must be set before executing. A CompanyID with no
        ' matching row deletes nothing and reports 0 affected rows.
        newCmd.Parameters.Add("@CompanyID", SqlDbType.Int)
        Return newCmd
    End Function
End Class
