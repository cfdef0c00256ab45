''' <summary>
''' Provides different modes for establishing a TCP connection
''' via the TCP Tunnel.
''' </summary>
Public Enum ConnectionMode
    ''' <summary>
    ''' A server connection is created for an already-existing underlying
    ''' forward connection.
    ''' </summary>
    Server
    ''' <summary>
    ''' The connection is established with a remote tunnel and then a
    ''' forward connection is established.
    ''' </summary>
    Client
End Enum
