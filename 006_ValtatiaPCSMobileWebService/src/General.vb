' Gives back the calling member's name, which CallerMemberName fills in at each call site.
Imports System.Runtime.CompilerServices
Imports Valtatia.PCS.Mobile.Reporting
Imports Valtatia.Logging

Module General

    ''' <summary>
    ''' If a caller passes strCaller explicitly, that value is returned unchanged instead.
    ''' </summary>
    Public Function GetMethodName(<CallerMemberName> Optional strCaller As String = "") As String
        Return strCaller
    End Function

End Module
