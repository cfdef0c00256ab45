' Works out what a company pays for a product and what order lines and invoices come to, using two
' SQL Server databases whose connection strings the constructor stores. Each public method has an
' overload that opens both connections (or only the SMS one), passes them to a second overload,
' and then closes them. The private helpers run on those open connections.
' GetCompanyProductPriceLogic loads one product row and lets several steps overwrite its UnitPrice
' cell in turn, so each step sees the result of the ones before it. GenerateInvoiceDataTable
' recomputes every order line through CalculateOrderLineAmountExGT, which rounds with RoundCommon,
' and then uses the order total to set discount and account number on each row.
#Region "Imports"
Imports System.Data.SqlClient
Imports Valtatia.Logging

#End Region

#Region "SMSProducts Class"

Public Class SMSPricings
    ''' <summary>
    ''' Connection string for the PCS database. It is read only by the overloads that open their own
    ''' connections: the price logic and the invoice table.
    ''' </summary>
    Private m_strConnectionStringPCS As String = ""
    ''' <summary>
    ''' Connection string for the SMS database, which holds companies, products, specials,
    ''' configuration values and orders.
    ''' </summary>
    Private m_strConnectionStringSMS As String = ""

    Public Sub New(strConnectionStringPCS As String, strConnectionStringSMS As String)
        m_strConnectionStringPCS = strConnectionStringPCS
        m_strConnectionStringSMS = strConnectionStringSMS
    End Sub

