''' <summary>
''' Globals of the Stocktake Manager. The data classes (clsDbBranches, clsDbItemPickings,
''' clsDbItemPickingDetails) open every connection they own with g_strConnectionString, so the
''' program sets it once at start, e.g. from clsSettings.
''' </summary>
Friend Module mdlDeclaration

    ''' <summary>
    ''' SQL Server connection string of the Stocktake database.
    ''' </summary>
    Friend g_strConnectionString As String = ""

End Module
