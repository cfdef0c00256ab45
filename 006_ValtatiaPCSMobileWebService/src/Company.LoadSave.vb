Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel

Partial Friend Class Company
  Implements INotifyPropertyChanged

#Region " Member Variables "

#End Region

#Region " Setters "
  ''' <summary>
  ''' Sets the values of a corresponding row for a merge bulk insert / update.
  ''' </summary>
  ''' <param name="drRow">The row to populate with values.</param>
  Protected Sub SetRowMerge(ByVal drRow As DataRow)
    ' Each index must match the column order of the table from CreateBulkMergeTable. Bulk copy
    ' maps by column name from that table, so a shifted index puts a value under the wrong name
    ' without any error.
    drRow(0) = m_intCompanyID
    drRow(1) = m_intSuburbID
    drRow(2) = m_strCompanyName
    drRow(3) = m_strCompanyAddress
    drRow(4) = m_intStateID
    drRow(5) = m_shtCompanyPricingLevel
    drRow(6) = m_blnCompanyInactive
    drRow(7) = m_strCompanyWebsite
    drRow(8) = m_intCompanyTruckRunNo
    drRow(9) = m_intCompanyDeliveryPriority
    drRow(10) = m_lngCompanyTerminalNo
    drRow(11) = m_shtCompanyTypeID
    drRow(12) = m_strCompanyCode
    ' For reference and Nullable fields, Nothing or no value becomes DBNull.Value so the column is
    ' sent as SQL NULL. Fields without this check are always sent with a value, which is zero or
    ' False when unset.
    drRow(13) = If(m_strCompanyPostalAddress Is Nothing, DBNull.Value, CObj(m_strCompanyPostalAddress))
    drRow(14) = If(m_shtCompanyStatus Is Nothing OrElse Not m_shtCompanyStatus.HasValue, DBNull.Value, CObj(m_shtCompanyStatus.Value))
    drRow(15) = If(m_dCompanyEditDate Is Nothing OrElse Not m_dCompanyEditDate.HasValue, DBNull.Value, CObj(m_dCompanyEditDate.Value))
    drRow(16) = If(m_decCompanyRebate Is Nothing OrElse Not m_decCompanyRebate.HasValue, DBNull.Value, CObj(m_decCompanyRebate.Value))
    drRow(17) = If(m_intGroupID Is Nothing OrElse Not m_intGroupID.HasValue, DBNull.Value, CObj(m_intGroupID.Value))
    drRow(18) = If(m_strCompanyCreditDays Is Nothing, DBNull.Value, CObj(m_strCompanyCreditDays))
    drRow(19) = If(m_blnCompanyRequiresOrderNo Is Nothing OrElse Not m_blnCompanyRequiresOrderNo.HasValue, DBNull.Value, CObj(m_blnCompanyRequiresOrderNo.Value))
    drRow(20) = If(m_strCompanyEmailAddress Is Nothing, DBNull.Value, CObj(m_strCompanyEmailAddress))
    drRow(21) = If(m_strCompanyFax Is Nothing, DBNull.Value, CObj(m_strCompanyFax))
    drRow(22) = If(m_strCompanyTel Is Nothing, DBNull.Value, CObj(m_strCompanyTel))
    drRow(23) = If(m_strCompanyCustomText3 Is Nothing, DBNull.Value, CObj(m_strCompanyCustomText3))
    drRow(24) = If(m_strCompanyCustomText2 Is Nothing, DBNull.Value, CObj(m_strCompanyCustomText2))
    drRow(25) = If(m_strCompanyCustomText1 Is Nothing, DBNull.Value, CObj(m_strCompanyCustomText1))
    drRow(26) = If(m_strCompanyCustomText5 Is Nothing, DBNull.Value, CObj(m_strCompanyCustomText5))
    drRow(27) = If(m_strCompanyCustomText4 Is Nothing, DBNull.Value, CObj(m_strCompanyCustomText4))
    drRow(28) = If(m_dCompanyStandingOrderNoDate Is Nothing OrElse Not m_dCompanyStandingOrderNoDate.HasValue, DBNull.Value, CObj(m_dCompanyStandingOrderNoDate.Value))
    drRow(29) = If(m_strCompanyStandingOrderNo Is Nothing, DBNull.Value, CObj(m_strCompanyStandingOrderNo))
    drRow(30) = If(m_strCompanyNote Is Nothing, DBNull.Value, CObj(m_strCompanyNote))
    drRow(31) = If(m_intHooksOnLoan Is Nothing OrElse Not m_intHooksOnLoan.HasValue, DBNull.Value, CObj(m_intHooksOnLoan.Value))
    drRow(32) = If(m_strCompanyReferenceCode Is Nothing, DBNull.Value, CObj(m_strCompanyReferenceCode))
    drRow(33) = If(m_decCompanyDiscount Is Nothing OrElse Not m_decCompanyDiscount.HasValue, DBNull.Value, CObj(m_decCompanyDiscount.Value))
    drRow(34) = If(m_strCompanyOrderNote Is Nothing, DBNull.Value, CObj(m_strCompanyOrderNote))
    drRow(35) = If(m_strCompanySalesNote Is Nothing, DBNull.Value, CObj(m_strCompanySalesNote))
    drRow(36) = If(m_strCompanyEntity Is Nothing, DBNull.Value, CObj(m_strCompanyEntity))
    drRow(37) = If(m_strCompanyPostcode Is Nothing, DBNull.Value, CObj(m_strCompanyPostcode))
    drRow(38) = If(m_strCompanyContact Is Nothing, DBNull.Value, CObj(m_strCompanyContact))
    drRow(39) = If(m_blnCompanyIsSynch Is Nothing OrElse Not m_blnCompanyIsSynch.HasValue, DBNull.Value, CObj(m_blnCompanyIsSynch.Value))
    drRow(40) = If(m_blnCompanyIsEnableCarton Is Nothing OrElse Not m_blnCompanyIsEnableCarton.HasValue, DBNull.Value, CObj(m_blnCompanyIsEnableCarton.Value))
    drRow(41) = If(m_intHQID Is Nothing OrElse Not m_intHQID.HasValue, DBNull.Value, CObj(m_intHQID.Value))
    drRow(42) = If(m_gCountryID Is Nothing OrElse Not m_gCountryID.HasValue, DBNull.Value, CObj(m_gCountryID.Value))
    drRow(43) = If(m_blnExcludeExport Is Nothing OrElse Not m_blnExcludeExport.HasValue, DBNull.Value, CObj(m_blnExcludeExport.Value))
    drRow(44) = If(m_blnCompanyNotifyBackOrder Is Nothing OrElse Not m_blnCompanyNotifyBackOrder.HasValue, DBNull.Value, CObj(m_blnCompanyNotifyBackOrder.Value))
    drRow(45) = If(m_blnCompanyReqCtnPacking Is Nothing OrElse Not m_blnCompanyReqCtnPacking.HasValue, DBNull.Value, CObj(m_blnCompanyReqCtnPacking.Value))
    drRow(46) = If(m_dCompanyModified Is Nothing OrElse Not m_dCompanyModified.HasValue, DBNull.Value, CObj(m_dCompanyModified.Value))
    drRow(47) = If(m_blnCompanyEmailOnExport Is Nothing OrElse Not m_blnCompanyEmailOnExport.HasValue, DBNull.Value, CObj(m_blnCompanyEmailOnExport.Value))
    drRow(48) = If(m_decCompanyMargin Is Nothing OrElse Not m_decCompanyMargin.HasValue, DBNull.Value, CObj(m_decCompanyMargin.Value))
    drRow(49) = If(m_strCompanyExoAccNo Is Nothing, DBNull.Value, CObj(m_strCompanyExoAccNo))
    drRow(50) = If(m_strCompanyConsumerKey Is Nothing, DBNull.Value, CObj(m_strCompanyConsumerKey))
    drRow(51) = If(m_strCompanyConsumerSecret Is Nothing, DBNull.Value, CObj(m_strCompanyConsumerSecret))
    drRow(52) = If(m_strCompanyABN Is Nothing, DBNull.Value, CObj(m_strCompanyABN))
    drRow(53) = If(m_blnCompanyEnableBatchLot Is Nothing OrElse Not m_blnCompanyEnableBatchLot.HasValue, DBNull.Value, CObj(m_blnCompanyEnableBatchLot.Value))
    drRow(54) = If(m_intFreightCompanyID Is Nothing OrElse Not m_intFreightCompanyID.HasValue, DBNull.Value, CObj(m_intFreightCompanyID.Value))
    drRow(55) = If(m_intSiteID Is Nothing OrElse Not m_intSiteID.HasValue, DBNull.Value, CObj(m_intSiteID.Value))
    drRow(56) = If(m_strVendorNo Is Nothing, DBNull.Value, CObj(m_strVendorNo))
    drRow(57) = If(m_strVendorName Is Nothing, DBNull.Value, CObj(m_strVendorName))
    drRow(58) = If(m_strSalesForceAccountSFID Is Nothing, DBNull.Value, CObj(m_strSalesForceAccountSFID))
    drRow(59) = If(m_strSaleManager Is Nothing, DBNull.Value, CObj(m_strSaleManager))
    drRow(60) = If(m_blnExcludeEmailInvoice Is Nothing OrElse Not m_blnExcludeEmailInvoice.HasValue, DBNull.Value, CObj(m_blnExcludeEmailInvoice.Value))
    drRow(61) = If(m_strCompanyCurrencyCode Is Nothing, DBNull.Value, CObj(m_strCompanyCurrencyCode))
    drRow(62) = If(m_blnIsDistributionCentre Is Nothing OrElse Not m_blnIsDistributionCentre.HasValue, DBNull.Value, CObj(m_blnIsDistributionCentre.Value))
    drRow(63) = If(m_intPaymentTermID Is Nothing OrElse Not m_intPaymentTermID.HasValue, DBNull.Value, CObj(m_intPaymentTermID.Value))
    drRow(64) = If(m_intIncotermID Is Nothing OrElse Not m_intIncotermID.HasValue, DBNull.Value, CObj(m_intIncotermID.Value))
    drRow(65) = If(m_intMinDeliveryDays Is Nothing OrElse Not m_intMinDeliveryDays.HasValue, DBNull.Value, CObj(m_intMinDeliveryDays.Value))
    drRow(66) = If(m_strIntegrationSystemCompanyID Is Nothing, DBNull.Value, CObj(m_strIntegrationSystemCompanyID))
    ' This Boolean is not Nullable, so it is always sent as True or False and never as NULL.
    drRow(67) = m_blnCompanyExcludeReport
    drRow(68) = If(m_strCompanyDeliveryNote Is Nothing, DBNull.Value, CObj(m_strCompanyDeliveryNote))
    drRow(69) = If(m_strCompanyShopKey Is Nothing, DBNull.Value, CObj(m_strCompanyShopKey))
    drRow(70) = If(m_strCompanyOpeningTime Is Nothing, DBNull.Value, CObj(m_strCompanyOpeningTime))
    ' This Integer is not Nullable and is sent even when it was never set, as 0.
    drRow(71) = m_intFuelLevyMode
    drRow(72) = If(m_decFuelLevyCost Is Nothing OrElse Not m_decFuelLevyCost.HasValue, DBNull.Value, CObj(m_decFuelLevyCost.Value))
    drRow(73) = If(m_strIntegrationSystemCompanySource Is Nothing, DBNull.Value, CObj(m_strIntegrationSystemCompanySource))
  End Sub

  ''' <summary>
  ''' Sets the values of a corresponding row for a bulk delete.
  ''' </summary>
  ''' <param name="drRow">The row to populate with values.</param>
  Protected Sub SetRowDelete(ByVal drRow As DataRow)
    ' The single column must line up with the first column of the table from
    ' CreateBulkDeleteTable.
    drRow(0) = m_intCompanyID
  End Sub