#Region "'Private Methods'"

    ''' <summary>
    ''' Runs the query text unchanged on the given connection and returns every row in a new table
    ''' named tTable. Any exception reaches the caller.
    ''' </summary>
    Private Function ReturnSQLDataTable(sqlConn As SqlConnection, strSQL As String) As DataTable
        Dim dtTable As DataTable
        Try
            Using sqlCmd As New SqlCommand(strSQL, sqlConn)
                Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                    dtTable = New DataTable("tTable")
                    sqlAdapter.Fill(dtTable)
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return dtTable
    End Function
    ''' <summary>
    ''' Does the same as the overload above but binds one named parameter. A Nothing value is sent
    ''' as an empty string rather than as NULL, so the query compares against an empty string.
    ''' </summary>
    Private Function ReturnSQLDataTable(sqlConn As SqlConnection, strSQL As String, strParameterName As String, objParameterValue As Object) As DataTable
        Dim dtTable As DataTable
        Try
            Using sqlCmd As New SqlCommand(strSQL, sqlConn)
                sqlCmd.Parameters.AddWithValue(strParameterName, If(objParameterValue, ""))
                Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                    dtTable = New DataTable("tTable")
                    sqlAdapter.Fill(dtTable)
                End Using
            End Using
        Catch ex As Exception
            Throw ex
        End Try
        Return dtTable
    End Function
    ''' <summary>
    ''' Returns the company's active exception price for the product. If an active row matches, each
    ''' column keeps the last non-null value read, so the price and dates may come from different
    ''' rows. With no match, the price stays at -1 and is returned as -1, and callers only use
    ''' values above 0. An error anywhere here leaves the result at 0.
    ''' </summary>
    Private Function GetCompanyProductException(scConnection As SqlConnection, lngCompanyID As Long, lngProductID As Long) As Decimal

        Dim strSQL As String
        Dim decException As Decimal = 0
        Dim blnExceptionDateRequired As Boolean
        Dim dtExceptionStartDate As Date
        Dim dtExceptionEndDate As Date

        Try
            ' -1 means no price was read from any row.
            Dim decExceptionPrice As Decimal = -1
            strSQL = "SELECT ExceptionPrice, ExceptionStartDate, ExceptionEndDate, ExceptionDateRequired FROM ProductException WHERE (CompanyID = @CompanyID) And (ProductID = @ProductID) And (ExceptionActive = @ExceptionActive)"
            Using sqlCmd As New SqlCommand(strSQL, scConnection)
                With sqlCmd
                    .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                    .Parameters.AddWithValue("@ProductID", lngProductID)
                    .Parameters.AddWithValue("@ExceptionActive", True)
                End With
                Dim dataReader As SqlDataReader = sqlCmd.ExecuteReader
                Do While dataReader.Read
                    If dataReader("ExceptionDateRequired") IsNot DBNull.Value Then
                        blnExceptionDateRequired = CBool(dataReader("ExceptionDateRequired"))
                    End If
                    If dataReader("ExceptionStartDate") IsNot DBNull.Value Then
                        dtExceptionStartDate = CDate(dataReader("ExceptionStartDate"))
                    End If
                    If dataReader("ExceptionEndDate") IsNot DBNull.Value Then
                        dtExceptionEndDate = CDate(dataReader("ExceptionEndDate"))
                    End If
                    If dataReader("ExceptionPrice") IsNot DBNull.Value Then
                        decExceptionPrice = CDec(dataReader("ExceptionPrice"))
                    End If

                Loop
                ' The reader is closed here so the connection can run the caller's next command
                ' while no reader is left open on it.
                dataReader.Close()
            End Using
            'Test for date'
            If blnExceptionDateRequired = True Then
                ' Both bounds are compared with Date.Now including its time of day. A start or end
                ' date that was never read stays Date.MinValue, so a required end date that is
                ' null never matches.
                If dtExceptionStartDate <= Date.Now And dtExceptionEndDate >= Date.Now Then
                    decException = decExceptionPrice
                End If
            Else
                decException = decExceptionPrice
            End If
        Catch ex As Exception

        End Try

        Return decException

    End Function
    ''' <summary>
    ''' Reads Company.CompanyRebate for the company. An unknown company or a null value gives 0.
    ''' Errors are rethrown with the method name in the message.
    ''' </summary>
    Private Function GetCompanyRebate(sqlConn As SqlConnection, lngCompanyID As Long) As Decimal
        Dim decCompanyRebate As Decimal = 0
        Try
            Dim strSQL As String = "SELECT CompanyRebate FROM Company  WHERE (CompanyID = " & lngCompanyID & ")"
            Dim dtTable As DataTable = ReturnSQLDataTable(sqlConn, strSQL)
            If dtTable.Rows.Count > 0 Then
                If dtTable.Rows(0)("CompanyRebate") IsNot DBNull.Value Then decCompanyRebate = CDec(dtTable.Rows(0)("CompanyRebate"))
            End If
        Catch ex As Exception
            Throw New ApplicationException("SMSFunctions.GetCompanyRebate Error: " & ex.Message, ex)
        End Try
        Return decCompanyRebate

    End Function
    ''' <summary>
    ''' Returns the cheapest special price for the product on dteDate's calendar day, or 0. Specials
    ''' flagged SpecialAllLevels are searched first. Only when none matches are specials linked to
    ''' this company through SpecialsCompany searched. Both queries skip inactive and web-only
    ''' specials and sort by price ascending, so row 0 holds the lowest price.
    ''' </summary>
    Private Function GetProductSpecial(sqlConn As SqlConnection, lngCompanyID As Long, lngProductID As Long, dteDate As Date) As Decimal
        Dim decSpecial As Decimal = 0
        Try
            ' The date is written as yyyy-MM-dd at 00:00:00 with style 102. A special counts when
            ' it starts on or before that midnight and ends at or after it, so the time part of
            ' dteDate plays no part.
            Dim strSQL As String = "SELECT Specials.*, SpecialsProducts.ProductID, SpecialsProducts.SpecialPrice " &
                                            " FROM Specials " &
                                            " INNER JOIN SpecialsProducts ON Specials.SpecialID = SpecialsProducts.SpecialID " &
                                            " WHERE " &
                                            " (Specials.SpecialStartDate <= CONVERT(DATETIME, '" & dteDate.ToString("yyyy-MM-dd") & " 00:00:00', 102)) AND " &
                                            " (Specials.SpecialEndDate >= CONVERT(DATETIME, '" & dteDate.ToString("yyyy-MM-dd") & " 00:00:00', 102)) AND " &
                                            " (SpecialsProducts.ProductID = " & lngProductID & ") AND " &
                                            " (Specials.SpecialAllLevels = 1) AND " &
                                            " (Specials.SpecialActive = 1) AND (Specials.SpecialWebOnly IS NULL OR Specials.SpecialWebOnly=0) ORDER BY SpecialsProducts.SpecialPrice"
            Dim dtProductsTable As DataTable = ReturnSQLDataTable(sqlConn, strSQL)
            If dtProductsTable.Rows.Count > 0 Then
                decSpecial = ConversionUtils.ParseDecimal(dtProductsTable.Rows(0)("SpecialPrice"), -1, 0)
            Else
                ' This fallback differs from the first query in two ways: it drops the all-levels
                ' flag and it requires a SpecialsCompany row for this company.
                strSQL = "SELECT Specials.*, SpecialsProducts.ProductID, SpecialsProducts.SpecialPrice " &
                      " FROM Specials " &
                      " INNER JOIN SpecialsCompany ON Specials.SpecialID = SpecialsCompany.SpecialID" &
                      " INNER JOIN SpecialsProducts ON Specials.SpecialID = SpecialsProducts.SpecialID " &
                      " WHERE " &
                      " (Specials.SpecialStartDate <= CONVERT(DATETIME, '" & dteDate.ToString("yyyy-MM-dd") & " 00:00:00', 102)) AND " &
                      " (Specials.SpecialEndDate >= CONVERT(DATETIME, '" & dteDate.ToString("yyyy-MM-dd") & " 00:00:00', 102)) AND " &
                      " (SpecialsCompany.CompanyID = " & lngCompanyID & ") AND " &
                      " (SpecialsProducts.ProductID = " & lngProductID & ") AND " &
                      " (Specials.SpecialActive = 1) AND (Specials.SpecialWebOnly IS NULL OR Specials.SpecialWebOnly=0) ORDER BY SpecialsProducts.SpecialPrice"
                dtProductsTable = ReturnSQLDataTable(sqlConn, strSQL)
                If dtProductsTable.Rows.Count > 0 Then
                    decSpecial = ConversionUtils.ParseDecimal(dtProductsTable.Rows(0)("SpecialPrice"), -1, 0)
                End If

            End If

        Catch ex As Exception
            Throw New ApplicationException("SMSFunctions.GetProductSpecial Error: " & ex.Message, ex)
        End Try
        Return decSpecial

    End Function
    ''' <summary>
    ''' Rounds half away from zero. It scales the absolute value by 10^precision, adds 0.5, floors,
    ''' then restores the scale and sign. Example: -2.345 at precision 2 gives 234.5 + 0.5 = 235,
    ''' then -2.35. A zero value gives sign 0 and result 0.
    ''' </summary>
    Private Function RoundCommon(ByVal decValue As Decimal, ByVal intPrecision As Integer) As Decimal
        Dim intSign As Integer
        Dim decFactor As Decimal
        Dim decAbs As Decimal
        Dim decResult As Decimal = 0
        Try
            intSign = Math.Sign(decValue)
            Dim decMultiplier As Decimal = CType(Math.Pow(10, intPrecision), Decimal)
            decAbs = Math.Abs(decValue)
            ' 5/10 is worked out in Decimal, so 0.5 is added exactly before flooring.
            decFactor = Math.Floor((decAbs * decMultiplier) + CType(5, Decimal) / CType(10, Decimal))
            decResult = intSign * decFactor / decMultiplier
        Catch ex As Exception
            Throw ex
        End Try
        Return decResult
    End Function
    ''' <summary>
    ''' Returns the cheapest active retail special for this company and product code that applies
    ''' on dtDate, as a one-row table, or an empty table when none applies.
    ''' </summary>
    Private Function GetPCSProductRetailSpecial(sqlConn As SqlConnection, lngCompanyID As Long, strPLUCode As String, dtDate As Date) As DataTable
        ' A value of 0 means no special has been chosen yet. It is compared against each row's
        ' fldProductRetailSpecialCost, not its price.
        Dim decSpecial As Decimal = 0
        Dim aSpecialRow As DataRow = Nothing
        Dim strSQL As String = ""

        ' Date-dependent rows come first and cheaper costs come earlier. Because the loop only
        ' replaces on a strictly lower cost, a tie keeps the row met first.
        strSQL = "SELECT fldProductCode, fldProductRetailSpecialCompanyID, fldProductRetailSpecialStartDate, fldProductRetailSpecialEndDate, fldProductRetailSpecialPrice, " &
                 "fldProductRetailSpecialDateDependent, fldProductRetailSpecialActive,  fldProductRetailSpecialCost, ProductRetailNormalPrice, ProductRetailNormalCost, ProductRetailSpecialPrice, ProductRetailSpecialCost, ProductRetailSpecialModified, ProductRetailSpecialID, ProductRetailDescriptionID " &
                 " FROM ProductRetailSpecial " &
                 " WHERE (fldProductCode = @fldProductCode) And " &
                 "(fldProductRetailSpecialCompanyID = @CompanyID) AND (fldProductRetailSpecialActive = @fldProductRetailSpecialActive) " &
                 " ORDER BY fldProductRetailSpecialDateDependent DESC, fldProductRetailSpecialCost"

        Dim dtTable As DataTable
        Using sqlCmd As New SqlCommand(strSQL, sqlConn)
            With sqlCmd
                .Parameters.AddWithValue("@fldProductCode", strPLUCode)
                .Parameters.AddWithValue("@CompanyID", lngCompanyID)
                .Parameters.AddWithValue("@fldProductRetailSpecialActive", True)
            End With
            Dim dtAdapter As New SqlDataAdapter(sqlCmd)
            dtTable = New DataTable("ProductRetailSpecial")
            dtAdapter.Fill(dtTable)
        End Using
        ' A date-dependent row qualifies only when dtDate's day falls in its range, while an
        ' undated row always qualifies. A qualifying row replaces the current choice when nothing
        ' is chosen yet or its cost is lower. Example: a dated row in range with cost 5 and an
        ' undated row with cost 4 give the cost-4 row. A chosen cost of 0 counts as nothing
        ' chosen, so the next qualifying row replaces it.
        For Each aRow As DataRow In dtTable.Rows
            If CBool(aRow("fldProductRetailSpecialDateDependent")) Then
                Dim dtStartDate As Date = CDate(aRow("fldProductRetailSpecialStartDate"))
                Dim dtEndDate As Date = CDate(aRow("fldProductRetailSpecialEndDate"))
                dtStartDate = dtStartDate.Date
                Dim dtEndOfDay As Date = dtEndDate.Date
                dtEndOfDay = dtEndOfDay.AddDays(1)
                ' The end becomes 23:59:59 on its own day. Since the check uses dtDate.Date, the
                ' whole end day is included, and the start is cut to midnight to match.
                dtEndDate = dtEndOfDay.AddSeconds(-1)

                If dtDate.Date >= dtStartDate And dtDate.Date <= dtEndDate Then
                    If decSpecial = 0 Or decSpecial > aRow("fldProductRetailSpecialCost") Then
                        decSpecial = aRow("fldProductRetailSpecialCost")
                        aSpecialRow = aRow
                        Dim guidProductSpecialID As System.Guid
                        If aRow("ProductRetailSpecialID") Is DBNull.Value Then
                            guidProductSpecialID = System.Guid.NewGuid
                        Else
                            guidProductSpecialID = CType(aRow("ProductRetailSpecialID"), System.Guid)
                        End If
                    End If
                End If
            Else
                If decSpecial = 0 Or decSpecial > aRow("fldProductRetailSpecialCost") Then

                    decSpecial = aRow("fldProductRetailSpecialCost")
                    aSpecialRow = aRow
                    Dim guidProductSpecialID As System.Guid
                    If aRow("ProductRetailSpecialID") Is DBNull.Value Then
                        guidProductSpecialID = System.Guid.NewGuid
                    Else
                        guidProductSpecialID = CType(aRow("ProductRetailSpecialID"), System.Guid)
                    End If
                End If
            End If
        Next

        ' Clone copies only the columns, and ImportRow adds the chosen row. The result therefore
        ' has the query's columns and zero or one row.
        Dim dtSpecialTable As DataTable = dtTable.Clone
        If aSpecialRow IsNot Nothing Then dtSpecialTable.ImportRow(aSpecialRow)
        Return dtSpecialTable
    End Function
    ''' <summary>
    ''' Returns the company's fldProductRetailLevel from the PCS ProductRetail table. With several
    ''' rows the last one read wins, and with none the result is 0.
    ''' </summary>
    Private Function GetPCSProductRetailLevel(sqlConn As SqlConnection, lngCompanyID As Long) As Integer
        Dim intProductRetailLevel As Integer = 0

        Dim strSQL As String
        strSQL = "SELECT fldProductRetailLevel FROM ProductRetail WHERE (fldProductRetailCompanyID  = @fldProductRetailCompanyID )"

        Dim sqlCmd As New SqlCommand(strSQL, sqlConn)
        With sqlCmd
            .Parameters.AddWithValue("@fldProductRetailCompanyID ", lngCompanyID)
        End With

        Dim dataReader As SqlDataReader = sqlCmd.ExecuteReader
        Do While dataReader.Read
            intProductRetailLevel = CInt(dataReader(0))
        Loop
        dataReader.Close()
        Return intProductRetailLevel

    End Function
    ''' <summary>
    ''' Level 0 reads fldPriceRetailCost. Any other level reads the column named by the number, e.g.
    ''' level 3 reads fldPriceRetailPrice3. The last row read wins, and no row gives 0.
    ''' </summary>
    Private Function GetPCSProductRetailPriceLevel(sqlConn As SqlConnection, strProductCode As String, intProductRetailLevel As Integer) As Decimal
        Dim decProductRetailLevelPrice As Decimal = 0

        Dim strSQL As String
        If intProductRetailLevel = 0 Then
            strSQL = "SELECT fldPriceRetailCost  FROM Product WHERE (fldProductCode = @fldProductCode)"
        Else
            strSQL = "SELECT fldPriceRetailPrice" & intProductRetailLevel & "  FROM Product " &
                    " WHERE (fldProductCode = @fldProductCode)"

        End If

        Using scCmd As New SqlCommand(strSQL, sqlConn)

            With scCmd
                .Parameters.AddWithValue("@fldProductCode", strProductCode)
            End With
            Dim dataReader As SqlDataReader = scCmd.ExecuteReader
            Do While dataReader.Read
                decProductRetailLevelPrice = CDec(dataReader(0))
            Loop
            dataReader.Close()
        End Using
        Return decProductRetailLevelPrice

    End Function
    ''' <summary>
    ''' Returns the active ProductRetailPricingCost for the product at the given pricing level. The
    ''' last non-null value read wins. No row, or an error, leaves the result at 0.
    ''' </summary>
    Private Function GetPCSProductRetailPricing(sqlConn As SqlConnection, strProductCode As String, intProductRetailPricingLevel As Integer) As Decimal
        Dim decPricingPrice As Decimal

        Dim strSQL As String
        Try
            strSQL = "SELECT ProductRetailPricingSell FROM ProductRetailPricing WHERE (fldProductCode = @fldProductCode) And (ProductRetailPricingLevel = @ProductRetailPricingLevel) AND (ProductRetailPricingActive = @ProductRetailPricingActive)ORDER BY fldProductCode, ProductRetailPricingLevel"
            strSQL = "SELECT ProductRetailPricingCost FROM ProductRetailPricing WHERE (fldProductCode = @fldProductCode) And (ProductRetailPricingLevel = @ProductRetailPricingLevel) AND (ProductRetailPricingActive = @ProductRetailPricingActive)ORDER BY fldProductCode, ProductRetailPricingLevel"


            Using scCmd As New SqlCommand(strSQL, sqlConn)
                Dim dataReader As SqlDataReader
                With scCmd
                    .Parameters.AddWithValue("@fldProductCode", strProductCode)
                    .Parameters.AddWithValue("@ProductRetailPricingLevel", intProductRetailPricingLevel)
                    .Parameters.AddWithValue("@ProductRetailPricingActive", True)
                    dataReader = .ExecuteReader
                End With
                Using dataReader
                    Do While dataReader.Read
                        If dataReader(0) IsNot DBNull.Value Then decPricingPrice = CDec(dataReader(0))
                    Loop
                    dataReader.Close()
                End Using
            End Using
        Catch ex As Exception

        End Try
        Return decPricingPrice
    End Function

#End Region

#Region "'Common Properties'"
    ''' <summary>
    ''' Opens the PCS and SMS connections for a single price lookup and closes them afterwards.
    ''' </summary>
    Public Function GetCompanyProductPriceLogic(strProductCode As String, lngCompanyID As Long, dtmCheckoutDate As Date, Optional intCompanyPricingLevel As Integer = -1) As Decimal

        Dim decUnitPrice As Decimal = 0

        Using sqlConnPCS As New SqlConnection(m_strConnectionStringPCS)
            sqlConnPCS.Open()
            Using sqlConnSMS As New SqlConnection(m_strConnectionStringSMS)
                sqlConnSMS.Open()

                decUnitPrice = GetCompanyProductPriceLogic(sqlConnPCS, sqlConnSMS, strProductCode, lngCompanyID, dtmCheckoutDate, intCompanyPricingLevel)

                sqlConnSMS.Close()
            End Using
            sqlConnPCS.Close()
        End Using

        Return decUnitPrice
    End Function

    ''' <summary>
    ''' Builds the unit price in a fixed order: the company's level price, then the Seasons zeroing,
    ''' the exception price and the SMS special, then the RETAIL and REBATE steps in configured
    ''' order. After that come the Seasons retail prices, the optional level-price comparison and
    ''' the default-price fallback. Returns 0 when the company or a unique active product row is
    ''' missing. Any error is rethrown as an ApplicationException.
    ''' </summary>
    Public Function GetCompanyProductPriceLogic(sqlConnPCS As SqlConnection, sqlConnSMS As SqlConnection, strProductCode As String, lngCompanyID As Long, dtmCheckoutDate As Date, Optional intCompanyPricingLevel As Integer = -1) As Decimal
        Dim decUnitPrice As Decimal = 0
        Dim intCompanyGroupId As Integer = 0
        Dim strCustomerCustomization = ""
        Dim blnRetailReadyEnable As Boolean = False
        Dim blnRetailReadyUseCostPrice As Boolean = False
        Dim blnRetailReadySpecialsOnly As Boolean = False
        Dim blnRetailReadySpecialsCheckOutDate As Boolean = False
        Dim blnSpecialsCheckoutDate As Boolean = False
        Dim blnIncludePriceLevelInSpecial As Boolean = False
        Dim blnOrderAllowZeroPrice As Boolean = False
        Dim strOrderPricePriority As String = ""
        Dim strSQL As String = ""
        Dim strProductPrice As String = ""
        Try
            ' These settings are read from the SMS configuration on every call. A missing key
            ' falls back to the default shown.
            strCustomerCustomization = SMSDBConfig.GetValue(sqlConnSMS, "DefaultCustomerCustomization", "")
            blnRetailReadyEnable = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "DefaultRetailReadyEnable", "FALSE"))
            blnRetailReadyUseCostPrice = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "DefaultRetailReadyUseCostPrice", "FALSE"))
            blnRetailReadySpecialsOnly = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "DefaultRetailReadySpecialsOnly", "FALSE"))
            blnRetailReadySpecialsCheckOutDate = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "DefaultRetailReadySpecialsCheckOutDate", "FALSE"))
            blnSpecialsCheckoutDate = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "DefaultSpecialsCheckoutDate", "FALSE"))
            blnIncludePriceLevelInSpecial = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "IncludePriceLevelInSpecial", "FALSE"))
            blnOrderAllowZeroPrice = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "OrderAllowZeroPrice", "FALSE"))
            ' A comma-separated list run in order. Only RETAIL and REBATE are acted on, and any
            ' other entry is ignored. Order matters because RETAIL overwrites UnitPrice and REBATE
            ' uses UnitPrice as its base. With the default "Rebate,Retail", a retail price that is
            ' found replaces the rebated one; "Retail,Rebate" applies the rebate to the retail
            ' price.
            strOrderPricePriority = SMSDBConfig.GetValue(sqlConnSMS, "OrderPricePriority", "Rebate,Retail")


            'Get Company Pricing Level'
            strSQL = "SELECT CompanyPricingLevel, GroupID FROM Company WHERE CompanyID = " & lngCompanyID.ToString
            ' An unknown company returns 0 at once, before the default-price fallback. A
            ' caller-supplied level other than -1 is kept, while GroupID is always read.
            Dim dtTable As DataTable = ReturnSQLDataTable(sqlConnSMS, strSQL)
            If dtTable.Rows.Count > 0 Then
                If intCompanyPricingLevel = -1 Then
                    intCompanyPricingLevel = ConversionUtils.ParseInteger(dtTable.Rows(0)("CompanyPricingLevel"), 0)
                End If
                intCompanyGroupId = ConversionUtils.ParseInteger(dtTable.Rows(0)("GroupID").ToString, 0)
            Else
                Return decUnitPrice
            End If

            'Proceed based on Pricing level of the company
            'Get based price based on Pricing level

            'Test for Price and Price Level'
            If intCompanyPricingLevel = 0 Then
                ' Level 0 prices from ProductPrice.
                strProductPrice = "Product.ProductPrice"
            Else
                ' Any other level picks the column by number, e.g. level 5 uses PriceLvl5. Either
                ' way the value comes back aliased as UnitPrice.
                strProductPrice = "Product.PriceLvl" & intCompanyPricingLevel.ToString
            End If
            ' The inner joins drop a product that has no matching Cypher, CompanyType,
            ' ProductPackaging or ProductType row. Such a product then counts as not found.
            strSQL = "SELECT Product.ProductID, Product.ProductPLUCode, Product.ProductEANBarcode, Product.ProductCustomerCode, " &
                     " Product.ProductDescription, " & strProductPrice & " as UnitPrice, Product.ProductPrice AS [DefaultPrice], Product.PriceLvl11, " &
                     " Product.ProductWeightBased, ProductType.ProductType, Product.ProductTypeOrder, " &
                     " ProductPackaging.ProductPackaging, Product.CyhperType, Product.ProductTax, " &
                     " CompanyType.CompanyTypeDesc, ProductCustomText1, ProductCustomText2, ProductCustomText5, Product.ProductCost, " &
                     " ISNULL(Product.ProductMarkProduction,0) AS [ProductMarkProduction], ISNULL(Product.ProductOnHold,0) AS [ProductOnHold] " &
                     " FROM Product " &
                     " INNER JOIN Cypher ON Product.CyhperType = Cypher.CyhperType " &
                     " INNER JOIN CompanyType ON Product.CompanyTypeID = CompanyType.CompanyTypeID " &
                     " INNER JOIN ProductPackaging ON Product.ProductPackagingID = ProductPackaging.ProductPackagingID " &
                     " INNER JOIN ProductType ON Product.ProductTypeID = ProductType.ProductTypeID " &
                     " WHERE (Product.ProductPLUCode = @ProductPLUCode) AND (ProductInactive = 0)"
            Dim dtProductDetailTable As DataTable = ReturnSQLDataTable(sqlConnSMS, strSQL, "@ProductPLUCode", strProductCode)
            ' Only exactly one active product row is priced. Zero rows or duplicate codes return 0
            ' without the default-price fallback.
            If dtProductDetailTable.Rows.Count = 1 Then

                ' The level price is captured here, before any step overwrites UnitPrice, so the
                ' IncludePriceLevelInSpecial check near the end still sees it after Seasons
                ' zeroing.
                Dim decUnitPrice_Level = ConversionUtils.ParseDecimal(dtProductDetailTable.Rows(0)("UnitPrice"), -1, 0)

                Dim lngProductID As Int64 = dtProductDetailTable.Rows(0)("ProductID")

                'set all unit price from product detail'
                'to zero when default customer customization equal to SEASONS'
                If strCustomerCustomization.ToLower = "Seasons".ToLower Then
                    ' With the Seasons customization, the level price is cleared so that later
                    ' steps, or the retail prices read near the end, decide the price.
                    dtProductDetailTable.Rows(0)("UnitPrice") = 0
                End If

                'Check product level
                'get compaany product pricing level exception'
                Dim decException = GetCompanyProductException(sqlConnSMS, lngCompanyID, lngProductID)
                Dim decSpecial As Decimal = 0
                Dim dtmEffectiveDate As Date
                If decException > 0 Then
                    dtProductDetailTable.Rows(0)("UnitPrice") = decException
                End If


                'Check Product specials (Company and Product) 
                'which apply to this company or all price levels

                'Get Product Specials Price'
                dtmEffectiveDate = Date.Now
                ' Specials are matched on today's date unless DefaultSpecialsCheckoutDate is set,
                ' in which case the checkout date is used.
                If blnSpecialsCheckoutDate Then dtmEffectiveDate = dtmCheckoutDate
                decSpecial = GetProductSpecial(sqlConnSMS, lngCompanyID, lngProductID, dtmEffectiveDate)
                ' When both an exception and a special exist, the lower one wins. Example: special
                ' 8 with exception 9 gives 8; special 10 with exception 9 gives 9.
                If decSpecial > 0 Then
                    If decException > 0 Then
                        If decSpecial < decException Then
                            dtProductDetailTable.Rows(0)("UnitPrice") = decSpecial
                        Else
                            dtProductDetailTable.Rows(0)("UnitPrice") = decException
                        End If
                    Else
                        dtProductDetailTable.Rows(0)("UnitPrice") = decSpecial
                    End If
                End If

                Dim arrGPMethod As String() = strOrderPricePriority.Split(","c)
                For Each strGPMethod As String In arrGPMethod
                    Select Case strGPMethod.Trim.ToUpper
                        Case "RETAIL"
                            'Get price Logic'
                            'Get Price DBC '

                            'Check SMS.config RetailReadyEnable '
                            If blnRetailReadyEnable = True And decSpecial <= 0 And decException <= 0 Then
                                'Get Price from pcs.ReturnSQLDataTable'
                                'This section will use the pricing detail from product pricing in pcs'
                                '1. Test for specials(product special and company special)'
                                '2. Test for Price
                                '- Use Price level 
                                Dim dtSpecialTable As DataTable
                                ' The RETAIL step only runs when retail-ready pricing is enabled
                                ' and neither an SMS special nor an exception above 0 was found.
                                Dim intRetailLevel As Integer
                                ' Unless the specials-only setting is on, the PCS base price is
                                ' chosen first from the company's retail level. The PCS retail
                                ' special below can still replace it.
                                If blnRetailReadySpecialsOnly = False Then
                                    '1. Test for specials(product special and company special)'
                                    strSQL = "SELECT fldProductRetailCompanyID, fldProductRetailLevel, ProductRetailMargin, ProductRetailGroup " &
                                             " FROM ProductRetail  WHERE (fldProductRetailCompanyID = " & lngCompanyID & ")"
                                    Dim dtCompanyTable As DataTable = ReturnSQLDataTable(sqlConnPCS, strSQL)
                                    'Get Product Price'
                                    If dtCompanyTable.Rows.Count > 0 Then
                                        ' Levels 1 to 10 read the matching fldPriceRetailPriceN
                                        ' column. Any other level selects a constant 0.0, so only
                                        ' the cost column can apply.
                                        intRetailLevel = ConversionUtils.ParseInteger(dtCompanyTable.Rows(0)("fldProductRetailLevel"), 0)
                                        'Get Price'
                                        If intRetailLevel >= 1 And intRetailLevel <= 10 Then
                                            strSQL = "SELECT fldProductCode, fldProductDescription, fldPriceRetailCost, fldPriceRetailPrice" & intRetailLevel & " AS fldPriceRetailPrice " &
                                                   " From PRODUCT " &
                                                   " WHERE (fldProductCode = @fldProductCode)"
                                        Else
                                            strSQL = "SELECT fldProductCode, fldProductDescription, fldPriceRetailCost, 0.0 AS [fldPriceRetailPrice] " &
                                                   " From PRODUCT  WHERE (fldProductCode = @fldProductCode)"
                                        End If
                                        Dim dtProductTable As DataTable = ReturnSQLDataTable(sqlConnPCS, strSQL, "@fldProductCode", strProductCode)
                                        If dtProductTable.Rows.Count > 0 Then
                                            Dim decRetailCost As Decimal = ConversionUtils.ParseDecimal(dtProductTable.Rows(0)("fldPriceRetailCost"), -1, 0)
                                            Dim decRetailPrice As Decimal = ConversionUtils.ParseDecimal(dtProductTable.Rows(0)("fldPriceRetailPrice"), -1, 0)
                                            'Check for use cost price or by price level'
                                            If blnRetailReadyUseCostPrice Then
                                                If decRetailCost > 0 Then
                                                    dtProductDetailTable.Rows(0)("UnitPrice") = decRetailCost
                                                End If
                                            Else
                                                'Use Product Price Price Level'
                                                If intRetailLevel >= 1 And intRetailLevel <= 10 Then
                                                    If decRetailPrice > 0 Then dtProductDetailTable.Rows(0)("UnitPrice") = decRetailPrice
                                                ElseIf intRetailLevel = 0 Then
                                                    If decRetailCost > 0 Then dtProductDetailTable.Rows(0)("UnitPrice") = decRetailCost
                                                End If
                                            End If

                                        End If
                                    End If

                                End If

                                ' The PCS special is chosen using the checkout date's day,
                                ' whatever the check-out-date setting. This step runs even in
                                ' specials-only mode and overrides any level price set above.
                                dtSpecialTable = GetPCSProductRetailSpecial(sqlConnPCS, lngCompanyID, strProductCode, dtmCheckoutDate)
                                If dtSpecialTable.Rows.Count > 0 Then
                                    ' The one row is the special chosen for the checkout date.
                                    Dim aDataRow As DataRow = dtSpecialTable.Rows(0)
                                    Dim blnDateDependent As Boolean = ConversionUtils.ParseBoolean(aDataRow("fldProductRetailSpecialDateDependent"))
                                    ' An undated special may have no dates.
                                    Dim dtStartDate As Date = If(blnDateDependent, CDate(aDataRow("fldProductRetailSpecialStartDate")), Nothing)
                                    Dim dtEndDate As Date = If(blnDateDependent, CDate(aDataRow("fldProductRetailSpecialEndDate")), Nothing)
                                    Dim decSpecialCost As Decimal = CDec(aDataRow("fldProductRetailSpecialCost"))


                                    ' For an undated special both dates are Date.MinValue. The
                                    ' widening below still runs, but only date-dependent specials
                                    ' use the result.
                                    dtStartDate = dtStartDate.Date
                                    ' The end date is widened to the last tick of its day so the
                                    ' whole last day counts.
                                    Dim dtEndOfDay As Date = dtEndDate.Date
                                    dtEndOfDay = dtEndOfDay.AddDays(1)
                                    dtEndDate = dtEndOfDay.AddTicks(-1)
                                    If blnDateDependent Then
                                        ' The chosen special is checked again here against today's
                                        ' time, or against the checkout date when
                                        ' RetailReadySpecialsCheckOutDate is set. With today's
                                        ' time, a special picked for the checkout day can still
                                        ' fail this check.
                                        dtmEffectiveDate = Date.Now
                                        If blnRetailReadySpecialsCheckOutDate Then dtmEffectiveDate = dtmCheckoutDate
                                        If dtmEffectiveDate >= dtStartDate And dtmEffectiveDate <= dtEndDate Then
                                            ' The special cost replaces UnitPrice whatever its
                                            ' value, including 0.
                                            dtProductDetailTable.Rows(0)("UnitPrice") = decSpecialCost
                                        End If
                                    Else
                                        dtProductDetailTable.Rows(0)("UnitPrice") = decSpecialCost

                                    End If

                                End If

                            End If
                        ' REBATE grosses the price up for a positive rebate and reduces it for a
                        ' negative one. Example: base 80 with rebate 20 gives 80 × 100/80 = 100;
                        ' base 100 with rebate -10 gives 100 × 90/100 = 90. A rebate of exactly
                        ' 100 divides by zero and ends in the ApplicationException.
                        Case "REBATE"
                            'Adjust price based on Rebate'
                            Dim decRebate As Decimal = GetCompanyRebate(sqlConnSMS, lngCompanyID)
                            ' The base is whatever UnitPrice holds after the earlier steps,
                            ' including any RETAIL result when RETAIL is listed first.
                            Dim decBasePrice As Decimal = ConversionUtils.ParseDecimal(dtProductDetailTable.Rows(0)("UnitPrice"), -1, 0)
                            ' For DBC, a zero base falls back to PriceLvl11. That value is written
                            ' back even when there is no rebate to apply.
                            If decBasePrice = 0 And strCustomerCustomization.Trim.ToUpper = "DBC" Then
                                decBasePrice = ConversionUtils.ParseDecimal(dtProductDetailTable.Rows(0)("PriceLvl11"), -1, 0)
                                dtProductDetailTable.Rows(0)("UnitPrice") = decBasePrice
                            End If
                            If decRebate > 0 Then
                                dtProductDetailTable.Rows(0)("UnitPrice") = (decBasePrice * (100 / (100 - decRebate)))
                            ElseIf decRebate < 0 Then
                                dtProductDetailTable.Rows(0)("UnitPrice") = (decBasePrice * (100 + decRebate) / 100)
                            End If
                            'Get price Logic'
                            'Get Price DBC '
                            If strCustomerCustomization.Trim.ToUpper = "DBC" Then
                                ' For DBC companies in group 20, the rebate result is replaced by
                                ' (base + ProductCustomText5) / ((100 − rebate)/100), worked out
                                ' in Single. Example: base 10, text "2" and rebate 20 give 12 /
                                ' 0.8 = 15. It applies only when ParseDecimal turns the text into
                                ' 0 or more.
                                If intCompanyGroupId = 20 Then
                                    Dim strCustomText5 As String = dtProductDetailTable.Rows(0)("ProductCustomText5") & ""
                                    Dim decCustomText5 As Decimal = ConversionUtils.ParseDecimal(strCustomText5, -1, -1)
                                    If decCustomText5 >= 0 Then
                                        dtProductDetailTable.Rows(0)("UnitPrice") = (CType(decBasePrice, Single) + CType(strCustomText5, Single)) / Convert.ToSingle((100 - decRebate) / 100)
                                    End If
                                End If

                            End If

                    End Select

                Next
                'Get Product price'
                decUnitPrice = ConversionUtils.ParseDecimal(dtProductDetailTable.Rows(0)("UnitPrice"), -1, 0)

                'Get price Logic'
                'Get Seasons Price'
                'Get retail level
                'Get retail level price if retail lewel > 0'
                'Get pricing
                If strCustomerCustomization.Trim.ToUpper = "Seasons".ToUpper Then
                    ' Seasons checks the PCS retail price for the company's retail level. It
                    ' replaces the running price when it is above 0 and lower, or when the running
                    ' price is 0.
                    Dim intProductRetailLevel = GetPCSProductRetailLevel(sqlConnPCS, lngCompanyID)
                    Dim decProductRetailLevelPrice As Decimal = GetPCSProductRetailPriceLevel(sqlConnPCS, strProductCode, intProductRetailLevel)
                    If decProductRetailLevelPrice > 0 And (decProductRetailLevelPrice < decUnitPrice Or decUnitPrice = 0) Then
                        decUnitPrice = decProductRetailLevelPrice
                    End If
                    ' With no PCS retail level, the company's SMS pricing level is used to look up
                    ' ProductRetailPricing instead.
                    If intProductRetailLevel <= 0 Then intProductRetailLevel = intCompanyPricingLevel
                    If intProductRetailLevel > 0 Then
                        Dim decProductRetailPricing As Decimal = GetPCSProductRetailPricing(sqlConnPCS, strProductCode, intProductRetailLevel)
                        ' The pricing cost is compared with the level price, not with the running
                        ' price. Example: running 0, level price 12 and pricing 10 give 10. A
                        ' level price of 0 means the pricing cost is never used.
                        If decProductRetailPricing > 0 And decProductRetailPricing < decProductRetailLevelPrice Then
                            decUnitPrice = decProductRetailPricing
                        End If
                    End If

                End If

                '3. Test for price level Price
                If blnIncludePriceLevelInSpecial = True Then
                    ' When enabled, the level price captured at the start wins if it is lower than
                    ' the result or the result is 0. This undoes a higher special or exception.
                    If decUnitPrice_Level > 0 Then
                        If decUnitPrice_Level < decUnitPrice Or decUnitPrice = 0 Then decUnitPrice = decUnitPrice_Level
                    End If
                End If

                ' A result of exactly 0 falls back to ProductPrice unless OrderAllowZeroPrice is
                ' set. A negative result is returned as it is.
                If decUnitPrice = 0 And blnOrderAllowZeroPrice = False Then
                    decUnitPrice = ConversionUtils.ParseDecimal(dtProductDetailTable.Rows(0)("DefaultPrice"), -1, 0)

                End If

            End If




        Catch ex As Exception
            ' Any failure in the steps above reaches the caller as an ApplicationException that
            ' wraps the original error.
            Throw New ApplicationException("SMSFunctions.GetProductCompanyPrice: Error getting Product Company Price: " & ex.Message, ex)
        End Try
        Return decUnitPrice
    End Function
    ''' <summary>
    ''' Opens only the SMS connection, which is needed for the unit-price decimal places setting.
    ''' </summary>
    Public Function CalculateOrderLineAmountExGT(strProductCode As String, decItemUnitPrice As Decimal, decOrderItemWeight As Decimal, decOrderItemQuantity As Decimal, intOrderItemPieces As Object, strOrderType As String, blnIsWeightBased As Boolean?, blnIsTaxble As Boolean?, intDefaultAccountingAccuracyDigits As Integer, ByRef decLineTaxAmount As Decimal?, Optional intLineTotalDecimalPlaces As Integer = 2, Optional intUnitPriceDecimalPlaces As Integer = 0, Optional decDefaultSaleTax As Decimal = 0.1D) As Decimal
        Dim decResult As Decimal = 0
        Using sqlConnSMS As New SqlConnection(m_strConnectionStringSMS)
            sqlConnSMS.Open()

            decResult = CalculateOrderLineAmountExGT(sqlConnSMS, strProductCode, decItemUnitPrice, decOrderItemWeight, decOrderItemQuantity, intOrderItemPieces, strOrderType, blnIsWeightBased, blnIsTaxble, intDefaultAccountingAccuracyDigits, decLineTaxAmount, intLineTotalDecimalPlaces, intUnitPriceDecimalPlaces, decDefaultSaleTax)

            sqlConnSMS.Close()
        End Using

        Return decResult
    End Function
    ''' <summary>
    ''' Returns the line amount before tax and optionally fills the line tax. Unit price and weight
    ''' are rounded first, then multiplied by quantity or weight and by pieces, then rounded to the
    ''' line places. Example: price 2.345 at 2 places gives 2.35, weight 1.2345 at 3 digits gives
    ''' 1.235, and 2 pieces give 5.8045, which rounds to 5.80.
    ''' </summary>
    Public Function CalculateOrderLineAmountExGT(sqlConnSMS As SqlConnection, strProductCode As String, decItemUnitPrice As Decimal, decOrderItemWeight As Decimal, decOrderItemQuantity As Decimal, intOrderItemPieces As Object, strOrderType As String, blnIsWeightBased As Boolean?, blnIsTaxble As Boolean?, intDefaultAccountingAccuracyDigits As Integer, ByRef decLineTaxAmount As Decimal?, Optional intLineTotalDecimalPlaces As Integer = 2, Optional intUnitPriceDecimalPlaces As Integer = 0, Optional decDefaultSaleTax As Decimal = 0.1D) As Decimal
        ' Pieces that cannot be parsed, such as a null cell, count as 1.
        intOrderItemPieces = ConversionUtils.ParseInteger(intOrderItemPieces, 1)
        ' 0 here means read DefaultUnitPriceDecimalPlaces from configuration, with 2 as the
        ' default. A caller therefore cannot ask for 0 unit-price places.
        If intUnitPriceDecimalPlaces = 0 Then
            intUnitPriceDecimalPlaces = ConversionUtils.ParseInteger(SMSDBConfig.GetValue(sqlConnSMS, "DefaultUnitPriceDecimalPlaces", "2"), 2)
        End If
        decItemUnitPrice = RoundCommon(decItemUnitPrice, intUnitPriceDecimalPlaces)
        decOrderItemWeight = RoundCommon(decOrderItemWeight, intDefaultAccountingAccuracyDigits)

        Dim decResult As Decimal = 0
        ' A null weight-based flag is treated as quantity-based.
        If blnIsWeightBased.GetValueOrDefault = True Then
            decResult = RoundCommon(decItemUnitPrice * decOrderItemWeight * intOrderItemPieces, intLineTotalDecimalPlaces)
        Else
            decResult = RoundCommon(decItemUnitPrice * decOrderItemQuantity * intOrderItemPieces, intLineTotalDecimalPlaces)
        End If
        ' Tax is only computed when the caller passes a non-null value. It is then reset to 0 and
        ' set to amount × rate only for taxable lines; a null taxable flag counts as not taxable.
        ' Example: 5.80 × 0.1 gives 0.58.
        If decLineTaxAmount IsNot Nothing Then
            decLineTaxAmount = 0

            If blnIsTaxble = True Then
                decLineTaxAmount = RoundCommon(decResult * decDefaultSaleTax, intLineTotalDecimalPlaces)
            End If
        End If
        Return decResult
    End Function
    ''' <summary>
    ''' Opens both connections for one invoice and closes them afterwards.
    ''' </summary>
    Public Function GenerateInvoiceDataTable(lngOrderID As Long) As DataTable
        Dim dtResult As DataTable
        Using sqlConnPCS As New SqlConnection(m_strConnectionStringPCS)
            sqlConnPCS.Open()
            Using sqlConnSMS As New SqlConnection(m_strConnectionStringSMS)
                sqlConnSMS.Open()

                dtResult = GenerateInvoiceDataTable(sqlConnSMS, sqlConnPCS, lngOrderID)

                sqlConnSMS.Close()
            End Using
            sqlConnPCS.Close()
        End Using
        Return dtResult
    End Function
    ''' <summary>
    ''' Loads the order report rows and recomputes each line's amount and tax. Values from the first
    ''' row apply to the whole order, and delivery details overwrite the company name and address on
    ''' every row. For orders not yet exported, it then recomputes the company discount and assigns
    ''' an invoice or credit account number from the total's sign.
    ''' </summary>
    Public Function GenerateInvoiceDataTable(sqlConnSMS As SqlConnection, sqlConnPCS As SqlConnection, lngOrderID As Long) As DataTable
        Dim dtDataTable As DataTable
        Dim decDiscount_New As Decimal = 0
        Try
            Dim blnOrderExported = False
            Dim strAccountID = ""
            Dim decTotalAmount_New As Decimal = 0
            Dim decCompanyDiscountPercentage As Decimal = 0
            Dim decOrderDiscountPercentage As Decimal = 0
            Dim decOrderManaulDiscountPercentage As Decimal = 0
            Dim strInvoiceNumberPrefix = SMSDBConfig.GetValue(sqlConnSMS, "InvoiceNoPrefix", "S")
            Dim strCreditNumberPrefix = SMSDBConfig.GetValue(sqlConnSMS, "CreditNoPrefix", "CR")
            Dim strCustomerCustomization = SMSDBConfig.GetValue(sqlConnSMS, "DefaultCustomerCustomization", "")
            Dim blnEnableCreditNoteOnInvoice = ConversionUtils.ParseBoolean(SMSDBConfig.GetValue(sqlConnSMS, "EnableCreditNoteOnInvoice", "FALSE"))
            Dim intDefaultAccountingAccuracyDigits = ConversionUtils.ParseInteger(SMSDBConfig.GetValue(sqlConnSMS, "DefaultAccountingAccuracyDigits", "3"), 3)
            ' Line amounts and the discount are rounded to 2 places.
            Dim intAmountDecimalPlaces = 2

            Dim dtDeliveryTable As DataTable = SMSDBOrdersDelivery.GetDataTable(sqlConnSMS, lngOrderID)

            dtDataTable = SMSDBOrders.GetOrderReportDataTable(sqlConnSMS, sqlConnPCS, lngOrderID)

            For iCtr1 As Integer = 0 To dtDataTable.Rows.Count - 1
                Dim aDataRow As DataRow = dtDataTable.Rows(iCtr1)
                Dim decLineTaxAmount_New As Decimal = 0
                Dim decItemTotalPrice_New As Decimal = 0

                ' Order-level values come only from the first row. The passed order ID is replaced
                ' by the one stored on that row.
                If iCtr1 = 0 Then
                    blnOrderExported = ConversionUtils.ParseBoolean(aDataRow("OrderExported"))
                    lngOrderID = CLng(aDataRow("OrderID"))
                    strAccountID = aDataRow("OrderAccountID").ToString & ""
                    decCompanyDiscountPercentage = ConversionUtils.ParseDecimal(aDataRow("CompanyDiscount"), -1, 0)
                    decOrderManaulDiscountPercentage = ConversionUtils.ParseDecimal(aDataRow("OrderManualDiscount"), -1, 0)
                    decOrderDiscountPercentage = ConversionUtils.ParseDecimal(aDataRow("OrderDiscount"), -1, 0)
                    decDiscount_New = decOrderDiscountPercentage + decOrderManaulDiscountPercentage

                End If

                aDataRow("OrderAccountID") = strAccountID

                Dim strItemPLUCode As String = CStr(aDataRow("ProductPLUCode"))
                Dim decItemUnitPrice As Decimal = CDec(aDataRow("ItemUnitPrice"))
                Dim decOrderItemWeight As Decimal = CDec(aDataRow("OrderItemWeight"))
                Dim decOrderItemQuantity As Decimal = CDec(aDataRow("OrderItemQuantity"))
                Dim intOrderItemPieces As Object = aDataRow("OrderItemPieces")
                Dim strOrderType As String = CStr(aDataRow("OrderItemType"))
                Dim blnIsWeightBased As Boolean? = CType(aDataRow("OrderItemWeightBased"), Boolean?)
                Dim blnIsTaxble As Boolean? = CType(aDataRow("ProductTax"), Boolean?)

                ' The tax variable starts at 0, so it arrives non-null and tax is always computed.
                ' The rate is fixed at 0.1, and passing 0 for the unit-price places means the
                ' configured setting applies.
                decItemTotalPrice_New = CalculateOrderLineAmountExGT(strItemPLUCode, decItemUnitPrice, decOrderItemWeight, decOrderItemQuantity, intOrderItemPieces, strOrderType, blnIsWeightBased, blnIsTaxble, intDefaultAccountingAccuracyDigits, decLineTaxAmount_New, intAmountDecimalPlaces, 0, 0.1D)

                ' The running total includes tax. Example: lines of 10.00 and 5.80, both taxable,
                ' give 11.00 + 6.38 = 17.38.
                decTotalAmount_New += decItemTotalPrice_New + decLineTaxAmount_New

                aDataRow("ItemTotalPrice") = decItemTotalPrice_New

                ' The displayed unit price becomes price × pieces, e.g. 2.50 with 3 pieces shows
                ' 7.50. This comes after the line total was worked out from the single unit price.
                aDataRow("ItemUnitPrice") = aDataRow("ItemUnitPrice") * ConversionUtils.ParseInteger(aDataRow("OrderItemPieces"), 1)

                ' CompanyRebate is reused to carry the order discount plus the manual discount for
                ' each row.
                aDataRow("CompanyRebate") = decDiscount_New

                ' Only the first delivery row is used. A blank delivery company name is replaced
                ' by the first and last names joined by a space.
                If dtDeliveryTable.Rows.Count > 0 Then
                    Dim aDeliveryRow = dtDeliveryTable.Rows(0)
                    If String.IsNullOrEmpty(aDeliveryRow("OrderDeliveryCompanyName").ToString) Then
                        aDataRow("CompanyName") = (aDeliveryRow("OrderDeliveryFirstName") & " " & aDeliveryRow("OrderDeliveryLastName"))
                    Else
                        aDataRow("CompanyName") = aDeliveryRow("OrderDeliveryCompanyName")
                    End If
                    aDataRow("CompanyPostalAddress") = ((aDeliveryRow("OrderDeliveryAddress1") & " " & aDeliveryRow("OrderDeliveryAddress2")).ToString.Trim & " " & aDeliveryRow("OrderDeliveryCity"))
                    aDataRow("CompanyPostalAddress") = aDataRow("CompanyPostalAddress") & " " & aDeliveryRow("OrderDeliveryState")
                    aDataRow("CompanyPostalAddress") = aDataRow("CompanyPostalAddress") & " " & aDeliveryRow("OrderDeliveryPostcode")
                    aDataRow("CompanyPostalAddress") = aDataRow("CompanyPostalAddress") & " " & aDeliveryRow("OrderDeliveryCountry")

                    aDataRow("CompanyAddress") = ((aDeliveryRow("OrderDeliveryAddress1") & " " & aDeliveryRow("OrderDeliveryAddress2")).ToString.Trim)
                    aDataRow("SuburbName") = aDeliveryRow("OrderDeliveryCity")
                    aDataRow("StateName") = aDeliveryRow("OrderDeliveryState")
                    aDataRow("SuburbPostcode") = aDeliveryRow("OrderDeliveryPostcode")

                End If

            Next


            ' Exported orders keep their stored discount and account number, and only the line
            ' amounts above are refreshed.
            If Not blnOrderExported Then
                Dim blnUpdateTable As Boolean = False

                If decCompanyDiscountPercentage <> 0 Then
                    ' The company percentage is applied to the tax-inclusive total and stored as
                    ' an amount in OrderDiscount. Example: total 110.00 at 5% gives 5.50. When it
                    ' differs from the stored value, every row is rewritten.
                    Dim decOrderDiscount_New = RoundCommon(decTotalAmount_New * (decCompanyDiscountPercentage / 100), intAmountDecimalPlaces)
                    If decOrderDiscountPercentage <> decOrderDiscount_New Then
                        'Update order line detail'
                        blnUpdateTable = True
                        decOrderDiscountPercentage = decOrderDiscount_New
                        decDiscount_New = decOrderDiscountPercentage + decOrderManaulDiscountPercentage
                    End If
                End If

                'generate invoice no'
                If strAccountID.Trim.Length = 0 Then
                    blnUpdateTable = True
                    ' A total of 0 or more takes the invoice prefix and a negative total takes the
                    ' credit prefix. Example: order 123 with the default prefixes gives S123 or
                    ' CR123.
                    If decTotalAmount_New >= 0 Then
                        strAccountID = strInvoiceNumberPrefix & lngOrderID.ToString
                    Else
                        strAccountID = strCreditNumberPrefix & lngOrderID.ToString
                    End If
                End If
                ' The new values are only written into the rows of the returned table. Nothing in
                ' this method saves them to the database.
                If blnUpdateTable Then
                    For Each aRow As DataRow In dtDataTable.Rows

                        aRow("OrderAccountID") = strAccountID
                        aRow("OrderDiscount") = decOrderDiscountPercentage
                        aRow("CompanyRebate") = decDiscount_New
                    Next
                End If

            End If

        Catch ex As Exception
            ' Errors from the configuration, order or delivery reads and from the line
            ' calculations all reach the caller wrapped with this method's name.
            Throw New ApplicationException("SMSPricings.GenerateInvoiceDataTable: Error getting Invoice Data: " & ex.Message, ex)
        End Try


        Return dtDataTable
    End Function

#End Region

End Class

#End Region
