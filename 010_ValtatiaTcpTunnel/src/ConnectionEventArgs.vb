' Carries a connection's source and destination endpoints, fixed at construction, to event
' handlers.
Imports System.Net

Public Class ConnectionEventArgs : Inherits EventArgs

#Region "Fields"

   Public ReadOnly SourceEndPoint As IPEndPoint
   Public ReadOnly DestEndPoint As IPEndPoint

#End Region

#Region "Constructor"

   Sub New(ByVal epSourceEndPoint As IPEndPoint, ByVal epDestEndPoint As IPEndPoint)
      SourceEndPoint = epSourceEndPoint
      DestEndPoint = epDestEndPoint
   End Sub

#End Region

End Class
