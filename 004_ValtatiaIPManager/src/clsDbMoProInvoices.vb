' Reads finalised invoice lines for a set of work orders through ODBC, joining invoice header,
' invoice line and product rows into one DataTable. GetDbMoProInvoices passes the caller's
' comma-separated text to SplitWorkOrderList. It builds one "?" marker per value and binds each
' value as a parameter, so the work order numbers never enter the SQL text. Each call opens its
' own connection from g_strMoProODBCConnectionString. Any failure is rethrown as an
' ApplicationException that keeps the original as its inner exception.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data.Odbc


Friend NotInheritable Class clsDbMoProInvoices

    Friend Shared Function GetDbMoProInvoices( _
                ByVal strWorkOrderNoList As String) As DataTable
        'NOTE:- the item (product) cost is estimated (average) using (Extended Total / Invoiced Qty) 
        'as MoPro store the  Disc_Travel (Risk) percentage and Disc_Profit  (Profit) percentages, on item level.
        'they should be on item (product) / order level, rather than on invoice (finalize invoice) level.
        Dim strSqlCommand As String
        ' AssetCode joins category2 and category4 with "+", so the two codes come back as one
        ' column.
        strSqlCommand = "SELECT debinv.category1 AS WorkOrderNo, (debinv.category2 + debinv.category4) AS AssetCode, debinv.ent_code_sale AS EntityCode, debinvline.comment AS ServiceCode"
        ' UnitCost is an average per line, for example ext_total 150 over qty_supplied 3 gives 50.
        ' The qty_supplied > 0 condition in the WHERE clause drops zero-quantity lines from the
        ' rows being divided.
        strSqlCommand += " , product.prod_code AS ItemCode,  debinvline.description AS ItemDescription, debinvline.qty_supplied as Qty, (debinvline.ext_total / debinvline.qty_supplied) as UnitCost"
        strSqlCommand += " , debinv.tran_Date AS DateEntered, debinv.invoice AS InvoiceNo, debinv.cust_po AS PONumber"
        strSqlCommand += " FROM PUB.debinv"
        strSqlCommand += " INNER JOIN PUB.debinvline ON debinv.Invoice=debinvline.Invoice"
        strSqlCommand += " INNER JOIN PUB.product ON debinvline.SKU=product.SKU"
        ' The placeholder count follows the number of split values, so the IN list has exactly one
        ' "?" per work order.
        Dim lstWorkOrderNo As List(Of String) = SplitWorkOrderList(strWorkOrderNoList)
        Dim sbPlaceholders As New System.Text.StringBuilder()
        For intIndex As Integer = 0 To lstWorkOrderNo.Count - 1
            If intIndex > 0 Then
                sbPlaceholders.Append(",")
            End If
            sbPlaceholders.Append("?")
        Next
        ' Only finalised invoices with a positive supplied quantity are returned, and only for the
        ' listed work orders.
        strSqlCommand += " WHERE debinv.Finalised=1 AND debinvline.qty_supplied >0 AND debinv.category1 IN (" & sbPlaceholders.ToString() & ")"
        Dim odtMoProInvoices As System.Data.DataTable
        Try
            Using ccnMoProConnection As New OdbcConnection(g_strMoProODBCConnectionString)
                ccnMoProConnection.Open()
                Using cmdMoProCommand As New OdbcCommand(strSqlCommand, ccnMoProConnection)
                    For intIndex As Integer = 0 To lstWorkOrderNo.Count - 1
                        ' ODBC matches "?" markers by position, not by name, so parameters must be
                        ' added in the same order as the placeholders.
                        cmdMoProCommand.Parameters.Add(New OdbcParameter("@category1_" & intIndex.ToString(), lstWorkOrderNo(intIndex)))
                    Next
                    Using dadMoProInvoices As Odbc.OdbcDataAdapter = New OdbcDataAdapter(cmdMoProCommand)
                        odtMoProInvoices = New DataTable("debinv")
                        dadMoProInvoices.Fill(odtMoProInvoices)
                    End Using
                End Using
                ccnMoProConnection.Close()
            End Using
        Catch excError As Exception
            Throw New System.ApplicationException("clsDbMoProInvoices.GetDbMoProInvoices: Error retrieving data from table ""debinv"": " & excError.Message, excError)
        End Try
        ' The table is only reached when Fill succeeded, since every failure path throws.
        Return odtMoProInvoices
    End Function

    'Splits a comma separated list of work order numbers (optionally in single quotes) into its values.
    Private Shared Function SplitWorkOrderList(ByVal strList As String) As List(Of String)
        Dim lstValues As New List(Of String)
        If strList Is Nothing Then
            Return lstValues
        End If
        Dim sbValue As New System.Text.StringBuilder()
        Dim blnInQuotes As Boolean = False
        Dim blnHasValue As Boolean = False
        Dim intPos As Integer = 0
        Do While intPos < strList.Length
            Dim chrCurrent As Char = strList(intPos)
            If blnInQuotes Then
                If chrCurrent = "'"c Then
                    ' Inside quotes, a doubled quote stands for one literal quote, and the extra
                    ' step skips its second half. A lone quote closes the value. If no closing
                    ' quote follows, the rest of the string, commas included, stays in the value.
                    If intPos + 1 < strList.Length AndAlso strList(intPos + 1) = "'"c Then
                        sbValue.Append("'"c)
                        intPos += 1
                    Else
                        blnInQuotes = False
                    End If
                Else
                    sbValue.Append(chrCurrent)
                End If
            ElseIf chrCurrent = "'"c Then
                blnInQuotes = True
                ' The opening quote already marks a value, so '' adds an empty string instead of
                ' being skipped.
                blnHasValue = True
            ElseIf chrCurrent = ","c Then
                If blnHasValue Then
                    lstValues.Add(sbValue.ToString())
                End If
                ' Clearing the buffer and flag at each comma starts the next value fresh.
                sbValue.Length = 0
                blnHasValue = False
            ElseIf Not Char.IsWhiteSpace(chrCurrent) Then
                sbValue.Append(chrCurrent)
                blnHasValue = True
            End If
            intPos += 1
        Loop
        ' The last value has no trailing comma, so it is added after the loop.
        If blnHasValue Then
            lstValues.Add(sbValue.ToString())
        End If
        Return lstValues
    End Function

End Class
