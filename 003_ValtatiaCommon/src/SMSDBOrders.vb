' Builds order report data and works out invoice due dates. GetOrderReportDataTable loads one row
' per order line from the main database. It then computes a single due date from the order's
' credit days, or the company's when those are empty, through GetDueDateFromCompanyCreditsDays,
' and stamps that date on every row. It also fills in the default currency from Config, the port
' and destination from the order's information record, and the product category and locations,
' looked up by PLU code on a second connection. GetOrderTotalDiscount separately sums an order's
' two discount columns.
Imports System.Text.RegularExpressions

Public Class SMSDBOrders

    ''' <summary>
    ''' Returns the Due Date based on the Company Credits Days ( Ex: 7, 14, 30, EOM, EOM10, 10EOM etc )
    ''' </summary>
    ''' <param name="dtmInvoiceDate"></param>
    ''' <param name="strCompanyCreditDays"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDueDateFromCompanyCreditsDays(ByVal dtmInvoiceDate As Date, ByVal strCompanyCreditDays As String) As Date
        ' Due dates use one of three bases. Plain day counts and other text containing digits
        ' count from dtmInvoiceDate. EOM forms count from the last day of the current month. When
        ' no days can be read, the due date is today at 23:59:59. The EOM base comes from the
        ' clock, not from dtmInvoiceDate.
        Dim dtmInvoiceDueDate As Date

        Dim dtmCurrentDateTime As DateTime = Date.Now ' dtmCurrentDateTime setup
        ' Drops the time of day and sets it to 23:59:59, so a due date of "today" covers the whole
        ' day.
        dtmCurrentDateTime = New DateTime(dtmCurrentDateTime.Year, dtmCurrentDateTime.Month, dtmCurrentDateTime.Day, 23, 59, 59)

        Dim intMonthDays As Integer = DateTime.DaysInMonth(dtmCurrentDateTime.Year, dtmCurrentDateTime.Month)
        ' Last day of the current calendar month at 23:59:59; in a 30-day month this is day 30.
        Dim dtmFinalDay As DateTime = New DateTime(dtmCurrentDateTime.Year, dtmCurrentDateTime.Month, intMonthDays, 23, 59, 59)

        dtmInvoiceDueDate = dtmCurrentDateTime
        ' Normalises the code by dropping dots, trimming whitespace and upper-casing, so "e.o.m."
        ' and " Eom " both become "EOM". A Nothing argument fails here.
        strCompanyCreditDays = strCompanyCreditDays.Replace(".", "").Trim().ToUpper()

        If strCompanyCreditDays.Length = 0 Then
            dtmInvoiceDueDate = dtmCurrentDateTime  ' Set up the due date as "Days From Now" a.k.a Credit Days = 0
        Else
            ' A value that the ConversionUtils parser reads as zero or more is treated as a day
            ' count and added to the invoice date. Because dots were already removed, "7.5"
            ' arrives here as "75".
            If ConversionUtils.ParseDecimal(strCompanyCreditDays, -1, -1D) >= 0 Then ' if the credits days represent a number of days ( ex: 7, 10, 15, 45 )
                dtmInvoiceDueDate = dtmInvoiceDate.AddDays(CInt(strCompanyCreditDays))
            ElseIf strCompanyCreditDays = "COD" Then  ' if the credit days = "COD", set up the due date as invoicedate
                dtmInvoiceDueDate = dtmInvoiceDate
            ElseIf strCompanyCreditDays.Contains("EOM") Then ' if the credit days contains "EOM" word
                If strCompanyCreditDays = "EOM" Then ' if the credit is "EOM"
                    ' InvoiceDueDate = the last day of this month
                    dtmInvoiceDueDate = dtmFinalDay
                Else
                    ' Remove "EOM" word from text and get the number of days
                    strCompanyCreditDays = strCompanyCreditDays.Remove(strCompanyCreditDays.IndexOf("EOM"), 3)

                    ' Removing any non-digits characters from the text
                    Dim result As String = Regex.Replace(strCompanyCreditDays, "[^\d]", "")
                    If result.Trim().Length > 0 AndAlso ConversionUtils.IsNumeric(result) Then ' if a number of days is found, add it to the last day of this month
                        ' Days are counted from the month's final day. For example, "10EOM" in a
                        ' 30-day month lands on day 10 of the next month at 23:59:59.
                        dtmInvoiceDueDate = dtmFinalDay.AddDays(CInt(result))
                    Else
                        ' An EOM code with no digits, such as "EOMX", falls back to today at
                        ' 23:59:59.
                        dtmInvoiceDueDate = dtmCurrentDateTime ' if a number of days is not found, set the InvoiceDueDate = "Days From Now"
                    End If
                End If
            Else
                ' Removing any non-digits characters from the text
                Dim result As String = Regex.Replace(strCompanyCreditDays, "[^\d]", "")
                If result.Trim().Length > 0 AndAlso ConversionUtils.IsNumeric(result) Then  ' if a number of days is found, add it to the invoice date
                    dtmInvoiceDueDate = dtmInvoiceDate.AddDays(CInt(result))
                Else
                    dtmInvoiceDueDate = dtmCurrentDateTime  ' if a number of days is not found, set the InvoiceDueDate = "Days From Now"
                End If
            End If
        End If

        Return dtmInvoiceDueDate
    End Function

    ''' <summary>
    ''' Get Order Report Datatable
    ''' </summary>
    ''' <param name="sqlConnSMS"></param>
    ''' <param name="sqlConnPCS"></param>
    ''' <param name="lngOrderID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetOrderReportDataTable(ByVal sqlConnSMS As SqlClient.SqlConnection, ByVal sqlConnPCS As SqlClient.SqlConnection, ByVal lngOrderID As Long) As DataTable

        Dim dtaOrderDetails As DataTable ' Result
        Try
            Dim sqlSMS As String
            ' Returns one row per order line, with order, company and product fields repeated on
            ' each line. Through ISNULL, the order's own incoterms and payment terms take
            ' precedence over the company's. A NULL OrderProcessed reads as false.
            sqlSMS = "SELECT OrdersDetails.OrderID, Orders.OrderAccountID, CreditReason.CreditReasonDescription, Orders.CreditInvoiceNum, Orders.CreditNote, Orders.EmployeeID, [Employee].EmployeeFirstName, [Employee].EmployeeLastName, Orders.CompanyID "
            sqlSMS &= ", Company.CompanyCode, Company.CompanyName, Company.CompanyAddress, Company.CompanyStatus, Company.CompanyTruckRunNo, Company.CompanyDeliveryPriority, Company.CompanyCreditDays, Company.CompanyRebate, Company.CompanyDiscount "
            sqlSMS &= ", Company.CompanyCustomText1, Company.CompanyCustomText2, Company.CompanyCustomText3, Company.CompanyCustomText4, Company.CompanyCustomText5, Suburb.SuburbName, Suburb.SuburbPostcode, [State].StateName "
            sqlSMS &= ", Company.CompanyPostalAddress, Company.CompanyTel, Company.CompanyFax, Company.CompanyEmailAddress,  Orders.OrderNo, Company.GroupID, [Group].GroupName, Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderCheckoutDate AS [InvoiceDueDate], Orders.OrderInstructions "
            sqlSMS &= ", Orders.OrderNote, Orders.OrderDiscount, Orders.OrderManualDiscount, Orders.OrderHalfPackaged, Orders.OrderPackaged, Orders.OrderDelivery, Orders.OrderReady, "
            sqlSMS &= " Orders.OrderExported, Orders.OrderInactive, CASE WHEN Orders.OrderProcessed IS NULL Then CONVERT(bit, 0) ELSE Orders.OrderProcessed END AS [OrderProcessed]  "
            sqlSMS &= ", OrdersDetails.ProductID, [Product].ProductPLUCode, [Product].ProductEANBarcode "
            sqlSMS &= ", [Product].ProductDescription, [Product].ProductWeight, [Product].CyhperType, CompanyType.CompanyTypeDesc, [ProductType].ProductType, [ProductPackaging].ProductPackaging, [Product].ProductTax, " & _
                    " [Product].ProductCustomText1 " & _
                    ", [Product].ProductCustomText2, [Product].ProductCustomText3, [Product].ProductCustomText4, [Product].ProductCustomText5, [Product].ProductCustomerCode, [Product].ProductBrandName, [Product].ProductAveWeight, OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemType, OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, OrdersDetails.OrderItemWeight, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemPieces "
            sqlSMS &= ", OrdersDetails.ProductPick,  OrdersDetails.PriceChangeReason, OrdersDetails.OrderItemNote, OrdersDetails.InPickingList, Orders.OrderCartonCount, Orders.OrderHookCount, OrdersDetails.OrderDetailsID, Company.SuburbID, Company.StateID, Orders.CreditReasonID "
            sqlSMS &= ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrderDetailPackageSize  "
            sqlSMS &= ", [Product].ProductTypeID, [Product].ProductPackagingID,  Company.CompanyTypeID, Orders.OrderConNoteNo, Orders.OrderPurchaseOrderNo, Orders.OrderCurrencyCode, Orders.OrderExchangeRate, Orders.OrderExchangeRateDate, Orders.OrderExchangeRateDealNumber "
            sqlSMS &= ", [OrdersLocation].OrdersLocationID, [OrdersLocation].OrdersLocationDescription, [OrdersLocation].OrdersLocationPrinterName, [FreightCompany].FreightCompanyDescription  "
            sqlSMS &= ", [Orders].[OrderCreditDays], ISNULL([Incoterms].IncotermCode, [CompanyIncoterms].IncotermCode) AS [IncotermCode], ISNULL([Incoterms].IncotermDescription, [CompanyIncoterms].IncotermDescription) AS [IncotermDescription] "
            sqlSMS &= ", ISNULL([PaymentTerms].PaymentTermCode, [CompanyPaymentTerms].PaymentTermCode) AS [PaymentTermCode], ISNULL([PaymentTerms].PaymentTermDescription,[CompanyPaymentTerms].PaymentTermDescription) AS PaymentTermDescription  "
            ' These placeholder columns, like the InvoiceDueDate alias above, give the DataTable
            ' slots that are filled per row after the query. ItemTotalPrice comes back as 0.00 and
            ' is not set in this method.
            sqlSMS &= ", '' AS [ProductCategory], '' AS [ProductProductionLocation], '' AS [ProductStorageLocation], '' AS [PortDischarge], '' AS [FinalDestination], 0.00 AS [ItemTotalPrice] " ' Add new fields
            sqlSMS &= " FROM Orders INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID  LEFT OUTER JOIN CreditReason ON CreditReason.CreditReasonID = Orders.CreditReasonID "
            sqlSMS &= " LEFT OUTER JOIN Company ON Company.CompanyID = Orders.CompanyID LEFT OUTER JOIN Suburb ON Suburb.SuburbID = Company.SuburbID"
            sqlSMS &= " LEFT OUTER JOIN [State] ON [State].StateID = Company.StateID LEFT OUTER JOIN CompanyType ON CompanyType.CompanyTypeID = Company.CompanyTypeID"
            sqlSMS &= " LEFT OUTER JOIN [Group] ON [Group].GroupID = Company.GroupID LEFT OUTER JOIN"
            sqlSMS &= " Employee ON [Employee].EmployeeID = Orders.EmployeeID"
            sqlSMS &= " LEFT OUTER JOIN [OrdersLocation] ON [Orders].OrdersLocationID = [OrdersLocation].OrdersLocationID"
            sqlSMS &= " LEFT OUTER JOIN [FreightCompany] ON [Orders].FreightCompanyID = [FreightCompany].FreightCompanyID"
            sqlSMS &= " LEFT OUTER JOIN [Incoterms] ON [Orders].IncotermID = [Incoterms].IncotermID"
            sqlSMS &= " LEFT OUTER JOIN [Incoterms] AS [CompanyIncoterms] ON [Company].IncotermID = [CompanyIncoterms].IncotermID "
            sqlSMS &= " LEFT OUTER JOIN [PaymentTerms] ON [Orders].PaymentTermID = [PaymentTerms].PaymentTermID"
            sqlSMS &= " LEFT OUTER JOIN [PaymentTerms] AS [CompanyPaymentTerms] ON [Company].PaymentTermID = [CompanyPaymentTerms].PaymentTermID"
            ' These three joins are inner joins, so a line whose product, product type or
            ' packaging row is absent is left out of the report.
            sqlSMS &= " INNER JOIN Product ON [Product].ProductID = OrdersDetails.ProductID"
            sqlSMS &= " INNER JOIN ProductType ON [ProductType].ProductTypeID = [Product].ProductTypeID "
            sqlSMS &= " INNER JOIN ProductPackaging ON [ProductPackaging].ProductPackagingID = [Product].ProductPackagingID"
            sqlSMS &= " WHERE (OrdersDetails.OrderID = @OrderID) "
            sqlSMS &= " ORDER BY OrdersDetails.OrderDetailsID"

            Using sqlCmd As New SqlClient.SqlCommand(sqlSMS, sqlConnSMS)
                ' Add sql parameters
                sqlCmd.Parameters.AddWithValue("@OrderID", lngOrderID)


                Dim da As New SqlClient.SqlDataAdapter(sqlCmd)
                dtaOrderDetails = New DataTable("OrdersDetails")
                da.Fill(dtaOrderDetails)

                ' When the order has no lines, nothing else is looked up and an empty table is
                ' returned.
                If dtaOrderDetails.Rows.Count > 0 Then
                    ' Setting up the currency code and invoice due date
                    Dim strDefaultCurrencyCode = SMSDBConfig.GetValue(sqlConnSMS, "DefaultCurrencyCode", "AUD")

                    ' Credit days and the checkout date are order-level values repeated on every
                    ' line, so the first row stands for the whole order.
                    Dim invoiceDueDateDays As String = dtaOrderDetails.Rows(0)("OrderCreditDays") & "" ' The InvoiceDueDate will be set based on the Order Credit Days
                    ' If the OrderCreditDays field is empty then use the CompanyCreditDays field
                    Dim companyCreditDays As String = dtaOrderDetails.Rows(0)("CompanyCreditDays") & ""
                    ' CDate cannot convert DBNull, so an order without a checkout date makes this
                    ' method throw.
                    Dim orderCheckoutDate As Date = CDate(dtaOrderDetails.Rows(0)("OrderCheckoutDate"))

                    ' If the OrderCreditDays does not contain a value use the CompanyCreditDays as the Days
                    If invoiceDueDateDays.Trim().Length() = 0 Then
                        invoiceDueDateDays = companyCreditDays
                    End If

                    ' Creating the Due Date = OrderCheckoutDate ( Invoice Date ) + Credit Days
                    Dim dtmPaymentDueDate As Date = GetDueDateFromCompanyCreditsDays(orderCheckoutDate, invoiceDueDateDays)

                    ' Keeps the due date no earlier than the checkout date. For example, an empty
                    ' credit-days code gives today at 23:59:59, and a checkout dated later than
                    ' today replaces it.
                    If orderCheckoutDate > dtmPaymentDueDate Then
                        dtmPaymentDueDate = orderCheckoutDate
                    End If

                    ' Retrieving the Order Information
                    Dim dtaOrderInformation As DataTable = SMSDBOrdersInformation.GetDataTable(sqlConnSMS, lngOrderID)
                    Dim strPortDischarge As String = ""
                    Dim strFinalDestination As String = ""
                    If dtaOrderInformation.Rows.Count > 0 Then
                        Dim drwOrdersInformation As DataRow = dtaOrderInformation.Rows(0)
                        strPortDischarge = drwOrdersInformation("PortDischarge") & ""
                        strFinalDestination = drwOrdersInformation("FinalDestination") & ""
                    End If

                    ' Looping to the Order Details
                    For Each drwOrderDetails As DataRow In dtaOrderDetails.Rows
                        ' Every line needs a non-NULL PLU code. Unlike the other reads, this one
                        ' does not append "", and DBNull cannot convert to String.
                        Dim strPLUCode As String = drwOrderDetails("ProductPLUCode")
                        ' Checking the currency code
                        If (drwOrderDetails("OrderCurrencyCode") & "").Trim().Length = 0 Then
                            drwOrderDetails("OrderCurrencyCode") = strDefaultCurrencyCode
                        End If

                        ' Filling the Due date
                        drwOrderDetails("InvoiceDueDate") = dtmPaymentDueDate


                        ' Retrieving the Product Information
                        Dim dtaProduct As DataTable = PCSDBProduct.GetProductDataTableByCode(sqlConnPCS, strPLUCode)
                        ' Check that the product has data
                        If dtaProduct.Rows.Count > 0 Then
                            Dim drwProductInformation As DataRow = dtaProduct.Rows(0)
                            Dim strProductCategory As String = drwProductInformation("fldProductCategoryDescription") & ""
                            Dim strProductLocation As String = drwProductInformation("fldProductLocationDescription") & ""
                            Dim strPalletLocation As String = drwProductInformation("fldPalletLocationDescription") & ""

                            drwOrderDetails("ProductCategory") = strProductCategory
                            drwOrderDetails("ProductProductionLocation") = strProductLocation
                            drwOrderDetails("ProductStorageLocation") = strPalletLocation
                        End If

                        ' Filing the Order Information data
                        drwOrderDetails("PortDischarge") = strPortDischarge
                        drwOrderDetails("FinalDestination") = strFinalDestination

                    Next
                End If
            End Using

        Catch ex As Exception
            ' Rethrows the same exception with its original stack.
            Throw
        End Try

        Return dtaOrderDetails
    End Function


    ''' <summary>
    ''' Returns the order's manual discount plus its automatic discount, counting each NULL as 0. An
    ''' unknown order ID gives 0, and if several rows matched, the last one read wins.
    ''' </summary>
    Friend Shared Function GetOrderTotalDiscount(ByVal SqlConnection As SqlClient.SqlConnection, ByVal lngOrderID As Long) As Decimal
        Dim strQuery As String
        Dim decResult As Decimal = 0.00

        strQuery = "SELECT (ISNULL(OrderManualDiscount,0) + ISNULL(OrderDiscount,0)) AS [TotalDiscount] " & _
                    "FROM Orders " & _
                     " WHERE (OrderID = @OrderID)"

        Dim sqlcmd As New SqlClient.SqlCommand(strQuery, SqlConnection)
        sqlcmd.Parameters.AddWithValue("@OrderID", lngOrderID)

        Dim Reader As SqlClient.SqlDataReader
        Reader = sqlcmd.ExecuteReader
        While Reader.Read


            If Not Reader.Item(0) Is DBNull.Value Then
                decResult = Reader.Item(0)
            End If

        End While
        Reader.Close()
        Return decResult

    End Function

End Class
