' Loads, saves and deletes Company records on SQL Server asynchronously, one at a time or as
' lists. Single-record save picks insert or update from the new and dirty flags and clears both
' flags afterwards. List save and sync hand records to BulkMergeAsync and differ in which records
' they pass and in the fourth flag. CreateBulkDelete's SQL joins Company to a #Source temporary
' table, so that table must already be filled on the same connection before the command runs.
' Ordinals numbers the record's fields in a fixed order.
Imports Valtatia.PCS.Mobile.Reporting
Imports System.Web
Imports System.Web.Http.Controllers
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Valtatia.Logging

Partial Friend Class Company
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Counts of rows a bulk operation touched. A default instance has every count at zero, and Total
  ''' then stays zero too, because only the constructor sums it.
  ''' </summary>
  Public Structure Changes
    Public Total As Integer
    Public Inserted As Integer
    Public Updated As Integer
    Public Deleted As Integer

    Public Sub New(ByVal intInserted As Integer, ByVal intUpdated As Integer, ByVal intDeleted As Integer)
      ' Total is worked out here once, for example New(2, 3, 1) gives Total 6. Later changes to
      ' the other fields do not update it.
      Me.Total = intInserted + intUpdated + intDeleted
      Me.Inserted = intInserted
      Me.Updated = intUpdated
      Me.Deleted = intDeleted
    End Sub

  End Structure

  ''' <summary>
  ''' Deletes every Company row whose CompanyID is in #Source, and if #Source is empty nothing is
  ''' deleted. A # table belongs to its session, so the caller must create and fill it on this
  ''' connection, inside the same transaction if one is given, before running the command.
  ''' </summary>
  Private Shared Function CreateBulkDelete(ByVal scConnection As SqlConnection, _
                                           ByVal stTransaction As SqlTransaction) _
                                           As SqlCommand

    Dim strSQL As String

    strSQL = "DELETE d" & vbCrLf & _
             "FROM [Company] d" & vbCrLf & _
             "INNER JOIN [#Source] s ON d.[CompanyID] = s.[CompanyID]"

    Return New SqlCommand(strSQL, scConnection, stTransaction) With {.CommandTimeout = SQLTIMEOUT}

  End Function

  Public Shared Async Function LoadAllAsync(ByVal scConnection As SqlConnection, _
                                            Optional ByVal stTransaction As SqlTransaction = Nothing) _
                                            As Task(Of List(Of Company))

    ' Passing Nothing for the first two arguments applies no WHERE filter, so every row is read
    ' into the list.
    Using cmdSelect As SqlCommand = CreateSelect(Nothing, Nothing, Nothing, scConnection, stTransaction)
      Return Await LoadFromCommandListAsync(cmdSelect)
    End Using

  End Function

  Public Shared Async Function LoadByIDAsync(ByVal intCompanyID As Integer, _
                                             ByVal scConnection As SqlConnection, _
                                             Optional ByVal stTransaction As SqlTransaction = Nothing) _
                                             As Task(Of Company)

    ' The ID goes in as a typed Int parameter rather than being joined into the SQL text.
    Using cmdSelect As SqlCommand = CreateSelect({"[CompanyID] = @CompanyID"}, _
                                                 {CreateParam("@CompanyID", SqlDbType.Int, intCompanyID)}, _
                                                 Nothing, scConnection, stTransaction)

      Return Await LoadFromCommandAsync(cmdSelect)

    End Using

  End Function

  ''' <summary>
  ''' A record that is neither new nor dirty skips both branches, and no command reaches the
  ''' database.
  ''' </summary>
  Public Async Function SaveAsync(ByVal scConnection As SqlConnection, _
                                  Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

    If m_blnIsNew Then
      'New
      Using cmdInsert As SqlCommand = CreateInsert(scConnection, stTransaction)
        SetParamsInsert(cmdInsert)
        ' The insert's first returned value becomes the new key. It is cast to Integer, so a
        ' DBNull result throws before either flag is cleared, and the record stays new for a
        ' retry.
        Me.CompanyID = CType(Await cmdInsert.ExecuteScalarAsync(), Integer)
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using

    ElseIf m_blnIsDirty Then

      'Existing
      Using cmdUpdate As SqlCommand = CreateUpdate(scConnection, stTransaction)
        SetParamsUpdate(cmdUpdate)
        ' The flags are cleared only after this call finishes without error, so a failed update
        ' leaves the record dirty.
        Await cmdUpdate.ExecuteNonQueryAsync()
        m_blnIsNew = False
        m_blnIsDirty = False
      End Using

    End If

  End Function

  Public Async Function DeleteAsync(ByVal scConnection As SqlConnection, _
                                    Optional ByVal stTransaction As SqlTransaction = Nothing) As Task

    ' A record that was never inserted has no row to delete, so no command is sent. The flags are
    ' not changed by a delete.
    If m_blnIsNew Then
      Exit Function
    End If

    'Existing
    Using cmdDelete As SqlCommand = CreateDelete(scConnection, stTransaction)
      SetParamsDelete(cmdDelete)
      Await cmdDelete.ExecuteNonQueryAsync()
    End Using

  End Function

  ''' <summary>
  ''' Only records flagged as new or dirty go on to the merge. Unchanged ones are left out, and if
  ''' none have changed an empty array is still passed on.
  ''' </summary>
  Public Shared Async Function SaveAsync(ByVal lstRecords As List(Of Company), _
                                         ByVal scConnection As SqlConnection, _
                                         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

    Dim lstChanges As LinkedList(Of Company)
    Dim ccChange As Company

    lstChanges = New LinkedList(Of Company)
    For Each ccChange In lstRecords
      If ccChange.m_blnIsNew OrElse ccChange.m_blnIsDirty Then
        lstChanges.AddLast(ccChange)
      End If
    Next

    ' The fourth flag is False here, while SyncAsync passes True with the full list.
    Return Await BulkMergeAsync(lstChanges.ToArray(), True, True, False, _
                                scConnection, stTransaction)

  End Function

  Public Shared Async Function SyncAsync(ByVal lstRecords As List(Of Company), _
                                         ByVal scConnection As SqlConnection, _
                                         Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Changes)

    ' Every record in the list is passed, whatever its flags, with the fourth flag True.
    Return Await BulkMergeAsync(lstRecords.ToArray, True, True, True, _
                                scConnection, stTransaction)

  End Function

  Public Shared Async Function DeleteAsync(ByVal lstRecords As List(Of Company), _
                                           ByVal scConnection As SqlConnection, _
                                           Optional ByVal stTransaction As SqlTransaction = Nothing) As Task(Of Integer)

    ' The whole list goes to the bulk delete with no flag check, so records still marked new are
    ' included. The Integer result comes straight from BulkDeleteAsync.
    Return Await BulkDeleteAsync(lstRecords.ToArray, scConnection, stTransaction)

  End Function

  ''' <summary>
  ''' Fixed positions numbered 0 to 73 for the record's 74 fields. Any code that reads by position
  ''' depends on this order, so adding a column in the middle means renumbering every entry after
  ''' it.
  ''' </summary>
  Protected NotInheritable Class Ordinals
    Public Const CompanyID As Integer = 0
    Public Const SuburbID As Integer = 1
    Public Const CompanyName As Integer = 2
    Public Const CompanyAddress As Integer = 3
    Public Const StateID As Integer = 4
    Public Const CompanyPricingLevel As Integer = 5
    Public Const CompanyInactive As Integer = 6
    Public Const CompanyWebsite As Integer = 7
    Public Const CompanyTruckRunNo As Integer = 8
    Public Const CompanyDeliveryPriority As Integer = 9
    Public Const CompanyTerminalNo As Integer = 10
    Public Const CompanyTypeID As Integer = 11
    Public Const CompanyCode As Integer = 12
    Public Const CompanyPostalAddress As Integer = 13
    Public Const CompanyStatus As Integer = 14
    Public Const CompanyEditDate As Integer = 15
    Public Const CompanyRebate As Integer = 16
    Public Const GroupID As Integer = 17
    Public Const CompanyCreditDays As Integer = 18
    Public Const CompanyRequiresOrderNo As Integer = 19
    Public Const CompanyEmailAddress As Integer = 20
    Public Const CompanyFax As Integer = 21
    Public Const CompanyTel As Integer = 22
    Public Const CompanyCustomText3 As Integer = 23
    Public Const CompanyCustomText2 As Integer = 24
    Public Const CompanyCustomText1 As Integer = 25
    Public Const CompanyCustomText5 As Integer = 26
    Public Const CompanyCustomText4 As Integer = 27
    Public Const CompanyStandingOrderNoDate As Integer = 28
    Public Const CompanyStandingOrderNo As Integer = 29
    Public Const CompanyNote As Integer = 30
    Public Const HooksOnLoan As Integer = 31
    Public Const CompanyReferenceCode As Integer = 32
    Public Const CompanyDiscount As Integer = 33
    Public Const CompanyOrderNote As Integer = 34
    Public Const CompanySalesNote As Integer = 35
    Public Const CompanyEntity As Integer = 36
    Public Const CompanyPostcode As Integer = 37
    Public Const CompanyContact As Integer = 38
    Public Const CompanyIsSynch As Integer = 39
    Public Const CompanyIsEnableCarton As Integer = 40
    Public Const HQID As Integer = 41
    Public Const CountryID As Integer = 42
    Public Const ExcludeExport As Integer = 43
    Public Const CompanyNotifyBackOrder As Integer = 44
    Public Const CompanyReqCtnPacking As Integer = 45
    Public Const CompanyModified As Integer = 46
    Public Const CompanyEmailOnExport As Integer = 47
    Public Const CompanyMargin As Integer = 48
    Public Const CompanyExoAccNo As Integer = 49
    Public Const CompanyConsumerKey As Integer = 50
    Public Const CompanyConsumerSecret As Integer = 51
    Public Const CompanyABN As Integer = 52
    Public Const CompanyEnableBatchLot As Integer = 53
    Public Const FreightCompanyID As Integer = 54
    Public Const SiteID As Integer = 55
    Public Const VendorNo As Integer = 56
    Public Const VendorName As Integer = 57
    Public Const SalesForceAccountSFID As Integer = 58
    Public Const SaleManager As Integer = 59
    Public Const ExcludeEmailInvoice As Integer = 60
    Public Const CompanyCurrencyCode As Integer = 61
    Public Const IsDistributionCentre As Integer = 62
    Public Const PaymentTermID As Integer = 63
    Public Const IncotermID As Integer = 64
    Public Const MinDeliveryDays As Integer = 65
    Public Const IntegrationSystemCompanyID As Integer = 66
    Public Const CompanyExcludeReport As Integer = 67
    Public Const CompanyDeliveryNote As Integer = 68
    Public Const CompanyShopKey As Integer = 69
    Public Const CompanyOpeningTime As Integer = 70
    Public Const FuelLevyMode As Integer = 71
    Public Const FuelLevyCost As Integer = 72
    Public Const IntegrationSystemCompanySource As Integer = 73

    ''' <summary>
    ''' A private constructor stops instances from being created, because the class only holds
    ''' constants.
    ''' </summary>
    Private Sub New()
    End Sub

  End Class

End Class
