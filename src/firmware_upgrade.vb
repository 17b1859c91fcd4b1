Imports System.Text
Imports System.Security.Cryptography
Imports System.IO

Public Class firmware_upgrade
    ''' <summary>
    ''' DPPe is the one device-access object that every method here uses. Connections, register
    ''' reads and writes, and uC commands all go through it, so the link opened in HWConnect is the
    ''' one the upgrade steps later use.
    ''' </summary>
    Public DPPe As New DPP
    ''' <summary>
    ''' Base address of the flash controller's register block. WaitFree and CheckUnlock add offsets
    ''' to it: +0 is the command/status register and +255 holds the unlock signature.
    ''' PROGRAMBITSTREAM also writes neighbouring registers such as &amp;HFFF02001 (address),
    ''' &amp;HFFF02002 and the data window at &amp;HFFF02200.
    ''' </summary>
    Public Const FLASHCONTROLLERBA As UInt32 = &HFFF02000UI
    Public BLmode As Boolean = False
    Public HWREV, FWREV, HWOPTIONS As UInt32
    ''' <summary>
    ''' Decrypted FPGA image as 32-bit words. LOADBITSTREAMFROMFILE fills it, and BITSTREAM_length
    ''' counts the words read. PROGRAMBITSTREAM then writes it to flash 64 words per row.
    ''' </summary>
    Dim BITSTREAM() As UInteger
    Dim BITSTREAM_length As Integer
    ''' <summary>
    ''' Set by HWConnect from the USB/Ethernet choice. startButton_Click uses it to pick the uC
    ''' update path: register-level transfer for USB, DPP_pic commands otherwise.
    ''' </summary>
    Dim ConnectionMode As Integer
    ''' <summary>
    ''' Folder the selected package was unzipped into, set in Button9_Click. startButton_Click joins
    ''' it with FPGAfile and uCfile, so a package must be loaded before an upgrade can find any
    ''' files.
    ''' </summary>
    Dim temppath As String
    Dim fileextracted As Boolean = False
    ''' <summary>
    ''' FPGAvalid and uCvalid become True only when content.xml names a file that actually exists in
    ''' temppath. Here they decide which version labels get filled in.
    ''' </summary>
    Dim FPGAvalid As Boolean = False
    Dim FPGAfile As String
    Dim FPGAfileversion As String
    Dim uCvalid As Boolean = False
    Dim uCfile As String
    Dim uCfileversion As String

    ''' <summary>
    ''' Lists the serial number of every enumerated device whose description matches exactly. The
    ''' enumeration array has 51 slots. Setting SelectedIndex to 0 throws when nothing matched, and
    ''' the empty Catch then leaves the list empty with no selection.
    ''' </summary>
    Private Sub firmware_upgrade_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim USBES(0 To 50) As NiUsbFTDI.NiUsbFTDI.FPGA_FTPI.FTDIDevices
        Call DPPe.EnumerateUSB_DPP(USBES)
        For A = 0 To USBES.Length - 1
            If USBES(A).Description = "DT5770" Then
                USBEnum.Items.Add(USBES(A).SN)
            End If
        Next
        Try
            USBEnum.SelectedIndex = 0
        Catch ex As Exception

        End Try


    End Sub
    ''' <summary>
    ''' Builds a one-device descriptor from the form, connects through ConnectHardware, and then
    ''' reads status registers to label the FPGA and uC modes and versions. startButton_Click calls
    ''' it again to reconnect over USB after the manual power cycle.
    ''' </summary>
    Public Sub HWConnect()
        Dim nid As NI_devices
        nid.initialize()
        ConnectionMode = DT_connection_mode.USB
        nid.number = 1
        nid.devices(0).initialize()
        nid.devices(0).SerialNumber = USBEnum.Text
        nid.devices(0).IPAddress = ipddr.Text
        If mUSB.Checked = True Then
            nid.devices(0).ConnectionMode = DT_connection_mode.USB
            If USBEnum.Items.Count = 0 Then
                MsgBox("No devices connected!", MsgBoxStyle.YesNoCancel)
                Exit Sub
            End If
            ConnectionMode = DT_connection_mode.USB
            ethGrBox.Enabled = False
        Else
            nid.devices(0).ConnectionMode = DT_connection_mode.ETH
            ConnectionMode = DT_connection_mode.ETH
            ' The Ethernet address text is split at the dots to prefill the user IP and gateway
            ' boxes, with the gateway's last part forced to 1 (a.b.c.d gives gateway a.b.c.1). The
            ' text needs at least four dot-separated parts, or indexing subs(3) throws.
            Dim subs As List(Of String) = New List(Of String)(ipddr.Text.Split("."))

            txtUIP1.Text = subs(0)
            txtUIP2.Text = subs(1)
            txtUIP3.Text = subs(2)
            txtUIP4.Text = subs(3)
            txtUGW1.Text = subs(0)
            txtUGW2.Text = subs(1)
            txtUGW3.Text = subs(2)
            txtUGW4.Text = 1
            ethGrBox.Enabled = True
        End If
        ' On failure the Ethernet box is disabled and the sub returns before any register access.
        ' On success the groups swap, so the controls in GroupBox2 become usable.
        If ConnectHardware(nid.devices(0)) Then
            GroupBox2.Enabled = True
            GroupBox1.Enabled = False
        Else
            ethGrBox.Enabled = False

            MsgBox("Connection failed")
            Exit Sub
        End If
        ' DirectRegWrite takes the value first and the address second. Writing &HFFFFFFFE and then
        ' 0 to address 0 is the same pair the upgrade loops put around status reads; here each
        ' write is sent twice before the status registers are read.
        DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
        DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
        DPPe.DirectRegWrite(0, 0)
        DPPe.DirectRegWrite(0, 0)

        Dim regis As UInteger
        ' Only the exact value &H5A010000 is labelled bootloader here. The upgrade loops test just
        ' the top byte for &H5A. The device state is synced only when the FPGA reports normal
        ' mode.
        Call DPPe.DirectRegRead(regis, &HFFF02006UI)
        If regis = &H5A010000 Then
            stFPGA.Text = "BootLoader"
        Else
            stFPGA.Text = "Normal"
            DPPe.SyncFromDevice()
        End If
        ' The uC mode comes from a different register block (&HFFFD....). &H600D is the same value
        ' the USB uC path later polls for after requesting bootloader entry.
        DPPe.DirectRegRead(regis, &HFFFD0006UI)
        If regis = &H600D Then
            stuC.Text = "BootLoader"
        Else
            stuC.Text = "Normal"
        End If
        Dim FWVersion As String = ""
        Dim FWrevision As String = ""
        DPPe.DPP_pic_GetVersion(FWVersion, FWrevision)
        uCVersion.Text = FWrevision

        ' The version register packs major and minor into its two 16-bit halves. For example,
        ' &H00020005 is shown as "2.5".
        Call DPPe.DirectRegRead(regis, &HD0009)
        FPGAversion.Text = (regis >> 16) & "." & (regis And &HFFFF)

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        HWConnect()
    End Sub
    ''' <summary>
    ''' Has no declared return type, so it returns Object: the Boolean-like result of the chosen
    ''' connect call, or Nothing for any other mode. Callers test it in an If, where Nothing
    ''' converts to False.
    ''' </summary>
    Public Function ConnectHardware(ByVal Device As Device_data)
        If Device.ConnectionMode = DT_connection_mode.USB Then
            Return DPPe.ConnectUSB_DPP(Device.SerialNumber)
        ElseIf Device.ConnectionMode = DT_connection_mode.ETH Then
            Return DPPe.ConnectETH_DPP(Device.IPAddress)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Sends the same value and register as the first step of the reboot sequence at the end of the
    ''' USB uC update.
    ''' </summary>
    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        DPPe.DirectRegWrite(&HF1CB, &HFFFD0002UI)
    End Sub
    ''' <summary>
    ''' Has an empty body, so the numbered calls in the upgrade code are checkpoints with no effect.
    ''' The Integer arguments are converted to String.
    ''' </summary>
    Sub DebugAutoMsg(msg As String)


    End Sub
    ''' <summary>
    ''' The whole upgrade runs on the UI thread. Blocking sleeps and polls are interleaved with
    ''' Application.DoEvents so the labels repaint. There is an FPGA stage, then a uC stage, each
    ''' run only if its extracted file exists, so a package with just one file upgrades just that
    ''' part.
    ''' </summary>
    Private Sub startButton_Click(sender As Object, e As EventArgs) Handles startButton.Click
        DebugAutoMsg(0)
        indicator.Text = "Starting upgrade process..."
        Application.DoEvents()
        startButton.Enabled = False

        If IO.File.Exists(temppath + "\" + FPGAfile) Then
            DebugAutoMsg(1)
            ' The extension is lowercased before comparing, so matching is case-insensitive. It
            ' selects the flash address and key suffix: .flash writes at 0, .boot at &H10000 (both
            ' with "bb"), and anything else at &H400000 with "14".
            Dim FPGAname As String = IO.Path.GetExtension(temppath + "\" + FPGAfile).ToLower()
            If (FPGAname = ".flash") Then
                If (MsgBox("You are attemptin to reprogram the whole flash. This is an high risk operation. If it fail, you will not have any chance to reprogram the board. Are you sure?", vbCritical Or MsgBoxStyle.YesNo, "Bootloader reprogramming") <> MsgBoxResult.Yes) Then
                    startButton.Enabled = True
                    Exit Sub
                End If
                indicator.Text = "FPGA is rebooting in bootloader mode"
                ' rebootInbootloaderMode reboots only when the device is not already in the
                ' bootloader. The poll below then waits, with no time limit, until the top byte of
                ' &HFFF02006 reads &H5A.
                rebootInbootloaderMode(&H10000)
                Dim BLenablers As Integer
                Dim regis As UInteger
                Do
                    DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
                    DPPe.DirectRegRead(regis, &HFFF02006UI)
                    If (regis >> 24 = &H5A) Then
                        BLenablers = 1
                    Else
                        BLenablers = 0
                    End If
                Loop Until BLenablers = 1
                Threading.Thread.Sleep(1000)
                ' The whole-flash image starts at address 0. Unlike the default branch, this
                ' branch does not reboot into standard mode afterwards.
                PROGRAMBITSTREAM(temppath + "\" + FPGAfile, 0, "bb")
            ElseIf (FPGAname = ".boot") Then
                If (MsgBox("You are attempting to reprogram the bootloader. This is an high risk operation. If it fail, you will not have any chance to reprogram the board. Are you sure?", vbCritical Or MsgBoxStyle.YesNo, "Bootloader reprogramming") <> MsgBoxResult.Yes) Then
                    startButton.Enabled = True
                    Exit Sub
                End If
                indicator.Text = "FPGA is rebooting in bootloader mode"

                rebootInbootloaderMode(&H10000)
                Dim BLenablers As Integer
                Dim regis As UInteger
                Do
                    DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
                    DPPe.DirectRegRead(regis, &HFFF02006UI)
                    If (regis >> 24 = &H5A) Then
                        BLenablers = 1
                    Else
                        BLenablers = 0
                    End If
                Loop Until BLenablers = 1
                Threading.Thread.Sleep(1000)
                ' A bootloader image goes to &H10000, the same address rebootInbootloaderMode
                ' reboots to. It also stays in bootloader mode afterwards.
                PROGRAMBITSTREAM(temppath + "\" + FPGAfile, &H10000, "bb")
            Else
                indicator.Text = "FPGA is rebooting in bootloader mode"
                DebugAutoMsg(2)
                rebootInbootloaderMode(&H10000)
                DebugAutoMsg(3)
                Dim BLenablers As Integer
                Dim regis As UInteger
                Do
                    DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
                    DPPe.DirectRegRead(regis, &HFFF02006UI)
                    If (regis >> 24 = &H5A) Then
                        BLenablers = 1
                    Else
                        BLenablers = 0
                    End If
                Loop Until BLenablers = 1
                DebugAutoMsg(4)
                Threading.Thread.Sleep(1000)
                Application.DoEvents()
                PROGRAMBITSTREAM(temppath + "\" + FPGAfile, &H400000, "14")
                DebugAutoMsg(5)
                indicator.Text = "FPGA is rebooting in standard mode"
                Application.DoEvents()
                ' After an application image is programmed, the FPGA is rebooted from address 0.
                ' The loop then waits until the top byte of &HA0004 reads &HAB, wrapping each read
                ' in the &HFFFFFFFE/0 writes to address 0.
                rebootInstandardMode(0)
                DebugAutoMsg(6)
                Do
                    DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
                    DPPe.DirectRegRead(regis, &HA0004)
                    DPPe.DirectRegWrite(0, 0)
                    If (regis >> 24 = &HAB) Then
                        BLenablers = 1
                    Else
                        BLenablers = 0
                    End If
                Loop Until BLenablers = 1

                DebugAutoMsg(7)
                indicator.Text = "FPGA is running in standard mode"
                ProgressBar1.Value = 100

            End If
        End If
        ' The uC stage runs on its own test. PROGRAMBITSTREAM reports its errors only by message
        ' box and does not stop this stage.
        If IO.File.Exists(temppath + "\" + uCfile) Then
            ' The link is closed before the user power-cycles the board into bootloader mode. Only
            ' the USB branch reconnects, via HWConnect; the other branch goes straight to the
            ' DPP_pic commands.
            DPPe.CloseConnection()
            MsgBox("Switch off the DT5770 pressing the power button shortly.", vbExclamation)

            MsgBox("Power on the DT5770 in bootloader mode: press the power button for 5 seconds and release.", vbExclamation)
            If ConnectionMode = DT_connection_mode.USB Then
                HWConnect()
                indicator.Text = "uC is rebooting in bootloader mode"
                DPPe.DirectRegWrite(&H90000000UI, &HD0008)
                Threading.Thread.Sleep(1000)
                Application.DoEvents()
                indicator.Text = "FPGA is rebooting in bootloader mode"

                rebootInbootloaderMode(&H10000)
                Dim BLenablers As Integer
                Dim regis As UInteger
                Do
                    DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
                    DPPe.DirectRegRead(regis, &HFFF02006UI)
                    If (regis >> 24 = &H5A) Then
                        BLenablers = 1
                    Else
                        BLenablers = 0
                    End If
                Loop Until BLenablers = 1
                indicator.Text = "FPGA is in bootloader"
                ' Each pass reads &HFFFD0004 before writing &HF1CA to &HFFFD0002. The value tested
                ' is therefore the one from before that pass's write, and the loop repeats until
                ' it reads &H600D.
                Do
                    DPPe.DirectRegRead(regis, &HFFFD0004UI)
                    DPPe.DirectRegWrite(&HF1CA, &HFFFD0002UI)

                    If regis = &H600D Then
                        BLenablers = 1
                    Else
                        BLenablers = 0
                    End If
                Loop Until BLenablers = 1
                indicator.Text = "uC is in bootloader"
                Application.DoEvents()
                Threading.Thread.Sleep(1000)
                ' Command 2 to &HFFFD0000 starts the erase. The loop waits for &HFFFD0002 to read
                ' 1 and meanwhile shows &HFFFD0003 as progress, but only when the value is
                ' strictly between 0 and 100.
                DPPe.DirectRegWrite(&H2, &HFFFD0000UI)
                Dim isunlocked As Integer

                indicator.Text = "uC is erasing flash"

                Application.DoEvents()
                Do
                    DPPe.DirectRegRead(regis, &HFFFD0002UI)
                    If regis = 1 Then
                        isunlocked = 1
                    Else
                        isunlocked = 0
                    End If
                    DPPe.DirectRegRead(regis, &HFFFD0003UI)
                    If regis > 0 And regis < 100 Then
                        ProgressBar1.Value = regis
                    End If
                    Application.DoEvents()
                    Threading.Thread.Sleep(100)
                Loop Until isunlocked = 1
                indicator.Text = "uC flash erased. Starting program flash mem..."
                Application.DoEvents()

                ' buffered holds one decoded line (up to 65 bytes), and flashbuff collects a batch
                ' of lines. flashbuf widens each byte to a UInteger because DirectFPGAWrite takes
                ' a UInteger array, so each word carries one byte.
                Dim buffered(0 To 64) As Byte
                Dim flashbuff(0 To 4000) As Byte
                Dim flashbuf(0 To 4000) As UInteger
                Dim strdata As String
                Dim bufflength As UShort
                Dim totalline As Integer
                ' The file is read once just to count lines, for the percentage shown per batch.
                totalline = IO.File.ReadAllLines(temppath + "\" + uCfile).Length
                Dim sr As New IO.StreamReader(temppath + "\" + uCfile)
                Dim linenum As Integer = 0
                Dim firstwrite As Integer = 1
                Dim fullline As String
                ' Each outer pass gathers up to 55 lines into one batch and sends it as a single
                ' transfer.
                Do Until sr.EndOfStream
                    Dim buflength As UShort = 0
                    Dim Wrow As UShort = 1
                    Do
                        linenum = linenum + 1
                        strdata = sr.ReadLine()
                        Try
                            ' Mid drops the first character and the rest is decoded as hex pairs.
                            ' For example, ":10AB" gives "10AB", which becomes bytes &H10 and &HAB
                            ' and advances buflength by 2.
                            strdata = Mid(strdata, 2)
                            bufflength = 0
                            For J As UShort = 1 To strdata.Length Step 2

                                Dim data As String = Mid(strdata, J, 2)

                                buffered(bufflength) = Convert.ToByte(data, 16)

                                bufflength = bufflength + 1
                            Next
                            System.Buffer.BlockCopy(buffered, 0, flashbuff, buflength, bufflength)
                            buflength = buflength + bufflength
                            fullline = strdata


                        Catch ex As Exception
                            ' If a line fails to decode, the last good line (fullline) is decoded
                            ' again and appended in its place. Bytes partly decoded from the bad
                            ' line are never copied, because buflength only grows after BlockCopy.
                            strdata = fullline
                            bufflength = 0
                            For J As UShort = 1 To strdata.Length Step 2

                                Dim data As String = Mid(strdata, J, 2)

                                buffered(bufflength) = Convert.ToByte(data, 16)

                                bufflength = bufflength + 1
                            Next
                            System.Buffer.BlockCopy(buffered, 0, flashbuff, buflength, bufflength)
                            buflength = buflength + bufflength
                        End Try
                        Wrow = Wrow + 1
                    Loop Until Wrow > 55 Or sr.EndOfStream
                    For k As UInteger = 0 To buflength - 1
                        flashbuf(k) = flashbuff(k)

                    Next

                    ' The batch goes to the window at &HFFFD8000 and its byte count to &HFFFD0001.
                    ' Then command 3 is sent for the first batch and command 1 for every later
                    ' one.
                    DPPe.DirectFPGAWrite(flashbuf, &HFFFD8000UI, buflength)

                    DPPe.DirectRegWrite(buflength, &HFFFD0001UI)
                    If firstwrite = 1 Then
                        DPPe.DirectRegWrite(3, &HFFFD0000UI)
                        firstwrite = 0
                    Else
                        DPPe.DirectRegWrite(1, &HFFFD0000UI)
                    End If

                    ' Progress uses the lines consumed so far. For example, 550 of 2200 lines
                    ' gives 25.
                    ProgressBar1.Value = (linenum / totalline * 100)
                    indicator.Text = "Writing row: " & linenum
                    Application.DoEvents()
                    ' No further batch is sent until &HFFFD0002 reads 1 again. A 20 ms pause
                    ' follows.
                    Do
                        DPPe.DirectRegRead(regis, &HFFFD0002UI)
                        If regis = 1 Then
                            isunlocked = 1
                        Else
                            isunlocked = 0
                        End If
                    Loop Until isunlocked = 1
                    Threading.Thread.Sleep(20)


                Loop
                sr.Close()
                indicator.Text = "System is now rebooting..."
                ' Finishes by writing &HF1CB to &HFFFD0002 (the same write as Button7) and then
                ' command 4 to &HFFFD0000.
                DPPe.DirectRegWrite(&HF1CB, &HFFFD0002UI)
                DPPe.DirectRegWrite(4, &HFFFD0000UI)
                Application.DoEvents()
            Else
                ' uCpayload holds one decoded line (129 bytes) and Buff collects five lines per
                ' chunk for DPP_pic_Send_FW_Chunk.
                Dim uCpayload As Byte() = New Byte(128) {}
                Dim Buff(1000) As Byte
                Dim Codebuff(2000) As Byte
                Dim chunkstatus As UShort
                indicator.Text = "uC is rebooting in bootloader mode"
                Application.DoEvents()
                DPPe.DPP_pic_Reboot_Board()

                indicator.Text = "Erasing uC FLASH"
                Application.DoEvents()
                DPPe.DPP_pic_Start_FW_Upload()
                DPPe.DPP_pic_Erase_Flash()
                Dim totalline As Integer = IO.File.ReadAllLines(temppath + "\" + uCfile).Length
                Dim strdata As String
                Dim lastdata As String = ""
                Dim sr As New IO.StreamReader(temppath + "\" + uCfile)
                Dim rowcounter As Integer = 0

                ' Every chunk makes five ReadLine calls. Past the end of the file, ReadLine
                ' returns Nothing, Mid turns that into an empty string, and those calls add no
                ' bytes.
                Do Until sr.EndOfStream
                    Dim decodedpnt As UInt16 = 0
                    For C As UInt16 = 1 To 5
                        strdata = sr.ReadLine()
                        rowcounter = rowcounter + 1
                        Try
                            strdata = Mid(strdata, 2)

                            Dim i As UInt16 = 0
                            For J As UInt16 = 1 To strdata.Length Step 2

                                Dim data As String = Mid(strdata, J, 2)

                                uCpayload(i) = Convert.ToByte(data, 16)

                                i = i + 1
                            Next
                            ' rowcounter grows twice for each line decoded cleanly and once for
                            ' each line replaced by lastdata. This is why the display divides by
                            ' totalline * 2.4.
                            rowcounter = rowcounter + 1
                            System.Buffer.BlockCopy(uCpayload, 0, Buff, decodedpnt, i)
                            decodedpnt = decodedpnt + i
                            lastdata = strdata


                        Catch ex As Exception
                            ' A line that fails to decode is replaced by the last good line, as in
                            ' the USB path.
                            strdata = lastdata
                            Dim i As UInt16 = 0

                            For J As UInt16 = 1 To strdata.Length Step 2

                                Dim data As String = Mid(strdata, J, 2)

                                uCpayload(i) = Convert.ToByte(data, 16)

                                i = i + 1
                            Next
                            System.Buffer.BlockCopy(uCpayload, 0, Buff, decodedpnt, i)
                            decodedpnt = decodedpnt + i
                        End Try
                        indicator.Text = "Programming:  " & rowcounter & "/" & Int(totalline * 2.4)
                        ' Progress is offset by 15. For example, with 1000 lines, rowcounter 1200
                        ' gives 1200/2400*100 + 15 = 65.
                        ProgressBar1.Value = Int(rowcounter / (totalline * 2.4) * 100 + 15)

                        Application.DoEvents()

                    Next

                    Threading.Thread.Sleep(20)
                    ' Sends the decodedpnt bytes gathered in Buff, after a 20 ms pause between
                    ' chunks.
                    DPPe.DPP_pic_Send_FW_Chunk(Buff, decodedpnt, chunkstatus)
                Loop
                DPPe.DPP_pic_Stop_FW_Upload()
                sr.Close()
                indicator.Text = "Rebooting..."
                ' After the upload stops, the FPGA supply is strobed and the application is
                ' started, with fixed 5 s and 2 s waits between steps.
                DPPe.DPP_pic_Strobe_FPGA_Power_Supply()
                Threading.Thread.Sleep(5000)
                DPPe.DPP_pic_Start_App()
                Threading.Thread.Sleep(2000)
            End If
            indicator.Text = "Upgrade process completed!"
            Application.DoEvents()
        End If
        startButton.Enabled = True
    End Sub
    ''' <summary>
    ''' Writes 2 to the controller's register 0, reads it back, and retries while any bit from 8 up
    ''' is set. TimeSpan.Seconds is the whole-seconds part of the elapsed time, so -1 comes back
    ''' once about 11 s have passed; 0 means the controller is idle.
    ''' </summary>
    Private Function WaitFree(ByVal FLASHCONTROLLERBA As UInt32)
        Dim target As DateTime = DateTime.Now
