''' <summary>
''' The instruments found by a scan; the first number entries of devices are filled.
''' </summary>
Public Structure NI_devices
    Public number As Integer
    Public devices() As Device_data

    Public Sub initialize()
        number = 0
        ReDim devices(255)
    End Sub
End Structure
