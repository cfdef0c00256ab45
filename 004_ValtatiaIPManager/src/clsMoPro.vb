' Builds one sales-order XML file per work order and drops it into a MoPro e-gateway inbox folder.
' The caller passes header values and a DataTable whose rows carry ItemNumber, ServiceCode and
' Qty. The method derives the order number and user-defined fields, adds one OrderLine per row,
' parses the text as XML and saves it in the inbox. The only state is the purchase-order prefix
' given to the constructor, which goes in front of every order number.
Imports System.Text
Imports System.Xml
Imports System.IO


Public Class clsMoPro

    Private m_strMoProEGatewayPrefixPO As String = "EXI"

    Public Sub New(ByVal strMoProEGatewayPrefixPO As String)
        m_strMoProEGatewayPrefixPO = strMoProEGatewayPrefixPO
    End Sub

    ''' <summary>
    ''' Returns False without writing anything when the detail table has no rows or the inbox folder
    ''' does not exist. Returns True after the file is saved, and throws any other failure to the
    ''' caller.
    ''' </summary>
    Public Function CreateSaleOrderXML(ByVal strEGateWayInboxPath As String, ByVal strWOLabelHeader As String, ByVal strAutoID As String, ByVal strPurchaseOrderNo As String, ByVal strEntityCode As String, ByVal strAccountNumber As String, ByVal strWorkOrderNo As String, ByVal strAssetCode As String, ByVal dtimeWorkOrder As Date, ByVal dtWorkOrderDetail As DataTable) As Boolean

        Dim strMoProOrderNumber As String

        Try

            'Split Asset Number and pass on last segment to MoPro-Field4(aZoneNo)
            Dim arrAssetNos() As String = clsMethods.SplitStringToArray(strAssetCode, 8)
            ' An empty asset code gives an empty array, so this index throws. Asset code and work
            ' order number must therefore be non-empty, even in cases where the method would later
            ' return False.
            Dim strAssetCodeHeader As String = arrAssetNos(0)
            Dim strAssetCodeDetail As String = ""
            ' Only the second 8-character chunk goes to Field4. Characters past the 16th still
            ' appear in OrderInstructions1 and ShippingInstructions, but in no user field.
            If arrAssetNos.Length > 1 Then
                strAssetCodeDetail = arrAssetNos(1).Trim
            End If

            'Split Work Order Number and pass on last segment to MoPro-Field5(aEndsWith)
            Dim arrWONOS() As String = clsMethods.SplitStringToArray(strWorkOrderNo, 8)
            ' "WO1234567890" gives Field1 "WO123456" and Field5 "7890".
            Dim strWorkOrderNoHeader As String = arrWONOS(0)
            Dim strWorkOrderNoDetail As String = ""
            If arrWONOS.Length > 1 Then
                strWorkOrderNoDetail = arrWONOS(1).Trim
            End If

            Dim intLineCount As Integer = dtWorkOrderDetail.Rows.Count
            Dim blnPathExists As Boolean = Directory.Exists(strEGateWayInboxPath)

            If intLineCount = 0 Or Not blnPathExists Then
                Return False
            End If

            ' Prefix "EXI" with auto ID "42" gives "EXI0000000042". An ID of 10 or more characters
            ' is used unchanged.
            strMoProOrderNumber = m_strMoProEGatewayPrefixPO & strAutoID.PadLeft(10, "0"c)

            Dim docXML As New System.Xml.XmlDocument
            Dim sbXML As New StringBuilder
            sbXML.Append("<MoPro>")
            sbXML.AppendLine("<Order>")
            sbXML.AppendLine("<OrderDetail>")
            sbXML.AppendLine("<OrderMode>N</OrderMode>")
            sbXML.AppendLine("<OrderNumber>" & strMoProOrderNumber & "</OrderNumber>")
            sbXML.AppendLine("<OrderType>E</OrderType>")
            ' Order date and ship date both take the work order time, written as local time with
            ' no zone suffix.
            sbXML.AppendLine("<OrderDate>" & dtimeWorkOrder.ToString("yyyy-MM-ddTHH:mm:ss") & "</OrderDate>")
            sbXML.AppendLine("<OrderShipDate>" & dtimeWorkOrder.ToString("yyyy-MM-ddTHH:mm:ss") & "</OrderShipDate>")

            ' A blank account number leaves out the whole AccountNumber element.
            If strAccountNumber.Trim.Length > 0 Then
                sbXML.AppendLine("<AccountNumber>" & strAccountNumber.Trim & "</AccountNumber>")
            End If

            sbXML.AppendLine("<EntityCode>" & strEntityCode & "</EntityCode>")
            sbXML.AppendLine("<QuoteNumber></QuoteNumber>")
            sbXML.AppendLine("<OrderInstructions1>" & strWOLabelHeader & strWorkOrderNo & ", Asset No: " & strAssetCode & "</OrderInstructions1>")
            sbXML.AppendLine("<OrderInstructions2>" & strPurchaseOrderNo & "</OrderInstructions2>")
            sbXML.AppendLine("<NumberOfLines>" & intLineCount & "</NumberOfLines>")

            sbXML.AppendLine("<UserDefined>")
            sbXML.AppendLine("<Field1>" & strWorkOrderNoHeader & "</Field1>")
            sbXML.AppendLine("<Field2>" & strAssetCodeHeader & "</Field2>")
            sbXML.AppendLine("<Field3>" & strAutoID & "</Field3>")

            If strAssetCodeDetail.Trim.Length > 0 Then sbXML.AppendLine("<Field4>" & strAssetCodeDetail & "</Field4>")
            If strWorkOrderNoDetail.Trim.Length > 0 Then sbXML.AppendLine("<Field5>" & strWorkOrderNoDetail & "</Field5>")

            sbXML.AppendLine("</UserDefined>")
            sbXML.AppendLine("</OrderDetail>")
            sbXML.AppendLine("<Delivery>")
            sbXML.AppendLine("<Freight>")
            sbXML.AppendLine("<ShippingInstructions>" & strWorkOrderNo & "-" & strAssetCode & "</ShippingInstructions>")
            sbXML.AppendLine("</Freight>")

            ' LineNumber counts from 1 and follows the row order of the table.
            For intDetailCount As Integer = 0 To intLineCount - 1
                Dim drDetail As DataRow = dtWorkOrderDetail.Rows(intDetailCount)

                ' Appending "" turns a DBNull cell into an empty string. Qty has no such step, so
                ' a DBNull quantity makes CDec throw.
                Dim strItemNumber As String = drDetail("ItemNumber") & ""
                Dim strServiceCode As String = drDetail("ServiceCode") & ""
                Dim decQty As Decimal = CDec(drDetail("Qty"))

                sbXML.AppendLine("<OrderLine>")
                sbXML.AppendLine("<LineNumber>" & intDetailCount + 1 & "</LineNumber>")
                sbXML.AppendLine("<SupplierProductCode>" & strItemNumber.Trim & "</SupplierProductCode>")
                ' N0 drops the decimals and adds the current culture's group separator, so 1234.6
                ' becomes "1,235" under en-US.
                sbXML.AppendLine("<Quantity>" & decQty.ToString("N0") & "</Quantity>")
                sbXML.AppendLine("<Comment>" & strServiceCode & "</Comment>")
                sbXML.AppendLine("</OrderLine>")
            Next

            sbXML.AppendLine("</Delivery>")
            sbXML.AppendLine("</Order>")
            sbXML.AppendLine("</MoPro>")

            ' Parsing the built text before saving means only well-formed XML reaches the inbox. A
            ' parse error throws, and no file is created.
            docXML.LoadXml(sbXML.ToString)
            ' The file is named after the work order number and the padded auto ID, so sending the
            ' same pair again overwrites the earlier file.
            docXML.Save(strEGateWayInboxPath & "\" & strWorkOrderNo & "-" & strAutoID.PadLeft(10, "0"c) & ".xml")

        Catch ex As Exception
            Throw ex
        End Try

        Return True

    End Function

End Class
