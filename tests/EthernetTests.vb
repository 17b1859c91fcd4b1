Imports WindowsApplication2

''' <summary>The main window and the Add Ethernet Device dialog against the network stand-in.</summary>
<Collection("forms")>
Public Class EthernetTests
    Implements IDisposable

    ''' <summary>
    ''' Disposed in Dispose, after each test.
    ''' </summary>
    Private ReadOnly Dialogs As New Ui

    <Fact>
    Public Sub ConnectOverEthernetShowsStatusVersionsAndFillsIpConfig()
        Dim form = Ui.MainWindow()
        Ui.Connect(form, StandIn.Address)
        Assert.Empty(Dialogs.Messages)
        ' Both status labels read Normal because the model powers on with the values that the
        ' status checks compare.
        Assert.Equal("Normal", Ui.Find(form, "stFPGA").Text)
        Assert.Equal("Normal", Ui.Find(form, "stuC").Text)
        Assert.Equal("1.3", Ui.Find(form, "uCVersion").Text)
        Assert.Equal("2.7", Ui.Find(form, "FPGAversion").Text)
        Dim parts = StandIn.Address.Split("."c)
        Assert.Equal(parts, {"txtUIP1", "txtUIP2", "txtUIP3", "txtUIP4"}.Select(Function(n) Ui.Find(form, n).Text))
        ' The gateway fields are expected to hold the address's first three octets followed by 1.
        Assert.Equal(parts.Take(3).Concat({"1"}), {"txtUGW1", "txtUGW2", "txtUGW3", "txtUGW4"}.Select(Function(n) Ui.Find(form, n).Text))
        Assert.True(Ui.Find(form, "ethGrBox").Enabled)
    End Sub

    <Fact>
    Public Sub ConnectOverEthernetWithNothingThereSaysConnectionFailed()
        Dim form = Ui.MainWindow()
        Ui.Connect(form, "127.0.0.1")
        Assert.Equal({"Connection failed"}, Dialogs.Messages)
        Assert.False(Ui.Find(form, "ethGrBox").Enabled)
    End Sub

    <Fact>
    Public Sub ChangeUserSettingsReachesTheInstrument()
        Dim driver As New DPP
        Assert.True(driver.ConnectETH_DPP(StandIn.Address))
        driver.DPP_pic_Change_User_IP(10, 77, 0, 16, 255, 255, 255, 0, 10, 77, 0, 1, 10, 77, 0, 4)
        Dim control As New Sock_PMP
        control.STATUS_Open_Connection(StandIn.Address, control.Board_UDP_Port)
        Assert.True(control.STATUS_Read_Conf())
        Assert.Equal({&HA4D0010UI, &HFFFFFF00UI, &HA4D0001UI, &HA4D0004UI},
                     {control.Board_IP_Address, control.Board_NetMask, control.Board_IP_Gateway, control.Board_IP_PriDNS})
        Assert.Contains("CHANGE_USER_IP ip 10.77.0.16 mask 255.255.255.0 gateway 10.77.0.1 dns 10.77.0.4", StandIn.Log())
    End Sub

    <Fact>
    Public Sub BrowseUpdateFileShowsVersionsOrTheCodesMessages()
        Dim form = Ui.MainWindow()
        Dim records As Integer
        ' The package holds a 256-byte FPGA image and a two-record HEX image, and the versions it
        ' names appear on the form without a message.
        Dialogs.Browse(form, StandIn.UpdateFile(New Byte(255) {}, StandIn.HexImage(2, records)))
        Assert.Empty(Dialogs.Messages)
        Assert.Equal("3.1", Ui.Find(form, "fileFPGAver").Text)
        Assert.Equal("1.4", Ui.Find(form, "fileuCver").Text)
        Assert.Equal("update.niu", Ui.Find(form, "NIUfile").Text)
        Assert.True(Ui.Find(form, "startButton").Enabled)

        Dim notAZip As String = IO.Path.Combine(IO.Path.GetDirectoryName(StandIn.UpdateFile(Nothing, Nothing)), "plain.niu")
        IO.File.WriteAllText(notAZip, "not a zip")
        ' A file that is not a zip yields the extraction message and disables Start again, even
        ' after a good file was loaded.
        Dialogs.Browse(form, notAZip)
        Assert.StartsWith("I'm unable to extract file in your system TEMP folder", Dialogs.Messages.Single())
        Assert.False(Ui.Find(form, "startButton").Enabled)

        Dialogs.Messages.Clear()
        ' A package with neither image gets the message quoted exactly, wording included.
        Dialogs.Browse(form, StandIn.UpdateFile(Nothing, Nothing))
        Assert.Equal({"The provided file does not contain and valid firmware"}, Dialogs.Messages)
    End Sub

    <Fact>
    Public Sub StartWithAnFpgaImageIsRefusedByTheLoaderAndReturnsToStandardMode()
        Dim form As firmware_upgrade = Ui.MainWindow()
        Ui.Connect(form, StandIn.Address)
        ' The FPGA image is 1024 zero bytes, which the loader refuses with Invalid signature.
        Dialogs.Browse(form, StandIn.UpdateFile(New Byte(1023) {}, Nothing))
        Ui.Click(form, "startButton")
        Assert.Equal({"Invalid signature"}, Dialogs.Messages)
        Assert.Equal("FPGA is running in standard mode", Ui.Find(form, "indicator").Text)
        ' boot starts at 1, so reading 0 shows the read happened. Writing 1 to &HFFF02003 clears
        ' boot status under the model's rule; the log check shows the form sent that write.
        Dim boot As UInteger = 1
        form.DPPe.DirectRegRead(boot, &HFFF02006UI)
        Assert.Equal(0UI, boot)
        Assert.Contains("TCP write 1 word(s) at &HFFF02003: &H1", StandIn.Log())
    End Sub

    <Fact>
    Public Sub StartWithAWholeFlashImageWarnsThenIsRefusedInTheBootloader()
        Dim form As firmware_upgrade = Ui.MainWindow()
        Ui.Connect(form, StandIn.Address)
        ' The .flash name triggers the whole-flash warning before the loader refuses the image.
        Dialogs.Browse(form, StandIn.UpdateFile(New Byte(1023) {}, Nothing, "image.flash"))
        Ui.Click(form, "startButton")
        Assert.StartsWith("You are attemptin to reprogram the whole flash.", Dialogs.Messages(0))
        Assert.Equal("Invalid signature", Dialogs.Messages(1))
        Dim boot As UInteger
        form.DPPe.DirectRegRead(boot, &HFFF02006UI)
        ' The restore comes before the assertion so it runs even when the assertion fails. Boot
        ' status &H5A010000 would otherwise carry into later tests.
        form.DPPe.DirectRegWrite(1, &HFFF02003UI) ' back to standard mode for the other tests
        Assert.Equal(&H5A010000UI, boot)
    End Sub

    <Fact>
    Public Sub StartWithAUcImageSendsEveryHexDataByteOverEthernet()
        Dim form = Ui.MainWindow()
        Ui.Connect(form, StandIn.Address)
        Dim dataBytes As Integer
        Dialogs.Browse(form, StandIn.UpdateFile(Nothing, StandIn.HexImage(120, dataBytes)))
        Dim before As Integer = StandIn.HexBytesReceived()
        Ui.Click(form, "startButton")
        ' Two messages appear on this path; their text is not checked.
        Assert.Equal(2, Dialogs.Messages.Count)
        Assert.Equal("Upgrade process completed!", Ui.Find(form, "indicator").Text)
        Assert.Equal(dataBytes, StandIn.HexBytesReceived() - before)
        Assert.Contains("REBOOT_BOARD", StandIn.Log())
        Assert.Contains("RUN_APPLICATION", StandIn.Log())
    End Sub

    <Fact>
    Public Sub AddEthernetDeviceTestsThePortsAndAddHandsTheDeviceBack()
        Dim dialog As New AddDeviceManual
        dialog.Show()
        Dim result As Label = dialog.Controls("Label4")
        dialog.Controls("TextBox1").Text = "127.0.0.1"
        Ui.Click(dialog, "Button1")
        Assert.Equal("Test failed!", result.Text)

        dialog.Controls("TextBox1").Text = ""
        Ui.Click(dialog, "Button1")
        Assert.Equal("Test failed!", result.Text)

        dialog.Controls("TextBox1").Text = StandIn.Address
        dialog.Controls("TextBox3").Text = ""
        Ui.Click(dialog, "Button1")
        Assert.Equal("Test failed!", result.Text)

        dialog.Controls("TextBox2").Text = "9762"
        dialog.Controls("TextBox3").Text = "6234"
        Ui.Click(dialog, "Button1")
        Assert.Equal("Connection Successful. Press add now.", result.Text)
        Assert.Empty(Dialogs.Messages)
        ' Button2 is the add button, and it must close the dialog with OK.
        Ui.Click(dialog, "Button2")
        Assert.Equal(DialogResult.OK, dialog.DialogResult)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases Dialogs after each test in this class.
        Dialogs.Dispose()
    End Sub
End Class