anotherwait:
        Dim delta As TimeSpan = DateTime.Now - target
        If delta.Seconds > 10 Then
            Return -1
        End If
        Dim buSY As UInt32
        DPPe.DirectRegWrite(2, FLASHCONTROLLERBA + 0)
        DPPe.DirectRegRead(buSY, FLASHCONTROLLERBA + 0)

        If (buSY >> 8) <> 0 Then
            GoTo anotherwait
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns -1 when the signature register at base+255 is not &amp;HABBA1983, which the caller
    ''' reports as not being in bootloader mode. Returns -2 when bit 0 of base+0 is clear, reported
    ''' as locked, and 0 otherwise. Each call reads the registers afresh.
    ''' </summary>
    Private Function CheckUnlock(ByVal FLASHCONTROLLERBA As UInt32)
        Dim buSY As UInt32
        DPPe.DirectRegRead(buSY, FLASHCONTROLLERBA + 255)
        If buSY <> &HABBA1983UI Then
            Return -1
        End If
        DPPe.DirectRegRead(buSY, FLASHCONTROLLERBA + 0)
        If (buSY And 1) = 0 Then
            Return -2
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Decrypts the whole file with RijndaelManaged's defaults (CBC, PKCS7 padding) using a fixed
    ''' IV. The key is the UTF-8 bytes of a fixed string plus devid, copied into a 16-byte array.
    ''' Any exception, including a wrong key breaking the padding check or text too long for the
    ''' array, shows "Invalid signature" and returns -1.
    ''' </summary>
    Private Function LOADBITSTREAMFROMFILE(ByVal FILENAME As String, ByVal offset As Integer, ByVal devid As String)
        Dim image As IO.FileStream = Nothing
        Try
            Dim rij As New RijndaelManaged

            rij.IV = {&H2, &H17, &H23, &H53, &H7, &H23, &H1C, &H22, &H5E, &H19, &H2D, &H2, &H49, &H1A, &H1B, &H4E}

            Dim signeddata As String = "<SECRET_KEY>" + devid
            Dim signedbin() As Byte = New Byte(15) {}
            System.Text.Encoding.UTF8.GetBytes(signeddata).CopyTo(signedbin, 0)

            image = IO.File.Open(FILENAME, IO.FileMode.Open)
            Dim tr As New CryptoStream(image, rij.CreateDecryptor(signedbin, rij.IV), CryptoStreamMode.Read)

            Dim ms As New System.IO.MemoryStream
            tr.CopyTo(ms)
            Using br As BinaryReader = New BinaryReader(ms)

                Dim i As Double

                ' The array is sized by byte count, so it has spare elements beyond the word
                ' count. The Double loop bound can be fractional: a 10-byte stream gives a bound
                ' of 1.5, so words 0 and 1 are read and the last 2 bytes are ignored.
                ReDim BITSTREAM(br.BaseStream.Length)

                br.BaseStream.Seek(offset, System.IO.SeekOrigin.Begin)
                BITSTREAM_length = 0
                For i = 0 To (br.BaseStream.Length - offset) / 4 - 1
                    BITSTREAM(i) = br.ReadUInt32
                    BITSTREAM_length = BITSTREAM_length + 1
                Next i


            End Using
            ms.Flush()
            ms.Close()
            tr.Close()
            Return 1
        Catch ex As Exception
            If image IsNot Nothing Then image.Close()
            MsgBox("Invalid signature", MsgBoxStyle.Critical)
            Return -1
        End Try



    End Function
    ''' <summary>
    ''' Writes the enable value, checks that the bootloader is present and unlocked, and decrypts
    ''' the image. It then erases every 64 KiB page it will touch and programs them, returning
    ''' early, with a message, if any check fails.
    ''' </summary>
    Private Sub PROGRAMBITSTREAM(ByVal FILENAME As String, ByVal FLASHADDRESS As UInt32, devid As String)
        Dim i, j, pageprog As Integer

        Dim curraddress As UInt32
        Dim writedata(0 To 256) As UInt32
        Dim readdata(0 To 256) As UInt32
        Dim errors As Integer = 0
        Dim index As Integer = 0
        Dim numberofpage As Double

        DPPe.DirectRegWrite(&HABBA5511UI, &HFFF02005UI)

        If CheckUnlock(FLASHCONTROLLERBA) = -1 Then
            MsgBox("NOT in bootloader mode!")
            Exit Sub
        End If

        DebugAutoMsg(41)
        If CheckUnlock(FLASHCONTROLLERBA) = -2 Then
            MsgBox("Bootloader is locked!")
            Exit Sub
        End If

        DebugAutoMsg(42)
        If LOADBITSTREAMFROMFILE(FILENAME, 0, devid) = -1 Then
            Exit Sub
        End If


        'fast write mode
        DPPe.DirectRegWrite(1, FLASHCONTROLLERBA + &H0)
        DPPe.DirectRegWrite(2, FLASHCONTROLLERBA + &H0)

        DebugAutoMsg(43)

        'erase phase
        numberofpage = Math.Ceiling(BITSTREAM_length * 4 / (256 * 256))
        ProgressBar1.Maximum = 100
        For pageprog = 0 To numberofpage - 1
            indicator.Text = "Erasing flash: " & pageprog & "/" & numberofpage - 1
            Application.DoEvents()
            'erase page
            curraddress = FLASHADDRESS + pageprog * 256 * 256
            DPPe.DirectRegWrite(curraddress, &HFFF02001UI)
            DPPe.DirectRegWrite(1, FLASHCONTROLLERBA + &H0)
            DPPe.DirectRegWrite(3, FLASHCONTROLLERBA + &H0)
            Threading.Thread.Sleep(100)
            If WaitFree(FLASHCONTROLLERBA) = -1 Then errors = errors + 1 : GoTo terminate 'wait for the end
        Next pageprog
        DebugAutoMsg(44)

        ' Pages are programmed from last to first. index starts at the page's first word (pageprog
        ' * 16384), and each of the 256 rows takes 64 words, which is 256 bytes. Rows past the end
        ' of the image read array elements that ReDim left at zero.
        For pageprog = numberofpage - 1 To 0 Step -1 'counts the pages!
            indicator.Text = "Programming page: " & pageprog & "/" & numberofpage - 1
            Application.DoEvents()
            curraddress = FLASHADDRESS + pageprog * 256 * 256
            DPPe.DirectRegWrite(curraddress, &HFFF02001UI)
            Threading.Thread.Sleep(10)
            If WaitFree(FLASHCONTROLLERBA) = -1 Then errors = errors + 1 : GoTo terminate 'wait for the end
            index = pageprog * 256 * 64
            For j = 0 To 255
                DebugAutoMsg(45)

                ' Progress runs across all pages. For example, with 7 pages, the last row of page
                ' 0 gives (6*255+255)/(8*255)*100 = 87.5.
                ProgressBar1.Value = (((numberofpage - 1 - pageprog) * 255 + j) / ((numberofpage + 1) * 255) * 100)
                Application.DoEvents()
                ' buffering data
                For i = 0 To 63
                    writedata(i) = BITSTREAM(index + i)
                Next
                index = index + 64
                ' The row address is the page address plus j*256. &HFF goes to &HFFF02002, and the
                ' 64 words go to the window at &HFFF02200 before commands 1 and 4 start the write.
                DPPe.DirectRegWrite(curraddress + j * 256, &HFFF02001UI)
                DPPe.DirectRegWrite(&HFF, &HFFF02002UI)
                DPPe.DirectFPGAWrite(writedata, &HFFF02200UI, 64)
                DPPe.DirectRegWrite(1, FLASHCONTROLLERBA + &H0)
                DPPe.DirectRegWrite(4, FLASHCONTROLLERBA + &H0)
                Threading.Thread.Sleep(10)
                DebugAutoMsg(46)
                If WaitFree(FLASHCONTROLLERBA) = -1 Then errors = errors + 1 : GoTo terminate 'wait for the end

                ' Zeroed words are then written into the same window and command 5 is issued.
                ' Nothing is read back here.
                For i = 0 To 63
                    readdata(i) = 0
                Next
                DPPe.DirectFPGAWrite(readdata, &HFFF02200UI, 64)
                DPPe.DirectRegWrite(5, FLASHCONTROLLERBA + &H0)
                Application.DoEvents()
                DebugAutoMsg(46)


            Next j
        Next pageprog
        DebugAutoMsg(48)
' errors only counts WaitFree timeouts. The caller is not told the outcome and carries on with its
' next step either way.
terminate:
        If (errors > 0) Then
            MsgBox("Critical programming error. Readback failed!" & Chr(13) & Chr(10) & "Retry programming WITHOUT rebooting the device", MsgBoxStyle.Critical)
        Else
            indicator.Text = "FPGA is updated"
            Application.DoEvents()

            Threading.Thread.Sleep(1000)

        End If

    End Sub
    ''' <summary>
    ''' Does nothing when the top byte of &amp;HFFF02006 is already &amp;H5A. Otherwise it reboots
    ''' to the given address, waits 5 s, and writes &amp;HFFFFFFFE to address 0; the caller then
    ''' polls for bootloader mode.
    ''' </summary>
    Private Sub rebootInbootloaderMode(ByVal FLASHADDRESS As UInt32)
        Dim readin As UInteger
        DPPe.DirectRegRead(readin, &HFFF02006UI)
        If (readin >> 24 <> &H5A) Then
            DPPe.DPP_RebootToAddress(FLASHADDRESS) 'reboot on flash address

            Threading.Thread.Sleep(5000)
            DPPe.DirectRegWrite(0, &HFFFFFFFEUI)
        End If

    End Sub
    Private Sub rebootInstandardMode(ByVal FLASHADDRESS As UInt32)
        'setting reboot address
        DPPe.DirectRegWrite(&HABBA5511UI, &HFFF02005UI) ' enable reboot
        DPPe.DirectRegWrite(FLASHADDRESS, &HFFF02004UI) ' reboot address
        DPPe.DirectRegWrite(1, &HFFF02003UI)
        Threading.Thread.Sleep(5000)
        DPPe.DirectRegWrite(0, &HFFFFFFFEUI)

    End Sub

    ''' <summary>
    ''' Same enumeration as form load, but the list is cleared first so repeated refreshes do not
    ''' duplicate entries.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim USBES(0 To 50) As NiUsbFTDI.NiUsbFTDI.FPGA_FTPI.FTDIDevices
        Call DPPe.EnumerateUSB_DPP(USBES)
        USBEnum.Items.Clear()
        For A = 0 To USBES.Length - 1
            If USBES(A).Description = "DT5770" Then
                USBEnum.Items.Add(USBES(A).SN)
            End If
        Next
        Try
            USBEnum.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        rebootInstandardMode(0)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        rebootInbootloaderMode(&H10000)
    End Sub

    ''' <summary>
    ''' Only fills the text box. The upgrade itself uses the file named inside the package loaded by
    ''' Button9.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        OpenFileDialog1.Filter = "FPGA Firmware (*.BIN)|*.BIN"

        OpenFileDialog1.FileName = ""
        If (OpenFileDialog1.ShowDialog() = DialogResult.OK) Then
            fileFPGA.Text = OpenFileDialog1.FileName
        End If
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        OpenFileDialog1.Filter = "uC Firmware (*.HEX)|*.HEX"

        OpenFileDialog1.FileName = ""
        If (OpenFileDialog1.ShowDialog() = DialogResult.OK) Then
            fileuC.Text = OpenFileDialog1.FileName
        End If
    End Sub

    ''' <summary>
    ''' Unzips the chosen package into its own temp folder and reads content.xml to find the FPGA
    ''' and uC file names and versions. The start button is enabled even when neither entry is
    ''' valid, and startButton_Click then finds no file to use.
    ''' </summary>
    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        OpenFileDialog1.Filter = "FPGA Firmware (*.NIU)|*.NIU"

        OpenFileDialog1.FileName = ""

        If (OpenFileDialog1.ShowDialog() = DialogResult.OK) Then

            startButton.Enabled = False
            fileFPGA.Text = ""
            fileextracted = False
            FPGAvalid = False
            uCvalid = False
            ' GetTempPath ends with a directory separator, so the package's file name is appended
            ' directly as the folder name.
            temppath = IO.Path.GetTempPath + OpenFileDialog1.SafeFileName
            Try
                ' Removes any earlier extraction so ExtractToDirectory, which fails on existing
                ' files, starts from an empty folder. Errors such as a missing folder are ignored.
                IO.Directory.Delete(temppath, True)

            Catch ex As Exception

            End Try
            'check if directory does not exists; if not, make it
            If Not IO.Directory.Exists(temppath) Then
                Try
                    IO.Directory.CreateDirectory(temppath)
                Catch ex As Exception
                    MsgBox("I'm unable to extract file in your system TEMP folder " & temppath, MsgBoxStyle.Critical)
                    Exit Sub
                End Try
            End If
            Try
                System.IO.Compression.ZipFile.ExtractToDirectory(OpenFileDialog1.FileName, temppath)
            Catch ex As Exception
                MsgBox("I'm unable to extract file in your system TEMP folder " & temppath, MsgBoxStyle.Critical)
                Exit Sub

            End Try

            Dim xDocument As System.Xml.XmlDocument = New System.Xml.XmlDocument()
            ' With no resolver, the XML document does not fetch any external DTDs or entities
            ' while loading.
            xDocument.XmlResolver = Nothing

            Try
                xDocument.Load(temppath + "\content.xml")
            Catch ex As Exception
                MsgBox("The selected file is not compatible with DT5770 device", MsgBoxStyle.Critical)
                Exit Sub
            End Try
            Try
                ' FPGA and uC entries are read in separate Try blocks, so a missing node only
                ' clears the validity flag for that part.
                FPGAfileversion = xDocument.SelectSingleNode("/DT5770/FPGA/version").InnerText
                FPGAfile = xDocument.SelectSingleNode("/DT5770/FPGA/filename").InnerText
                If IO.File.Exists(temppath + "\" + FPGAfile) Then
                    FPGAvalid = True
                Else
                    FPGAvalid = False
                End If
            Catch ex As Exception
                FPGAvalid = False
            End Try
            Try
                uCfileversion = xDocument.SelectSingleNode("/DT5770/uC/version").InnerText
                uCfile = xDocument.SelectSingleNode("/DT5770/uC/filename").InnerText
                If IO.File.Exists(temppath + "\" + uCfile) Then
                    uCvalid = True
                Else
                    uCvalid = False
                End If
            Catch ex As Exception
                uCvalid = False
            End Try

            If uCvalid = False And FPGAvalid = False Then
                MsgBox("The provided file does not contain and valid firmware", MsgBoxStyle.Critical)
            End If
            If FPGAvalid Then
                fileFPGAver.Text = FPGAfileversion
            End If
            If uCvalid Then
                fileuCver.Text = uCfileversion
            End If
            fileextracted = True
            startButton.Enabled = True
            NIUfile.Text = OpenFileDialog1.SafeFileName

        End If

    End Sub

    ''' <summary>
    ''' The USB serial chooser is shown only while USB mode is selected.
    ''' </summary>
    Private Sub mUSB_CheckedChanged(sender As Object, e As EventArgs) Handles mUSB.CheckedChanged
        wChIp.Visible = mUSB.Checked
    End Sub

    Private Sub btn_Change_User_Settings_Click(sender As Object, e As EventArgs) Handles btn_Change_User_Settings.Click
        ' Val turns each box into a number, with non-numeric text giving 0. After the settings are
        ' stored, the board is rebooted and this application restarts, so no connection state
        ' survives.
        If MsgBox("You are changing the ethernet configuration of the DT5770" & _
           Chr(13) & Chr(10) & Chr(13) & Chr(10) & "The new ip will be:" & Val(txtUIP1.Text) & "." & Val(txtUIP2.Text) & "." & Val(txtUIP3.Text) & "." & Val(txtUIP4.Text) & _
           Chr(13) & Chr(10) & "Press YES to store the new configuration" _
         , MsgBoxStyle.Information Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then


            DPPe.DPP_pic_Change_User_IP(Val(txtUIP1.Text), Val(txtUIP2.Text), Val(txtUIP3.Text), Val(txtUIP4.Text), Val(txtUNM1.Text), Val(txtUNM2.Text), Val(txtUNM3.Text), Val(txtUNM4.Text), Val(txtUGW1.Text), Val(txtUGW2.Text), Val(txtUGW3.Text), Val(txtUGW4.Text), Val(txtUDNS1.Text), Val(txtUDNS2.Text), Val(txtUDNS3.Text), Val(txtUDNS4.Text))
            DPPe.DPP_pic_Reboot_Board()
            MsgBox("Operation Completed. Restart the instrument", MsgBoxStyle.Information)
            Application.Restart()
        End If
    End Sub
End Class
