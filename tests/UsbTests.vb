Imports NiUsbFTDI.NiUsbFTDI

''' <summary>The main window over USB, with the instrument of the USB stand-in.</summary>
<Collection("forms")>
Public Class UsbTests
    Implements IDisposable

    Private ReadOnly Dialogs As New Ui

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts with this serial number
        ' listed and with a fresh register model whose counters begin at zero.
        Environment.SetEnvironmentVariable("USB_INSTRUMENT_SN", "SN0042")
        FPGA_FTPI.Instrument = New RegisterModel
    End Sub

    <Fact>
    Public Sub StartListsTheUsbInstrumentAndRescanListsItAgain()
        Dim form = Ui.MainWindow()
        Dim list As ComboBox = Ui.Find(form, "USBEnum")
        ' The list is filled when the window starts, with no rescan.
        Assert.Equal({"SN0042"}, list.Items.Cast(Of String))
        Assert.Equal("SN0042", list.Text)

        Environment.SetEnvironmentVariable("USB_INSTRUMENT_SN", "SN0077")
        ' Button1 rescans, so the list now holds only the new serial number.
        Ui.Click(form, "Button1")
        Assert.Equal({"SN0077"}, list.Items.Cast(Of String))
    End Sub

    <Fact>
    Public Sub ConnectOverUsbShowsStatusAndFpgaVersion()
        Dim form = Ui.MainWindow()
        CType(Ui.Find(form, "mUSB"), RadioButton).Checked = True
        Ui.Click(form, "Button2")
        Assert.Empty(Dialogs.Messages)
        Assert.Equal("Normal", Ui.Find(form, "stFPGA").Text)
        Assert.Equal("Normal", Ui.Find(form, "stuC").Text)
        ' The FPGA version shows its high 16 bits, a dot and its low 16 bits; for example 30001
        ' hex would show as "3.1".
        Assert.Equal((RegisterModel.FpgaVersion >> 16) & "." & (RegisterModel.FpgaVersion And &HFFFF), Ui.Find(form, "FPGAversion").Text)
        Assert.True(CType(Ui.Find(form, "GroupBox2"), GroupBox).Enabled)
    End Sub

    <Fact>
    Public Sub ConnectOverUsbWithNoInstrumentListedSaysSo()
        Environment.SetEnvironmentVariable("USB_INSTRUMENT_SN", Nothing)
        Dim form = Ui.MainWindow()
        CType(Ui.Find(form, "mUSB"), RadioButton).Checked = True
        Ui.Click(form, "Button2")
        Assert.Equal({"No devices connected!"}, Dialogs.Messages)
        ' The status label keeps its placeholder because the connection never happened.
        Assert.Equal("xx", Ui.Find(form, "stFPGA").Text)
    End Sub

    <Fact>
    Public Sub ConnectionChoiceShowsOrHidesTheChangeIpNote()
        Dim form = Ui.MainWindow()
        Dim note = Ui.Find(form, "wChIp")
        CType(Ui.Find(form, "mUSB"), RadioButton).Checked = True
        Assert.True(note.Visible)
        CType(Ui.Find(form, "mEth"), RadioButton).Checked = True
        Assert.False(note.Visible)
    End Sub

    <Fact>
    Public Sub StartWithAUcImageSendsEveryHexDataByteThroughTheBridge()
        Dim form = Ui.MainWindow()
        Ui.Connect(form)
        Dim dataBytes As Integer
        ' No FPGA image is given, so only the microcontroller image of 120 records (1920 data
        ' bytes) is uploaded.
        Dialogs.Browse(form, StandIn.UpdateFile(Nothing, StandIn.HexImage(120, dataBytes)))
        Ui.Click(form, "startButton")
        ' The timer answers both message boxes with Yes or OK, so the job runs to completion.
        Assert.Equal(2, Dialogs.Messages.Count)
        Assert.Equal("Upgrade process completed!", Ui.Find(form, "indicator").Text)
        ' The register model must have received every HEX data byte, no more and no fewer.
        Assert.Equal(dataBytes, FPGA_FTPI.Instrument.HexDataBytes)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dialogs.Dispose()
    End Sub
End Class
