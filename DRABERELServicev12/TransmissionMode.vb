''' <summary>
''' Three transmission modes with explicit values 0, 1 and 2.
''' </summary>
Friend Enum TransmissionMode
    DOMAIN = 0
    WORKGROUP = 1
    TCPIP = 2
End Enum
