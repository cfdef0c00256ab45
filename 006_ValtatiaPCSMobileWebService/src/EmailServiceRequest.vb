Imports System.Net.Http
Imports System.Web.Http.Results

''' <summary>
''' Adds order, credit and acceptance data to the report request fields, with the signature kept as
''' raw bytes.
''' </summary>
Public Class EmailServiceRequest
    Inherits ReportServiceRequest

    Public Property OrderID As Long
    Public Property CreditID As Long
    Public Property AcceptedBy As String
    Public Property Signature As Byte()

End Class

Public Class EmailServiceResponse
    ''' <summary>
    ''' Always returns an empty 200 OK result and echoes nothing from the request.
    ''' </summary>
    Public Function Reponse() As ResponseMessageResult
        Dim objHttpResponseMessage As New HttpResponseMessage(Net.HttpStatusCode.OK)
        Return New ResponseMessageResult(objHttpResponseMessage)
    End Function
End Class
