''' <summary>
''' One instrument: how the form connects to it, and what a discovery answer tells of it.
''' </summary>
Public Structure Device_data
    Public ConnectionMode As DT_connection_mode
    Public SerialNumber As String
    Public IPAddress As String
    Public mac_address() As Byte
    Public ip_address() As Byte
    Public HW_code() As Byte
    Public serial_number() As Byte
    Public pic_version_high As Byte
    Public pic_version_low As Byte
    Public UDP_port As UInteger
    Public TCP_port As UInteger

    Public Sub initialize()
        ReDim mac_address(5)
        ReDim ip_address(3)
        ReDim HW_code(3)
        ReDim serial_number(7)
    End Sub
End Structure
