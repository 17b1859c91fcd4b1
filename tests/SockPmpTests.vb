Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports WindowsApplication2

''' <summary>Sock_PMP against the network stand-in: TCP registers, UDP control, configuration, discovery.</summary>
<Collection("forms")>
Public Class SockPmpTests

    Private Shared Function Logged(line As String) As Integer
        Return Regex.Matches(StandIn.Log(), Regex.Escape(line)).Count
    End Function

    <Fact>
    Public Sub TransportWritesAndReadsRegistersAndBlocks()
        Dim sock As New Sock_PMP
        Assert.True(sock.COMM_OpenConnection(StandIn.Address, sock.Board_TCP_Port))
        Assert.True(sock.COMM_get_status())
        ' Builds 300 words from i*7919 XOR A5A50000, for example i=1 gives A5A51EEF; the XOR is
        ' one-to-one, so every word differs and a word read back from the wrong offset would fail
        ' the comparison.
        Dim block = Enumerable.Range(0, 300).Select(Function(i) CUInt(i * 7919) Xor &HA5A50000UI).ToArray()
        Assert.True(sock.COMM_WriteToFPGA(block, &H30000, block.Length))
        Dim back(299) As UInt32
        Assert.True(sock.COMM_ReadFromFPGA(back, &H30000, back.Length))
        Assert.Equal(block, back)
        Assert.True(sock.COMM_WriteReg(&HDEADBEEFUI, &H30400))
        Assert.Equal(&HDEADBEEFUI, CUInt(sock.COMM_ReadReg(&H30400)))

        ' Past 64 KB a write goes in chunks, past 2 MB a read does: every word lands in its place.
        Dim large = Enumerable.Range(0, 530000).Select(Function(i) CUInt(i)).ToArray()
        ' The 530,000 words are 2,120,000 bytes, more than 65,536 and more than 2,097,152, and
        ' each word equals its index, so a chunk placed at the wrong offset shows up as wrong
        ' values.
        Assert.True(sock.COMM_WriteToFPGA(large, &H100000, large.Length))
        Dim largeBack(large.Length - 1) As UInt32
        Assert.True(sock.COMM_ReadFromFPGA(largeBack, &H100000, large.Length))
        Assert.Equal(large, largeBack)
        ' Shows only that the large read recorded a positive speed.
        Assert.True(sock.LastReadSpeed > 0)

        ' A read request that a relay drops times out; the read asks again for the same words.
        Dim relay As New TcpListener(IPAddress.Loopback, 0)
        ' Port 0 lets the system choose a free port, which is read back from LocalEndpoint when
        ' connecting.
        relay.Start()
        Tasks.Task.Run(Sub()
                           Dim program = relay.AcceptTcpClient().GetStream()
                           Dim instrument = New TcpClient(StandIn.Address, sock.Board_TCP_Port).GetStream()
                           ' The first twelve bytes the program sends are swallowed and never
                           ' reach the instrument, so that request goes unanswered; only the
                           ' repeated request passes through the two copies below.
                           Dim dropped(11) As Byte
                           program.Read(dropped, 0, dropped.Length)
                           ' CopyToAsync carries instrument-to-program traffic in the background
                           ' while CopyTo blocks on program-to-instrument traffic.
                           instrument.CopyToAsync(program)
                           program.CopyTo(instrument)
                       End Sub)
        Dim relayed As New Sock_PMP
        Assert.True(relayed.COMM_OpenConnection("127.0.0.1", CType(relay.LocalEndpoint, IPEndPoint).Port))
        ' Clearing the buffer makes the comparison prove that the relayed read filled it, not the
        ' earlier read.
        Array.Clear(back, 0, back.Length)
        Assert.True(relayed.COMM_ReadFromFPGA(back, &H30000, back.Length))
        Assert.Equal(block, back)
        relayed.COMM_CloseConnection()
        relay.Stop()

        sock.COMM_CloseConnection()
        Assert.False(sock.COMM_get_status())
        ' Once the connection is closed, a register write returns False rather than throwing.
        Assert.False(sock.COMM_WriteReg(1, &H30400))
    End Sub

    <Fact>
    Public Sub ControlPortAnswersVersionEraseAndFirmwareUpload()
        Dim sock As New Sock_PMP
        Assert.True(sock.STATUS_Open_Connection(StandIn.Address, sock.Board_UDP_Port))
        Dim fw As String = "", version As String = ""
        Assert.True(sock.STATUS_Get_Version(fw, version))
        Assert.Equal({"Sample Devices Corp DPP Ethernet", "1.3"}, {fw, version})
        Assert.True(sock.STATUS_Erase_Flash())

        Dim dataBytes As Integer
        Dim hex As String = IO.Path.GetTempFileName()
        ' Thirty records of 16 bytes set dataBytes to 480.
        IO.File.WriteAllText(hex, StandIn.HexImage(30, dataBytes))
        ' HexBytesReceived returns the last "N in all" total in the log, so the difference counts
        ' only this upload.
        Dim before As Integer = StandIn.HexBytesReceived()
        Assert.True(sock.STATUS_Upload_FW(hex))
        ' One record with length 2, address 0010, type 00, data 01 04 and checksum E9, since
        ' 2+0x10+1+4 = 23 and 256-23 = 233; the expected total is 480+2 = 482.
        Dim record As Byte() = {2, 0, &H10, 0, 1, 4, &HE9}
        sock.STATUS_Send_FW_Chunk(record, record.Length, 0)
        Assert.Equal(dataBytes + 2, StandIn.HexBytesReceived() - before)

        Dim commands = {"RUN_APPLICATION", "REBOOT_BOARD", "STROBE_POWER_SUPPLY"}
        Dim counts = commands.Select(AddressOf Logged).ToArray()
        Assert.True(sock.STATUS_Start_App())
        Assert.True(sock.STATUS_Reboot_Board())
        Assert.True(sock.STATUS_Strobe_FPGA_Power_Supply())
        Thread.Sleep(300)
        ' Each command's log count must rise by exactly one.
        Assert.Equal(counts.Select(Function(c) c + 1), commands.Select(AddressOf Logged))
    End Sub

    ''' <summary>Nothing answers on the control port: the upload and the configuration write fail.</summary>
    <Fact>
    Public Sub ControlCommandsThatGetNoAnswerFail()
        Dim sock As New Sock_PMP
        Assert.False(sock.STATUS_Open_Connection("127.0.0.1", sock.Board_UDP_Port))
        Dim hex As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(hex, StandIn.HexImage(2, 0))
        Assert.False(sock.STATUS_Upload_FW(hex))
        Assert.False(sock.STATUS_Write_Conf())
    End Sub

    <Fact>
    Public Sub ConfigurationIsWrittenAndReadBack()
        Dim sock As New Sock_PMP
        sock.STATUS_Open_Connection(StandIn.Address, sock.Board_UDP_Port)
        Assert.True(sock.STATUS_Erase_Conf())
        sock.Board_IP_Address = &HA4D0011UI
        sock.Board_HW_serial_number1 = &H41424344UI
        ' The trailing Chr(0) ends the name, and the read-back check expects it to be there.
        sock.Board_Friendly_Name = "Bench unit" & Chr(0)
        ' Copies only six characters into the existing array; the check after reading back expects
        ' the seventh character to be zero.
        Array.Copy("tester".ToCharArray(), sock.Board_Activation_User_Name, 6)
        Assert.True(sock.STATUS_Write_Conf())

        Dim other As New Sock_PMP
        other.STATUS_Open_Connection(StandIn.Address, other.Board_UDP_Port)
        Assert.True(other.STATUS_Read_Conf())
        Assert.Equal(&HA4D0011UI, other.Board_IP_Address)
        Assert.Equal(sock.Board_HW_Code_Number, other.Board_HW_Code_Number)
        ' Serial number 41424344 is stored as bytes that read as "ABCD".
        Assert.StartsWith("ABCD", other.Board_SNString)
        Assert.StartsWith("Bench unit" & Chr(0), New String(other.Board_Friendly_Name))
        Assert.StartsWith("Sample Devices Corp", New String(other.Company_Info))
        Assert.StartsWith("tester" & Chr(0), New String(other.Board_Activation_User_Name))
        ' Fields that the test did not set must come back equal to the writer's values.
        Assert.Equal(sock.Board_TCP_Port, other.Board_TCP_Port)
    End Sub

    <Fact>
    Public Sub DiscoveryFindsTheInstrumentAndResetsItBySerialNumber()
        Dim sock As New Sock_PMP
        Dim found As NI_devices = sock.Scan_NI_products()
        Assert.Equal(1, found.number)
        Dim device = found.devices(0)
        Assert.Equal(StandIn.Address, String.Join(".", device.ip_address))
        Assert.Equal({sock.Board_UDP_Port, sock.Board_TCP_Port}, {device.UDP_port, device.TCP_port})
        ' The discovery reply reports 1 and 3, matching the "1.3" version from the control port.
        Assert.Equal({1, 3}, {device.pic_version_high, device.pic_version_low})
        Assert.Equal("STANDIN1", Text.Encoding.ASCII.GetString(device.serial_number))

        Dim resets As Integer = Logged("RESET STANDIN1")
        sock.Reset_NI_product(device.serial_number)
        Thread.Sleep(300)
        Assert.Equal(resets + 1, Logged("RESET STANDIN1"))
    End Sub
End Class
