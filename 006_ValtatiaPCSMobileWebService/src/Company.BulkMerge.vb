' Builds one T-SQL batch that merges staged company rows from a session temp table named #Source
' into the Company table, and hands it back as an unexecuted SqlCommand. The three flags pick
' which MERGE branches go into the text: insert source rows missing from the target, update
' matched rows whose values differ, and delete target rows missing from the source. Optional
' partition field names narrow both the row match and the delete scope. Every action the MERGE
' takes is captured in a table variable and returned as the batch's final result set. The caller
' can then map each outcome back to its staged row through the record index column.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Valtatia.Logging
Imports Valtatia.PCS.Mobile.Reporting
Imports System.Data.Common

Partial Friend Class Company
    Implements INotifyPropertyChanged

    #Region "Private Shared Methods"

    ''' <summary>
    ''' Returns a command bound to the given connection and transaction, with its text built from
    ''' the flags and partition fields. The command is not executed here, so the caller runs it,
    ''' reads its result set and disposes it. The #Source temp table is scoped to a session, so it
    ''' must already exist on scConnection. It must hold CompanyID, __RecordIndex__ and every data
    ''' column named below, plus each partition field. At least one flag should be true, because SQL
    ''' Server rejects a MERGE with no WHEN clause.
    ''' </summary>
    Private Shared Function CreateBulkMerge(
        	ByVal blnInsert As Boolean,
        	ByVal blnUpdate As Boolean,
        	ByVal blnDelete As Boolean,
        	ByVal astrPartitionFields As String(),
        	ByVal scConnection As SqlConnection,
        	ByVal stTransaction As SqlTransaction) As SqlCommand
        
        
        ' The batch starts with the @Output table variable, so later OUTPUT rows have somewhere to
        ' go. Its three columns line up by position with the OUTPUT list at the end: CompanyID,
        ' then $action, then __RecordIndex__. Aliases d and s stand for the Company target and the
        ' #Source staging table, and every later fragment depends on them. Each fragment ends with
        ' vbCrLf, which makes the appended clauses read as separate lines of one statement.
        Dim lstrBulkMerge As String = "" & _
            "DECLARE @Output TABLE([CompanyID] INT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf & _
            "MERGE INTO [Company] AS d" & vbCrLf & _
            "USING [#Source] AS s" & vbCrLf & _
            "ON (d.[CompanyID] = s.[CompanyID])" & vbCrLf
        
        ' The Not binds after Is, so this is a plain "not Nothing" test. Both a Nothing array and
        ' an empty array leave the match on CompanyID alone.
        If ((Not (astrPartitionFields) Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
            ' Each partition field adds an equality between target and source to the ON condition.
            ' A row matches only when its key and all partition columns agree. For example,
            ' {"SiteID", "GroupID"} appends "AND (d.[SiteID] = s.[SiteID]) AND (d.[GroupID] =
            ' s.[GroupID])". The field names are spliced in raw inside brackets, so each one must
            ' be an exact column name present in both tables.
            lstrBulkMerge &= ("" & _
                    "AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select ("d.[" & strField & "] = s.[" & strField & "]") ).ToArray) & ")" & vbCrLf)
        End If
        
        ' Source rows with no matching target row are inserted only when the caller asks for
        ' inserts. Without this branch those rows are skipped and produce no output row.
        If blnInsert Then
            ' "Not matched by target" follows the full ON condition, partition equalities
            ' included. A source row whose key exists but under different partition values
            ' therefore counts as unmatched here.
            lstrBulkMerge &= "" & _
                    "WHEN NOT MATCHED BY TARGET" & vbCrLf
            ' CompanyID is left out of the insert column list, so the new row's key does not come
            ' from #Source. The OUTPUT clause's INSERTED.[CompanyID] is how the caller learns
            ' which key each new row received.
            lstrBulkMerge &= "" & _
                    "    THEN INSERT ([SuburbID], [CompanyName], [CompanyAddress], [StateID], [CompanyPricingLevel]," & _
                    " [CompanyInactive], [CompanyWebsite], [CompanyTruckRunNo], [CompanyDeliveryPriority]," & _
                    " [CompanyTerminalNo], [CompanyTypeID], [CompanyCode], [CompanyPostalAddress], [CompanyStatus]," & _
                    " [CompanyEditDate], [CompanyRebate], [GroupID], [CompanyCreditDays], [CompanyRequiresOrderNo]," & _
                    " [CompanyEmailAddress], [CompanyFax], [CompanyTel], [CompanyCustomText3], [CompanyCustomText2]," & _
                    " [CompanyCustomText1], [CompanyCustomText5], [CompanyCustomText4], [CompanyStandingOrderNoDate]," & _
                    " [CompanyStandingOrderNo], [CompanyNote], [HooksOnLoan], [CompanyReferenceCode], [CompanyDiscount]," & _
                    " [CompanyOrderNote], [CompanySalesNote], [CompanyEntity], [CompanyPostcode], [CompanyContact]," & _
                    " [CompanyIsSynch], [CompanyIsEnableCarton], [HQID], [CountryID], [ExcludeExport]," & _
                    " [CompanyNotifyBackOrder], [CompanyReqCtnPacking], [CompanyModified], [CompanyEmailOnExport], [CompanyMargin]," & _
                    " [CompanyExoAccNo], [CompanyConsumerKey], [CompanyConsumerSecret], [CompanyABN], [CompanyEnableBatchLot]," & _
                    " [FreightCompanyID], [SiteID], [VendorNo], [VendorName], [SalesForceAccountSFID]," & _
                    " [SaleManager], [ExcludeEmailInvoice], [CompanyCurrencyCode], [IsDistributionCentre], [PaymentTermID]," & _
                    " [IncotermID], [MinDeliveryDays], [IntegrationSystemCompanyID], [CompanyExcludeReport], [CompanyDeliveryNote]," & _
                    " [CompanyShopKey], [CompanyOpeningTime], [FuelLevyMode], [FuelLevyCost], [IntegrationSystemCompanySource])" & vbCrLf
            ' The VALUES list must stay in the same order as the column list above, pairing each
            ' target column with its source column. A new column has to be added at the same
            ' position in both lists. It also needs an entry in the change test and in the UPDATE
            ' SET list, or inserts and updates will drift apart.
            lstrBulkMerge &= "" & _
                    "    VALUES (s.[SuburbID], s.[CompanyName], s.[CompanyAddress], s.[StateID], s.[CompanyPricingLevel]," & _
                    " s.[CompanyInactive], s.[CompanyWebsite], s.[CompanyTruckRunNo], s.[CompanyDeliveryPriority]," & _
                    " s.[CompanyTerminalNo], s.[CompanyTypeID], s.[CompanyCode], s.[CompanyPostalAddress], s.[CompanyStatus]," & _
                    " s.[CompanyEditDate], s.[CompanyRebate], s.[GroupID], s.[CompanyCreditDays], s.[CompanyRequiresOrderNo]," & _
                    " s.[CompanyEmailAddress], s.[CompanyFax], s.[CompanyTel], s.[CompanyCustomText3], s.[CompanyCustomText2]," & _
                    " s.[CompanyCustomText1], s.[CompanyCustomText5], s.[CompanyCustomText4], s.[CompanyStandingOrderNoDate]," & _
                    " s.[CompanyStandingOrderNo], s.[CompanyNote], s.[HooksOnLoan], s.[CompanyReferenceCode], s.[CompanyDiscount]," & _
                    " s.[CompanyOrderNote], s.[CompanySalesNote], s.[CompanyEntity], s.[CompanyPostcode], s.[CompanyContact]," & _
                    " s.[CompanyIsSynch], s.[CompanyIsEnableCarton], s.[HQID], s.[CountryID], s.[ExcludeExport]," & _
                    " s.[CompanyNotifyBackOrder], s.[CompanyReqCtnPacking], s.[CompanyModified], s.[CompanyEmailOnExport], s.[CompanyMargin]," & _
                    " s.[CompanyExoAccNo], s.[CompanyConsumerKey], s.[CompanyConsumerSecret], s.[CompanyABN], s.[CompanyEnableBatchLot]," & _
                    " s.[FreightCompanyID], s.[SiteID], s.[VendorNo], s.[VendorName], s.[SalesForceAccountSFID]," & _
                    " s.[SaleManager], s.[ExcludeEmailInvoice], s.[CompanyCurrencyCode], s.[IsDistributionCentre], s.[PaymentTermID]," & _
                    " s.[IncotermID], s.[MinDeliveryDays], s.[IntegrationSystemCompanyID], s.[CompanyExcludeReport], s.[CompanyDeliveryNote]," & _
                    " s.[CompanyShopKey], s.[CompanyOpeningTime], s.[FuelLevyMode], s.[FuelLevyCost], s.[IntegrationSystemCompanySource])" & vbCrLf
        End If
        
        ' Deleting acts on target rows that no source row matches. That makes #Source the full
        ' desired contents of whatever scope the delete covers.
        If blnDelete Then
            ' The same null-or-empty test as the ON clause decides whether the delete is limited
            ' to a partition or covers the whole table.
            If ((Not (astrPartitionFields) Is Nothing) AndAlso (astrPartitionFields.Length > 0)) Then
                ' Here the partition fields are compared with parameters named after them, not
                ' with source columns, because an unmatched target row has no source row to
                ' compare against. The caller must add one parameter per field, for example
                ' @SiteID, or the batch fails. Example: with {"SiteID"} and @SiteID = 5, only
                ' SiteID 5 rows missing from #Source are deleted, and other sites stay untouched.
                lstrBulkMerge &= ("" & _
                        "WHEN NOT MATCHED BY SOURCE AND (" & String.Join(") AND (", (From strField In astrPartitionFields Select ("d.[" & strField & "] = @" & strField) ).ToArray) & ")" & vbCrLf)
            Else
                ' With no partition fields, every Company row whose CompanyID is not in #Source is
                ' deleted. An empty #Source would therefore delete the whole table.
                lstrBulkMerge &= "" & _
                        "WHEN NOT MATCHED BY SOURCE" & vbCrLf
            End If
            ' A deleted row has no inserted values and no source row. Its output row therefore has
            ' NULL in CompanyID and __RecordIndex__, with $action 'DELETE'.
            lstrBulkMerge &= "" & _
                    "    THEN DELETE" & vbCrLf
        End If
        
        ' Matched rows are updated only when the caller asks. Without this branch a matched row
        ' produces no output.
        If blnUpdate Then
            ' The update runs only when at least one column differs, compared in a NULL-aware way.
            ' Each term is NOT(both non-null and equal, or both null). Example: target CompanyFax
            ' NULL and source '123' makes both inner tests false, so the term is true and the row
            ' updates. Both NULL makes the term false. Unchanged rows are skipped and produce no
            ' 'UPDATE' output row. Text columns are compared with COLLATE DATABASE_DEFAULT,
            ' because #Source lives in tempdb, whose collation may differ from the target's.
            ' Without it the comparison could raise a collation conflict.
            lstrBulkMerge &= "" & _
                    "WHEN MATCHED AND (" & _
                    "(NOT ((d.[SuburbID] IS NOT NULL AND s.[SuburbID] IS NOT NULL AND d.[SuburbID] = s.[SuburbID]) OR (d.[SuburbID] IS NULL AND s.[SuburbID] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyName] IS NOT NULL AND s.[CompanyName] IS NOT NULL AND d.[CompanyName] COLLATE DATABASE_DEFAULT = s.[CompanyName] COLLATE DATABASE_DEFAULT) OR (d.[CompanyName] IS NULL AND s.[CompanyName] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyAddress] IS NOT NULL AND s.[CompanyAddress] IS NOT NULL AND d.[CompanyAddress] COLLATE DATABASE_DEFAULT = s.[CompanyAddress] COLLATE DATABASE_DEFAULT) OR (d.[CompanyAddress] IS NULL AND s.[CompanyAddress] IS NULL)))" & _
                    " OR (NOT ((d.[StateID] IS NOT NULL AND s.[StateID] IS NOT NULL AND d.[StateID] = s.[StateID]) OR (d.[StateID] IS NULL AND s.[StateID] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyPricingLevel] IS NOT NULL AND s.[CompanyPricingLevel] IS NOT NULL AND d.[CompanyPricingLevel] = s.[CompanyPricingLevel]) OR (d.[CompanyPricingLevel] IS NULL AND s.[CompanyPricingLevel] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyInactive] IS NOT NULL AND s.[CompanyInactive] IS NOT NULL AND d.[CompanyInactive] = s.[CompanyInactive]) OR (d.[CompanyInactive] IS NULL AND s.[CompanyInactive] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyWebsite] IS NOT NULL AND s.[CompanyWebsite] IS NOT NULL AND d.[CompanyWebsite] COLLATE DATABASE_DEFAULT = s.[CompanyWebsite] COLLATE DATABASE_DEFAULT) OR (d.[CompanyWebsite] IS NULL AND s.[CompanyWebsite] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyTruckRunNo] IS NOT NULL AND s.[CompanyTruckRunNo] IS NOT NULL AND d.[CompanyTruckRunNo] = s.[CompanyTruckRunNo]) OR (d.[CompanyTruckRunNo] IS NULL AND s.[CompanyTruckRunNo] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyDeliveryPriority] IS NOT NULL AND s.[CompanyDeliveryPriority] IS NOT NULL AND d.[CompanyDeliveryPriority] = s.[CompanyDeliveryPriority]) OR (d.[CompanyDeliveryPriority] IS NULL AND s.[CompanyDeliveryPriority] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyTerminalNo] IS NOT NULL AND s.[CompanyTerminalNo] IS NOT NULL AND d.[CompanyTerminalNo] = s.[CompanyTerminalNo]) OR (d.[CompanyTerminalNo] IS NULL AND s.[CompanyTerminalNo] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyTypeID] IS NOT NULL AND s.[CompanyTypeID] IS NOT NULL AND d.[CompanyTypeID] = s.[CompanyTypeID]) OR (d.[CompanyTypeID] IS NULL AND s.[CompanyTypeID] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCode] IS NOT NULL AND s.[CompanyCode] IS NOT NULL AND d.[CompanyCode] COLLATE DATABASE_DEFAULT = s.[CompanyCode] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCode] IS NULL AND s.[CompanyCode] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyPostalAddress] IS NOT NULL AND s.[CompanyPostalAddress] IS NOT NULL AND d.[CompanyPostalAddress] COLLATE DATABASE_DEFAULT = s.[CompanyPostalAddress] COLLATE DATABASE_DEFAULT) OR (d.[CompanyPostalAddress] IS NULL AND s.[CompanyPostalAddress] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyStatus] IS NOT NULL AND s.[CompanyStatus] IS NOT NULL AND d.[CompanyStatus] = s.[CompanyStatus]) OR (d.[CompanyStatus] IS NULL AND s.[CompanyStatus] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyEditDate] IS NOT NULL AND s.[CompanyEditDate] IS NOT NULL AND d.[CompanyEditDate] = s.[CompanyEditDate]) OR (d.[CompanyEditDate] IS NULL AND s.[CompanyEditDate] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyRebate] IS NOT NULL AND s.[CompanyRebate] IS NOT NULL AND d.[CompanyRebate] = s.[CompanyRebate]) OR (d.[CompanyRebate] IS NULL AND s.[CompanyRebate] IS NULL)))" & _
                    " OR (NOT ((d.[GroupID] IS NOT NULL AND s.[GroupID] IS NOT NULL AND d.[GroupID] = s.[GroupID]) OR (d.[GroupID] IS NULL AND s.[GroupID] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCreditDays] IS NOT NULL AND s.[CompanyCreditDays] IS NOT NULL AND d.[CompanyCreditDays] COLLATE DATABASE_DEFAULT = s.[CompanyCreditDays] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCreditDays] IS NULL AND s.[CompanyCreditDays] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyRequiresOrderNo] IS NOT NULL AND s.[CompanyRequiresOrderNo] IS NOT NULL AND d.[CompanyRequiresOrderNo] = s.[CompanyRequiresOrderNo]) OR (d.[CompanyRequiresOrderNo] IS NULL AND s.[CompanyRequiresOrderNo] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyEmailAddress] IS NOT NULL AND s.[CompanyEmailAddress] IS NOT NULL AND d.[CompanyEmailAddress] COLLATE DATABASE_DEFAULT = s.[CompanyEmailAddress] COLLATE DATABASE_DEFAULT) OR (d.[CompanyEmailAddress] IS NULL AND s.[CompanyEmailAddress] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyFax] IS NOT NULL AND s.[CompanyFax] IS NOT NULL AND d.[CompanyFax] COLLATE DATABASE_DEFAULT = s.[CompanyFax] COLLATE DATABASE_DEFAULT) OR (d.[CompanyFax] IS NULL AND s.[CompanyFax] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyTel] IS NOT NULL AND s.[CompanyTel] IS NOT NULL AND d.[CompanyTel] COLLATE DATABASE_DEFAULT = s.[CompanyTel] COLLATE DATABASE_DEFAULT) OR (d.[CompanyTel] IS NULL AND s.[CompanyTel] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCustomText3] IS NOT NULL AND s.[CompanyCustomText3] IS NOT NULL AND d.[CompanyCustomText3] COLLATE DATABASE_DEFAULT = s.[CompanyCustomText3] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCustomText3] IS NULL AND s.[CompanyCustomText3] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCustomText2] IS NOT NULL AND s.[CompanyCustomText2] IS NOT NULL AND d.[CompanyCustomText2] COLLATE DATABASE_DEFAULT = s.[CompanyCustomText2] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCustomText2] IS NULL AND s.[CompanyCustomText2] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCustomText1] IS NOT NULL AND s.[CompanyCustomText1] IS NOT NULL AND d.[CompanyCustomText1] COLLATE DATABASE_DEFAULT = s.[CompanyCustomText1] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCustomText1] IS NULL AND s.[CompanyCustomText1] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCustomText5] IS NOT NULL AND s.[CompanyCustomText5] IS NOT NULL AND d.[CompanyCustomText5] COLLATE DATABASE_DEFAULT = s.[CompanyCustomText5] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCustomText5] IS NULL AND s.[CompanyCustomText5] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCustomText4] IS NOT NULL AND s.[CompanyCustomText4] IS NOT NULL AND d.[CompanyCustomText4] COLLATE DATABASE_DEFAULT = s.[CompanyCustomText4] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCustomText4] IS NULL AND s.[CompanyCustomText4] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyStandingOrderNoDate] IS NOT NULL AND s.[CompanyStandingOrderNoDate] IS NOT NULL AND d.[CompanyStandingOrderNoDate] = s.[CompanyStandingOrderNoDate]) OR (d.[CompanyStandingOrderNoDate] IS NULL AND s.[CompanyStandingOrderNoDate] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyStandingOrderNo] IS NOT NULL AND s.[CompanyStandingOrderNo] IS NOT NULL AND d.[CompanyStandingOrderNo] COLLATE DATABASE_DEFAULT = s.[CompanyStandingOrderNo] COLLATE DATABASE_DEFAULT) OR (d.[CompanyStandingOrderNo] IS NULL AND s.[CompanyStandingOrderNo] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyNote] IS NOT NULL AND s.[CompanyNote] IS NOT NULL AND d.[CompanyNote] COLLATE DATABASE_DEFAULT = s.[CompanyNote] COLLATE DATABASE_DEFAULT) OR (d.[CompanyNote] IS NULL AND s.[CompanyNote] IS NULL)))" & _
                    " OR (NOT ((d.[HooksOnLoan] IS NOT NULL AND s.[HooksOnLoan] IS NOT NULL AND d.[HooksOnLoan] = s.[HooksOnLoan]) OR (d.[HooksOnLoan] IS NULL AND s.[HooksOnLoan] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyReferenceCode] IS NOT NULL AND s.[CompanyReferenceCode] IS NOT NULL AND d.[CompanyReferenceCode] COLLATE DATABASE_DEFAULT = s.[CompanyReferenceCode] COLLATE DATABASE_DEFAULT) OR (d.[CompanyReferenceCode] IS NULL AND s.[CompanyReferenceCode] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyDiscount] IS NOT NULL AND s.[CompanyDiscount] IS NOT NULL AND d.[CompanyDiscount] = s.[CompanyDiscount]) OR (d.[CompanyDiscount] IS NULL AND s.[CompanyDiscount] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyOrderNote] IS NOT NULL AND s.[CompanyOrderNote] IS NOT NULL AND d.[CompanyOrderNote] COLLATE DATABASE_DEFAULT = s.[CompanyOrderNote] COLLATE DATABASE_DEFAULT) OR (d.[CompanyOrderNote] IS NULL AND s.[CompanyOrderNote] IS NULL)))" & _
                    " OR (NOT ((d.[CompanySalesNote] IS NOT NULL AND s.[CompanySalesNote] IS NOT NULL AND d.[CompanySalesNote] COLLATE DATABASE_DEFAULT = s.[CompanySalesNote] COLLATE DATABASE_DEFAULT) OR (d.[CompanySalesNote] IS NULL AND s.[CompanySalesNote] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyEntity] IS NOT NULL AND s.[CompanyEntity] IS NOT NULL AND d.[CompanyEntity] COLLATE DATABASE_DEFAULT = s.[CompanyEntity] COLLATE DATABASE_DEFAULT) OR (d.[CompanyEntity] IS NULL AND s.[CompanyEntity] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyPostcode] IS NOT NULL AND s.[CompanyPostcode] IS NOT NULL AND d.[CompanyPostcode] COLLATE DATABASE_DEFAULT = s.[CompanyPostcode] COLLATE DATABASE_DEFAULT) OR (d.[CompanyPostcode] IS NULL AND s.[CompanyPostcode] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyContact] IS NOT NULL AND s.[CompanyContact] IS NOT NULL AND d.[CompanyContact] COLLATE DATABASE_DEFAULT = s.[CompanyContact] COLLATE DATABASE_DEFAULT) OR (d.[CompanyContact] IS NULL AND s.[CompanyContact] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyIsSynch] IS NOT NULL AND s.[CompanyIsSynch] IS NOT NULL AND d.[CompanyIsSynch] = s.[CompanyIsSynch]) OR (d.[CompanyIsSynch] IS NULL AND s.[CompanyIsSynch] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyIsEnableCarton] IS NOT NULL AND s.[CompanyIsEnableCarton] IS NOT NULL AND d.[CompanyIsEnableCarton] = s.[CompanyIsEnableCarton]) OR (d.[CompanyIsEnableCarton] IS NULL AND s.[CompanyIsEnableCarton] IS NULL)))" & _
                    " OR (NOT ((d.[HQID] IS NOT NULL AND s.[HQID] IS NOT NULL AND d.[HQID] = s.[HQID]) OR (d.[HQID] IS NULL AND s.[HQID] IS NULL)))" & _
                    " OR (NOT ((d.[CountryID] IS NOT NULL AND s.[CountryID] IS NOT NULL AND d.[CountryID] = s.[CountryID]) OR (d.[CountryID] IS NULL AND s.[CountryID] IS NULL)))" & _
                    " OR (NOT ((d.[ExcludeExport] IS NOT NULL AND s.[ExcludeExport] IS NOT NULL AND d.[ExcludeExport] = s.[ExcludeExport]) OR (d.[ExcludeExport] IS NULL AND s.[ExcludeExport] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyNotifyBackOrder] IS NOT NULL AND s.[CompanyNotifyBackOrder] IS NOT NULL AND d.[CompanyNotifyBackOrder] = s.[CompanyNotifyBackOrder]) OR (d.[CompanyNotifyBackOrder] IS NULL AND s.[CompanyNotifyBackOrder] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyReqCtnPacking] IS NOT NULL AND s.[CompanyReqCtnPacking] IS NOT NULL AND d.[CompanyReqCtnPacking] = s.[CompanyReqCtnPacking]) OR (d.[CompanyReqCtnPacking] IS NULL AND s.[CompanyReqCtnPacking] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyModified] IS NOT NULL AND s.[CompanyModified] IS NOT NULL AND d.[CompanyModified] = s.[CompanyModified]) OR (d.[CompanyModified] IS NULL AND s.[CompanyModified] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyEmailOnExport] IS NOT NULL AND s.[CompanyEmailOnExport] IS NOT NULL AND d.[CompanyEmailOnExport] = s.[CompanyEmailOnExport]) OR (d.[CompanyEmailOnExport] IS NULL AND s.[CompanyEmailOnExport] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyMargin] IS NOT NULL AND s.[CompanyMargin] IS NOT NULL AND d.[CompanyMargin] = s.[CompanyMargin]) OR (d.[CompanyMargin] IS NULL AND s.[CompanyMargin] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyExoAccNo] IS NOT NULL AND s.[CompanyExoAccNo] IS NOT NULL AND d.[CompanyExoAccNo] COLLATE DATABASE_DEFAULT = s.[CompanyExoAccNo] COLLATE DATABASE_DEFAULT) OR (d.[CompanyExoAccNo] IS NULL AND s.[CompanyExoAccNo] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyConsumerKey] IS NOT NULL AND s.[CompanyConsumerKey] IS NOT NULL AND d.[CompanyConsumerKey] COLLATE DATABASE_DEFAULT = s.[CompanyConsumerKey] COLLATE DATABASE_DEFAULT) OR (d.[CompanyConsumerKey] IS NULL AND s.[CompanyConsumerKey] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyConsumerSecret] IS NOT NULL AND s.[CompanyConsumerSecret] IS NOT NULL AND d.[CompanyConsumerSecret] COLLATE DATABASE_DEFAULT = s.[CompanyConsumerSecret] COLLATE DATABASE_DEFAULT) OR (d.[CompanyConsumerSecret] IS NULL AND s.[CompanyConsumerSecret] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyABN] IS NOT NULL AND s.[CompanyABN] IS NOT NULL AND d.[CompanyABN] COLLATE DATABASE_DEFAULT = s.[CompanyABN] COLLATE DATABASE_DEFAULT) OR (d.[CompanyABN] IS NULL AND s.[CompanyABN] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyEnableBatchLot] IS NOT NULL AND s.[CompanyEnableBatchLot] IS NOT NULL AND d.[CompanyEnableBatchLot] = s.[CompanyEnableBatchLot]) OR (d.[CompanyEnableBatchLot] IS NULL AND s.[CompanyEnableBatchLot] IS NULL)))" & _
                    " OR (NOT ((d.[FreightCompanyID] IS NOT NULL AND s.[FreightCompanyID] IS NOT NULL AND d.[FreightCompanyID] = s.[FreightCompanyID]) OR (d.[FreightCompanyID] IS NULL AND s.[FreightCompanyID] IS NULL)))" & _
                    " OR (NOT ((d.[SiteID] IS NOT NULL AND s.[SiteID] IS NOT NULL AND d.[SiteID] = s.[SiteID]) OR (d.[SiteID] IS NULL AND s.[SiteID] IS NULL)))" & _
                    " OR (NOT ((d.[VendorNo] IS NOT NULL AND s.[VendorNo] IS NOT NULL AND d.[VendorNo] COLLATE DATABASE_DEFAULT = s.[VendorNo] COLLATE DATABASE_DEFAULT) OR (d.[VendorNo] IS NULL AND s.[VendorNo] IS NULL)))" & _
                    " OR (NOT ((d.[VendorName] IS NOT NULL AND s.[VendorName] IS NOT NULL AND d.[VendorName] COLLATE DATABASE_DEFAULT = s.[VendorName] COLLATE DATABASE_DEFAULT) OR (d.[VendorName] IS NULL AND s.[VendorName] IS NULL)))" & _
                    " OR (NOT ((d.[SalesForceAccountSFID] IS NOT NULL AND s.[SalesForceAccountSFID] IS NOT NULL AND d.[SalesForceAccountSFID] COLLATE DATABASE_DEFAULT = s.[SalesForceAccountSFID] COLLATE DATABASE_DEFAULT) OR (d.[SalesForceAccountSFID] IS NULL AND s.[SalesForceAccountSFID] IS NULL)))" & _
                    " OR (NOT ((d.[SaleManager] IS NOT NULL AND s.[SaleManager] IS NOT NULL AND d.[SaleManager] COLLATE DATABASE_DEFAULT = s.[SaleManager] COLLATE DATABASE_DEFAULT) OR (d.[SaleManager] IS NULL AND s.[SaleManager] IS NULL)))" & _
                    " OR (NOT ((d.[ExcludeEmailInvoice] IS NOT NULL AND s.[ExcludeEmailInvoice] IS NOT NULL AND d.[ExcludeEmailInvoice] = s.[ExcludeEmailInvoice]) OR (d.[ExcludeEmailInvoice] IS NULL AND s.[ExcludeEmailInvoice] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyCurrencyCode] IS NOT NULL AND s.[CompanyCurrencyCode] IS NOT NULL AND d.[CompanyCurrencyCode] COLLATE DATABASE_DEFAULT = s.[CompanyCurrencyCode] COLLATE DATABASE_DEFAULT) OR (d.[CompanyCurrencyCode] IS NULL AND s.[CompanyCurrencyCode] IS NULL)))" & _
                    " OR (NOT ((d.[IsDistributionCentre] IS NOT NULL AND s.[IsDistributionCentre] IS NOT NULL AND d.[IsDistributionCentre] = s.[IsDistributionCentre]) OR (d.[IsDistributionCentre] IS NULL AND s.[IsDistributionCentre] IS NULL)))" & _
                    " OR (NOT ((d.[PaymentTermID] IS NOT NULL AND s.[PaymentTermID] IS NOT NULL AND d.[PaymentTermID] = s.[PaymentTermID]) OR (d.[PaymentTermID] IS NULL AND s.[PaymentTermID] IS NULL)))" & _
                    " OR (NOT ((d.[IncotermID] IS NOT NULL AND s.[IncotermID] IS NOT NULL AND d.[IncotermID] = s.[IncotermID]) OR (d.[IncotermID] IS NULL AND s.[IncotermID] IS NULL)))" & _
                    " OR (NOT ((d.[MinDeliveryDays] IS NOT NULL AND s.[MinDeliveryDays] IS NOT NULL AND d.[MinDeliveryDays] = s.[MinDeliveryDays]) OR (d.[MinDeliveryDays] IS NULL AND s.[MinDeliveryDays] IS NULL)))" & _
                    " OR (NOT ((d.[IntegrationSystemCompanyID] IS NOT NULL AND s.[IntegrationSystemCompanyID] IS NOT NULL AND d.[IntegrationSystemCompanyID] COLLATE DATABASE_DEFAULT = s.[IntegrationSystemCompanyID] COLLATE DATABASE_DEFAULT) OR (d.[IntegrationSystemCompanyID] IS NULL AND s.[IntegrationSystemCompanyID] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyExcludeReport] IS NOT NULL AND s.[CompanyExcludeReport] IS NOT NULL AND d.[CompanyExcludeReport] = s.[CompanyExcludeReport]) OR (d.[CompanyExcludeReport] IS NULL AND s.[CompanyExcludeReport] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyDeliveryNote] IS NOT NULL AND s.[CompanyDeliveryNote] IS NOT NULL AND d.[CompanyDeliveryNote] COLLATE DATABASE_DEFAULT = s.[CompanyDeliveryNote] COLLATE DATABASE_DEFAULT) OR (d.[CompanyDeliveryNote] IS NULL AND s.[CompanyDeliveryNote] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyShopKey] IS NOT NULL AND s.[CompanyShopKey] IS NOT NULL AND d.[CompanyShopKey] COLLATE DATABASE_DEFAULT = s.[CompanyShopKey] COLLATE DATABASE_DEFAULT) OR (d.[CompanyShopKey] IS NULL AND s.[CompanyShopKey] IS NULL)))" & _
                    " OR (NOT ((d.[CompanyOpeningTime] IS NOT NULL AND s.[CompanyOpeningTime] IS NOT NULL AND d.[CompanyOpeningTime] COLLATE DATABASE_DEFAULT = s.[CompanyOpeningTime] COLLATE DATABASE_DEFAULT) OR (d.[CompanyOpeningTime] IS NULL AND s.[CompanyOpeningTime] IS NULL)))" & _
                    " OR (NOT ((d.[FuelLevyMode] IS NOT NULL AND s.[FuelLevyMode] IS NOT NULL AND d.[FuelLevyMode] = s.[FuelLevyMode]) OR (d.[FuelLevyMode] IS NULL AND s.[FuelLevyMode] IS NULL)))" & _
                    " OR (NOT ((d.[FuelLevyCost] IS NOT NULL AND s.[FuelLevyCost] IS NOT NULL AND d.[FuelLevyCost] = s.[FuelLevyCost]) OR (d.[FuelLevyCost] IS NULL AND s.[FuelLevyCost] IS NULL)))" & _
                    " OR (NOT ((d.[IntegrationSystemCompanySource] IS NOT NULL AND s.[IntegrationSystemCompanySource] IS NOT NULL AND d.[IntegrationSystemCompanySource] COLLATE DATABASE_DEFAULT = s.[IntegrationSystemCompanySource] COLLATE DATABASE_DEFAULT) OR (d.[IntegrationSystemCompanySource] IS NULL AND s.[IntegrationSystemCompanySource] IS NULL)))" & _
                    ")" & vbCrLf
            ' Every data column is overwritten from the source, not just the ones that differed.
            ' CompanyID and the ON clause columns are not set, so the key never changes through an
            ' update.
            lstrBulkMerge &= "" & _
                    "    THEN UPDATE SET d.[SuburbID] = s.[SuburbID], d.[CompanyName] = s.[CompanyName], d.[CompanyAddress] = s.[CompanyAddress]," & _
                    " d.[StateID] = s.[StateID], d.[CompanyPricingLevel] = s.[CompanyPricingLevel], d.[CompanyInactive] = s.[CompanyInactive]," & _
                    " d.[CompanyWebsite] = s.[CompanyWebsite], d.[CompanyTruckRunNo] = s.[CompanyTruckRunNo], d.[CompanyDeliveryPriority] = s.[CompanyDeliveryPriority]," & _
                    " d.[CompanyTerminalNo] = s.[CompanyTerminalNo], d.[CompanyTypeID] = s.[CompanyTypeID], d.[CompanyCode] = s.[CompanyCode]," & _
                    " d.[CompanyPostalAddress] = s.[CompanyPostalAddress], d.[CompanyStatus] = s.[CompanyStatus], d.[CompanyEditDate] = s.[CompanyEditDate]," & _
                    " d.[CompanyRebate] = s.[CompanyRebate], d.[GroupID] = s.[GroupID], d.[CompanyCreditDays] = s.[CompanyCreditDays]," & _
                    " d.[CompanyRequiresOrderNo] = s.[CompanyRequiresOrderNo], d.[CompanyEmailAddress] = s.[CompanyEmailAddress], d.[CompanyFax] = s.[CompanyFax]," & _
                    " d.[CompanyTel] = s.[CompanyTel], d.[CompanyCustomText3] = s.[CompanyCustomText3], d.[CompanyCustomText2] = s.[CompanyCustomText2]," & _
                    " d.[CompanyCustomText1] = s.[CompanyCustomText1], d.[CompanyCustomText5] = s.[CompanyCustomText5], d.[CompanyCustomText4] = s.[CompanyCustomText4]," & _
                    " d.[CompanyStandingOrderNoDate] = s.[CompanyStandingOrderNoDate], d.[CompanyStandingOrderNo] = s.[CompanyStandingOrderNo], d.[CompanyNote] = s.[CompanyNote]," & _
                    " d.[HooksOnLoan] = s.[HooksOnLoan], d.[CompanyReferenceCode] = s.[CompanyReferenceCode], d.[CompanyDiscount] = s.[CompanyDiscount]," & _
                    " d.[CompanyOrderNote] = s.[CompanyOrderNote], d.[CompanySalesNote] = s.[CompanySalesNote], d.[CompanyEntity] = s.[CompanyEntity]," & _
                    " d.[CompanyPostcode] = s.[CompanyPostcode], d.[CompanyContact] = s.[CompanyContact], d.[CompanyIsSynch] = s.[CompanyIsSynch]," & _
                    " d.[CompanyIsEnableCarton] = s.[CompanyIsEnableCarton], d.[HQID] = s.[HQID], d.[CountryID] = s.[CountryID]," & _
                    " d.[ExcludeExport] = s.[ExcludeExport], d.[CompanyNotifyBackOrder] = s.[CompanyNotifyBackOrder], d.[CompanyReqCtnPacking] = s.[CompanyReqCtnPacking]," & _
                    " d.[CompanyModified] = s.[CompanyModified], d.[CompanyEmailOnExport] = s.[CompanyEmailOnExport], d.[CompanyMargin] = s.[CompanyMargin]," & _
                    " d.[CompanyExoAccNo] = s.[CompanyExoAccNo], d.[CompanyConsumerKey] = s.[CompanyConsumerKey], d.[CompanyConsumerSecret] = s.[CompanyConsumerSecret]," & _
                    " d.[CompanyABN] = s.[CompanyABN], d.[CompanyEnableBatchLot] = s.[CompanyEnableBatchLot], d.[FreightCompanyID] = s.[FreightCompanyID]," & _
                    " d.[SiteID] = s.[SiteID], d.[VendorNo] = s.[VendorNo], d.[VendorName] = s.[VendorName]," & _
                    " d.[SalesForceAccountSFID] = s.[SalesForceAccountSFID], d.[SaleManager] = s.[SaleManager], d.[ExcludeEmailInvoice] = s.[ExcludeEmailInvoice]," & _
                    " d.[CompanyCurrencyCode] = s.[CompanyCurrencyCode], d.[IsDistributionCentre] = s.[IsDistributionCentre], d.[PaymentTermID] = s.[PaymentTermID]," & _
                    " d.[IncotermID] = s.[IncotermID], d.[MinDeliveryDays] = s.[MinDeliveryDays], d.[IntegrationSystemCompanyID] = s.[IntegrationSystemCompanyID]," & _
                    " d.[CompanyExcludeReport] = s.[CompanyExcludeReport], d.[CompanyDeliveryNote] = s.[CompanyDeliveryNote], d.[CompanyShopKey] = s.[CompanyShopKey]," & _
                    " d.[CompanyOpeningTime] = s.[CompanyOpeningTime], d.[FuelLevyMode] = s.[FuelLevyMode], d.[FuelLevyCost] = s.[FuelLevyCost]," & _
                    " d.[IntegrationSystemCompanySource] = s.[IntegrationSystemCompanySource]" & vbCrLf
        End If
        
        ' One row is written per affected target row. $action gives 'INSERT', 'UPDATE' or
        ' 'DELETE'. INSERTED.[CompanyID] gives the key after an insert or update.
        ' s.[__RecordIndex__] points back to the staged row that caused the action. Source rows
        ' that caused no action, such as unchanged matches, do not appear at all.
        lstrBulkMerge &= "" & _
            "OUTPUT INSERTED.[CompanyID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf
        ' The table variable's rows come back as the batch's only result set. The caller reads
        ' them with a data reader, rather than relying on a rows-affected count.
        lstrBulkMerge &= "SELECT * FROM @Output"
        
        ' The command is tied to the given transaction so that it can run on a connection that
        ' already has one open. CommandTimeout comes from the shared SQLTIMEOUT value, not the
        ' SqlCommand default.
        Return (New SqlCommand(lstrBulkMerge, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT})
    End Function

    #End Region

End Class
