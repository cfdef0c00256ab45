' Holds the accumulated measurement for one tag path: how often it started, its summed duration
' and its share of the top-level total, changed only through Friend methods by PerformanceLog.
Namespace Performance

  ''' <summary>
  ''' Reprezentující jeden výsledek měření
  ''' </summary>
  Public Class PerformanceResult

    Private _hits As Integer

    Private _elapsed As TimeSpan

    Private _percentage As Decimal

    Public ReadOnly Property TagPath As String()

    Public ReadOnly Property Hits As Integer
      Get
        Return _hits
      End Get
    End Property

    Public ReadOnly Property Elapsed As TimeSpan
      Get
        Return _elapsed
      End Get
    End Property

    Public ReadOnly Property Percentage As Decimal
      Get
        Return _percentage
      End Get
    End Property

    Friend Sub New(tagPath() As String)
      Me.TagPath = tagPath
    End Sub

    ''' <summary>
    ''' Called once for each StartBlock of this path, while PerformanceLog holds its lock on the
    ''' results.
    ''' </summary>
    Friend Sub RecordHit()
      _hits += 1
    End Sub

    Friend Sub AddElapsed(elapsed As TimeSpan)
      _elapsed += elapsed
    End Sub

    Friend Sub SetPercentage(percentage As Decimal)
      _percentage = percentage
    End Sub

  End Class

End Namespace
