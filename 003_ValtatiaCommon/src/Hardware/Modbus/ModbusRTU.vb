' Gives the Modbus exception codes, with zero for no error, and the standard function codes as
' named enums.
Namespace Hardware.Modbus

    Public Enum ModbusError As Integer
        NoError = 0
        IllegalFunction = 1
        IllegalDataAddress = 2
        IllegalDataValue = 3
        EquipmentFailure = 4
    End Enum

    ''' <summary>
    ''' Byte-sized so each member converts straight to the function-code byte of a Modbus frame.
    ''' </summary>
    Public Enum ModbusFunction As Byte
        ReadCoils = &H1
        ReadDiscreteInputs = &H2
        ReadHoldingRegisters = &H3
        ReadInputRegisters = &H4
        WriteSingleCoil = &H5
        WriteSingleRegister = &H6
        WriteMultipleCoils = &HF
        WriteMultipleRegisters = &H10
    End Enum

End Namespace
