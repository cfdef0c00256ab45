''' <summary>
''' Carries only the count of rows that an update reported as affected.
''' </summary>
Public Class WebServiceBulkUpdateResponse
    Public Property RowsAffected As Integer
End Class