#End Region

#Region " Load "

  ''' <summary>
  ''' Loads all records.
  ''' </summary>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">Database transaction to load within.</param>
  ''' <returns>List of all records.</returns>
  Public Shared Function LoadAll(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As List(Of Company)
    ' No filter, parameters or third argument are passed, so CreateSelect receives Nothing for all
    ' three.
    Using ccCommand As SqlClient.SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return LoadFromCommandList(ccCommand)
    End Using
  End Function

  ''' <summary>
  ''' Loads records based on a specific identifier.
  ''' </summary>
  ''' <param name="intCompanyID">The identifier to load by.</param>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">Database transaction to load within.</param>
  ''' <returns>A single record.</returns>
  Public Shared Function LoadByID(ByVal intCompanyID As Integer, ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Company
    ' The ID is sent as an Int parameter rather than put into the SQL text.
    Using ccCommand As SqlClient.SqlCommand = CreateSelect( _
        New String() {"[CompanyID] = @CompanyID"}, _
        New SqlClient.SqlParameter() { _
        CreateParam("@CompanyID", SqlDbType.Int, intCompanyID)}, _
        Nothing, scConnection, stTransaction)
      Return LoadFromCommand(ccCommand)
    End Using
  End Function

#End Region

#Region " Save / Delete "

  ''' <summary>
  ''' Saves the record to the database.
  ''' </summary>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">Database transaction to save within.</param>
  Public Sub Save(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
    ' A new record is inserted, and ExecuteScalar returns its generated CompanyID. A record that
    ' is neither new nor dirty causes no database call.
    If m_blnIsNew Then
      Using ccCommand As SqlClient.SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(ccCommand)
        ' Setting the ID comes before the flags are cleared. If the insert throws, the record
        ' stays new and can be saved again.
        Me.CompanyID = CInt(ccCommand.ExecuteScalar)
        m_blnIsNew = False
        ' Dirty is cleared too, so edits made before the first insert are not sent again as an
        ' update.
        m_blnIsDirty = False
      End Using
    ElseIf m_blnIsDirty Then
      Using ccCommand As SqlClient.SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(ccCommand)
        ' The flags are reset only after ExecuteNonQuery returns. A failed update leaves the
        ' record dirty.
        ccCommand.ExecuteNonQuery()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Deletes the record from the database.
  ''' </summary>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">Database transaction to delete within.</param>
  Public Sub Delete(ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing)
    ' A record that was never inserted has no row to delete, so nothing runs. IsNew is not set
    ' here, so calling Save afterwards would not insert the record again.
    If Not m_blnIsNew Then
      Using ccCommand As SqlClient.SqlCommand = CreateDelete(scConnection, stTransaction)
        SetParamsDelete(ccCommand)
        ccCommand.ExecuteNonQuery()
      End Using
    End If
  End Sub

#End Region

#Region " Bulk "

  ''' <summary>
  ''' Saves a list of records to the database. Records are bulk inserted and bulk updated.
  ''' </summary>
  ''' <param name="lstRecords">The records to save.</param>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">Database transaction to save within.</param>
  ''' <returns>A Changes object indicating what records were affected.</returns>
  Public Shared Function Save(ByVal lstRecords As List(Of Company), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
    ' Only new or dirty records are sent. An unchanged list still runs a merge over an empty
    ' source and returns zero counts.
    Dim llSelectedRecords As New LinkedList(Of Company)

    For Each rRecord As Company In lstRecords
      If rRecord.m_blnIsNew OrElse rRecord.m_blnIsDirty Then
        llSelectedRecords.AddLast(rRecord)
      End If
    Next

    ' Delete is passed as False, so a partial list never removes other rows.
    Return BulkMerge(llSelectedRecords.ToArray, True, True, False, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Synchronises a list of records with the database. Records are bulk inserted, bulk updated and bulk deleted.
  ''' </summary>
  ''' <param name="lstRecords">The records to synchronise.</param>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">Database transaction to save within.</param>
  ''' <returns>A Changes object indicating what record were affected.</returns>
  Public Shared Function Sync(ByVal lstRecords As List(Of Company), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Changes
    ' Every record is sent, whatever its flags, and delete is enabled. The list should therefore
    ' hold the full set of records to keep.
    Return BulkMerge(lstRecords.ToArray, True, True, True, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Deletes a list of records from the database.
  ''' </summary>
  ''' <param name="lstRecords">The records to delete.</param>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">Database transaction to save within.</param>
  ''' <returns>The number of records deleted.</returns>
  Public Shared Function Delete(ByVal lstRecords As List(Of Company), ByVal scConnection As SqlClient.SqlConnection, Optional ByVal stTransaction As SqlClient.SqlTransaction = Nothing) As Integer
    Return BulkDelete(lstRecords.ToArray, scConnection, stTransaction)
  End Function

  ''' <summary>
  ''' Saves and deletes a list of records to the database.
  ''' </summary>
  ''' <param name="atRecords">The records to save and delete.</param>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">The transaction context to save and delete within. </param>
  ''' <returns>A change describing what records were inserted, updated and deleted.</returns>
  Private Shared Function BulkMerge(ByVal atRecords As Company(), ByVal blnInsert As Boolean, ByVal blnUpdate As Boolean, ByVal blnDelete As Boolean, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Changes
    ' The temp table is created before the Try, so if creating it fails there is nothing to drop.
    ' Once it exists, the Finally always drops it. This lets a later bulk call on the same
    ' connection create #Source again.
    CreateMergeSourceTempTable(scConnection, stTransaction)
    Dim chgResult As Changes
    Try
      UploadMergeRecordsToTemp(atRecords, scConnection, stTransaction)
      Using ccMergeCommand As SqlClient.SqlCommand = CreateBulkMerge(blnInsert, blnUpdate, blnDelete, Nothing, scConnection, stTransaction)
        chgResult = ProcessMerge(atRecords, ccMergeCommand, scConnection, stTransaction)
      End Using
    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    ' Flags are cleared only after the merge and the drop both succeed. If either throws, every
    ' record keeps its IsNew and IsDirty state, so the same list can be saved again.
    For Each rRecord As Company In atRecords
      rRecord.m_blnIsNew = False
      rRecord.m_blnIsDirty = False
    Next
    Return chgResult
  End Function

  ''' <summary>
  ''' Deletes a list of records from the database.
  ''' </summary>
  ''' <param name="atRecords">The records to delete.</param>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">The transaction context to save and delete within. </param>
  ''' <returns>The number of records deleted.</returns>
  Private Shared Function BulkDelete(ByVal atRecords As Company(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Integer
    Dim drRow As DataRow
    Dim intDeleted As Integer

    ' This uses the same #Source name as the merge. A temp table belongs to its session, so the
    ' connection must stay open from creation to drop, and the two bulk paths cannot overlap on
    ' one connection.
    CreateDeleteSourceTempTable(scConnection, stTransaction)
    Try
      ' Only CompanyID is written for each record, so IDs alone decide which rows are deleted. New
      ' records have no meaningful ID here.
      Using dtDelete As DataTable = CreateBulkDeleteTable()
        For Each rRecord As Company In atRecords
          drRow = dtDelete.NewRow
          rRecord.SetRowDelete(drRow)
          dtDelete.Rows.Add(drRow)
        Next
        ' The bulk copy is enlisted in stTransaction. If a transaction is open on the connection,
        ' it must be passed so the copy runs inside it.
        Using bcBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.[Default], stTransaction)
          bcBulkCopy.DestinationTableName = "#Source"
          ' Columns are mapped by name, so #Source may order its columns differently from the
          ' DataTable.
          For Each ccColumn As DataColumn In dtDelete.Columns
            bcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(ccColumn.ColumnName, ccColumn.ColumnName))
          Next
          bcBulkCopy.WriteToServer(dtDelete)
        End Using
      End Using
      Using ccDeleteCommand As SqlClient.SqlCommand = CreateBulkDelete(scConnection, stTransaction)
        ' Rows deleted by the delete command are counted here. IDs with no matching row add
        ' nothing to the count.
        intDeleted = ccDeleteCommand.ExecuteNonQuery()
      End Using
    Finally
      DropSourceTempTable(scConnection, stTransaction)
    End Try

    Return intDeleted
  End Function

  ''' <summary>
  ''' Adds a record to a merge changes based on the Action field of the record.
  ''' </summary>
  ''' <param name="atRecords">The records to determine changes for.</param>
  ''' <param name="scMerge">The merge command.</param>
  ''' <param name="scConnection">The current connection.</param>
  ''' <param name="stTransaction">The current transaction.</param>
  ''' <returns>A changes object containing the current changes.</returns>
  Private Shared Function ProcessMerge(ByVal atRecords As Company(), ByVal scMerge As SqlClient.SqlCommand, ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction) As Changes
    Dim intInserts As Integer
    Dim intUpdates As Integer
    Dim intDeletes As Integer

    ' The merge returns one row per affected target row, and the counts come only from these rows,
    ' not from a rows-affected total.
    Using drRows As SqlClient.SqlDataReader = scMerge.ExecuteReader
      Try
        While drRows.Read
          ' Column 2 holds the position of the source row in atRecords, so atRecords must keep the
          ' same order it had when uploaded. A null there means the row has no source record, and
          ' its ID is not written back. Inserted rows get their new CompanyID this way; updated
          ' records get their existing ID again.
          If Not drRows.IsDBNull(2) Then atRecords(CInt(drRows(2))).CompanyID = CInt(drRows(0))
          ' Column 1 is the merge action text. It is lower-cased so the case it comes back in does
          ' not matter. Any other value is read but not counted.
          Select Case CStr(drRows(1)).ToLower
            Case "insert"
              intInserts = intInserts + 1
            Case "update"
              intUpdates = intUpdates + 1
            Case "delete"
              intDeletes = intDeletes + 1
          End Select
        End While
      Finally
        ' The reader is closed even if a row fails to convert. The connection cannot run the
        ' temp-table drop while this reader is still open.
        drRows.Close()
      End Try
    End Using

    ' The three counts begin at zero. A merge that returns no rows gives Changes(0, 0, 0).
    Return New Changes(intInserts, intUpdates, intDeletes)
  End Function

  ''' <summary>
  ''' Uploads the records to be merged into a temporary source table to use as the source for the merge.
  ''' </summary>
  ''' <param name="atRecords">The records to merge.</param>
  ''' <param name="scConnection">The connection to the database.</param>
  ''' <param name="stTransaction">The current transaction.</param>
  Private Shared Sub UploadMergeRecordsToTemp(ByVal atRecords As Company(), ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction)
    Dim drRow As DataRow
    Using dtMerge As DataTable = CreateBulkMergeTable()
      For Each rRecord As Company In atRecords
        drRow = dtMerge.NewRow
        rRecord.SetRowMerge(drRow)
        dtMerge.Rows.Add(drRow)
      Next
      ' This uses the same transaction handling and name mapping as the bulk delete upload.
      Using bcBulkCopy As New SqlClient.SqlBulkCopy(scConnection, SqlClient.SqlBulkCopyOptions.[Default], stTransaction)
        bcBulkCopy.DestinationTableName = "#Source"
        bcBulkCopy.BulkCopyTimeout = SQLTIMEOUT
        For Each ccColumn As DataColumn In dtMerge.Columns
          bcBulkCopy.ColumnMappings.Add(New SqlClient.SqlBulkCopyColumnMapping(ccColumn.ColumnName, ccColumn.ColumnName))
        Next
        bcBulkCopy.WriteToServer(dtMerge)
      End Using
    End Using
  End Sub

#End Region

End Class
