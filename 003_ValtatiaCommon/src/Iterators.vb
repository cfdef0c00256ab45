' Shared iterators that lazily yield dates from a start up to, but never including, an end. One
' steps by any non-zero TimeSpan from the exact start; the others first truncate both ends to a
' whole second, minute, hour, day, month or year and step by that unit. Because the functions are
' iterators, nothing runs until enumeration, so the zero-span ArgumentException is thrown on the
' first MoveNext, not at the call. If the start is not before the end after truncation, the result
' is empty.
Imports Valtatia.Logging

'-----------------------------------------------------------------------------------------------
Public Class Iterators

   Shared Iterator Function SpansInDateRange(startDate As Date, endDate As Date, span As TimeSpan) As IEnumerable(Of Date)

      ' A zero span would never advance currDate, so the loop would not end.
      If span.Ticks = 0 Then
         Throw New ArgumentException("TimeSpan cannot be zero", "span")
      End If

      Dim currDate = startDate
      Do While currDate < endDate
         Yield currDate
         ' No truncation is done here. For example, 10:00 to 10:30 with a 10-minute span yields
         ' 10:00, 10:10 and 10:20.
         currDate += span
      Loop

   End Function

   '--------------------------------------------------------------------------------------------

   Shared Iterator Function SecondsInRange(startDate As Date, endDate As Date) As IEnumerable(Of Date)

      ' Rebuilding the Date drops fractions of a second and yields Kind Unspecified. For example,
      ' 10:00:00.700 to 10:00:03.200 yields 10:00:00, 10:00:01 and 10:00:02.
      startDate = New Date(startDate.Year, startDate.Month, startDate.Day, startDate.Hour, startDate.Minute, startDate.Second)
      endDate = New Date(endDate.Year, endDate.Month, endDate.Day, endDate.Hour, endDate.Minute, endDate.Second)

      Dim currDate = startDate
      Do While currDate < endDate
         Yield currDate
         currDate = currDate.AddSeconds(1)
      Loop
   End Function

   '--------------------------------------------------------------------------------------------

   Shared Iterator Function MinutesInRange(startDate As Date, endDate As Date) As IEnumerable(Of Date)

      ' Truncating the end drops a partial final minute: 10:00:30 to 10:02:10 yields 10:00 and
      ' 10:01.
      startDate = New Date(startDate.Year, startDate.Month, startDate.Day, startDate.Hour, startDate.Minute, 0)
      endDate = New Date(endDate.Year, endDate.Month, endDate.Day, endDate.Hour, endDate.Minute, 0)

      Dim currDate = startDate
      Do While currDate < endDate
         Yield currDate
         currDate = currDate.AddMinutes(1)
      Loop
   End Function

   '--------------------------------------------------------------------------------------------

   Shared Iterator Function HoursInRange(startDate As Date, endDate As Date) As IEnumerable(Of Date)

      ' Same rule per hour: 09:59 to 11:30 yields 09:00 and 10:00.
      startDate = New Date(startDate.Year, startDate.Month, startDate.Day, startDate.Hour, 0, 0)
      endDate = New Date(endDate.Year, endDate.Month, endDate.Day, endDate.Hour, 0, 0)

      Dim currDate = startDate
      Do While currDate < endDate
         Yield currDate
         currDate = currDate.AddHours(1)
      Loop
   End Function

   '--------------------------------------------------------------------------------------------

   Shared Iterator Function DaysInRange(startDate As Date, endDate As Date) As IEnumerable(Of Date)

      ' Using .Date keeps the original Kind, unlike the other functions. For example, Jan 1 15:00
      ' to Jan 3 09:00 yields Jan 1 and Jan 2.
      startDate = startDate.Date
      Dim currDate = startDate
      Do While currDate < endDate.Date
         Yield currDate
         currDate = currDate.AddDays(1)
      Loop
   End Function

   '--------------------------------------------------------------------------------------------

   Shared Iterator Function MonthsInRange(startDate As Date, endDate As Date) As IEnumerable(Of Date)

      ' Jan 15 to Mar 1 yields Jan 1 and Feb 1; the end month itself is never yielded.
      startDate = New Date(startDate.Year, startDate.Month, 1)
      endDate = New Date(endDate.Year, endDate.Month, 1)

      Dim currDate = startDate
      Do While currDate < endDate
         Yield currDate
         currDate = currDate.AddMonths(1)
      Loop
   End Function

   '--------------------------------------------------------------------------------------------

   Shared Iterator Function YearsInRange(startDate As Date, endDate As Date) As IEnumerable(Of Date)

      ' For example, mid-2020 to mid-2022 yields Jan 1 of 2020 and of 2021.
      startDate = New Date(startDate.Year, 1, 1)
      endDate = New Date(endDate.Year, 1, 1)

      Dim currDate = startDate
      Do While currDate < endDate
         Yield currDate
         currDate = currDate.AddYears(1)
      Loop
   End Function
End Class
