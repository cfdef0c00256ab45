' Builds customer invoice documents with Crystal Reports and holds the rules for invoice due
' dates, line amounts and back-order notes. A caller constructs Invoice with the report folder and
' two connection strings, then must call Initialise with an open SqlConnection. Initialise reads
' settings from the Config table, writes defaults back for missing ones, and fixes the report
' template path. GetInvoiceCrystalReport then fetches the invoice rows through SMSPricings, fills
' the template, sets header text, tax rate, number prefix and promo comments, and returns the
' exported file bytes; ExportContentType gives the matching MIME type. The private helpers compute
' due dates from credit-day terms, line totals with optional tax, and summary notes from order
' comments, several of them reading settings that Initialise loaded.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.IO
Imports Valtatia.Common

Public Class Invoice

    Public Property DefaultCurrencyCode As String
    Public Property InvoiceNoPrefix As String
    Public Property DefaultInvoiceComments As String
    Public Property ReportFileName As String
    Public Property ReportRootPath As String
    Public Property ReportFilePath As String
    Public Property ExportFileType As String
    ''' <summary>
    ''' Fallback decimal places for unit prices, used by CalculateOrderLineAmountExGT when it is
    ''' passed 0; Initialise loads it from the same Config key as UnitPriceDecimalPlaces.
    ''' </summary>
    Public Property DefaultUnitPriceDecimalPlaces As Integer
    ''' <summary>
    ''' Tax rate as a fraction, so 0.1 means 10%; it is passed to the report as sngTaxValue and
    ''' multiplied into line tax.
    ''' </summary>
    Public Property DefaultSaleTax As Single
    ''' <summary>
    ''' Decimal places that item weights are rounded to before line totals are computed.
    ''' </summary>
    Public Property DefaultAccountingAccuracyDigits As Integer
    Public Property LineTotalRoundingDecimalPlaces As Integer
    Public Property UnitPriceDecimalPlaces As Integer
    ''' <summary>
    ''' OrderID and CompanyName are set by each GetInvoiceCrystalReport call, so after it returns
    ''' they describe the invoice just rendered.
    ''' </summary>
    Public Property OrderID As Long
    Public Property CompanyName As String
    ''' <summary>
    ''' Pricing component built once in the constructor from both connection strings; it supplies
    ''' the invoice rows.
    ''' </summary>
    Dim m_clsSMSPrice As SMSPricings

    ''' <summary>
    ''' Only stores paths and builds the pricing component; no database work happens here.
    ''' Initialise must run before a report is produced, since it sets ReportFilePath and the tax,
    ''' prefix and comment values.
    ''' </summary>
    Public Sub New(strRootPath As String, strPCSConnection As String, strSMSConnection As String, Optional strFileType As String = ".pdf")
        ReportRootPath = strRootPath
        ExportFileType = strFileType
        m_clsSMSPrice = New SMSPricings(strPCSConnection, strSMSConnection)
    End Sub

    ''' <summary>
    ''' Each GetConfigValue call needs scConnection open and may insert or update a Config row as a
    ''' side effect. The Integer properties receive the returned strings through implicit
    ''' conversion, so a non-numeric stored value throws here. Line-total rounding comes from the
    ''' argument, not from Config.
    ''' </summary>
    Public Sub Initialise(scConnection As SqlConnection, Optional intLineTotalRoundingDecimalPlaces As Integer = 2)
        DefaultCurrencyCode = GetConfigValue(scConnection, "DefaultCurrencyCode", "AUD")
        InvoiceNoPrefix = GetConfigValue(scConnection, "InvoiceNoPrefix", "")
        DefaultInvoiceComments = GetConfigValue(scConnection, "DefaultInvoiceComments", "")
        ' The sale tax rate SMSPricings prices the invoice lines with (its decDefaultSaleTax, 0.1).
        DefaultSaleTax = 0.1
        DefaultAccountingAccuracyDigits = GetConfigValue(scConnection, "DefaultAccountingAccuracyDigits", "4")
        LineTotalRoundingDecimalPlaces = intLineTotalRoundingDecimalPlaces
        UnitPriceDecimalPlaces = GetConfigValue(scConnection, "DefaultUnitPriceDecimalPlaces", "2")
        DefaultUnitPriceDecimalPlaces = GetConfigValue(scConnection, "DefaultUnitPriceDecimalPlaces", "2")

        ReportFileName = GetConfigValue(scConnection, "ReportExportInvoiceFileName", "rptInvoice.rpt")
        ' Path.Combine joins root and file name; an absolute file name stored in Config replaces
        ' the root entirely.
        ReportFilePath = Path.Combine(ReportRootPath, ReportFileName)
    End Sub

    ''' <summary>
    ''' The rows come from SMSPricings.GenerateInvoiceDataTable, not from scConnection, and are
    ''' wrapped in a DataSet because the CrystalReports constructor takes one.
    ''' </summary>
    Public Function GetInvoiceCrystalReport(scConnection As SqlConnection, lngOrderID As Long, Optional strHeader As String = "") As Byte()
        Dim dtResultTable As DataTable = m_clsSMSPrice.GenerateInvoiceDataTable(lngOrderID)
        Dim dsReport As DataSet = New DataSet
        dsReport.Tables.Add(dtResultTable)

        OrderID = lngOrderID
        ' Reads the first row, so an order that yields no rows throws here before any report work.
        CompanyName = dtResultTable.Rows(0)("CompanyName").ToString()

        Dim crReport As New CrystalReports(ReportFilePath, dsReport, ExportFileType)
        ' GenerateReport runs before the text, parameter and formula setters, which all act on
        ' crReport.ReportDoc; ExportReport is called last to produce the bytes.
        crReport.GenerateReport()

        ' With strHeader "Invoice" the two labels become "Invoice To :" and "Tax Invoice No :"; a
        ' blank header leaves the template's own labels.
        If (Not String.IsNullOrWhiteSpace(strHeader)) Then
            crReport.SetReportTextValue(crReport.ReportDoc, "Text4", $"{strHeader} To :")
            crReport.SetReportTextValue(crReport.ReportDoc, "Text1", $"Tax {strHeader} No :")
        End If

        crReport.SetReportParamValue(crReport.ReportDoc, "sngTaxValue", DefaultSaleTax)
        crReport.SetReportParamValue(crReport.ReportDoc, "strPrefix", InvoiceNoPrefix)

        ' The free-text comments from Config are converted into a Crystal formula string before
        ' being assigned to the InvoicePromo formula.
        Dim strCommentFormula As String = crReport.TranslateStringToCRFormula(DefaultInvoiceComments)
        crReport.SetReportFomularValue(crReport.ReportDoc, "InvoicePromo", strCommentFormula)

        Return crReport.ExportReport()
    End Function

    ''' <summary>
    ''' Loads one row per order detail line, joined with order, company, product and lookup data.
    ''' Order-level incoterms and payment terms win over the company's through ISNULL. The inner
    ''' joins to Product, ProductType and ProductPackaging drop any detail line whose product, type
    ''' or packaging has no match.
    ''' </summary>
    Private Function GetOrderReportDataSet(sqlConn As SqlConnection, lngOrderID As Long) As DataSet
        Dim sqlStr As String
        Dim sqlDataAdapt As SqlDataAdapter
        Dim dsReport As DataSet

        Dim strOrderCreditDays, strCompanyCreditDays As String
        Dim dtmCheckoutDate As Date

        sqlStr = "SELECT OrdersDetails.OrderID, Orders.OrderAccountID, CreditReason.CreditReasonDescription, Orders.CreditInvoiceNum, Orders.CreditNote, Orders.EmployeeID, [Employee].EmployeeFirstName, [Employee].EmployeeLastName, Orders.CompanyID " &
            ", Company.CompanyCode, Company.CompanyName, Company.CompanyAddress, Company.CompanyStatus, Company.CompanyTruckRunNo, Company.CompanyDeliveryPriority, Company.CompanyCreditDays, Company.CompanyRebate, Company.CompanyDiscount " &
            ", Company.CompanyCustomText1, Company.CompanyCustomText2, Company.CompanyCustomText3, Company.CompanyCustomText4, Company.CompanyCustomText5, Suburb.SuburbName, Suburb.SuburbPostcode, [State].StateName " &
            ", Company.CompanyPostalAddress, Company.CompanyTel, Company.CompanyFax, Company.CompanyEmailAddress,  Orders.OrderNo, Company.GroupID, [Group].GroupName, Orders.OrderedDate, Orders.OrderCheckoutDate, Orders.OrderCheckoutDate AS [InvoiceDueDate], Orders.OrderInstructions " &
            ", Orders.OrderNote, Orders.OrderDiscount, Orders.OrderManualDiscount, Orders.OrderHalfPackaged, Orders.OrderPackaged, Orders.OrderDelivery, Orders.OrderReady,  Orders.OrderExported, Orders.OrderInactive" &
            ", CASE WHEN Orders.OrderProcessed IS NULL Then CONVERT(bit, 0) ELSE Orders.OrderProcessed END AS [OrderProcessed] " &
            " , OrdersDetails.ProductID, [Product].ProductPLUCode, [Product].ProductEANBarcode " &
            ", [Product].ProductDescription, [Product].ProductWeight, [Product].CyhperType, CompanyType.CompanyTypeDesc, [ProductType].ProductType, [ProductPackaging].ProductPackaging" &
            ", [Product].ProductTax,  [Product].ProductCustomText1 , [Product].ProductCustomText2, [Product].ProductCustomText3, [Product].ProductCustomText4, [Product].ProductCustomText5" &
            ", [Product].ProductCustomerCode, [Product].ProductAveWeight, OrdersDetails.OrderItemWeightBased, OrdersDetails.OrderItemType, OrdersDetails.ItemUnitPrice, OrdersDetails.ItemQuantity, OrdersDetails.OrderItemWeight, OrdersDetails.OrderItemQuantity, OrdersDetails.OrderItemPieces " &
            ", OrdersDetails.ProductPick,  OrdersDetails.PriceChangeReason, OrdersDetails.OrderItemNote, OrdersDetails.InPickingList, Orders.OrderCartonCount, Orders.OrderHookCount, OrdersDetails.OrderDetailsID, Company.SuburbID, Company.StateID, Orders.CreditReasonID " &
            ", OrdersDetails.OrdersDetailEANCode, OrdersDetails.OrderDetailPackageSize  , [Product].ProductTypeID, [Product].ProductPackagingID,  Company.CompanyTypeID, Orders.OrderConNoteNo, Orders.OrderPurchaseOrderNo, Orders.OrderCurrencyCode, Orders.OrderExchangeRate, Orders.OrderExchangeRateDate, Orders.OrderExchangeRateDealNumber " &
            ", [OrdersLocation].OrdersLocationID, [OrdersLocation].OrdersLocationDescription, [OrdersLocation].OrdersLocationPrinterName, [FreightCompany].FreightCompanyDescription  " &
            ", [Orders].[OrderCreditDays], ISNULL([Incoterms].IncotermCode, [CompanyIncoterms].IncotermCode) AS [IncotermCode], ISNULL([Incoterms].IncotermDescription, [CompanyIncoterms].IncotermDescription) AS [IncotermDescription] " &
            ", ISNULL([PaymentTerms].PaymentTermCode, [CompanyPaymentTerms].PaymentTermCode) AS [PaymentTermCode], ISNULL([PaymentTerms].PaymentTermDescription,[CompanyPaymentTerms].PaymentTermDescription) AS PaymentTermDescription " &
            " FROM Orders " &
            "INNER JOIN OrdersDetails ON Orders.OrderID = OrdersDetails.OrderID " &
            " LEFT OUTER JOIN CreditReason ON CreditReason.CreditReasonID = Orders.CreditReasonID " &
            " LEFT OUTER JOIN Company ON Company.CompanyID = Orders.CompanyID" &
            " LEFT OUTER JOIN Suburb ON Suburb.SuburbID = Company.SuburbID" &
            " LEFT OUTER JOIN [State] ON [State].StateID = Company.StateID" &
            " LEFT OUTER JOIN CompanyType ON CompanyType.CompanyTypeID = Company.CompanyTypeID" &
            " LEFT OUTER JOIN [Group] ON [Group].GroupID = Company.GroupID" &
            " LEFT OUTER JOIN Employee ON [Employee].EmployeeID = Orders.EmployeeID" &
            " LEFT OUTER JOIN [OrdersLocation] ON [Orders].OrdersLocationID = [OrdersLocation].OrdersLocationID" &
            " LEFT OUTER JOIN [FreightCompany] ON [Orders].FreightCompanyID = [FreightCompany].FreightCompanyID" &
            " LEFT OUTER JOIN [Incoterms] ON [Orders].IncotermID = [Incoterms].IncotermID" &
            " LEFT OUTER JOIN [Incoterms] AS [CompanyIncoterms] ON [Company].IncotermID = [CompanyIncoterms].IncotermID " &
            " LEFT OUTER JOIN [PaymentTerms] ON [Orders].PaymentTermID = [PaymentTerms].PaymentTermID" &
            " LEFT OUTER JOIN [PaymentTerms] AS [CompanyPaymentTerms] ON [Company].PaymentTermID = [CompanyPaymentTerms].PaymentTermID" &
            " INNER JOIN Product ON [Product].ProductID = OrdersDetails.ProductID" &
            " INNER JOIN ProductType ON [ProductType].ProductTypeID = [Product].ProductTypeID " &
            " INNER JOIN ProductPackaging ON [ProductPackaging].ProductPackagingID = [Product].ProductPackagingID" &
            " WHERE (OrdersDetails.OrderID = @OrderID) " &
            " ORDER BY OrdersDetails.OrderDetailsID"

        Using sqlComm As SqlCommand = New SqlCommand(sqlStr, sqlConn)
            sqlComm.Parameters.AddWithValue("@OrderID", lngOrderID)

            sqlDataAdapt = New SqlDataAdapter(sqlComm)
            dsReport = New DataSet

            ' Fill names the table OrdersDetails and creates its columns even when no rows match,
            ' so the Columns.Add below still works for an empty order.
            sqlDataAdapt.Fill(dsReport, "OrdersDetails")

            If dsReport.Tables(0).Rows.Count > 0 Then

                ' calculate the invoice due date (invoice tables don't hold date for due date)
                strOrderCreditDays = dsReport.Tables(0).Rows(0)("OrderCreditDays") & ""
                strCompanyCreditDays = dsReport.Tables(0).Rows(0)("CompanyCreditDays") & ""
                dtmCheckoutDate = dsReport.Tables(0).Rows(0)("OrderCheckoutDate")

                ' The order's credit days override the company's; the company value is used only
                ' when the order's is blank or null, since & "" turns DBNull into an empty string.
                If strOrderCreditDays.Trim.Length = 0 Then strOrderCreditDays = strCompanyCreditDays

                ' Keeps the due date from falling before checkout; a negative day count such as
                ' "-5" would otherwise put it earlier.
                Dim dtmDueDate As Date = GetDueDateFromCompanyCreditsDays(dtmCheckoutDate, strOrderCreditDays)
                If dtmCheckoutDate > dtmDueDate Then
                    dtmDueDate = dtmCheckoutDate
                End If

                ' Every row gets the same due date, overwriting the InvoiceDueDate column that the
                ' query filled with the checkout date; a blank currency falls back to
                ' DefaultCurrencyCode.
                For Each row As DataRow In dsReport.Tables(0).Rows
                    Dim strCurrencyCode As String = row("OrderCurrencyCode") & ""
                    row("InvoiceDueDate") = dtmDueDate
                    If strCurrencyCode.Trim.Length = 0 Then
                        row("OrderCurrencyCode") = DefaultCurrencyCode
                    End If
                Next
            End If
        End Using

        ' Added empty after filling; nothing in this method sets its values.
        dsReport.Tables(0).Columns.Add("ItemTotalPrice", GetType(Decimal))

        Return dsReport
    End Function

    ''' <summary>
    ''' Turns a credit-terms string into a due date. Fallbacks use today at 23:59:59. The EOM
    ''' cut-off is the last day of the current month at 23:59:59. Both come from the system clock
    ''' rather than from dtmInvoiceDate.
    ''' </summary>
    Private Function GetDueDateFromCompanyCreditsDays(dtmInvoiceDate As Date, strCompanyCreditDays As String) As Date
        Dim strDays As String
        Dim dtmDueDate As Date = DateTime.Now
        dtmDueDate = New Date(dtmDueDate.Year, dtmDueDate.Month, dtmDueDate.Day, 23, 59, 59)
        Dim intLastMonthDay As Integer = DateTime.DaysInMonth(dtmDueDate.Year, dtmDueDate.Month)
        Dim dtmCutOff As New Date(dtmDueDate.Year, dtmDueDate.Month, intLastMonthDay, 23, 59, 59)
        Dim dtmResult = dtmDueDate

        'if credit days is empty then use the current date
        strCompanyCreditDays = strCompanyCreditDays.Replace(".", "").Trim.ToUpper

        ' After normalisation the dots are gone and letters are upper case, so "e.o.m." reaches
        ' the EOM branch as "EOM".
        If strCompanyCreditDays.Length = 0 Then
            dtmResult = dtmDueDate

            'if credit days is a number then add number of days to invoice date to get the due date
        ElseIf IsNumeric(strCompanyCreditDays) Then
            ' A plain number such as "30" adds that many days to the invoice date; a value too
            ' large for Integer makes CInt throw.
            dtmResult = dtmInvoiceDate.AddDays(CInt(strCompanyCreditDays))

            'if credit days is 'COD' then due date = invoice date
        ElseIf strCompanyCreditDays = "COD" Then
            dtmResult = dtmInvoiceDate

            'if credit days has EOM then get the cutofff day at end of month then add the number of days .
            'if no number with EOM then set it to cutoff time
        ElseIf strCompanyCreditDays.Contains("EOM") Then
            If strCompanyCreditDays = "EOM" Then
                dtmResult = dtmCutOff
            Else
                ' Keeps only the text before EOM. "30 EOM" gives 30 days after the month-end
                ' cut-off, while "EOM 30" leaves nothing before EOM and falls back to today.
                strCompanyCreditDays = strCompanyCreditDays.Remove(strCompanyCreditDays.IndexOf("EOM"))
                strDays = Regex.Replace(strCompanyCreditDays, "[^\d]", "")
                If strDays.Trim.Length > 0 AndAlso IsNumeric(strDays) Then
                    dtmResult = dtmCutOff.AddDays(CInt(strDays))
                Else
                    dtmResult = dtmDueDate
                End If
            End If

            'default case, extract the number and if no number then set it to cutoff time
        Else
            ' Digits are pulled from anywhere in the text, so "14 DAYS" counts 14 days from the
            ' invoice date; text with no digits falls back to today at 23:59:59.
            strDays = Regex.Replace(strCompanyCreditDays, "[^\d]", "")
            If strDays.Trim.Length > 0 AndAlso IsNumeric(strDays) Then
                dtmResult = dtmInvoiceDate.AddDays(CInt(strDays))
            Else
                dtmResult = dtmDueDate
            End If
        End If

        Return dtmResult
    End Function

    ''' <summary>
    ''' Reads one setting by key. ExecuteScalar gives Nothing when no row exists and DBNull for a
    ''' null value, and &amp; "" turns both into "". A missing, null or empty setting is therefore
    ''' written back with the default, and the default is returned.
    ''' </summary>
    Private Function GetConfigValue(cnn As SqlConnection, strConfigKey As String, strDefaultConfigValue As String) As String
        Dim sqlstr As String = "SELECT TOP 1 fldConfigValue FROM [Config]  WHERE [fldConfigKey] = @fldConfigKey"
        Dim strConfigValue As String

        Using cmd As SqlCommand = New SqlCommand(sqlstr, cnn)
            cmd.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strConfigKey

            strConfigValue = cmd.ExecuteScalar & ""

            'if empty then update with the default value
            If String.IsNullOrEmpty(strConfigValue) Then
                UpdateConfigValue(cnn, strConfigKey, strDefaultConfigValue)
                strConfigValue = strDefaultConfigValue
            End If
        End Using

        Return strConfigValue
    End Function

    Private Sub UpdateConfigValue(scConnection As SqlConnection, strfldConfigKey As String, strfldConfigValue As String)
        Dim strSqlStr As String

        strSqlStr = "SELECT Count(fldConfigKey) FROM [Config]  WHERE [fldConfigKey] = @fldConfigKey"

        Using sqlCmd As SqlCommand = New SqlCommand(strSqlStr, scConnection)

            sqlCmd.Parameters.Add("@fldConfigKey", SqlDbType.NVarChar).Value = strfldConfigKey
            sqlCmd.Parameters.Add("@fldConfigValue", SqlDbType.NVarChar).Value = strfldConfigValue

            If CInt(sqlCmd.ExecuteScalar) = 0 Then
                strSqlStr = "INSERT INTO Config (fldConfigKey,fldConfigValue) VALUES(@fldConfigKey, @fldConfigValue)"
            Else
                strSqlStr = "UPDATE [Config] SET [fldConfigValue] = @fldConfigValue WHERE [fldConfigKey] = @fldConfigKey"
            End If

            sqlCmd.CommandText = strSqlStr

            sqlCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns a line's amount before tax. When the caller passes a non-Nothing decLineTaxAmount,
    ''' it also writes the line tax back through it; passing Nothing skips the tax. Unit price and
    ''' weight are rounded first, then the product is rounded to intLineTotalDecimalPlaces.
    ''' </summary>
    Private Function CalculateOrderLineAmountExGT(strProductCode As String, decItemUnitPrice As Decimal, decOrderItemWeight As Decimal, decOrderItemQuantity As Decimal, intOrderItemPieces As Object,
                                                    strOrderType As String, blnIsWeightBased As Boolean?, blnIsTaxble As Boolean?, intDefaultAccountingAccuracyDigits As Integer, ByRef decLineTaxAmount As Decimal?,
                                                    Optional intLineTotalDecimalPlaces As Integer = 2, Optional intUnitPriceDecimalPlaces As Integer = 0) As Decimal

        ' The piece count is normalised through ConversionUtils.ParseInteger with 1 passed as the
        ' fallback, so a missing count multiplies by 1.
        intOrderItemPieces = ConversionUtils.ParseInteger(intOrderItemPieces, 1)

        ' 0 means no value was given, so the configured default applies.
        If intUnitPriceDecimalPlaces = 0 Then
            intUnitPriceDecimalPlaces = DefaultUnitPriceDecimalPlaces
        End If

        decItemUnitPrice = Rounding.RoundCommon(decItemUnitPrice, intUnitPriceDecimalPlaces)

        decOrderItemWeight = Rounding.RoundCommon(decOrderItemWeight, intDefaultAccountingAccuracyDigits)

        Dim decOrderItemExTaxAmount As Decimal
        ' A Nothing flag does not compare as True and takes the quantity path. Example: price
        ' 2.50, weight 1.2 and 2 pieces give 6.00; price 2.50, quantity 3 and 1 piece give 7.50.
        If blnIsWeightBased = True Then
            decOrderItemExTaxAmount = Rounding.RoundCommon(decItemUnitPrice * decOrderItemWeight * intOrderItemPieces, intLineTotalDecimalPlaces)
        Else
            decOrderItemExTaxAmount = Rounding.RoundCommon(decItemUnitPrice * decOrderItemQuantity * intOrderItemPieces, intLineTotalDecimalPlaces)
        End If

        If decLineTaxAmount IsNot Nothing Then
            decLineTaxAmount = 0
            If blnIsTaxble = True Then
                ' Tax is the rounded ex-tax amount times DefaultSaleTax, computed in Single, so
                ' 7.50 at 0.1 gives 0.75; untaxed or unknown-tax lines keep 0.
                decLineTaxAmount = Rounding.RoundCommon(CSng(decOrderItemExTaxAmount) * DefaultSaleTax, intLineTotalDecimalPlaces)
            End If
        End If

        Return decOrderItemExTaxAmount

    End Function

    '/// Purpose:  Looks in the comments field for any back orders and appends these instead of any other comments stored for the invoice
    Private Function ExtractBackOrderText(strData As String) As String
        Dim strBuffer As String
        Dim strOrderNo As String
        Dim strResult As String
        Dim intPos As Integer

        ' Each of the three markers below is matched case-insensitively, and only its first
        ' occurrence is used. The text is copied from the opening parenthesis up to, but not
        ' including, the next ')' (or to the end if there is none), then closed with ") ".
        Dim strLetter As String = InvoiceNoPrefix

        intPos = 0
        strResult = ""
        ' The outer test looks for "(Back Order", but text is copied only when the longer "(Back
        ' Order From Order" is present. With prefix "INV", "(Back Order From Order 123)" becomes
        ' "(Back Order From Order INV  123) ", with the prefix's trailing space plus the original
        ' one.
        If InStr(LCase(strData), LCase("(Back Order")) > 0 Then 'found a back order statement
            intPos = InStr(UCase(strData), UCase("(Back Order From Order"))
            strBuffer = strData
            If intPos > 0 Then
                strBuffer = Mid(strBuffer, intPos)
                strOrderNo = ""

                For i As Integer = 0 To strBuffer.Length - 1
                    If strBuffer(i) = ")" Then Exit For
                    strOrderNo = strOrderNo & strBuffer(i)
                Next

                strResult = strOrderNo & ") "
                If Not String.IsNullOrEmpty(strLetter) Then
                    strResult = Replace(strResult, "Back Order From Order", "Back Order From Order " & strLetter & " ")
                End If
            End If
        End If

        ' Later findings are appended, so the result lists back order, then not available, then
        ' not enough.
        If InStr(LCase(strData), LCase("(Product Not Available")) > 0 Then 'found a product not available statement
            intPos = InStr(UCase(strData), UCase("(Product Not Available"))
            strBuffer = strData
            If intPos > 0 Then
                strBuffer = Mid(strBuffer, intPos)
                strOrderNo = ""

                For i As Integer = 0 To strBuffer.Length - 1
                    If strBuffer(i) = ")" Then Exit For
                    strOrderNo = strOrderNo & strBuffer(i)
                Next

                strResult = strResult & strOrderNo & ") "
            End If
        End If

        If InStr(LCase(strData), LCase("(Not Enough")) > 0 Then 'found a not enough statement
            intPos = InStr(UCase(strData), UCase("(Not Enough"))
            strBuffer = strData
            If intPos > 0 Then
                strBuffer = Mid(strBuffer, intPos)
                strOrderNo = ""

                For i As Integer = 0 To strBuffer.Length - 1
                    If strBuffer(i) = ")" Then Exit For
                    strOrderNo = strOrderNo & strBuffer(i)
                Next

                strResult = strResult & strOrderNo & ") "
            End If

        End If

        ' A non-empty result gets a "NOTE: " lead-in and loses its trailing space; when no marker
        ' is found an empty string is returned.
        If Not String.IsNullOrEmpty(Trim(strResult)) Then strResult = "NOTE: " & Trim(strResult)

        Return strResult
    End Function

    ''' <summary>
    ''' Every ExportFileType, including unrecognised ones, maps to application/pdf.
    ''' </summary>
    Function ExportContentType() As String
        Dim strResult As String
        Select Case ExportFileType
            Case ".pdf"
                strResult = "application/pdf"
            Case Else
                strResult = "application/pdf"
        End Select

        Return strResult
    End Function

End Class
