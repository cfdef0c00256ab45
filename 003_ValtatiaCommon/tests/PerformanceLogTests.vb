Imports Valtatia.Common.Performance

Public Class PerformanceLogTests

    <Fact>
    Public Sub BlockEndedAfterAClearLeavesLaterBlocksAtTheTop()
        Dim plLog As New PerformanceLog()

        ' Load starts before ClearTimings and ends after it, yet must not stay open as a parent.
        ' That leaves Save as the only top-level timing.
        plLog.StartBlock("Load")
        plLog.ClearTimings()
        plLog.EndBlock("Load")
        plLog.StartBlock("Save")
        plLog.EndBlock("Save")

        Assert.Equal({"Save"}, plLog.GetTiming().Single().TagPath)
    End Sub

End Class
