' Carries a Modbus error category alongside the message so callers can branch on ErrorType rather
' than parse text. The category is fixed at construction and has no setter.
Namespace Hardware.Modbus

    ''' <summary>
    ''' Exception that contains additional error information for Modbus communication
    ''' </summary>
    Public Class ModbusException
        Inherits Exception
#Region "Properties"
        Private _ErrorType As ModbusError
        Public ReadOnly Property ErrorType() As ModbusError
            Get
                Return _ErrorType
            End Get
        End Property
#End Region
#Region "Constructors"
        ''' <summary>
        ''' ErrorType stays at the ModbusError default value here.
        ''' </summary>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal errorTypeValue As ModbusError)
            MyBase.New(message)
            _ErrorType = errorTypeValue
        End Sub
#End Region
    End Class
End Namespace
