' STAND-IN for the maker's USB (FTDI) library, which is not available here. It lists one
' instrument, described by the model name the program looks for, when the environment variable
' USB_INSTRUMENT_SN names its serial number, and none otherwise; an opened connection reads and
' writes the registers of that one instrument (RegisterModel).
Namespace NiUsbFTDI
    Public Class FPGA_FTPI
        Public Structure FTDIDevices
            Public Description As String
            Public SN As String
        End Structure

        Public Const ModelName As String = "DT5770"
        ''' <summary>The one instrument on the bus, the same for every connection in the process; a new one is a power cycle.</summary>
        Public Shared Instrument As New RegisterModel
        Private Opened As Boolean

        Public Sub Enumerate(ByRef dl() As FTDIDevices)
            Dim sn As String = Environment.GetEnvironmentVariable("USB_INSTRUMENT_SN")
            If String.IsNullOrEmpty(sn) Then Return
            dl(0).Description = ModelName
            dl(0).SN = sn
        End Sub
        Public Function Open(ByVal SN As String) As Boolean
            Dim found(0) As FTDIDevices
            Enumerate(found)
            Opened = Not String.IsNullOrEmpty(SN) AndAlso SN = found(0).SN
            Return Opened
        End Function
        Public Sub Close()
            Opened = False
        End Sub
        Public Function WriteToFPGA(ByVal data() As UInt32, ByVal address As UInt32, ByVal length As Integer) As Boolean
            If Opened Then Instrument.Write(address, data, length)
            Return Opened
        End Function
        Public Function ReadFromFPGA(ByRef data() As UInt32, ByVal address As UInt32, ByVal length As Integer) As Boolean
            If Opened Then Instrument.Read(address, data, length)
            Return Opened
        End Function
    End Class
End Namespace
