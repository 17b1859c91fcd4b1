''' <summary>
''' The hardware layer under DPP. Ethernet goes through one Sock_PMP (TCP registers, UDP control
''' port), USB through the FTDI library; register and block access go to whichever connection
''' was opened last. A read that reaches no instrument leaves the value 0.
''' </summary>
Public Class HALv1
    ''' <summary>
    ''' Ethernet register traffic and every STATUS_ command share this one Sock_PMP, so the STATUS_
    ''' methods below reach it even after USBConnect has switched register access to USB.
    ''' </summary>
    Private ETH As New Sock_PMP
    Private USB As New NiUsbFTDI.NiUsbFTDI.FPGA_FTPI
    ''' <summary>
    ''' Set by whichever connect method ran last, and False until one has run, so register and block
    ''' access go over Ethernet unless USBConnect has run.
    ''' </summary>
    Private UseUSB As Boolean

    Public Function EthernetConnect(ByVal ipaddress As String) As Boolean
        UseUSB = False
        ' The Boolean returned reports only the TCP open; the UDP control port is opened next, and
        ' its result is not returned.
        Dim opened As Boolean = ETH.COMM_OpenConnection(ipaddress, ETH.Board_TCP_Port)
        ETH.STATUS_Open_Connection(ipaddress, ETH.Board_UDP_Port)
        Return opened
    End Function
    Public Function USBConnect(ByVal SN As String) As Boolean
        UseUSB = True
        Return USB.Open(SN)
    End Function
    Public Sub USBEnumerate(ByRef dl() As NiUsbFTDI.NiUsbFTDI.FPGA_FTPI.FTDIDevices)
        USB.Enumerate(dl)
    End Sub
    Public Sub CloseConnection()
        ' Both routes are closed, whichever one was in use; UseUSB keeps its value, so later reads
        ' still take the route chosen last.
        ETH.COMM_CloseConnection()
        USB.Close()
    End Sub
    Public Sub WriteReg(ByVal value As UInt32, ByVal address As UInt32)
        WriteToFPGA({value}, address, 1)
    End Sub
    Public Sub ReadReg(ByVal address As UInt32, ByRef value As UInt32)
        ' The Boolean from ReadFromFPGA is dropped here, so a caller can't tell a failed read from
        ' a register that holds 0.
        Dim d(0 To 1) As UInt32
        ReadFromFPGA(d, address, 1)
        value = d(0)
    End Sub
    ''' <summary>
    ''' length counts 32-bit words taken from data(0) onward; WriteReg passes a one-element array
    ''' with length 1.
    ''' </summary>
    Public Function WriteToFPGA(ByVal data() As UInt32, ByVal address As UInt32, ByVal length As Integer) As Boolean
        If UseUSB Then Return USB.WriteToFPGA(data, address, length)
        Return ETH.COMM_WriteToFPGA(data, address, length)
    End Function
    Public Function ReadFromFPGA(ByRef data() As UInt32, ByVal address As UInt32, ByVal length As Integer) As Boolean
        If UseUSB Then Return USB.ReadFromFPGA(data, address, length)
        Return ETH.COMM_ReadFromFPGA(data, address, length)
    End Function

    Public Function STATUS_GetVersion(ByRef fw_string As String, ByRef version As String) As Boolean
        Return ETH.STATUS_Get_Version(fw_string, version)
    End Function
    Public Function STATUS_Erase_Flash() As Boolean
        Return ETH.STATUS_Erase_Flash()
    End Function
    Public Sub STATUS_Send_FW_Chunk(ByVal tmp_buf() As Byte, ByVal pos_riga As UInt16, ByVal tx_len As UInt16)
        ETH.STATUS_Send_FW_Chunk(tmp_buf, pos_riga, tx_len)
    End Sub
    Public Sub STATUS_Start_FW_Upload()
        ETH.STATUS_Start_FW_Upload()
    End Sub
    Public Sub STATUS_Stop_FW_Upload()
        ETH.STATUS_Stop_FW_Upload()
    End Sub
    Public Function STATUS_Start_App() As Boolean
        Return ETH.STATUS_Start_App()
    End Function
    Public Function STATUS_Strobe_FPGA_Power_Supply() As Boolean
        Return ETH.STATUS_Strobe_FPGA_Power_Supply()
    End Function
    Public Function STATUS_Reboot_Board() As Boolean
        Return ETH.STATUS_Reboot_Board()
    End Function
    ''' <summary>
    ''' The sixteen values go in four groups of four, in this order: address, netmask, gateway and
    ''' DNS, each passed unchanged.
    ''' </summary>
    Public Function STATUS_Change_User_IP(ByVal ip1 As UInt32, ByVal ip2 As UInt32, ByVal ip3 As UInt32, ByVal ip4 As UInt32, ByVal nm1 As UInt32, ByVal nm2 As UInt32, ByVal nm3 As UInt32, ByVal nm4 As UInt32, ByVal gw1 As UInt32, ByVal gw2 As UInt32, ByVal gw3 As UInt32, ByVal gw4 As UInt32, ByVal dns1 As UInt32, ByVal dns2 As UInt32, ByVal dns3 As UInt32, ByVal dns4 As UInt32) As Boolean
        Return ETH.STATUS_Change_User_IP(ip1, ip2, ip3, ip4, nm1, nm2, nm3, nm4, gw1, gw2, gw3, gw4, dns1, dns2, dns3, dns4)
    End Function
End Class
