' Measures nested, timed blocks of work. StartBlock and EndBlock walk a tree of running
' stopwatches that follows the current tag path. Each path's hit count and summed duration build
' up in a flat dictionary of PerformanceResult objects. Calls should pair by tag, and EndBlock
' closes the last matching tag and drops any inner blocks still open. GetTiming takes a snapshot
' of the results and fills in each one's share of the top-level total. The three report methods
' render that snapshot as HTML, text or a DataTable.
Imports System.Net
Imports System.Text
Imports Valtatia.Common.Formatting

Namespace Performance

  ''' <summary>
  ''' Zajišťuje zaznamenávání časů provedení jednotlivých akcí do stromové struktury
  ''' </summary>
  Public Class PerformanceLog

    ''' <summary>
    ''' Poskytuje úložiště pro jednotlivé záznamy
    ''' </summary>
    Private Class PerformanceLogStorage

      ''' <summary>
      ''' Tags of the blocks now open, outermost first; every start and end assigns a new list
      ''' instead of editing this one in place.
      ''' </summary>
      Private _CurrentTagPath As New List(Of String)()

      Public Property CurrentTagPath() As List(Of String)
        Get
          Return _CurrentTagPath
        End Get
        Set
          _CurrentTagPath = Value
        End Set
      End Property

      ''' <summary>
      ''' Root level of the entry tree; each entry's ChildEntries holds the blocks opened inside it,
      ''' one node per tag at each level.
      ''' </summary>
      Private ReadOnly _Entries As New Dictionary(Of String, PerformanceLogEntry)

      Public ReadOnly Property Entries() As Dictionary(Of String, PerformanceLogEntry)
        Get
          Return _Entries
        End Get
      End Property

    End Class

    ''' <summary>
    ''' Reprezentuje záznam pro jeden bod
    ''' </summary>
    Private Class PerformanceLogEntry

      ''' <summary>
      ''' The dictionary this entry is stored in, so EndBlock can remove it, together with all its
      ''' nested entries, by its tag.
      ''' </summary>
      Public ReadOnly Property Parent() As Dictionary(Of String, PerformanceLogEntry)

      Public ReadOnly Property Tag() As String

      ''' <summary>
      ''' Timing starts when the entry is constructed, so creating an entry is also the start of its
      ''' block.
      ''' </summary>
      Public ReadOnly Property Stopwatch() As Stopwatch = Stopwatch.StartNew()

      Public ReadOnly Property ChildEntries() As New Dictionary(Of String, PerformanceLogEntry)

      Public Sub New(parent As Dictionary(Of String, PerformanceLogEntry), tag As String)
        Me.Parent = parent
        Me.Tag = tag
      End Sub

    End Class


    ''' <summary>
    ''' Accumulated results keyed by GetResultKey of the tag path; they outlive entry removal and
    ''' are emptied only by clearing.
    ''' </summary>
    Private ReadOnly _timings As New Dictionary(Of String, PerformanceResult)

    ''' <summary>
    ''' Locked separately from _timings; the only nested locking, in GetTiming, takes _timings first
    ''' and then _storage.
    ''' </summary>
    Private ReadOnly _storage As New PerformanceLogStorage()

    ''' <summary>
    ''' Označí začátek akce s daným tagem
    ''' </summary>
    ''' <param name="tag">identifikace akce</param>
    Public Sub StartBlock(tag As String)
      Dim newTagPath As List(Of String)
      Dim newEntry As PerformanceLogEntry
      Dim result As PerformanceResult = Nothing

      SyncLock _storage

        newTagPath = New List(Of String)()
        newTagPath.AddRange(_storage.CurrentTagPath)
        newTagPath.Add(tag)

        ' If an entry for this path is found, a stopped stopwatch restarts from zero, while a
        ' running one keeps its earlier start.
        newEntry = GetEntryByTagPath(newTagPath, _storage)

        If newEntry Is Nothing Then
          ' Also creates any missing ancestors, each with its own fresh stopwatch, for example
          ' when entries were cleared while blocks were still open.
          CreateEntryByTagPath(newTagPath, _storage)
        Else
          If (Not newEntry.Stopwatch.IsRunning) Then
            newEntry.Stopwatch.Reset()
            newEntry.Stopwatch.Start()
          End If
        End If

        ' The new block becomes the innermost open block, so later StartBlock calls nest under it.
        _storage.CurrentTagPath = newTagPath
      End SyncLock

      ' Hits are counted when a block starts, but elapsed time is added only when it ends, so a
      ' block still open shows a hit with no time.
      Dim resultKey As String = GetResultKey(newTagPath)

      SyncLock _timings
        If Not _timings.TryGetValue(resultKey, result) Then
          result = New PerformanceResult(newTagPath.ToArray())

          _timings.Add(resultKey, result)
        End If

        result.RecordHit()
      End SyncLock
    End Sub

    ''' <summary>
    ''' Označí konec akce s daným tagem
    ''' </summary>
    ''' <param name="tag">identifikace akce</param>
    Public Sub EndBlock(tag As String)
      Dim entryIndex As Integer
      Dim newTagPath As List(Of String)
      Dim newEntry As PerformanceLogEntry
      Dim result As PerformanceResult = Nothing

      SyncLock _storage
        ' Ending a tag that is not open does nothing and records nothing.
        If Not _storage.CurrentTagPath.Contains(tag) Then
          Return
        End If

        ' With a repeated tag the innermost one is closed: path [A, B, A] with EndBlock(A) gives
        ' index 2.
        entryIndex = _storage.CurrentTagPath.LastIndexOf(tag)

        ' Inner blocks opened after the closed one are dropped: path [A, B, C] with EndBlock(B)
        ' stops B, removes its subtree including C, and leaves [A]; C gets no elapsed time.
        newTagPath = _storage.CurrentTagPath.Take(entryIndex + 1).ToList()
        newEntry = GetEntryByTagPath(newTagPath, _storage)

        If newEntry Is Nothing Then
          ' Pokud z nějakého důvodu ještě není
          _storage.CurrentTagPath = _storage.CurrentTagPath.Take(entryIndex).ToList()
          ' Blocks whose entries were cleared by ClearTimings or GetTiming(True) while open end
          ' here, and their time is not recorded.
          Return
        End If

        newEntry.Stopwatch.Stop()
        ' Removing the node from its parent also discards every nested entry, so the next
        ' StartBlock of this path creates a fresh entry.
        newEntry.Parent.Remove(newEntry.Tag)

        _storage.CurrentTagPath = _storage.CurrentTagPath.Take(entryIndex).ToList()
      End SyncLock

      Dim resultKey As String = GetResultKey(newTagPath)

      SyncLock _timings
        If Not _timings.TryGetValue(resultKey, result) Then
          result = New PerformanceResult(newTagPath.ToArray())

          _timings.Add(resultKey, result)
        End If

        ' The stopwatch was stopped before the storage lock was released, so its value no longer
        ' changes. Repeated runs add up: 40 ms and 60 ms give 100 ms.
        result.AddElapsed(newEntry.Stopwatch.Elapsed)
      End SyncLock
    End Sub

    ''' <summary>
    ''' Získá výsledky časových záznamů
    ''' </summary>
    ''' <param name="clearTimings">Určuje, zda bude vymazán seznam záznamů akcí (Default: False)</param>
    ''' <returns>Vrací pole záznamů o akci</returns>
    Public Function GetTiming(Optional clearTimings As Boolean = False) As List(Of PerformanceResult)
      Dim result As List(Of PerformanceResult)

      ' Sumary přes 1. úrovně
      Dim total As TimeSpan = TimeSpan.Zero

      SyncLock _timings
        ' The list is new, but the PerformanceResult objects are shared with _timings, so
        ' SetPercentage below also changes the stored results, and later blocks keep adding to
        ' them unless they are cleared.
        result = _timings.Values.ToList()

        If clearTimings Then
          _timings.Clear()

          SyncLock (_storage)
            ' The current tag path is kept, so blocks open at this point can still be ended, but
            ' they find no entry and record no time.
            _storage.Entries.Clear()
          End SyncLock
        End If
      End SyncLock

      ' Vypocti total pro prvni uroven
      For Each Pr In result
        ' Only top-level paths form the total, since nested blocks run within their parent's time.
        If Pr.TagPath.Length = 1 Then
          total += Pr.Elapsed
        End If
      Next

      ' The small threshold avoids dividing by a zero total. With top-level A at 2 s and B at 6 s
      ' the total is 8 s, so A gets 0.25 and A's child C at 1 s gets 0.125.
      If total.TotalSeconds > 0.0000001 Then
        ' Vypocti procentualni zastoupeni 
        For Each Pr In result
          Pr.SetPercentage(Pr.Elapsed.TotalSeconds / total.TotalSeconds)
        Next
      Else
        For Each Pr In result
          Pr.SetPercentage(0)
        Next
      End If

      Return result
    End Function

    ''' <summary>
    ''' Vymaže seznam záznamů o akcích
    ''' </summary>
    Public Sub ClearTimings()
      SyncLock _storage
        _storage.Entries.Clear()
      End SyncLock

      SyncLock _timings
        _timings.Clear()
      End SyncLock
    End Sub

    ''' <summary>
    ''' Vrací tabulku záznamu o akcích ve formátu HTML
    ''' </summary>
    ''' <param name="clearTimings">Určuje, zda bude vymazán seznam záznamů akcí (Default: False)</param>
    ''' <returns>Vrací tabulku záznamu</returns>
    Public Function GetTimingHtmlReport(Optional clearTimings As Boolean = False) As String
      Dim sb As New StringBuilder()
      ' Clearing, if requested, happens inside GetTiming before the table is built.
      Dim timings As List(Of PerformanceResult) = GetTiming(clearTimings)
      Dim total As New TimeSpan(0)

      sb.AppendLine("<table border=""1"" cellspacing=""0"" cellpadding=""3"" style=""border-collapse: collapse"">")
      sb.AppendLine("  <thead>")
      sb.AppendLine("    <tr>")
      sb.AppendLine("      <th>Path</th>")
      sb.AppendLine("      <th>Hits</th>")
      sb.AppendLine("      <th>Elapsed</th>")
      sb.AppendLine("      <th style=""text-align: right"">%</th>")
      sb.AppendLine("    </tr>")
      sb.AppendLine("  </thead>")
      sb.AppendLine("  <tbody>")

      For Each pr As PerformanceResult In timings
        sb.AppendLine("    <tr>")
        ' Tags are caller text, so they are HTML-encoded before being placed in the cell.
        sb.AppendLine(String.Format("      <td>{0}</td>", WebUtility.HtmlEncode(String.Join(" ➤ ", pr.TagPath))))
        sb.AppendLine(String.Format("      <td style=""text-align: right"">{0}</td>", pr.Hits))
        sb.AppendLine(String.Format("      <td>{0}</td>", pr.Elapsed.ToString("G")))
        sb.AppendLine(String.Format("      <td style=""text-align: right"">{0}</td>", pr.Percentage.ToString("P2")))
        sb.AppendLine("    </tr>")

        ' Vypocti total pro prvni uroven
        If pr.TagPath.Length = 1 Then
          ' Recomputes the same top-level total that GetTiming used for percentages, for the
          ' footer row.
          total += pr.Elapsed
        End If
      Next

      sb.AppendLine("    <tr>")
      sb.AppendLine("      <td><b>Total</b></td>")
      sb.AppendLine("      <td></td>")
      sb.AppendLine(String.Format("      <td>{0}</td>", total.ToString("G")))
      sb.AppendLine("      <td style=""text-align: right"">-</td>")
      sb.AppendLine("    </tr>")

      sb.Append("  </tbody>")
      sb.Append("</table>")

      Return sb.ToString()
    End Function

    ''' <summary>
    ''' Vrací tabulku záznamu o akcích ve formátu string
    ''' </summary>
    ''' <param name="clearTimings">Určuje, zda bude vymazán seznam záznamů akcí (Default: False)</param>
    ''' <param name="useUnicode">Určuje, zda se mají používat UTF-8 znaky pro formátování (Default: False)</param>
    ''' <returns>Vrací tabulku záznamu</returns>
    Public Function GetTimingStringReport(Optional clearTimings As Boolean = False, Optional useUnicode As Boolean = False) As String
      Dim timings = GetTiming(clearTimings)
      Dim total = New TimeSpan(0)
      Dim rows As New List(Of String())

      Dim headers As String() = {"Path", "Hits", "Elapsed", "Percentage"}

      For Each pr In timings
        rows.Add(New String() {
                 String.Join(" > ", pr.TagPath),
                 pr.Hits.ToString(),
                 pr.Elapsed.ToString("G"),
                 pr.Percentage.ToString("P2")
                 })

        ' Vypocti total pro prvni uroven
        If (pr.TagPath.Length = 1) Then
          total = total + pr.Elapsed
        End If
      Next

      Dim footersValues As String() = {
            "Total",
            String.Empty,
            total.ToString("G"),
            "-"
            }

      Dim formatter As New StringTableFormatter() With {
          .UseUnicode = useUnicode
        }

      ' The final array holds one flag per column, set only for Hits and Percentage.
      Return formatter.FormatStringTable(
                    headers,
                    rows,
                    footersValues,
                    {False, True, False, True})
    End Function

    ''' <summary>
    ''' Vrací tabulku záznamu o akcích ve formátu DataTable
    ''' </summary>
    ''' <param name="clearTimings">Určuje, zda bude vymazán seznam záznamů akcí (Default: False)</param>
    ''' <returns>Vrací tabulku záznamu</returns>
    Public Function GetTimingTable(Optional clearTimings As Boolean = False) As DataTable
      Dim timings As List(Of PerformanceResult) = GetTiming(clearTimings)
      Dim Tbl As New DataTable()

      Tbl.Columns.Add(New DataColumn("Path", GetType(String)))
      Tbl.Columns.Add(New DataColumn("Hits", GetType(Integer)))
      Tbl.Columns.Add(New DataColumn("Elapsed", GetType(TimeSpan)))
      Tbl.Columns.Add(New DataColumn("Percentage", GetType(Decimal)))

      For Each pr As PerformanceResult In timings
        ' Percentage stays a fraction (0.25 for 25 %), and unlike the other two reports no total
        ' row is added.
        Tbl.Rows.Add(String.Join(" ➤ ", pr.TagPath), pr.Hits, pr.Elapsed, pr.Percentage)
      Next

      Return Tbl
    End Function

    Private Shared Function GetResultKey(path As List(Of String)) As String
      ' Joining with a null character keeps [a b] and [a, b] apart, because spaces or other
      ' separators inside tags cannot merge two paths.
      Return String.Join(vbNullChar, path)
    End Function

    ''' <summary>
    ''' Follows the path from the root, one level per tag; returns Nothing if any level is missing,
    ''' and also for an empty path.
    ''' </summary>
    Private Shared Function GetEntryByTagPath(tagPath As List(Of String), storage As PerformanceLogStorage) As PerformanceLogEntry
      Dim currEntries As Dictionary(Of String, PerformanceLogEntry) = storage.Entries
      Dim newEntry As PerformanceLogEntry = Nothing

      For Each Tag As String In tagPath
        If Not currEntries.TryGetValue(Tag, newEntry) Then
          Return Nothing
        Else
          currEntries = newEntry.ChildEntries
        End If
      Next

      Return newEntry
    End Function

    ''' <summary>
    ''' Walks the path like GetEntryByTagPath but adds each missing node; existing nodes keep their
    ''' running stopwatches, and the node for the last tag is returned.
    ''' </summary>
    Private Shared Function CreateEntryByTagPath(tagPath As List(Of String), storage As PerformanceLogStorage) As PerformanceLogEntry
      Dim currEntries As Dictionary(Of String, PerformanceLogEntry) = storage.Entries
      Dim newEntry As PerformanceLogEntry = Nothing

      For Each Tag As String In tagPath
        If Not currEntries.TryGetValue(Tag, newEntry) Then
          newEntry = New PerformanceLogEntry(currEntries, Tag)

          currEntries.Add(Tag, newEntry)
        End If

        currEntries = newEntry.ChildEntries
      Next

      Return newEntry
    End Function

  End Class

End Namespace
