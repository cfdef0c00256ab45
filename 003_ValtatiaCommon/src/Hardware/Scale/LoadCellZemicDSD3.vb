' Polls a load cell over a Modbus connection and also offers on-demand commands to it. Setting
' Enabled to True starts a System.Threading.Timer whose ReadTimerCallback reads 18 input registers
' every ReadRateMs, decodes them with ParseRegisters and raises ScaleReadingObtained for each
' normal reading. TakeReading does the same read on request and returns the decoded reading
' instead of raising the event. SetDigitalOut, PerformTare, PerformZero and ReadDigitalInput write
' coils or read a discrete input at the same Address, and every use of the connection is wrapped
' in _lock so timer reads and commands never overlap. Dispose stops the timer but leaves the
' connection open.
Imports System.Threading

Imports Valtatia.Common.Hardware.Modbus

Namespace Hardware.Scale
Public Class LoadCellZemicDSD3
   Implements IDisposable

#Region "Member Constants"
   ''' <summary>
   ''' Division sizes in raw counts, indexed by bits 4 to 7 of register 7, so indexes 12 to 15 are
   ''' rejected by ParseRegisters; for example, index 3 gives 10 counts.
   ''' </summary>
   Private Shared ReadOnly __divisionValues As Integer() = New Integer() {1, 2, 5, 10, 20, 50, 100, 200, 500, 1000, 2000, 5000}
#End Region

#Region "Member Events"
   Public Event ScaleReadingObtained As EventHandler(Of ScaleReadingEventArgs)
#End Region

