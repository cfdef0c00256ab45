' Loads one product by code with a parameterized query that adds the category, product location
' and default pallet location descriptions. The result is returned as a DataTable named "Product".
' Any failure is rethrown as an ApplicationException that keeps the original as its inner
' exception.
Imports System.Data.SqlClient


Public Class PCSDBProduct
#Region "Get Product.."

	''' <summary>
	''' Loads a Product DataRow from the PCSDB Product table for the specified ProductCode provided in the ProductCode argument.
	''' </summary>
	Friend Shared Function GetProductDataTableByCode(
 ByVal scConnection As SqlConnection,
 ByVal strProductCode As String) As DataTable

		Dim dtProduct As DataTable

		Try
			' The LEFT JOINs keep the product row even when the related rows are missing, leaving
			' those columns DBNull. An unknown code gives zero rows, and several ProductAdditional
			' rows for one code give several rows.
			Dim strSql As String = "SELECT [Product].[fldProductCode], " &
		  "[Product].[fldProductEANBarcode], " &
		  "[Product].[fldProductDescription] , " &
		  "[ProductCategory].fldProductCategoryDescription, " &
		  "[ProductLocation].fldProductLocationDescription, " &
		  "[PalletLocation].fldPalletLocationDescription " &
		  "FROM [Product] " &
		  "LEFT JOIN [ProductLocation] ON [Product].fldProductLocationID = [ProductLocation].fldProductLocationID " &
		  "LEFT JOIN [ProductCategory] ON [Product].fldProductCategoryID = [ProductCategory].fldProductCategoryID " &
		  "LEFT JOIN [ProductAdditional] ON [Product].[fldProductCode] = [ProductAdditional].[ProductCode] " &
		  "LEFT JOIN [PalletLocation] ON [ProductAdditional].[ProductDefaultLocationID] = [PalletLocation].[fldPalletLocationID] " &
		  "WHERE [Product].[fldProductCode]=@fldProductCode"

			' The caller's connection is used; Fill opens and closes it only if it was closed.
			Using scmProduct As New SqlCommand(strSql, scConnection)
				' The parameter type is inferred from the String value.
				scmProduct.Parameters.Add(New SqlParameter("@fldProductCode", strProductCode))

				Using sdaProduct As New SqlDataAdapter(scmProduct)

					dtProduct = New DataTable("Product")
					sdaProduct.Fill(dtProduct)

				End Using
			End Using
		Catch ex As Exception
			Throw New ApplicationException("PCSDBProducts.GetProductDataTableByCode: Error retrieving data from table ""Product"": " & ex.Message, ex)
		End Try

		Return dtProduct

	End Function

#End Region
End Class
