''' <summary>
''' Shared helper functions module; clsDbWorkOrders.ListsAndTypedTable imports it. The helpers it
''' once held now sit in clsMethods, so it holds none.
''' </summary>
Public Module mdlFunctions
End Module
