Namespace Hardware.Modbus

    ''' <summary>
    ''' Modbus RTU master. Builds each request frame (unit address, function, data, CRC-16/Modbus
    ''' low byte first), sends it through the byte transport a subclass provides (ModbusSerial) and
    ''' checks the reply's address, function and CRC. An exception reply from the unit is thrown as
    ''' a ModbusException carrying its ModbusError code.
    ''' </summary>
    Public MustInherit Class ModbusBase
#Region "Const"
        ''' <summary>
        ''' The CRC class feeds custom CRCs through an augmented register; this start value gives
        ''' the CRC-16/Modbus register start of &amp;HFFFF (check value &amp;H4B37 for "123456789").
        ''' </summary>
        Private Const CRC_MODBUS_AUGMENTED_INIT As UInteger = &HEAA8UI
        Private Const CRC_MODBUS_POLY As UInteger = &H8005UI
#End Region
#Region "Transport"
        Public MustOverride Sub Open()
        Public MustOverride Sub Close()
        Protected MustOverride Sub Send(ByVal messageBytes() As Byte)
        Protected MustOverride Sub Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer, timeoutMs As Integer)
        Protected MustOverride Sub ClearReceiveBuffer()
#End Region
#Region "Public methods"
        ''' <summary>
        ''' Function 04: reads count input registers from startAddress.
        ''' </summary>
        Public Function ReadInputRegisters(ByVal address As Byte, ByVal startAddress As UShort, ByVal count As UShort, ByVal timeoutMs As Integer) As UShort()
            Dim mmReply As ModbusMessage = SendReceive(New ModbusMessage(address, ModbusFunction.ReadInputRegisters, GetWords(startAddress, count)), timeoutMs)
            Dim aValues(count - 1) As UShort

            If mmReply.Data(0) <> count * 2 Then
                Throw New ModbusException("Unexpected register count in reply")
            End If
            For intIndex As Integer = 0 To count - 1
                aValues(intIndex) = CUShort((CInt(mmReply.Data(1 + intIndex * 2)) << 8) Or mmReply.Data(2 + intIndex * 2))
            Next
            Return aValues
        End Function

        ''' <summary>
        ''' Function 02: reads count discrete inputs from startAddress.
        ''' </summary>
        Public Function ReadDiscreteInputs(ByVal address As Byte, ByVal startAddress As UShort, ByVal count As UShort, ByVal timeoutMs As Integer) As Boolean()
            Dim mmReply As ModbusMessage = SendReceive(New ModbusMessage(address, ModbusFunction.ReadDiscreteInputs, GetWords(startAddress, count)), timeoutMs)
            Dim ablnValues(count - 1) As Boolean

            If mmReply.Data(0) <> (count + 7) \ 8 Then
                Throw New ModbusException("Unexpected input count in reply")
            End If
            ' Inputs are packed eight to a byte, the first input in the lowest bit.
            For intIndex As Integer = 0 To count - 1
                ablnValues(intIndex) = ((mmReply.Data(1 + intIndex \ 8) >> (intIndex Mod 8)) And 1) <> 0
            Next
            Return ablnValues
        End Function

        ''' <summary>
        ''' Function 05: sets one coil on (&amp;HFF00) or off (&amp;H0000). The unit echoes the request.
        ''' </summary>
        Public Sub WriteSingleCoil(ByVal address As Byte, ByVal coilAddress As UShort, ByVal state As Boolean, ByVal timeoutMs As Integer)
            SendReceive(New ModbusMessage(address, ModbusFunction.WriteSingleCoil, GetWords(coilAddress, If(state, &HFF00US, 0US))), timeoutMs)
        End Sub
#End Region
#Region "Framing"
        ''' <summary>
        ''' Sends one request and returns the reply, whose Data holds everything between the
        ''' function code and the CRC.
        ''' </summary>
        Protected Function SendReceive(ByVal mmRequest As ModbusMessage, ByVal timeoutMs As Integer) As ModbusMessage
            Dim abytFrame(mmRequest.Data.Length + 1) As Byte
            Dim intDataLength As Integer

            abytFrame(0) = mmRequest.Address
            abytFrame(1) = mmRequest.Func
            Array.Copy(mmRequest.Data, 0, abytFrame, 2, mmRequest.Data.Length)

            ClearReceiveBuffer()
            Send(AppendCrc(abytFrame))

            ' Address and function first; their values tell how long the rest is.
            Dim abytReply(2) As Byte
            Dim intReceived As Integer = 2
            Read(abytReply, 0, 2, timeoutMs)
            If (abytReply(1) And &H80) <> 0 Then
                intDataLength = 1
            ElseIf abytReply(1) <= ModbusFunction.ReadInputRegisters Then
                ' Read replies give their byte count first.
                Read(abytReply, 2, 1, timeoutMs)
                intReceived = 3
                intDataLength = 1 + abytReply(2)
            Else
                intDataLength = 4
            End If
            ReDim Preserve abytReply(intDataLength + 3)
            Read(abytReply, intReceived, abytReply.Length - intReceived, timeoutMs)

            If GetCrc(abytReply, abytReply.Length - 2) <> (abytReply(abytReply.Length - 2) Or (CInt(abytReply(abytReply.Length - 1)) << 8)) Then
                Throw New ModbusException("CRC error in reply")
            End If
            If abytReply(0) <> mmRequest.Address OrElse (abytReply(1) And &H7F) <> mmRequest.Func Then
                Throw New ModbusException("Reply does not match the request")
            End If
            If (abytReply(1) And &H80) <> 0 Then
                Throw New ModbusException(String.Format("Unit {0} answered function {1} with exception {2}", abytReply(0), mmRequest.Func, abytReply(2)), CType(abytReply(2), ModbusError))
            End If

            Dim abytData(intDataLength - 1) As Byte
            Array.Copy(abytReply, 2, abytData, 0, intDataLength)
            Return New ModbusMessage(abytReply(0), CType(abytReply(1), ModbusFunction), abytData)
        End Function

        ''' <summary>
        ''' CRC-16/Modbus of the first count bytes, computed with 001's CRC class.
        ''' </summary>
        Protected Shared Function GetCrc(ByVal abytData() As Byte, ByVal intCount As Integer) As UShort
            Dim crcModbus As New CRC()
            crcModbus.InitCustom(16, CRC_MODBUS_POLY, True, True, 0UI, CRC_MODBUS_AUGMENTED_INIT)
            For intIndex As Integer = 0 To intCount - 1
                crcModbus.crcNext(abytData(intIndex))
            Next
            Return CUShort(crcModbus.crc)
        End Function

        Private Shared Function AppendCrc(ByVal abytFrame() As Byte) As Byte()
            Dim abytResult(abytFrame.Length + 1) As Byte
            Dim usCrc As UShort = GetCrc(abytFrame, abytFrame.Length)
            Array.Copy(abytFrame, abytResult, abytFrame.Length)
            abytResult(abytFrame.Length) = CByte(usCrc And &HFF)
            abytResult(abytFrame.Length + 1) = CByte(usCrc >> 8)
            Return abytResult
        End Function

        ''' <summary>
        ''' Two 16-bit values, high byte first, as Modbus sends them.
        ''' </summary>
        Private Shared Function GetWords(ByVal usFirst As UShort, ByVal usSecond As UShort) As Byte()
            Return New Byte() {CByte(usFirst >> 8), CByte(usFirst And &HFF), CByte(usSecond >> 8), CByte(usSecond And &HFF)}
        End Function
#End Region
    End Class

End Namespace
