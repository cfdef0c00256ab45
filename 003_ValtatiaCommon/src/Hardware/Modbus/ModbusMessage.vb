' Plain container for one Modbus frame: slave address, function code and payload bytes, held in
' public fields with no validation.
Namespace Hardware.Modbus

    Public Class ModbusMessage
        Public Address As Byte
        Public Func As ModbusFunction
        Public Data() As Byte

        Public Sub New()

        End Sub

        Public Sub New(ByVal addressValue As Byte, ByVal funcValue As ModbusFunction, ByVal dataValue() As Byte)
            Address = addressValue
            Func = funcValue
            Data = dataValue
        End Sub
    End Class
End Namespace
