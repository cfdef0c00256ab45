' Recalculates the costs of active batch product templates and writes them to two databases, one
' connection string each. RecalculateTemplateCostings reads templates and their items once from
' the first database. HasCircularDependency drops templates whose sub-template chains loop back,
' and AppendUpdateOrder orders the rest so each sub-template is costed before any template that
' uses it. Each new product cost is copied into the in-memory item rows so that later templates
' use it. Item, template and product costs are then written, with one transaction per database,
' and every problem met along the way is collected in the list the method returns.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Valtatia.Logging

Public Class ProductionTemplateCostCalculator
    Private _pcsConnectionString As String
    Private _smsConnectionString As String
    ''' <summary>
    ''' Replaced by a new list at the start of each RecalculateTemplateCostings call and returned by
    ''' it; HasCircularDependency appends to it, so it works only when called from there.
    ''' </summary>
    Private _errors As List(Of String)

    Public Sub New(pcsConnectionString As String, smsConnectionString As String)
        _pcsConnectionString = pcsConnectionString
        _smsConnectionString = smsConnectionString
    End Sub

    ''' <summary>
    ''' Runs on a connection that is already open; a missing row or SQL NULL comes back as an empty
    ''' string, so callers can use ToString or ToUpper on the result without a null check.
    ''' </summary>
    Private Function GetConfigValue(conn As SqlConnection, key As String) As Object

        Dim cmd As New SqlCommand("SELECT fldConfigValue FROM Config WHERE fldConfigKey = @key", conn)
        cmd.Parameters.AddWithValue("@key", key)
        Dim value As Object = cmd.ExecuteScalar()
        Return IIf(value Is Nothing OrElse value Is DBNull.Value, "", value)
    End Function

    ''' <summary>
    ''' Depth-first walk from key, with previousValues holding the path so far. A child already on
    ''' that path is a cycle: the path is recorded in _errors and True is returned, e.g. A uses B, B
    ''' uses C, C uses B gives "A -&gt; B -&gt; C -&gt; B". Every child must itself be a key of
    ''' dependencies.
    ''' </summary>
    Private Function HasCircularDependency(key As String, dependencies As Dictionary(Of String, List(Of String)), previousValues As List(Of String)) As Boolean
        Dim result As Boolean = False
        ' Copied before key is added, so sibling branches never see each other's path entries.
        Dim seen As List(Of String) = previousValues.ToList()
        seen.Add(key)
        For Each item As String In dependencies(key)
            If seen.Contains(item) Then
                Dim message As String = "Circular dependency found: " & String.Join(" -> ", seen) & " -> " & item
                _errors.Add(message)
                Return True
            Else
                ' Or rather than OrElse, so the remaining siblings are still walked after a nested
                ' cycle is found, and each cycle below may add its own message.
                result = result Or HasCircularDependency(item, dependencies, seen)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Post-order walk: key is appended only after all its ingredients, e.g. A uses B and B uses C
    ''' gives C, B, A. Keys already present are skipped, which also stops repeat work on shared
    ''' ingredients. The graph must have no cycles and every ingredient must be a key;
    ''' filteredTemplates meets both needs.
    ''' </summary>
    Private Sub AppendUpdateOrder(key As String, templates As Dictionary(Of String, List(Of String)), accumulator As List(Of String))
        If Not accumulator.Contains(key) Then
            For Each ingredient As String In templates(key)
                AppendUpdateOrder(ingredient, templates, accumulator)
            Next
            accumulator.Add(key)
        End If
    End Sub

    ''' <summary>
    ''' Returns the collected messages, empty when every template was costed and written; any
    ''' exception is caught, its message added, and each transaction that has not yet been committed
    ''' is rolled back.
    ''' </summary>
    Public Function RecalculateTemplateCostings() As List(Of String)

        _errors = New List(Of String)
        Dim success, failure As New List(Of String)
        Dim pcsTransaction, smsTransaction As DbTransaction
        pcsTransaction = Nothing
        smsTransaction = Nothing

        Dim pcsConnection As SqlConnection = Nothing
        Dim smsConnection As SqlConnection = Nothing

        Try
            ' DBNull becomes 0; any other value passes through unchanged and is converted by late
            ' binding where it is used.
            Dim nullAsZero = Function([field]) IIf([field] IsNot DBNull.Value, [field], 0)
            Dim getCodes = Function(rows As DataRow()) As List(Of String)
                               Dim result As New List(Of String)
                               For Each row In rows
                                   result.Add(row("fldProductCode"))
                               Next
                               Return result
                           End Function

            'Defining necessary information ----------------------------------------------------------------------------------------------------------------------------------------------------------------

            pcsConnection = New SqlConnection(_pcsConnectionString)
            pcsConnection.Open()
            ' Matches either spelling of the setting, without regard to case; a missing key yields
            ' an empty string and so False.
            Dim isPricePlusFreight As Boolean = {"price plus freight", "price plus feight"}.Contains(GetConfigValue(pcsConnection, "ProductSyncPrice").ToString().ToLower())
            ' Only a value of YIELD or YEILD changes the item formula below; anything else, empty
            ' included, uses the quantity-based formula.
            Dim buildCostCalculationMethod As String = GetConfigValue(pcsConnection, "ProductionBuildCostCalculation")
            ' One row per active template together with the product it makes; the left join keeps
            ' templates that have no ProductAdditional row.
            Dim templateSelectSql As String = "SELECT * 
                                    FROM BatchProductTemplate T
                                    INNER JOIN [Product] P ON T.fldBatchProductTemplateProductCode = P.fldProductCode
                                    LEFT JOIN ProductAdditional PA ON P.fldProductCode = PA.ProductCode
                                    WHERE fldBatchProductTemplateActive = 1"
            ' One row per item of an active template, joined to the ingredient's product, so each
            ' row carries that product's current cost fields.
            Dim templateItemSelectSql As String = "SELECT *
                                        FROM BatchProductTemplate T
                                        INNER JOIN BatchProductTemplateItems TI ON T.fldBatchProductTemplateID = TI.fldBatchProductTemplateID
                                        INNER JOIN Product P ON TI.fldProductCode = P.fldProductCode 
                                        LEFT JOIN ProductAdditional PA ON P.fldProductCode = PA.ProductCode
                                        WHERE T.fldBatchProductTemplateActive = 1"

            Dim templatesAdapter As New SqlDataAdapter(templateSelectSql, pcsConnection)
            Dim templateItemsAdapter As New SqlDataAdapter(templateItemSelectSql, pcsConnection)
            Dim dataSet As New DataSet()
            ' Both tables are loaded in one pass; from here on all costing runs on these in-memory
            ' rows.
            templatesAdapter.Fill(dataSet, "BatchProductTemplate")
            templateItemsAdapter.Fill(dataSet, "BatchProductTemplateItems")

            'Filtering out circular dependencies, and creating dictionary of parent product code -> [child product codes]
            Dim productCodeOnlyTemplates As List(Of String) = getCodes(dataSet.Tables("BatchProductTemplate").Select())
            Dim costPlusCodeOnlyParentProduct As New Dictionary(Of String, List(Of String))
            For Each template As DataRow In dataSet.Tables("BatchProductTemplate").Rows
                ' Items of this template; only the ingredients that are themselves template
                ' products are kept as dependencies, because plain raw materials never need
                ' ordering.
                Dim costPlusCodeOnlyChildProduct As List(Of String) = getCodes(dataSet.Tables("BatchProductTemplateItems").Select(String.Format("fldBatchProductTemplateID = {0}", template("fldBatchProductTemplateID"))))
                Dim codeOnlyChildProduct = (From childRow As String In costPlusCodeOnlyChildProduct
                                            Where productCodeOnlyTemplates.Contains(childRow)).ToList()
                ' Only the first template row per product code gets a dependency entry, so each
                ' product appears once in the update order.
                If costPlusCodeOnlyParentProduct.Keys.Contains(template("fldProductCode")) Then
                    Dim message As String = String.Format("Product '{0}' has multiple templates.  Duplicates will not have their costs re-calculated", template("fldProductCode"))
                    Log.LogError(message)
                    _errors.Add(message)
                Else
                    costPlusCodeOnlyParentProduct.Add(template("fldProductCode"), codeOnlyChildProduct)
                End If
            Next

            'Gathering templates for which circular dependencies do not exist, and removing invalid templates
            Dim filteredTemplates As New Dictionary(Of String, List(Of String))
            For Each parent In costPlusCodeOnlyParentProduct.Keys
                ' A template is also dropped when the loop lies further down its chain: with A
                ' using B, and B and C using each other, A is dropped too. So every child of a
                ' kept template is itself kept.
                If HasCircularDependency(parent, costPlusCodeOnlyParentProduct, New List(Of String)) Then
                    Log.LogError(String.Format("Product Template '{0}' has a circular dependency and cannot have it's cost re-calculated", parent))
                Else
                    filteredTemplates.Add(parent, costPlusCodeOnlyParentProduct(parent))
                End If
            Next

            'Ordering templates such that innermost ingredients are placed first, and product templates are reliant on the templates that are listed prior to it
            Dim updateOrderTemplates As New List(Of String)
            ' Reverse only changes the order of independent templates; AppendUpdateOrder still
            ' puts each template's dependencies first.
            For Each template In filteredTemplates.Keys.Reverse()
                AppendUpdateOrder(template, filteredTemplates, updateOrderTemplates)
            Next

            ' Keyed by template detail ID, holding the item cost rounded to 4 places.
            Dim updateItemValue As Dictionary(Of Integer, Decimal) = New Dictionary(Of Integer, Decimal)
            ' Keyed by template ID, holding {cost per kilo, total cost}.
            Dim updateTemplateValue As Dictionary(Of Integer, Decimal()) = New Dictionary(Of Integer, Decimal())
            ' Keyed by product code, holding {base cost, cost with freight}.
            Dim updateRawMaterialValue As Dictionary(Of String, Decimal()) = New Dictionary(Of String, Decimal())


            'Calculating new costs ---------------------------------------------------------------------------------------------------------------------------------------------------------------
            For Each codeOnlyTemplate In updateOrderTemplates
                'Variable declaration
                Dim dataSetTemplateRow As DataRow = dataSet.Tables("BatchProductTemplate").Select(String.Format("fldProductCode = '{0}'", codeOnlyTemplate.Replace("'", "''")))(0)
                Dim templateKey As Integer = dataSetTemplateRow("fldBatchProductTemplateID")
                Dim templateCostPerKilo As Decimal = 0
                Dim templateTotalCost As Decimal = 0
                Dim parentTemplateTotalWeight As Decimal = 0
                Dim dataSetItemRows = dataSet.Tables("BatchProductTemplateItems").Select(String.Format("fldBatchProductTemplateID = {0}", templateKey))
                For Each templateItem In dataSetItemRows
                    'Variable declaration
                    Dim templateItemCode As String = templateItem("fldProductCode") & ""
                    ' Added to the quantity as a plain amount, or used as a fraction in the yield
                    ' formula.
                    Dim templateItemWastePercent As Decimal = nullAsZero(templateItem("BatchProductTemplateWaste"))
                    ' A null or zero divisor is treated as 1, so the division below never fails on
                    ' it.
                    Dim templateItemWeightDivisor As Decimal = IIf(templateItem("BatchProductTemplateDivisor") IsNot DBNull.Value AndAlso templateItem("BatchProductTemplateDivisor") <> 0, templateItem("BatchProductTemplateDivisor"), 1)

                    Dim templateItemFixedWeight As Decimal
                    ' For a product that is not weight based, fldProductValue is divided by
                    ' fldProductFixWeight when that is positive, e.g. 12 / 4 = 3; otherwise the
                    ' value is used as it stands.
                    Dim templateItemNotWeightBased = Not templateItem("fldProductWeightBase")

                    If templateItemNotWeightBased Then
                        If templateItem("fldProductFixWeight") > 0 Then
                            templateItemFixedWeight = templateItem("fldProductValue") / templateItem("fldProductFixWeight")
                        Else
                            templateItemFixedWeight = templateItem("fldProductValue")
                        End If
                    Else
                        templateItemFixedWeight = templateItem("fldProductValue")
                    End If

                    'Adding in delivery cost
                    If isPricePlusFreight And codeOnlyTemplate.Trim().ToUpper() <> templateItemCode.Trim().ToUpper() Then
                        templateItemFixedWeight += nullAsZero(templateItem("FreightCost"))
                    End If

                    ' A nonzero weight overrides the quantity; only these weights count toward the
                    ' template total weight used for the cost per kilo.
                    Dim templateItemQuantity As Decimal = templateItem("fldBatchProductTemplateQuantity")
                    If templateItem("fldBatchProductTemplateWeight") <> 0 Then
                        templateItemQuantity = templateItem("fldBatchProductTemplateWeight")
                        parentTemplateTotalWeight += templateItemQuantity
                    End If

                    ' E.g. quantity 2, waste 0.1 and unit cost 5 give (2 + 0.1) * 5 = 10.5.
                    Dim templateItemCalculatedCost = (templateItemQuantity + templateItemWastePercent) * templateItemFixedWeight
                    ' Yield mode replaces the cost with unit cost / (1 - waste) and ignores
                    ' quantity, e.g. 10 / 0.8 = 12.5. A waste of exactly 1 divides by zero, which
                    ' throws and ends the run in the Catch before any write.
                    If {"YEILD", "YIELD"}.Contains(buildCostCalculationMethod.ToUpper()) Then
                        templateItemCalculatedCost = templateItemFixedWeight / (1 - templateItemWastePercent)
                    End If

                    ' E.g. 10.5 with divisor 2 gives 5.25.
                    templateItemCalculatedCost = templateItemCalculatedCost / templateItemWeightDivisor

                    'Summ up cost details
                    templateTotalCost += templateItemCalculatedCost
                    ' The unrounded cost goes into the total, so rounding each item does not build
                    ' up in the template total.
                    updateItemValue.Add(templateItem("fldBatchProductTemplateDetailsID"), Math.Round(templateItemCalculatedCost, 4))
                Next

                'Format and add templates to update set
                If parentTemplateTotalWeight <> 0 Then
                    templateCostPerKilo = templateTotalCost / parentTemplateTotalWeight
                End If
                ' Rounded after the division, so the cost per kilo comes from the unrounded total.
                templateCostPerKilo = Math.Round(templateCostPerKilo, 2)
                templateTotalCost = Math.Round(templateTotalCost, 2)
                updateTemplateValue.Add(templateKey, {templateCostPerKilo, templateTotalCost})

                ' A weight-based product takes the cost per kilo and any other product takes the
                ' whole template cost. Freight is added to the unrounded base before each value is
                ' rounded to 2 places.
                Dim rawMaterialBaseCost As Decimal = IIf(dataSetTemplateRow("fldProductWeightBase"), templateCostPerKilo, templateTotalCost)
                Dim rawMaterialFinalCost As Decimal = IIf(isPricePlusFreight, rawMaterialBaseCost + nullAsZero(dataSetTemplateRow("FreightCost")), rawMaterialBaseCost)
                rawMaterialBaseCost = Math.Round(rawMaterialBaseCost, 2)
                rawMaterialFinalCost = Math.Round(rawMaterialFinalCost, 2)
                ' Writing the new cost into every in-memory item row that uses this product lets
                ' templates later in updateOrderTemplates price it. A base that rounds to 0 or
                ' less leaves both the rows and the product unchanged.
                If rawMaterialBaseCost > 0 Then
                    For Each result In dataSet.Tables("BatchProductTemplateItems").Select(String.Format("fldProductCode = '{0}'", codeOnlyTemplate.Replace("'", "''")))
                        result("fldProductValue") = rawMaterialBaseCost
                    Next
                    updateRawMaterialValue.Add(codeOnlyTemplate, {rawMaterialBaseCost, rawMaterialFinalCost})
                End If
            Next


            'Database Updates ---------------------------------------------------------------------------------------------------------------------------------------------------------------------

            pcsConnection.Close()
            pcsConnection = New SqlConnection(_pcsConnectionString)
            smsConnection = New SqlConnection(_smsConnectionString)
            pcsConnection.Open()
            smsConnection.Open()

            pcsTransaction = pcsConnection.BeginTransaction()
            smsTransaction = smsConnection.BeginTransaction()

            'Updating costs Product Template Items
            Dim syncCommand = New SqlCommand("UPDATE BatchProductTemplateItems 
                                SET BatchProductTemplateItemTotal = @cost 
                                WHERE fldBatchProductTemplateDetailsID = @itemId", pcsConnection, pcsTransaction)
            ' Timeout is in seconds and applies to each execution of the command.
            syncCommand.CommandTimeout = 600
            syncCommand.Parameters.Add("@itemId", SqlDbType.Int)
            syncCommand.Parameters.Add("@cost", SqlDbType.Decimal)

            For Each key In updateItemValue.Keys
                syncCommand.Parameters("@itemId").Value = key
                syncCommand.Parameters("@cost").Value = updateItemValue(key)
                ' Logged only when a row with that detail ID exists.
                If syncCommand.ExecuteNonQuery() > 0 Then
                    Log.LogInfo(String.Format("BatchProductTemplateItem '{0}' updated. BatchProductTemplateItemTotal := {1}", key, updateItemValue(key)))
                End If
            Next

            'Updating costs Product Templates
            syncCommand = New SqlCommand("UPDATE BatchProductTemplate
                                SET BatchProductTemplatePerKilo = @costPerKilo, 
                                BatchProductTemplateTotal = @totalCost
                                WHERE fldBatchProductTemplateID = @templateId", pcsConnection, pcsTransaction)
            syncCommand.CommandTimeout = 600
            syncCommand.Parameters.Add("@templateId", SqlDbType.Int)
            syncCommand.Parameters.Add("@costPerKilo", SqlDbType.Decimal)
            syncCommand.Parameters.Add("@totalCost", SqlDbType.Decimal)

            ' Index 0 is the cost per kilo and index 1 is the total cost, as built in the costing
            ' loop.
            For Each key In updateTemplateValue.Keys
                syncCommand.Parameters("@templateId").Value = key
                syncCommand.Parameters("@costPerKilo").Value = updateTemplateValue(key)(0)
                syncCommand.Parameters("@totalCost").Value = updateTemplateValue(key)(1)
                If syncCommand.ExecuteNonQuery() > 0 Then
                    Log.LogInfo(String.Format("BatchProductTemplate '{0}' updated. BatchProductTemplatePerKilo := {1}, BatchProductTemplateTotal := {2}", key, updateTemplateValue(key)(0), updateTemplateValue(key)(1)))
                End If
            Next

            'Updating costs Raw Materials
            syncCommand = New SqlCommand("UPDATE [Product]
                                SET fldProductValue = @cost
                                WHERE fldProductCode = @code", pcsConnection, pcsTransaction)
            syncCommand.CommandTimeout = 600
            syncCommand.Parameters.Add("@code", SqlDbType.NVarChar)
            syncCommand.Parameters.Add("@cost", SqlDbType.Decimal)

            ' Matches the PLU code and skips rows already at that cost, so its count is zero when
            ' nothing changes.
            Dim updateSMS = New SqlCommand("UPDATE [Product]
                                SET ProductCost = @cost
                                WHERE ProductPLUCode = @code
                                AND ProductCost <> @cost", smsConnection, smsTransaction)
            updateSMS.CommandTimeout = 600
            updateSMS.Parameters.Add("@code", SqlDbType.NVarChar)
            updateSMS.Parameters.Add("@cost", SqlDbType.Decimal)

            ' The first database gets the base cost and the second gets the cost with freight; the
            ' second is updated only when the first update matched a product.
            For Each key In updateRawMaterialValue.Keys
                syncCommand.Parameters("@code").Value = key
                syncCommand.Parameters("@cost").Value = updateRawMaterialValue(key)(0)
                If syncCommand.ExecuteNonQuery() > 0 Then
                    Log.LogInfo(String.Format("Product '{0}' updated. fldProductValue := {1}", key, updateRawMaterialValue(key)(0)))
                    updateSMS.Parameters("@code").Value = key
                    updateSMS.Parameters("@cost").Value = updateRawMaterialValue(key)(1)
                    If updateSMS.ExecuteNonQuery() > 0 Then
                        Log.LogInfo(String.Format("Product '{0}' updated in SMS. ProductCost := {1}", key, updateRawMaterialValue(key)(1)))
                    End If
                End If

            Next

            ' The commits are separate: the first transaction is cleared once committed so the
            ' Catch does not roll it back. If the second commit then fails, the first database
            ' keeps its changes.
            pcsTransaction.Commit()
            pcsTransaction = Nothing
            smsTransaction.Commit()

        Catch ex As Exception
            ' Reached for failures in reading, costing or writing; before the write step both
            ' transactions are still Nothing, so nothing is rolled back.
            _errors.Add(ex.Message)
            If pcsTransaction IsNot Nothing Then
                pcsTransaction.Rollback()
            End If
            If smsTransaction IsNot Nothing Then
                smsTransaction.Rollback()
            End If
            Log.LogError(ex.Message, ex)
        Finally
            ' Disposes whichever connections are current, including the reading connection when
            ' the failure came before the write step.
            If smsConnection IsNot Nothing Then
                smsConnection.Dispose()
            End If
            If pcsConnection IsNot Nothing Then
                pcsConnection.Dispose()
            End If
        End Try
        ' Holds the duplicate and cycle messages, plus the exception message if one was caught.
        Return _errors
    End Function

End Class
