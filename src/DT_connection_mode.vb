''' <summary>
''' How an instrument is reached.
''' </summary>
Public Enum DT_connection_mode
    USB
    ETH
End Enum