#Region "Member Variables"
   ''' <summary>
   ''' Guards _connection, because the timer callback runs on a thread-pool thread at the same time
   ''' as callers of the public methods.
   ''' </summary>
   Private ReadOnly _lock As New Object
   Private ReadOnly _connection As ModbusBase
   Private _readTimer As Timer
   ''' <summary>
   ''' Poll period in milliseconds, and also the source of the read timeout (half of it, so 50 ms at
   ''' the default 100).
   ''' </summary>
   Private _readRateMs As Integer = 100
   Private _enabled As Boolean
   Private _disposed As Boolean
#End Region

#Region "Properties"
   ''' <summary>
   ''' Modbus unit address used for every request.
   ''' </summary>
   Public Property Address As Byte = 1

   Public Property ReadRateMs As Integer
      Get
         Return _readRateMs
      End Get
      Set(value As Integer)
         ' A new rate only reschedules a running timer; while disabled it is stored and used when
         ' Enabled next turns True.
         If value <> _readRateMs Then
            _readRateMs = value

            If _enabled Then
               _readTimer.Change(_readRateMs, _readRateMs)
            End If
         End If
      End Set
   End Property

   Public Property Enabled As Boolean
      Get
         Return _enabled
      End Get
      Set(value As Boolean)
         ' Only a real change of state acts, so setting True twice never creates a second timer;
         ' the first tick comes one period after enabling.
         If value AndAlso Not _enabled Then
            _enabled = value
            _readTimer = New Timer(AddressOf ReadTimerCallback, Nothing, _readRateMs, _readRateMs)

         ElseIf Not value AndAlso _enabled Then
            _enabled = value
            ' Disposing the timer stops further ticks, but a callback already running can still
            ' finish and raise the event.
            _readTimer?.Dispose()
            _readTimer = Nothing
         End If
      End Set
   End Property
#End Region

#Region "Constructors"
   ''' <summary>
   ''' The connection is stored as given and is not closed by Dispose.
   ''' </summary>
   Public Sub New(connection As ModbusBase)
      _connection = connection
   End Sub
#End Region

#Region "Methods"
   Public Sub SetDigitalOut(state As Boolean)

      SyncLock _lock
         ' Writes coil 0 with a 200 ms timeout.
         _connection.WriteSingleCoil(Address, 0, state, 200)
      End SyncLock
   End Sub

   '--------------------------------------------------------------------------------------------

   Public Function TakeReading() As ScaleReading

      Dim registers As UShort()

      ' Read the scale.
      SyncLock _lock
         ' The timeout is half the poll rate, for example 50 ms at 100 ms. Returns Nothing when
         ' status bit 4 is set, and throws on an unknown unit or division index.
         registers = _connection.ReadInputRegisters(Address, 0, 18, _readRateMs \ 2)
      End SyncLock

      ' Parse the registers.
      Return ParseRegisters(registers)

   End Function

   '--------------------------------------------------------------------------------------------

   Public Function PerformTare(Optional timeoutMs As Integer = 1000) As Boolean

      ' Times the whole tare attempt, including retries.
      Dim sw As New Stopwatch()

      sw.Start()

      ' The timeout is checked only at the start of each pass, so the total wait can exceed
      ' timeoutMs by one 200 ms write plus the 50 ms sleep.
      Do
         Try
            ' If the taring process times out, return false.
            If sw.Elapsed.TotalMilliseconds > timeoutMs Then Return False

            ' Sending the tare command and checking the return isn't a good combination.
            ' For this reason, this command will throw until it succeeds, indicating
            ' that taring is completed.
            SyncLock _lock
               _connection.WriteSingleCoil(Address, 8, True, 200)
            End SyncLock

            Return True

         Catch ex As ModbusException
            ' Only EquipmentFailure is retried. Any other Modbus error, and any non-Modbus
            ' exception, propagates to the caller.
            If ex.ErrorType = ModbusError.EquipmentFailure Then
               ' The sleep runs outside the SyncLock, so timer reads can use the connection
               ' between retries.
               Thread.Sleep(50)
            Else
               Throw
            End If
         End Try
      Loop

   End Function

   '--------------------------------------------------------------------------------------------

   Public Sub PerformZero()

      SyncLock _lock
         ' Writes coil 9 with a 200 ms timeout. Unlike PerformTare, this does not retry.
         _connection.WriteSingleCoil(Address, 9, True, 200)
      End SyncLock
   End Sub

   '--------------------------------------------------------------------------------------------

   Public Function ReadDigitalInput() As Boolean

      Dim registers As Boolean()

      ' Read the scale.
      SyncLock _lock
         ' Reads one discrete input at index 7 with a 200 ms timeout.
         registers = _connection.ReadDiscreteInputs(Address, 7, 1, 200)
      End SyncLock

      ' Turns a missing or empty result into an exception instead of an index error.
      If registers Is Nothing OrElse registers.Length < 1 Then
         Throw New Exception("Failed to read digital input")
      End If

      Return registers(0)
   End Function

   '--------------------------------------------------------------------------------------------

   Private Sub ReadTimerCallback(state As Object)

      ' Every exception is swallowed, including decode errors from ParseRegisters; the next tick
      ' simply tries again.
      Try
         Dim registers As UShort()

         ' Read the scale.
         SyncLock _lock
            registers = _connection.ReadInputRegisters(Address, 0, 18, _readRateMs \ 2)
         End SyncLock

         ' Parse the registers and raise the reading event.
         Dim reading = ParseRegisters(registers)

         ' Readings dropped here are those ParseRegisters returned as Nothing (status bit 4) and
         ' those with the Abnormal flag (bit 5). The event is raised on the timer thread.
         If reading IsNot Nothing AndAlso Not reading.Abnormal Then
            OnScaleReadingObtained(reading)
         End If
      Catch
         ' Ignore exceptions because requests will be retried.
      End Try
   End Sub
   ''' <summary>
   ''' Needs at least 8 registers: 0-1 gross, 2-3 tare, 4-5 net, 6 status, 7 division.
   ''' </summary>
   Private Function ParseRegisters(registers As UShort()) As ScaleReading

      ' If the reading is abnormal, return nothing.
      If ((registers(6) >> 4) And 1) <> 0 Then
         ParseRegisters = Nothing
         Exit Function
      End If

      ' Parse values.
      Dim gross As Integer = ReadInt(registers, 0)
      ' Each value is a signed 32-bit count, high word first; see ReadInt.
      Dim tare As Integer = ReadInt(registers, 2)
      Dim net As Integer = ReadInt(registers, 4)

      Dim statusWord As UShort = registers(6)
      Dim divisionWord As UShort = registers(7)

      ' Status bits 8 to 10 give the decimal places n (0 to 7), and the multiplier is 10^-n; for
      ' example, a status of 0x0200 gives n = 2 and a multiplier of 0.01.
      Dim multiplier = CType(Math.Pow(10, (-((statusWord >> 8) And 7))), Decimal)

      Dim unit As Decimal

      ' Status bits 12 to 15 select the unit factor: 0 gives 1 and 1 gives 0.001. For example, a
      ' gross count of 12345 with n = 2 becomes 123.45, or 0.12345 with unit 1.
      Select Case (statusWord >> 12) And 15

         Case 0
            unit = 1

         Case 1
            unit = 0.001D

         Case Else
            Throw New Exception($"Unsupported unit value returned from load cell: {(statusWord >> 12) And 15}")

      End Select

      ' Bits 4 to 7 of the division register hold the index into __divisionValues.
      Dim divisionIndex = (divisionWord >> 4) And 15

      If divisionIndex >= __divisionValues.Length Then
         Throw New Exception($"Invalid accuracy index returned from load cell: {divisionIndex}")
      End If

      Dim division = CType(__divisionValues(divisionIndex), Decimal)

      ' Status bits 0 to 3 and bit 5 become flags; bit 4 never reaches here set. AccuracyKg scales
      ' the division like the weights, so a division of 5 with n = 2 gives 0.05.
      Return New ScaleReading() With {
         .GrossWeightKg = gross * multiplier * unit,
         .TareKg = tare * multiplier * unit,
         .NetWeightKg = net * multiplier * unit,
         .Zero = ((statusWord >> 0) And 1) <> 0,
         .Stable = ((statusWord >> 1) And 1) <> 0,
         .Tared = ((statusWord >> 2) And 1) <> 0,
         .Overload = ((statusWord >> 3) And 1) <> 0,
         .Abnormal = ((statusWord >> 5) And 1) <> 0,
         .AccuracyKg = division * multiplier * unit
      }

   End Function

   '--------------------------------------------------------------------------------------------

   Private Shared Function ReadInt(registers As UShort(), offset As Integer) As Integer

      ' Word order is swapped into little-endian bytes, so on a little-endian machine registers
      ' 0x0001 and 0x86A0 give 100000, and 0xFFFF, 0xFFFF gives -1.
      Return BitConverter.ToInt32(New Byte() {
      CByte((registers(offset + 1) >> 0) And 255),
      CByte((registers(offset + 1) >> 8) And 255),
      CByte((registers(offset) >> 0) And 255),
      CByte((registers(offset) >> 8) And 255)
   }, 0)
   End Function

   '--------------------------------------------------------------------------------------------

   Private Sub OnScaleReadingObtained(reading As ScaleReading)

      ' Handlers run synchronously, on the timer thread for polled readings, after _lock has been
      ' released.
      RaiseEvent ScaleReadingObtained(Me, New ScaleReadingEventArgs(reading))
   End Sub

#End Region

#Region "IDisposable Implementation"
   ''' <summary>
   ''' Cleanup covers only the timer; _disposed makes repeated calls do nothing.
   ''' </summary>
   Protected Overridable Sub Dispose(disposing As Boolean)
      If Not _disposed Then
         If disposing Then
            _enabled = False

            _readTimer?.Dispose()
            _readTimer = Nothing

         End If
         _disposed = True
      End If
   End Sub

   ''' <summary>
   ''' This code added by Visual Basic to correctly implement the disposable pattern.
   ''' </summary>
   Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) 
      ' above.
      Dispose(True)
      GC.SuppressFinalize(Me)
   End Sub
#End Region
End Class

'-----------------------------------------------------------------------------------------------

Public Class ScaleReadingEventArgs
   Inherits EventArgs

#Region "Properties"
   Public ReadOnly Property Reading As ScaleReading
#End Region

#Region "Constructors"
   ''' <summary>
   ''' Friend, so only code in this assembly creates these arguments.
   ''' </summary>
   Friend Sub New(readingValue As ScaleReading)
      Reading = readingValue
   End Sub
#End Region
End Class

'===============================================================================================

Public Class ScaleReading

#Region "Member Variables"
   ''' <summary>
   ''' The weights are in kilograms after ParseRegisters applies the decimal multiplier and unit
   ''' factor.
   ''' </summary>
   Public GrossWeightKg As Decimal
   Public TareKg As Decimal
   Public NetWeightKg As Decimal
   Public [Zero] As Boolean
   Public Stable As Boolean
   Public Tared As Boolean
   Public Overload As Boolean
   Public Abnormal As Boolean
   Public AccuracyKg As Decimal
#End Region
End Class

End Namespace
