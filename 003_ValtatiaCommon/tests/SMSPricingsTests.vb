Imports System.Data.SqlClient
Imports Valtatia.Common

''' <summary>
''' Prices and invoice rows on the SQL Server stand-in (VALTATIA_SQL_SERVER), in PCS and SMS databases
''' of their own made from the schema scripts, with one company and one product.
''' </summary>
Public Class SMSPricingsTests
    Implements IDisposable

    Private ReadOnly m_strPCS As String
    Private ReadOnly m_strSMS As String
    Private ReadOnly m_scPCS As SqlConnection
    Private ReadOnly m_scSMS As SqlConnection
    Private ReadOnly m_intCompanyID As Integer
    Private ReadOnly m_intProductID As Integer

    ''' <summary>
    ''' Each test instance gets its own PCS and SMS databases, with names ending in a new GUID, so
    ''' tests share no rows. The server comes from VALTATIA_SQL_SERVER, or a local default when that
    ''' variable is unset.
    ''' </summary>
    Public Sub New()
        Dim strServer As String = If(Environment.GetEnvironmentVariable("VALTATIA_SQL_SERVER"), "127.0.0.1,14330")
        Dim strSuffix As String = Guid.NewGuid.ToString("N")
        m_strPCS = $"Data Source={strServer};Initial Catalog=PCS_{strSuffix};User ID=sa;Password=Valtatia1;Pooling=false"
        m_strSMS = $"Data Source={strServer};Initial Catalog=SMS_{strSuffix};User ID=sa;Password=Valtatia1;Pooling=false"
        m_scPCS = New SqlConnection(m_strPCS)
        m_scPCS.Open()
        m_scSMS = New SqlConnection(m_strSMS)
        m_scSMS.Open()
        ' The schema scripts are read from the Schema folder beside the test assembly and must run
        ' before any insert below.
        Execute(m_scPCS, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema", "PCS.sql")))
        Execute(m_scSMS, File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema", "SMS.sql")))

        ' The lookup rows come first because the Company and Product inserts refer to each of them
        ' by the value 1.
        Execute(m_scSMS, "INSERT INTO [Cypher] ([CyhperType]) VALUES (1); INSERT INTO [CompanyType] ([CompanyTypeDesc]) VALUES ('Retail'); INSERT INTO [ProductType] ([ProductType]) VALUES ('Beef'); INSERT INTO [ProductPackaging] ([ProductPackaging]) VALUES ('Carton')")
        ' SCOPE_IDENTITY returns the ID made by this same batch. The CAST to INT lets
        ' ExecuteScalar return a value that CInt reads directly.
        m_intCompanyID = CInt(Execute(m_scSMS, "INSERT INTO [Company] ([CompanyName], [CompanyPricingLevel], [CompanyTypeID]) VALUES ('Acme Meats', 0, 1); SELECT CAST(SCOPE_IDENTITY() AS INT)"))
        m_intProductID = CInt(Execute(m_scSMS, "INSERT INTO [Product] ([ProductPLUCode], [ProductDescription], [ProductPrice], [CyhperType], [CompanyTypeID], [ProductTypeID], [ProductPackagingID], [ProductTax], [ProductInactive]) VALUES ('2001', 'Rump steak', 10, 1, 1, 1, 1, 0, 0); SELECT CAST(SCOPE_IDENTITY() AS INT)"))
        ' The PCS product repeats code '2001', the code that retail specials in PCS are keyed on.
        Execute(m_scPCS, "INSERT INTO [Product] ([fldProductCode], [fldProductDescription]) VALUES ('2001', 'Rump steak')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_scPCS.Dispose()
        m_scSMS.Dispose()
    End Sub

    Private Shared Function Execute(scConnection As SqlConnection, strSql As String, ParamArray aobjParams As Object()) As Object
        Using scCommand As New SqlCommand(strSql, scConnection)
            For intIndex As Integer = 0 To aobjParams.Length - 1 Step 2
                scCommand.Parameters.AddWithValue(CStr(aobjParams(intIndex)), If(aobjParams(intIndex + 1), DBNull.Value))
            Next
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub RetailReadyPrice_TakesTheRetailSpecialThatApplies()
        ' Both Config values are stored as the text 'TRUE' and are inserted before SMSPricings is
        ' created.
        Execute(m_scSMS, "INSERT INTO [Config] ([fldConfigKey], [fldConfigValue]) VALUES ('DefaultRetailReadyEnable', 'TRUE'), ('DefaultRetailReadySpecialsOnly', 'TRUE')")
        Dim smpPricing As New SMSPricings(m_strPCS, m_strSMS)
        ' Each special is active. @d marks it date-dependent, @s and @e give its start and end,
        ' and @p gives its cost.
        Const SPECIAL_SQL As String = "INSERT INTO [ProductRetailSpecial] ([fldProductCode], [fldProductRetailSpecialCompanyID], [fldProductRetailSpecialStartDate], [fldProductRetailSpecialEndDate], [fldProductRetailSpecialDateDependent], [fldProductRetailSpecialActive], [fldProductRetailSpecialCost]) VALUES ('2001', @c, @s, @e, @d, 1, @p)"

        ' An undated special with no dates.
        Execute(m_scPCS, SPECIAL_SQL, "@c", m_intCompanyID, "@s", Nothing, "@e", Nothing, "@d", False, "@p", 6D)
        ' The undated special at 6 is returned instead of the product's list price of 10.
        Assert.Equal(6D, smpPricing.GetCompanyProductPriceLogic("2001", m_intCompanyID, Date.Now))
        ' A cheaper dated special that has ended sorts first and is passed over.
        Execute(m_scPCS, SPECIAL_SQL, "@c", m_intCompanyID, "@s", New Date(2020, 1, 1), "@e", New Date(2020, 1, 31), "@d", True, "@p", 3D)
        ' The result stays 6, so a date-dependent special counts only when the given date falls
        ' within its range, even when it is the cheapest.
        Assert.Equal(6D, smpPricing.GetCompanyProductPriceLogic("2001", m_intCompanyID, Date.Now))
    End Sub

    <Fact>
    Public Sub Invoice_DeliveryWithoutCompanyName_NamesTheRecipient()
        Dim intOrderID = CInt(Execute(m_scSMS, "INSERT INTO [Orders] ([CompanyID], [OrderNo]) VALUES (@c, 'PO-1'); SELECT CAST(SCOPE_IDENTITY() AS INT)", "@c", m_intCompanyID))
        ' A single non-weight-based sale line, two units at a unit price of 10, with
        ' OrderDetailsID supplied explicitly.
        Execute(m_scSMS, "INSERT INTO [OrdersDetails] ([OrderDetailsID], [OrderID], [ProductID], [OrderItemWeightBased], [OrderItemType], [ItemUnitPrice], [ItemQuantity], [OrderItemWeight], [OrderItemQuantity], [OrderItemPieces]) VALUES (1, @o, @p, 0, 'Sale', 10, 2, 0, 2, 1)", "@o", intOrderID, "@p", m_intProductID)
        ' The delivery row sets only first and last names and leaves the company name empty.
        Execute(m_scSMS, "INSERT INTO [OrdersDelivery] ([OrderID], [OrderDeliveryFirstName], [OrderDeliveryLastName]) VALUES (@o, 'Jo', 'Bloggs')", "@o", intOrderID)

        Dim dtInvoice As DataTable = New SMSPricings(m_strPCS, m_strSMS).GenerateInvoiceDataTable(intOrderID)

        ' The invoice's CompanyName holds the delivery first and last names joined by one space.
        Assert.Equal("Jo Bloggs", CStr(dtInvoice.Rows(0)("CompanyName")))
    End Sub

End Class
