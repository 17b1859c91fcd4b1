Imports System.Net
Imports System.Net.Sockets
Imports NiUsbFTDI.NiUsbFTDI
Imports WindowsApplication2

''' <summary>
''' The DPP driver calls through the stand-ins: the USB one in this process (a new instrument for
''' each test), the network one where Ethernet is the point. Inputs are written into the
''' instrument first; the register block at &amp;H2000 holds register j at word 144-j.
''' </summary>
<Collection("forms")>
Public Class DppTests
    ''' <summary>
    ''' Base of the reversed register block: Slot(24) is &amp;H2000 + 144 - 24 = &amp;H2078, and
    ''' register 0 sits at &amp;H2090.
    ''' </summary>
    Private Const BLOCK As UInteger = &H2000
    Private ReadOnly Device As RegisterModel
    Private ReadOnly Driver As New DPP

    ''' <summary>
    ''' The environment variable must be set before ConnectUSB_DPP, because the stub's Open
    ''' enumerates and compares against it. Replacing the shared Instrument gives each test fresh
    ''' power-on values, and Device is that same object, so the test's writes are what the driver
    ''' reads.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("USB_INSTRUMENT_SN", "SN0042")
        FPGA_FTPI.Instrument = New RegisterModel
        Device = FPGA_FTPI.Instrument
        Driver.ConnectUSB_DPP("SN0042")
    End Sub

    Private Shared Function Slot(register As Integer) As UInteger
        Return BLOCK + 144 - register
    End Function

    <Fact>
    Public Sub ConnectCloseAndEnumerate()
        ' Four entries are offered, but the stub fills only entry 0.
        Dim listed(3) As FPGA_FTPI.FTDIDevices
        Driver.EnumerateUSB_DPP(listed)
        Assert.Equal({"DT5770", "SN0042"}, {listed(0).Description, listed(0).SN})
        ' The stub's Open accepts only the serial named by USB_INSTRUMENT_SN, so SN0099 is
        ' refused.
        Assert.False(New DPP().ConnectUSB_DPP("SN0099"))

        Dim overEthernet As New DPP
        Assert.True(overEthernet.ConnectETH_DPP(StandIn.Address))
        Dim version As UInteger
        overEthernet.DirectRegRead(version, &HD0009)
        Assert.Equal(RegisterModel.FpgaVersion, version)
        overEthernet.CloseConnection()
        ' After CloseConnection the same read leaves 0, the value of a read that reaches no
        ' instrument.
        overEthernet.DirectRegRead(version, &HD0009)
        Assert.Equal(0UI, version)
        Assert.False(New DPP().ConnectETH_DPP("127.0.0.1"))
    End Sub

    <Fact>
    Public Sub SettingsReachTheDeviceReversedAndComeBack()
        ' The setters only change the driver's copy; SyncToDevice writes it out, and the values
        ' land in the reversed slots of registers 24, 57 and 58.
        Driver.DPP_TRIGGER_SetTrshd(1234)
        Driver.DPP_TRAP_Ecat(17, 4000)
        Driver.SyncToDevice()
        Assert.Equal({1234UI, 17UI, 4000UI}, {Device.Read(Slot(24)), Device.Read(Slot(57)), Device.Read(Slot(58))})

        ' The reverse direction: values are written straight into the model, and SyncFromDevice
        ' must pull them back into the driver's getters.
        Device.Write(Slot(24), 999UI)
        Device.Write(Slot(0), 5UI)
        Driver.SyncFromDevice()
        Dim threshold As Integer, word0 As UInteger
        Driver.DPP_TRIGGER_GetTrshd(threshold)
        Driver.GetDPPRegister(word0, 0)
        Assert.Equal(999, threshold)
        Assert.Equal(5UI, word0)
    End Sub

    ''' <summary>
    ''' Channel A is the sample's index, channel B 16383 minus it (read signed: -1-index); odd samples
    ''' carry the energy trigger flag.
    ''' </summary>
    Private Sub Capture(triggerPos As Integer, ready As Boolean)
        ' Word j packs the flag j Mod 2 at bit 28, j in bits 14 to 27 (channel A) and 16383 - j in
        ' bits 0 to 13 (channel B). For j = 3 that is (1 << 28) Or (3 << 14) Or 16380. Register 15
        ' gets the ready flag at bit 12 and the trigger position in the low bits.
        Device.Write(&H20000UI, Enumerable.Range(0, 2048).Select(Function(j) CUInt(((j Mod 2) << 28) Or (j << 14) Or (16383 - j))).ToArray(), 2048)
        Device.Write(Slot(15), CUInt(If(ready, 1 << 12, 0) Or triggerPos))
    End Sub

    <Fact>
    Public Sub PreviewRotatesTheTriggerIntoPlaceWrappedOrNot()
        Const POSTLEN As Integer = 500
        Driver.DPP_Preview_SetSettings(0, 0, 0, 0, 0, POSTLEN)
        ' The arrays have 2049 elements (upper bound 2048), and only the first 2048 are checked.
        Dim a(2048), b(2048), energy(2048) As Double
        Capture(100, False)
        ' With bit 12 clear the capture isn't ready, and the driver returns -1.
        Assert.Equal(-1, Driver.DPP_Preview_GetDATA(a, b, energy, True, True))

        ' The position 1800 gives a positive start; the position 100 wraps. For 100, start is 100
        ' + 500 + 1 - 2048 = -1447, so a(k) = (601 + k) Mod 2048, and a(1547) = 100, the trigger,
        ' with 500 samples after it.
        For Each triggerPos In {1800, 100}
            Capture(triggerPos, True)
            Assert.Equal(0, Driver.DPP_Preview_GetDATA(a, b, energy, True, True))
            Dim start As Integer = triggerPos + POSTLEN + 1 - 2048
            Assert.Equal(Enumerable.Range(0, 2048).Select(Function(k) CDbl((start + k + 2048) Mod 2048)), a.Take(2048))
            Assert.Equal(a.Take(2048).Select(Function(index) index Mod 2), energy.Take(2048))
            Assert.Equal(CDbl(triggerPos), a(2047 - POSTLEN))
            ' Channel B is 16383 - 100 as a 14-bit signed value, which is -101.
            Assert.Equal(-1.0 - triggerPos, b(2047 - POSTLEN))
        Next
    End Sub

    <Fact>
    Public Sub SpectrumAndCountRates()
        ' Each word carries two bins: bin 2j in its low 16 bits and bin 2j + 1 in its high 16
        ' bits. So all 16384 bins read back equal to their own index, provided the driver takes
        ' the low half first.
        Device.Write(&H80000UI, Enumerable.Range(0, 8192).Select(Function(j) CUInt(2 * j Or ((2 * j + 1) << 16))).ToArray(), 8192)
        Dim spectrum() As Double = Nothing
        Driver.DPP_SPECTRUM_GetSPECTRUM(spectrum)
        Assert.Equal(Enumerable.Range(0, 16384).Select(Function(i) CDbl(i)), spectrum.Take(16384))

        ' Registers 13, 12 and 11 hold the input, output and reset rates, and the driver returns
        ' them without scaling.
        Device.Write(Slot(13), 300UI)
        Device.Write(Slot(12), 200UI)
        Device.Write(Slot(11), 7UI)
        Dim incps, outcps, resetcps As Double
        Driver.DPP_Preview_GetCPS(incps, outcps, resetcps)
        Assert.Equal({300.0, 200.0, 7.0}, {incps, outcps, resetcps})
    End Sub

    <Fact>
    Public Sub DigitizerCountsEventsBetweenSeparators()
        ' word packs a high 14-bit field above a low one. The driver reads each field as signed,
        ' so 16383 becomes -1 and 8193 becomes 8193 - 16384 = -8191.
        Dim word = Function(low As Integer, high As Integer) CUInt((high << 14) Or low)
        ' &HFFFFFFFF separates events. The two separators in a row add no empty event, so the
        ' second event (9, 10) starts at data(2048), since each event takes 2048 slots.
        Dim stream = {&HFFFFFFFFUI, word(5, 16383), word(8193, 2), &HFFFFFFFFUI, &HFFFFFFFFUI, word(9, 10), &HFFFFFFFFUI}
        Device.Write(&HF0000UI, stream, stream.Length)
        Dim data() As Integer = Nothing
        Assert.Equal(2, Driver.DPP_DIGITIZER(data, 2, 0))
        Assert.Equal({5, -1, -8191, 2}, data.Take(4))
        Assert.Equal({9, 10}, data.Skip(2048).Take(2))

        ' 900 events are read in one pass of 1,012,500 words.
        Dim events = Enumerable.Range(0, 1800).Select(Function(i) If(i Mod 2 = 0, word(i, 1), &HFFFFFFFFUI)).ToArray()
        ' The words alternate data and separator, so event n holds word(2n, 1), and the last one,
        ' event 899, is 1798 and 1 at 899 * 2048.
        Device.Write(&HF0000UI, events, events.Length)
        Assert.Equal(900, Driver.DPP_DIGITIZER(data, 900, 0))
        Assert.Equal({1798, 1}, data.Skip(899 * 2048).Take(2))
    End Sub

    <Fact>
    Public Sub DirectAccessWritesAnalogOffsetAndReboot()
        Driver.DPP_ANALOG_setGain(0, 1, 0)
        Driver.DPP_ANALOG_setDatapath(1, 0, 1)
        Driver.DPP_ANALOG_setInput2(1, 1)
        Assert.Equal(183UI << 8, Device.Read(0))
        Assert.Equal(3UI, Device.Read(2))
        ' This works out to 1 + 4 + 16 + 32 + 183 * 64 = 11765. It is checked in the model at
        ' &HD0003, and again through the driver's own read.
        Dim common As UInteger = 1 + (1 << 2) + (0 << 3) + (1 << 4) + (1 << 5) + (183 << 6)
        Assert.Equal(common, Device.Read(&HD0003UI))
        Assert.Equal(common, Driver.ReadCommonRegister())

        ' The address lands in register 129's slot. Boot status becomes &H5A010000 only by the
        ' model's rule: a write to &H1001 while register 130's slot holds &HABCD1111. So this also
        ' proves the driver wrote both of those.
        Driver.DPP_RebootToAddress(&H10000)
        Assert.Equal(&H10000UI, Device.Read(Slot(129)))
        Assert.Equal(&H5A010000UI, Device.Read(&HFFF02006UI))
    End Sub

    <Fact>
    Public Sub NegativeOffsetsAndThresholdsRoundTrip()
        Dim offset, threshold, costante, zero As Integer
        Dim enable, reslen, pulselen, onoff As UInteger
        ' -100 is stored as a 16-bit two's complement, 65536 - 100 = 65435, and each getter must
        ' sign-extend to get the negative value back.
        Driver.DPP_SetOffset(-100)
        Assert.Equal(65435UI, Device.Read(&HD0001UI))
        Driver.DPP_GetOffset(offset)
        Driver.DPP_RESET_Config(1, -5, 3, 4)
        Driver.DPP_RESET_GetConfig(enable, threshold, reslen, pulselen)
        Driver.DPP_BL_ONOFF(1, -3)
        Driver.DPP_BL_GetONOFF(onoff, costante)
        Driver.DPP_DECONV_OFFSET(-1)
        Driver.DPP_GetDECONV_OFFSET(zero)
        Assert.Equal({-100, -5, -3, -1}, {offset, threshold, costante, zero})
    End Sub

    <Fact>
    Public Sub DeconvolutionCoefficientsRoundTrip()
        ' Every coefficient is an exact binary fraction, which lets the test compare them without
        ' a tolerance.
        Driver.DPP_DECONV_setCOEFs(0.5, -0.25, 1.0, -1.0, 6)
        Dim h1, h2, h3, h4 As Double, shift As UInteger
        Driver.DPP_DECONV_getCOEFs(h1, h2, h3, h4, shift)
        Assert.Equal({0.5, -0.25, 1.0, -1.0}, {h1, h2, h3, h4})
        Assert.Equal(6UI, shift)
    End Sub

    ''' <summary>
    ''' A relay between Sock_PMP and the network stand-in hands back the stand-in's GET_VERSION
    ''' reply as it is, then with one payload byte changed: the first passes, the second is refused.
    ''' </summary>
    <Fact>
    Public Sub ControlRepliesWithAWrongCrcAreRefused()
        Dim relay As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Dim instrument As New UdpClient()
        Dim corrupt As Boolean
        Dim worker As New Threading.Thread(
            Sub()
                For round = 1 To 2
                    Dim client As New IPEndPoint(IPAddress.Any, 0), from As New IPEndPoint(IPAddress.Any, 0)
                    Dim request = relay.Receive(client)
                    instrument.Send(request, request.Length, StandIn.Address, 6234)
                    Dim reply = instrument.Receive(from)
                    ' Changing the last byte equal to 3 to 5 leaves the frame's CRC unmatched.
                    If corrupt Then reply(Array.LastIndexOf(reply, CByte(3))) = 5
                    relay.Send(reply, reply.Length, client)
                Next
            End Sub)
        worker.Start()
        Dim sock As New Sock_PMP
        Assert.True(sock.STATUS_Open_Connection("127.0.0.1", CType(relay.Client.LocalEndPoint, IPEndPoint).Port))
        ' corrupt is set only after the open has returned, so the first reply crosses the relay
        ' intact.
        corrupt = True
        Assert.False(sock.STATUS_Get_Version("", ""))
        ' Join waits until the worker has relayed both rounds.
        worker.Join()
    End Sub
End Class
