''' <summary>
''' Keeps an in-memory image of the device's bulk register block in REGISTER_MEMMAP and moves it to
''' and from the device in one transfer through HAL, using SyncToDevice and SyncFromDevice. Most
''' setters only change the image, so their values reach the device when a later SyncToDevice runs.
''' Most getters return the image as last set or as last read by SyncFromDevice. The analog front
''' end, invert, offset, datapath, digital-output and direct-access methods skip the image and call
''' HAL.WriteReg or HAL.ReadReg on single device addresses. Preview, spectrum and digitizer reads
''' pull sample memory in bulk from fixed device addresses and unpack the packed words into arrays.
''' A connection must be opened with ConnectETH_DPP or ConnectUSB_DPP before any call that reaches
''' HAL.
''' </summary>
Public Class DPP
    ''' <summary>
    ''' Number of 32-bit words moved in each bulk sync. Every REG_ index constant below must stay
    ''' under this value to be transferred.
    ''' </summary>
    Private Const REG_COUNT As Integer = 145
    ''' <summary>
    ''' SyncToDevice writes the block here and then pulses the write strobe. SyncFromDevice pulses
    ''' the read strobe and then reads the block from here.
    ''' </summary>
    Private Const REG_ADDRESS_DATAREG As Integer = &H2000
    Private Const REG_ADDRESS_WRITESTROBE As Integer = &H1001
    Private Const REG_ADDRESS_READSTROBE As Integer = &H1002
    ''' <summary>
    ''' These are device addresses passed to HAL directly, not indexes into REGISTER_MEMMAP.
    ''' </summary>
    Private Const REG_MEMOSCILLOSCOPE = &H20000
    Private Const REG_MICRO1 = &H0
    Private Const REG_MICRO2 = &H1
    Private Const REG_MICRO3 = &H2
    Private Const REG_INVERT = &HD0000
    Private Const REG_OFFSET = &HD0001
    Private Const REG_DATAPATH = &HD0002
    Private Const REG_COMMONREG = &HD0003
    Private Const REG_DIGOUT = &HD0007
    Private Const SPECTRUM_ADDRESS = &H80000
    Private Const DIGITIZER_ADDRESS = &HF0000
    '////preview
    Private Const REG_readout_completedR = 0
    Private Const REG_trigger_armR = 1
    Private Const REG_postlen = 2
    Private Const REG_dataA_muxsel = 3
    Private Const REG_dataB_muxsel = 4
    Private Const REG_trigger_muxsel = 5
    Private Const REG_trigger_comparator_val_1 = 6
    Private Const REG_trigger_comparator_val_2 = 7
    Private Const REG_decimator_counterREG = 8
    Private Const REG_DACREG = 9
    Private Const REG_DACOFFSET = 10
    Private Const REG_resetcps = 11
    Private Const REG_outcps = 12
    Private Const REG_incps = 13
    Private Const REG_available_trigger_arm_trigger_pos = 15
    '//DECONVOLUTOR///=========================================
    Private Const REG_DECONV_C1 = 16
    Private Const REG_DECONV_C2 = 17
    Private Const REG_DECONV_C3 = 18
    Private Const REG_DECONV_C4 = 19
    Private Const REG_DECONV_zerooffset_reg = 20
    Private Const REG_DECONV_shift = 21
    '//SATURATION
    Private Const REG_SATEnableVal = 22
    '//TRIGGER/////////////////////////////////////////////
    Private Const REG_TRIG_threshold = 24
    Private Const REG_TRIG_int_reset = 25
    Private Const REG_TRIG_filterlen = 26
    Private Const REG_TRIG_mode = 27
    Private Const REG_TRIG_delay_DATA = 28
    Private Const REG_TRIG_delay_TRIGGER = 29
    Private Const REG_TRIG_delay_PEEKTIME = 30
    Private Const REG_TRIG_delay_FT = 31
    Private Const REG_TRIG_delay_s = 32
    Private Const REG_TRIG_TgextVeto = 33
    '//BASELINE/////////////////////////////////////////////
    Private Const REG_BASE_shift = 40
    Private Const REG_BASE_int_reset = 41
    Private Const REG_BASE_average_counter = 42
    Private Const REG_BASE_inb_prog = 43
    Private Const REG_BASE_baseline_on = 44
    Private Const REG_BASE_baseline_addsub_reg = 45
    Private Const REG_BASE_costante = 46
    '///TRAPEZIO
    Private Const REG_TRAP_average_e = 49
    Private Const REG_TRAP_int_reset = 50
    Private Const REG_TRAP_GAIN = 51
    Private Const REG_TRAP_delay_FT = 52
    Private Const REG_TRAP_delay_PEEKTIME = 53
    Private Const REG_TRAP_average_target = 54
    Private Const REG_TRAP_pileup_e = 55
    Private Const REG_TRAP_pileup_Icounter = 56
    Private Const REG_TRAP_minREG = 57
    Private Const REG_TRAP_maxREG = 58
    '//SPECTRUM ACQ
    Private Const REG_SPE_timeREG = 65
    Private Const REG_SPE_enable = 66
    Private Const REG_SPE_flush = 67
    Private Const REG_SPE_limitmode = 68
    Private Const REG_SPE_limit = 69
    Private Const REG_SPE_resetcounter = 70
    Private Const REG_SPE_timecnt = 77
    Private Const REG_SPE_limitcnt = 78
    Private Const REG_SPE_limitRD = 79
    Private Const REG_SPE_timeREG_enable_enableL_limitmode = 80
    '//RESET
    Private Const REG_RESET_inib = 81
    Private Const REG_RESET_thr = 82
    Private Const REG_RESET_neg_counter = 83
    Private Const REG_RESET_enable = 84
    Private Const REG_DECIM_divider = 87
    '//DIGITIZER 
    Private Const REG_DIGITZ_reset_m = 91
    Private Const REG_DIGITZ_postlen = 92
    Private Const REG_DIGITZ_prelen = 93
    Private Const REG_TIME_shiftREG = 97
    Private Const REG_TIME_limitREG = 98
    '//shape
    Private Const REG_SHAPE_maxwin = 101
    Private Const REG_SHAPE_threshold = 102
    Private Const REG_SHAPE_threshold1 = 103
    '////////REBOOT
    Private Const REG_ICAP_REBOOTADDR = 129
    Private Const REG_ICAP_nREBOOT = 130
    ''' <summary>
    ''' Image index j travels as word REG_COUNT-1-j of the bulk transfer in both directions.
    ''' </summary>
    Private REGISTER_MEMMAP(REG_COUNT) As UInt32
    Public HAL As New HALv1
    Private IP_addr As String = "192.168.0.124"
    ''' <summary>
    ''' Preview post-trigger length as last passed to DPP_Preview_SetSettings. DPP_Preview_GetDATA
    ''' uses this copy, not the register image, to rotate the capture buffer.
    ''' </summary>
    Private _postlen As Integer
    ''' <summary>
    ''' Shadow of the two gain nibbles for UpdateCommonRegister. The initial pattern is "1011" in
    ''' both halves, the same value DPP_ANALOG_setGain produces for g1 = 1 and g2 = 1.
    ''' </summary>
    Private _ss As Integer = Convert.ToInt32("10111011", 2)
    ''' <summary>
    ''' These flags are stored only so UpdateCommonRegister can rebuild the whole common register
    ''' whenever one of the analog setters changes any field.
    ''' </summary>
    Private _R50 As Integer = 0
    Private _indiv2 As Integer = 0
    Private _Creset As Integer = 0
    Private _div1 As Integer = 0
    Private _div2 As Integer = 0
    ''' <summary>
    ''' Changes only the image. An address of REG_COUNT or more is outside the array and throws. The
    ''' return value is always 1.
    ''' </summary>
    Public Function SetDPPRegister(ByVal value As UInt32, ByVal address As UInt32)
        REGISTER_MEMMAP(address) = value
        Return 1
    End Function
    Public Function GetDPPRegister(ByRef value As UInt32, ByVal address As UInt32)
        value = REGISTER_MEMMAP(address)
        Return 1
    End Function
    ''' <summary>
    ''' Reverses the order while copying, so REGISTER_MEMMAP(0) goes out as buf(144) and
    ''' REGISTER_MEMMAP(144) as buf(0). The write strobe follows the data so the device takes in the
    ''' complete block at once.
    ''' </summary>
    Public Function SyncToDevice()
        Dim buf(REG_COUNT + 2) As UInt32
        For j = 0 To REG_COUNT - 1
            buf(REG_COUNT - 1 - j) = REGISTER_MEMMAP(j)
        Next

        HAL.WriteToFPGA(buf, REG_ADDRESS_DATAREG, REG_COUNT)
        HAL.WriteReg(&H1, REG_ADDRESS_WRITESTROBE)
        Return 1
    End Function
    ''' <summary>
    ''' Pulses the read strobe before reading, then undoes the same reversal as SyncToDevice, so a
    ''' round trip keeps every index in place. The whole image is overwritten, so any setter change
    ''' not yet pushed is lost.
    ''' </summary>
    Public Function SyncFromDevice()
        Dim DATAREADED(REG_COUNT + 2), buf(REG_COUNT + 2) As UInt32
        HAL.WriteReg(&H1, REG_ADDRESS_READSTROBE)

        HAL.ReadFromFPGA(DATAREADED, REG_ADDRESS_DATAREG, REG_COUNT)
        For j = 0 To REG_COUNT - 1
            REGISTER_MEMMAP(REG_COUNT - 1 - j) = DATAREADED(j)
        Next
        Return 1
    End Function
    ''' <summary>
    ''' Opens the link, pushes the current image, pulls the device state back, then writes to
    ''' address 0 directly. It probes two identifier locations in turn and returns True if either
    ''' matches its expected value. Otherwise it returns False, and the link is left open.
    ''' </summary>
    Public Function ConnectETH_DPP(ipaddress As String)
        IP_addr = ipaddress
        HAL.EthernetConnect(ipaddress)
        Threading.Thread.Sleep(10)
        ' Settings staged before connecting are sent first, and the image is then replaced by what
        ' the device reports.
        SyncToDevice()
        SyncFromDevice()
        DirectRegWrite(&H0, &H0)
        DirectRegWrite(&H0, &H0)
        DirectRegWrite(&H0, &HFFFFFFFEUI)
        DirectRegWrite(&H0, &HFFFFFFFEUI)
        Threading.Thread.Sleep(10)
        Dim identifier As UInt32
        DirectRegRead(identifier, &HA0004)
        If (identifier = &HAB90FC02UI) Then
            Return True
        End If
        DirectRegRead(identifier, &HFFFE0006UI)
        If (identifier = &H5A0F0000) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Uses the same steps as ConnectETH_DPP in a different order. The &amp;HFFFFFFFE writes come
    ''' before the sync pair and the zero writes after it, and there is an extra HAL.WriteReg right
    ''' after connecting.
    ''' </summary>
    Public Function ConnectUSB_DPP(SN As String)
        HAL.USBConnect(SN)
        HAL.WriteReg(1, &HFFFFF)
        DirectRegWrite(&H0, &HFFFFFFFEUI)
        DirectRegWrite(&H0, &HFFFFFFFEUI)
        Threading.Thread.Sleep(10)
        SyncToDevice()
        SyncFromDevice()
        DirectRegWrite(&H0, &H0)
        DirectRegWrite(&H0, &H0)
        Dim identifier As UInt32
        DirectRegRead(identifier, &HA0004)
        If (identifier = &HAB90FC02UI) Then
            Return True
        End If
        DirectRegRead(identifier, &HFFFE0006UI)
        If (identifier = &H5A0F0000) Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Fills dl through HAL.USBEnumerate. The device list is written by HAL, not by this class.
    ''' </summary>
    Public Function EnumerateUSB_DPP(ByRef dl As NiUsbFTDI.NiUsbFTDI.FPGA_FTPI.FTDIDevices())
        HAL.USBEnumerate(dl)
    End Function
    Public Function CloseConnection()
        HAL.CloseConnection()
    End Function
    '----------PREVIEW MODULE-------------------"
    Public Function DPP_Preview_SetSettings(mux1 As Integer, mux2 As Integer, triggersource As Integer, int_trigger1_val As Integer, int_trigger2_val As Integer, postlen As Integer)
        REGISTER_MEMMAP(REG_dataA_muxsel) = mux1
        REGISTER_MEMMAP(REG_dataB_muxsel) = mux2
        REGISTER_MEMMAP(REG_trigger_muxsel) = triggersource
        REGISTER_MEMMAP(REG_trigger_comparator_val_1) = int_trigger1_val
        REGISTER_MEMMAP(REG_trigger_comparator_val_2) = int_trigger2_val
        REGISTER_MEMMAP(REG_postlen) = postlen
        REGISTER_MEMMAP(REG_trigger_armR) = &H1
        _postlen = postlen
    End Function
    ''' <summary>
    ''' Returns image values, which match the device only after a SyncFromDevice.
    ''' </summary>
    Public Function DPP_Preview_GetSettings(ByRef mux1 As Integer, ByRef mux2 As Integer, ByRef triggersource As Integer, ByRef int_trigger1_val As Integer, ByRef int_trigger2_val As Integer, ByRef postlen As Integer)
        mux1 = REGISTER_MEMMAP(REG_dataA_muxsel)
        mux2 = REGISTER_MEMMAP(REG_dataB_muxsel)
        triggersource = REGISTER_MEMMAP(REG_trigger_muxsel)
        int_trigger1_val = REGISTER_MEMMAP(REG_trigger_comparator_val_1)
        int_trigger2_val = REGISTER_MEMMAP(REG_trigger_comparator_val_2)
        postlen = REGISTER_MEMMAP(REG_postlen)
    End Function
    ''' <summary>
    ''' Pushes the whole image, so any other staged settings are sent together with the arm flag.
    ''' </summary>
    Public Function DPP_Preview_ARMTrigger()
        REGISTER_MEMMAP(REG_trigger_armR) = &H1
        Return SyncToDevice()
    End Function
    ''' <summary>
    ''' Stages the value only. Rescale is not changed even though it is passed ByRef.
    ''' </summary>
    Public Function DPP_Preview_Rescale(ByRef Rescale As UInt32)
        REGISTER_MEMMAP(REG_decimator_counterREG) = Rescale
    End Function
    Public Function DPP_Preview_GetRescale(ByRef Rescale As UInt32)
        Rescale = REGISTER_MEMMAP(REG_decimator_counterREG)
    End Function
    ''' <summary>
    ''' Refreshes the image first so the counters are current. As a side effect, any staged but
    ''' unpushed settings are discarded.
    ''' </summary>
    Public Function DPP_Preview_GetCPS(ByRef incps As Double, ByRef outcps As Double, ByRef resetcps As Double)
        SyncFromDevice()
        incps = REGISTER_MEMMAP(REG_incps)
        outcps = REGISTER_MEMMAP(REG_outcps)
        resetcps = REGISTER_MEMMAP(REG_resetcps)
    End Function
    ''' <summary>
    ''' Returns 0 after reading and unpacking one 2048-word capture, or -1 if the ready bit is
    ''' clear. Each word holds channel 1 in bits 27..14 and channel 2 in bits 13..0, both 14 bits
    ''' wide. A successful read marks the readout as completed and re-arms the trigger.
    ''' </summary>
    Public Function DPP_Preview_GetDATA(ByRef data1() As Double, ByRef data2() As Double, ByRef energytrigger() As Double, ByVal u1 As Boolean, ByVal u2 As Boolean)
        Dim OUT_FIFO_READ_COUNT, TRIGGER_ARMED, TRIGGER_POS As UInt32
        SyncFromDevice()
        Dim RES As UInt32
        RES = REGISTER_MEMMAP(REG_available_trigger_arm_trigger_pos)
        ' Bit 12 flags that data is ready, bit 11 flags that the trigger is armed, and the low 11
        ' bits give the trigger position (0 to 2047).
        OUT_FIFO_READ_COUNT = (RES >> 12) And &H1
        TRIGGER_ARMED = (RES >> 11) And &H1
        TRIGGER_POS = RES And &H7FF
        If (OUT_FIFO_READ_COUNT = 1) Then
            ' Upper bounds of 2048 give 2049 elements. Only indexes 0..2047 are filled from the
            ' capture.
            Dim adcdd(2048) As UInteger
            Dim tmp As Integer
            Dim cnt1 As Integer = 0
            ReDim data1(2048), data2(2048)
            HAL.ReadFromFPGA(adcdd, REG_MEMOSCILLOSCOPE, 2048)
            ' This is the start index that rotates the circular buffer so the trigger sits before
            ' the last _postlen samples. For example, with TRIGGER_POS 100 and _postlen 500, tmp
            ' is 100-1547 = -1447, which wraps to 601. _postlen is set only by
            ' DPP_Preview_SetSettings and is 0 before that.
            tmp = TRIGGER_POS - (2047 - _postlen)
            If tmp < 0 Then
                tmp = 2048 + tmp
            End If
            ' For tmp between 0 and 2047, this loop and the next one copy every buffer entry
            ' exactly once, starting at entry tmp, so output index 0 is buffer entry tmp and cnt1
            ' ends at 2048.
            For jj = tmp To 2047
                ' Bit 28 of each word is the energy trigger flag. energytrigger is not resized here,
                ' so the caller must pass an array long enough for the samples written.
                If (((adcdd(jj) >> 28) And &H1) <> 0) Then
                    energytrigger(cnt1) = 1
                Else
                    energytrigger(cnt1) = 0
                End If
                data1(cnt1) = (adcdd(jj) >> 14) And &H3FFF
                ' When u1 is set, values above &H2000 are read as negative 14-bit numbers. For
                ' example, &H3FFF becomes 16383-16384 = -1. &H2000 itself stays at 8192.
                If (data1(cnt1) > &H2000) And u1 Then
                    data1(cnt1) = data1(cnt1) - &H4000
                End If
                data2(cnt1) = adcdd(jj) And &H3FFF
                If (data2(cnt1) > &H2000) And u2 Then
                    data2(cnt1) = data2(cnt1) - &H4000
                End If
                cnt1 += 1
            Next
            ' Wraps around to the start of the buffer for the entries that come before tmp.
            For jj = 0 To tmp - 1
                If (((adcdd(jj) >> 28) And &H1) <> 0) Then
                    energytrigger(cnt1) = 1
                Else
                    energytrigger(cnt1) = 0
                End If
                data1(cnt1) = (adcdd(jj) >> 14) And &H3FFF
                If (data1(cnt1) > &H2000) And u1 Then
                    data1(cnt1) = data1(cnt1) - &H4000
                End If
                data2(cnt1) = adcdd(jj) And &H3FFF
                If (data2(cnt1) > &H2000) And u2 Then
                    data2(cnt1) = data2(cnt1) - &H4000
                End If
                cnt1 += 1
            Next
            ' The readout-completed flag is pushed first. DPP_Preview_ARMTrigger then sets the arm
            ' flag and pushes the whole image a second time.
            REGISTER_MEMMAP(REG_readout_completedR) = &H1
            SyncToDevice()
            DPP_Preview_ARMTrigger()
            Return 0
        End If
        ' The output arrays are left as the caller passed them.
        Return -1
    End Function
    ''' <summary>
    ''' Each gain from 0 to 3 selects a 4-bit pattern with one bit cleared, from bit 3 for 0 down to
    ''' bit 0 for 3. g2 fills the upper nibble and g1 the lower. For example, g1 = 2 and g2 = 0 give
    ''' "0111" &amp; "1101" = 125, and (125+offset)&lt;&lt;8 is written to REG_MICRO1.
    ''' </summary>
    Public Function DPP_ANALOG_setGain(g1 As Integer, g2 As Integer, offset As Integer)
        Dim REG, RES1, RES2 As String
        If (g1 = 0) Then RES2 = "0111"
        If (g1 = 1) Then RES2 = "1011"
        If (g1 = 2) Then RES2 = "1101"
        If (g1 = 3) Then RES2 = "1110"
        If (g2 = 0) Then RES1 = "0111"
        If (g2 = 1) Then RES1 = "1011"
        If (g2 = 2) Then RES1 = "1101"
        If (g2 = 3) Then RES1 = "1110"
        REG = RES1 & RES2
        ' The pattern is kept without the offset, because the common register carries only the
        ' pattern.
        _ss = Convert.ToInt32(REG, 2)
        HAL.WriteReg((Convert.ToInt32(REG, 2) + offset) << 8, REG_MICRO1)
        UpdateCommonRegister()
    End Function
    ''' <summary>
    ''' Records the two input flags for the common register and then rewrites that register on the
    ''' device.
    ''' </summary>
    Public Function DPP_ANALOG_setInput2(R50 As Integer, div2 As Integer)
        _R50 = R50
        _indiv2 = div2
        DPP_ANALOG_InputSET(R50, div2)
        UpdateCommonRegister()
    End Function
    ''' <summary>
    ''' div1 and div2 are inverted before use, so 0 becomes 1 and 1 becomes 0. For example, Creset
    ''' 1, div1 0 and div2 1 give RES = 1 + 1*2 + 0*4 = 3. Both REG_MICRO3 and the shadows get the
    ''' inverted values.
    ''' </summary>
    Public Function DPP_ANALOG_setDatapath(Creset As Integer, div1 As Integer, div2 As Integer)
        div1 = 1 - div1
        div2 = 1 - div2
        _Creset = Creset
        _div1 = div1
        _div2 = div2
        Dim RES As UInt32
        RES = Creset + div1 * &H2 + div2 * &H4
        HAL.WriteReg(RES, REG_MICRO3)
        UpdateCommonRegister()
    End Function
    ''' <summary>
    ''' Layout: bit 0 Creset, bit 2 div1, bit 3 div2, bit 4 R50, bit 5 indiv2, and bits 6 and up the
    ''' gain pattern. Bit 1 stays zero. With only the initial _ss of 187 set, xx is 187*64 = 11968.
    ''' The fields are added, not ORed, so each flag is expected to be 0 or 1, and larger values
    ''' carry into neighbouring bits.
    ''' </summary>
    Public Function UpdateCommonRegister()
        Dim xx As UInteger
        xx = _Creset + (_div1 << &H2) + (_div2 << &H3) + (_R50 << &H4) + (_indiv2 << &H5) + (_ss << &H6)
        HAL.WriteReg(xx, REG_COMMONREG)
    End Function
    ''' <summary>
    ''' Reads the device register directly, not the image.
    ''' </summary>
    Public Function ReadCommonRegister()
        Dim READREG As UInt32
        HAL.ReadReg(REG_COMMONREG, READREG)
        Return READREG
    End Function

    '--FILTRO DECONVOLUZIONE
    Public Function DPP_DECONV_setCOEFs(h1 As Double, h2 As Double, h3 As Double, h4 As Double, gg As UInt32)
        Try
            Dim ms As Double = 2 ^ 30
            Dim a, b, c, d As UInt32
            If (h1 >= 0) Then a = h1 * ms Else a = (2 ^ 32 - 1) + h1 * ms
            If (h2 >= 0) Then b = h2 * ms Else b = (2 ^ 32 - 1) + h2 * ms
            If (h3 >= 0) Then c = h3 * ms Else c = (2 ^ 32 - 1) + h3 * ms
            If (h4 >= 0) Then d = h4 * ms Else d = (2 ^ 32 - 1) + h4 * ms
            REGISTER_MEMMAP(REG_DECONV_C1) = a
            REGISTER_MEMMAP(REG_DECONV_C2) = b
            REGISTER_MEMMAP(REG_DECONV_C3) = c
            REGISTER_MEMMAP(REG_DECONV_C4) = d
            REGISTER_MEMMAP(REG_DECONV_shift) = gg
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Reverses the encoding of DPP_DECONV_setCOEFs. For example, 3758096383 is above 2^31-1, so it
    ''' becomes -(4294967295-3758096383) = -536870912, and dividing by 2^30 gives -0.5.
    ''' </summary>
    Public Function DPP_DECONV_getCOEFs(ByRef h1 As Double, ByRef h2 As Double, ByRef h3 As Double, ByRef h4 As Double, ByRef gg As UInt32)
        Try
            Dim a, b, c, d As Double
            Dim ms As Double = 2 ^ 30
            Dim aa, bb, cc, dd As UInt32
            aa = REGISTER_MEMMAP(REG_DECONV_C1)
            bb = REGISTER_MEMMAP(REG_DECONV_C2)
            cc = REGISTER_MEMMAP(REG_DECONV_C3)
            dd = REGISTER_MEMMAP(REG_DECONV_C4)
            gg = REGISTER_MEMMAP(REG_DECONV_shift)
            If (aa > (2 ^ 31 - 1)) Then a = -(2 ^ 32 - 1 - aa) Else a = aa
            If (bb > (2 ^ 31 - 1)) Then b = -(2 ^ 32 - 1 - bb) Else b = bb
            If (cc > (2 ^ 31 - 1)) Then c = -(2 ^ 32 - 1 - cc) Else c = cc
            If (dd > (2 ^ 31 - 1)) Then d = -(2 ^ 32 - 1 - dd) Else d = dd
            h1 = a / ms
            h2 = b / ms
            h3 = c / ms
            h4 = d / ms
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Stages the offset only. A round trip through DPP_GetDECONV_OFFSET returns the same value for
    ''' offsets from -32767 to 32767. -32768 would be stored as 32767 and read back as 32767.
    ''' </summary>
    Public Function DPP_DECONV_OFFSET(ByVal offset As Integer)
        Dim nn As UInt32
        If offset < 0 Then nn = 2 ^ 16 - 1 + offset Else nn = offset

        ' The offset sits in the upper 16 bits. A negative offset is stored as 65535+offset, so -1
        ' becomes 65534. DPP_GetDECONV_OFFSET decodes it back to -1.
        REGISTER_MEMMAP(REG_DECONV_zerooffset_reg) = nn << 16
    End Function
    ''' <summary>
    ''' Any stored value above &amp;H7FFF is taken as negative, using the same 65535-based rule the
    ''' setter applies.
    ''' </summary>
    Public Function DPP_GetDECONV_OFFSET(ByRef offset As Integer)
        Dim nn As UInt32
        Dim RES As Integer
        nn = REGISTER_MEMMAP(REG_DECONV_zerooffset_reg)
        RES = nn >> 16
        If (RES > &H7FFF) Then RES = -(2 ^ 16 - 1 - RES)
        offset = RES

    End Function
    ''' <summary>
    ''' Puts enable at bit 16 and vall in the low 16 bits. The two are added, so a vall of 65536 or
    ''' more spills into the enable bit.
    ''' </summary>
    Public Function DPP_SAT_EnableVALSET(ByVal enable As Integer, vall As Integer)
        REGISTER_MEMMAP(REG_SATEnableVal) = (enable << 16) + vall
    End Function
    ''' <summary>
    ''' The getter masks out only bit 16 and the low 16 bits, so any other bits in the register are
    ''' ignored.
    ''' </summary>
    Public Function DPP_SAT_EnableVALGET(ByRef enable As Integer, ByRef vall As Integer)
        enable = (REGISTER_MEMMAP(REG_SATEnableVal) >> 16) And &H1
        vall = (REGISTER_MEMMAP(REG_SATEnableVal) And &HFFFF)
    End Function
    ''' <summary>
    ''' Stages the value only. A negative threshold fails the conversion to UInt32.
    ''' </summary>
    Public Function DPP_TRIGGER_SetTrshd(ByVal val As Integer)
        REGISTER_MEMMAP(REG_TRIG_threshold) = val
    End Function
    Public Function DPP_TRIGGER_GetTrshd(ByRef val As Integer)
        val = REGISTER_MEMMAP(REG_TRIG_threshold)
    End Function
    ''' <summary>
    ''' Pulses the reset by pushing 1 and then 0. Each push sends the whole image, so all staged
    ''' settings go out with the first push. DPP_BL_reset, DPP_TRAP_reset and
    ''' DPP_SpectrumResetLimitCounter use the same pattern.
    ''' </summary>
    Public Function DPP_TRIGGER_reset()
        REGISTER_MEMMAP(REG_TRIG_int_reset) = 1
        SyncToDevice()
        REGISTER_MEMMAP(REG_TRIG_int_reset) = 0
        SyncToDevice()
    End Function
    Public Function DPP_BL_reset()
        '//--RESET BASELINE
        REGISTER_MEMMAP(REG_BASE_int_reset) = &H1
        SyncToDevice()
        REGISTER_MEMMAP(REG_BASE_int_reset) = &H0
        SyncToDevice()
    End Function
    ''' <summary>
    ''' A negative costante is stored as 65535+costante, so -10 becomes 65525.
    ''' </summary>
    Public Function DPP_BL_ONOFF(ByVal onoff As UInt32, ByVal costante As Integer)
        If costante < 0 Then costante = 2 ^ 16 - 1 + costante
        REGISTER_MEMMAP(REG_BASE_baseline_on) = onoff
        REGISTER_MEMMAP(REG_BASE_costante) = costante
    End Function
    ''' <summary>
    ''' Decodes costante, so 65525 becomes -(65535-65525) = -10.
    ''' </summary>
    Public Function DPP_BL_GetONOFF(ByRef onoff As UInt32, ByRef costante As Integer)
        onoff = REGISTER_MEMMAP(REG_BASE_baseline_on)
        costante = REGISTER_MEMMAP(REG_BASE_costante)
        If costante > &H7FFF Then
            costante = -(2 ^ 16 - 1 - costante)
        End If

    End Function
    ''' <summary>
    ''' Stages all four baseline values in the image. They reach the device only with the next
    ''' SyncToDevice.
    ''' </summary>
    Public Function DPP_BL_Config(ByVal inbprog As UInt32, ByVal len As UInt32, ByVal shift As UInt32, ByVal addsub As UInt32)
        REGISTER_MEMMAP(REG_BASE_inb_prog) = inbprog
        REGISTER_MEMMAP(REG_BASE_average_counter) = len
        REGISTER_MEMMAP(REG_BASE_shift) = shift
        REGISTER_MEMMAP(REG_BASE_baseline_addsub_reg) = addsub
    End Function
    Public Function DPP_BL_GetConfig(ByRef inbprog As UInt32, ByRef len As UInt32, ByRef shift As UInt32, ByRef addsub As UInt32)
        inbprog = REGISTER_MEMMAP(REG_BASE_inb_prog)
        len = REGISTER_MEMMAP(REG_BASE_average_counter)
        shift = REGISTER_MEMMAP(REG_BASE_shift)
        addsub = REGISTER_MEMMAP(REG_BASE_baseline_addsub_reg)

    End Function
    Public Function DPP_TRIGGER_MODE(ByVal mode As UInt32)
        REGISTER_MEMMAP(REG_TRIG_mode) = mode
    End Function
    Public Function DPP_TRIGGER_GetMODE(ByRef mode As UInt32)
        mode = REGISTER_MEMMAP(REG_TRIG_mode)
    End Function
    ''' <summary>
    ''' These are the trigger-side delay registers (30 to 32), separate from the REG_TRAP_ ones that
    ''' DPP_TRAP_ProgramTrap writes.
    ''' </summary>
    Public Function DPP_TRIGGER_FiltConfig(ByVal pktime As UInt32, ByVal ft As UInt32, ByVal average As UInt32)
        REGISTER_MEMMAP(REG_TRIG_delay_PEEKTIME) = pktime
        REGISTER_MEMMAP(REG_TRIG_delay_FT) = ft
        REGISTER_MEMMAP(REG_TRIG_delay_s) = average
    End Function
    Public Function DPP_TRIGGER_GetFiltConfig(ByRef pktime As UInt32, ByRef ft As UInt32, ByRef average As UInt32)
        pktime = REGISTER_MEMMAP(REG_TRIG_delay_PEEKTIME)
        ft = REGISTER_MEMMAP(REG_TRIG_delay_FT)
        average = REGISTER_MEMMAP(REG_TRIG_delay_s)
    End Function
    ''' <summary>
    ''' Writes REG_TRIG_filterlen, not the preview REG_postlen.
    ''' </summary>
    Public Function DPP_TRIGGER_POSTLEN_FILT(ByVal postlen As UInt32)
        REGISTER_MEMMAP(REG_TRIG_filterlen) = postlen
    End Function
    Public Function DPP_TRIGGER_GetPOSTLEN_FILT(ByRef postlen As UInt32)
        postlen = REGISTER_MEMMAP(REG_TRIG_filterlen)
    End Function

    '//TRAP
    Public Function DPP_TRAP_reset()
        REGISTER_MEMMAP(REG_TRAP_int_reset) = &H1
        SyncToDevice()
        REGISTER_MEMMAP(REG_TRAP_int_reset) = &H0
        SyncToDevice()
    End Function
    ''' <summary>
    ''' Writes the trigger-group delay registers REG_TRIG_delay_DATA and REG_TRIG_delay_TRIGGER.
    ''' </summary>
    Public Function DPP_TRAP_programDelaySampler(ByVal data As UInt32, ByVal trigger As UInt32)
        REGISTER_MEMMAP(REG_TRIG_delay_DATA) = data
        REGISTER_MEMMAP(REG_TRIG_delay_TRIGGER) = trigger
    End Function
    Public Function DPP_TRAP_GetprogramDelaySampler(ByRef data As UInt32, ByRef trigger As UInt32)
        data = REGISTER_MEMMAP(REG_TRIG_delay_DATA)
        trigger = REGISTER_MEMMAP(REG_TRIG_delay_TRIGGER)

    End Function


    ''' <summary>
    ''' Resizes data to 16385 entries, then reads 8192 words and splits each word into two bins. For
    ''' example, the word &amp;H00050003 gives data(2j) = 3 and data(2j+1) = 5. Always returns 0.
    ''' </summary>
    Public Function DPP_SPECTRUM_GetSPECTRUM(ByRef data() As Double)
        Dim READCOUNT As UInt32 = 8 * 1024
        Dim read_buf(READCOUNT) As UInt32
        Dim tmp, cnt1, sum1, sum2 As Integer
        cnt1 = 0
        ReDim data(READCOUNT * 2)

        ' Clears the flush flag in the image only. It reaches the device with the next
        ' SyncToDevice. DPP_SpectrumFush sets the same flag to 1.
        REGISTER_MEMMAP(REG_SPE_flush) = 0
        ' Each word holds two 16-bit bins, low half first, giving 16384 bins.
        HAL.ReadFromFPGA(read_buf, SPECTRUM_ADDRESS, READCOUNT)
        tmp = 0
        For jj = 0 To READCOUNT - 1
            data(cnt1) = (read_buf(jj) And &HFFFF)
            If data(cnt1) > tmp Then tmp = data(cnt1)
            data(cnt1 + 1) = (read_buf(jj) >> 16 And &HFFFF)
            If data(cnt1 + 1) > tmp Then tmp = data(cnt1 + 1)

            cnt1 += 2
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Stages the pileup enable and counter in the image only.
    ''' </summary>
    Public Function DPP_TRAP_ProgramPileup(ByVal enable As UInt32, ByVal counter As UInt32)
        REGISTER_MEMMAP(REG_TRAP_pileup_e) = enable
        REGISTER_MEMMAP(REG_TRAP_pileup_Icounter) = counter

    End Function
    Public Function DPP_TRAP_GetProgramPileup(ByRef enable As UInt32, ByRef counter As UInt32)
        enable = REGISTER_MEMMAP(REG_TRAP_pileup_e)
        counter = REGISTER_MEMMAP(REG_TRAP_pileup_Icounter)
    End Function
    Public Function DPP_TRAP_ProgramAverage(ByVal enable As UInt32, ByVal target As UInt32)
        REGISTER_MEMMAP(REG_TRAP_average_e) = enable
        REGISTER_MEMMAP(REG_TRAP_average_target) = target

    End Function
    Public Function DPP_TRAP_GetProgramAverage(ByRef enable As UInt32, ByRef target As UInt32)
        enable = REGISTER_MEMMAP(REG_TRAP_average_e)
        target = REGISTER_MEMMAP(REG_TRAP_average_target)
    End Function
    ''' <summary>
    ''' The gain register holds gain*65536 / (5*peektime), rounded to UInt32. For example, gain 1
    ''' with peektime 100 gives 65536/500 = 131.072, stored as 131. A peektime of 0 makes the
    ''' divisor zero, and the conversion fails.
    ''' </summary>
    Public Function DPP_TRAP_ProgramTrap(ByVal peektime As UInt32, ByVal ft As UInt32, ByVal gain As Double)
        Dim ga As Double
        Dim gainin As UInt32
        ga = 5 * peektime
        gainin = (gain * (2 ^ 16)) / ga
        REGISTER_MEMMAP(REG_TRAP_delay_PEEKTIME) = peektime
        REGISTER_MEMMAP(REG_TRAP_delay_FT) = ft
        REGISTER_MEMMAP(REG_TRAP_GAIN) = gainin
    End Function
    ''' <summary>
    ''' Inverts the gain formula of DPP_TRAP_ProgramTrap. The earlier rounding shows up here: 131
    ''' gives 131*500/65536, about 0.9995, rather than 1.
    ''' </summary>
    Public Function DPP_TRAP_GetTrap(ByRef peektime As UInt32, ByRef ft As UInt32, ByRef gain As Double)
        peektime = REGISTER_MEMMAP(REG_TRAP_delay_PEEKTIME)
        ft = REGISTER_MEMMAP(REG_TRAP_delay_FT)
        Dim gainin As UInt32
        gainin = REGISTER_MEMMAP(REG_TRAP_GAIN)
        gain = (gainin / ((2 ^ 16) / (5 * peektime)))
    End Function


    ''' <summary>
    ''' Runs the three pulse resets in order, which adds up to six full image pushes.
    ''' </summary>
    Public Sub DPP_RESETPIPELINES()
        DPP_TRIGGER_reset()
        DPP_BL_reset()
        DPP_TRAP_reset()
    End Sub
    ''' <summary>
    ''' A negative threshold is stored as 65535+thrhold. respulselen goes into REG_RESET_inib.
    ''' </summary>
    Public Function DPP_RESET_Config(ByVal enable As UInt32, ByVal thrhold As Integer, ByVal reslenmin As UInt32, ByVal respulselen As UInt32)
        Dim thr As UInt32
        If thrhold < 0 Then thr = 2 ^ 16 - 1 + thrhold Else thr = thrhold
        REGISTER_MEMMAP(REG_RESET_inib) = respulselen
        REGISTER_MEMMAP(REG_RESET_thr) = thr
        REGISTER_MEMMAP(REG_RESET_neg_counter) = reslenmin
        REGISTER_MEMMAP(REG_RESET_enable) = enable
    End Function
    ''' <summary>
    ''' thrhold is first given the raw value and is then replaced by the decoded signed value.
    ''' </summary>
    Public Function DPP_RESET_GetConfig(ByRef enable As UInt32, ByRef thrhold As Integer, ByRef reslenmin As UInt32, ByRef respulselen As UInt32)
        enable = REGISTER_MEMMAP(REG_RESET_enable)
        thrhold = REGISTER_MEMMAP(REG_RESET_thr)
        reslenmin = REGISTER_MEMMAP(REG_RESET_neg_counter)
        respulselen = REGISTER_MEMMAP(REG_RESET_inib)
        Dim xx As UInt32 = REGISTER_MEMMAP(REG_RESET_thr)
        If (xx > 32767) Then
            thrhold = 0 - ((2 ^ 16 - 1) - xx)
        Else
            thrhold = xx
        End If
    End Function
    ''' <summary>
    ''' Stages the min and max registers in the image only.
    ''' </summary>
    Public Function DPP_TRAP_Ecat(ByVal min As UInt32, ByVal max As UInt32)
        REGISTER_MEMMAP(REG_TRAP_minREG) = min
        REGISTER_MEMMAP(REG_TRAP_maxREG) = max

    End Function
    Public Function DPP_TRAP_GetEcat(ByRef min As UInt32, ByRef max As UInt32)
        min = REGISTER_MEMMAP(REG_TRAP_minREG)
        max = REGISTER_MEMMAP(REG_TRAP_maxREG)
    End Function

    Public Function DPP_Decimator(ByVal value As UInt32)
        REGISTER_MEMMAP(REG_DECIM_divider) = value
    End Function
    Public Function DPP_GetDecimator(ByRef value As UInt32)
        value = REGISTER_MEMMAP(REG_DECIM_divider)
    End Function

    ''' <summary>
    ''' Resets the digitizer with a 1-then-0 pulse, sets prelen to 2047 and writes PreTrigger to
    ''' REG_DIGITZ_postlen. It then keeps reading blocks from DIGITIZER_ADDRESS. Words equal to
    ''' &amp;HFFFFFFFF separate events, and each event fills its own 2048-entry slot in Data. The
    ''' method returns the event count once NumberOfSample events are complete, or 0 if one event
    ''' exceeds 10000 entries.
    ''' </summary>
    Public Function DPP_DIGITIZER(ByRef Data() As Integer, ByVal NumberOfSample As Integer, ByVal PreTrigger As Integer)
        ' Each requested event adds 1125 words, so 4 events read 4500 words per pass; ADC1 holds
        ' one pass.
        Dim READCOUNT As Double = 9000 / 2 * (NumberOfSample / 4)
        Dim ADC1(READCOUNT) As UInt32
        Dim EVENTFULL As Integer = 2048
        Dim eventflag As Integer = 0
        Dim counter As Integer = 0
        Dim zero As Integer = 0
        Dim running As Integer = 1
        ' One slot of 2048 entries per event, plus one extra element from the VB upper bound.
        ReDim Data(NumberOfSample * EVENTFULL)
        ' The first push sends reset = 1. The second push sends reset = 0 together with the new
        ' lengths.
        REGISTER_MEMMAP(REG_DIGITZ_reset_m) = 1
        SyncToDevice()
        REGISTER_MEMMAP(REG_DIGITZ_reset_m) = 0
        REGISTER_MEMMAP(REG_DIGITZ_prelen) = EVENTFULL - 1
        REGISTER_MEMMAP(REG_DIGITZ_postlen) = PreTrigger
        SyncToDevice()

        ' The loop ends only through one of the Return statements inside it, so reading goes on
        ' until enough events end or an event overruns.
        While (running <> 0)
            HAL.ReadFromFPGA(ADC1, DIGITIZER_ADDRESS, READCOUNT)
            For jj = 0 To READCOUNT - 1
                ' A marker ends an event only after at least one data word. Repeated markers, or
                ' markers before any data, are skipped because eventflag is 0.
                If (ADC1(jj) = &HFFFFFFFFUI) Then
                    If (eventflag = 1) Then
                        eventflag = 0
                        zero = 0
                        counter += 1
                        If (NumberOfSample <= counter) Then
                            Return counter
                        End If
                    End If
                Else
                    ' Only the first 1024 words of an event (2048 entries) are stored. Later words
                    ' still advance zero, so longer events are truncated.
                    If (zero < EVENTFULL) Then
                        Data(counter * EVENTFULL + zero) = ADC1(jj) And &H3FFF
                        ' Same signed 14-bit conversion as the preview. For example, &H3FF0
                        ' becomes 16368-16384 = -16.
                        If Data(counter * EVENTFULL + zero) > &H2000 Then Data(counter * EVENTFULL + zero) = Data(counter * EVENTFULL + zero) - &H4000
                        Data(counter * EVENTFULL + zero + 1) = (ADC1(jj) >> 14) And &H3FFF
                        If Data(counter * EVENTFULL + zero + 1) > &H2000 Then Data(counter * EVENTFULL + zero + 1) = Data(counter * EVENTFULL + zero + 1) - &H4000
                    End If
                    zero += 2
                    eventflag = 1

                    ' After 5001 data words with no marker, zero reaches 10002 and the method
                    ' returns 0, discarding the count.
                    If zero > 10000 Then Return 0
                End If
            Next
        End While

        Return counter
    End Function
    Public Function DPP_SpectrumMode(ByVal value As UInt32)
        REGISTER_MEMMAP(REG_SPE_timeREG) = value

    End Function
    Public Function DPP_GetSpectrumMode(ByRef value As UInt32)
        value = REGISTER_MEMMAP(REG_SPE_timeREG)
    End Function
    ''' <summary>
    ''' Stages both the shift and the derived limit. DPP_GetTimeLimit reads back only the shift.
    ''' </summary>
    Public Function DPP_TimeLimit(ByVal shift As UInt32)
        REGISTER_MEMMAP(REG_TIME_shiftREG) = shift
        ' For example, shift 3 gives 65535*8 = 524280. From shift 17 on, the product exceeds
        ' 32 bits and the assignment throws.
        Dim result As UInt32 = (2 ^ 16 - 1) * (2 ^ shift)
        REGISTER_MEMMAP(REG_TIME_limitREG) = result
    End Function
    Public Function DPP_GetTimeLimit(ByRef shift As UInt32)
        shift = REGISTER_MEMMAP(REG_TIME_shiftREG)

    End Function
    ''' <summary>
    ''' Unlike most setters, this one pushes the image right away.
    ''' </summary>
    Public Function DPP_SpectrumEnable(ByVal value As UInt32)
        REGISTER_MEMMAP(REG_SPE_enable) = value
        SyncToDevice()

    End Function
    Public Function DPP_GetSpectrumEnable(ByRef value As UInt32)
        value = REGISTER_MEMMAP(REG_SPE_enable)
    End Function
    ''' <summary>
    ''' Sets the flag in the image only. It needs a later SyncToDevice to take effect.
    ''' </summary>
    Public Function DPP_SpectrumFush()
        REGISTER_MEMMAP(REG_SPE_flush) = 1
    End Function
    ''' <summary>
    ''' value goes to REG_SPE_limit and limit goes to REG_SPE_limitmode. The getter uses the same
    ''' mapping.
    ''' </summary>
    Public Function DPP_SpectrumLimitMode(ByVal value As UInt32, ByVal limit As UInt32)
        REGISTER_MEMMAP(REG_SPE_limitmode) = limit
        REGISTER_MEMMAP(REG_SPE_limit) = value
    End Function
    Public Function DPP_GetSpectrumLimitMode(ByRef value As UInt32, ByRef limit As UInt32)
        value = REGISTER_MEMMAP(REG_SPE_limit)
        limit = REGISTER_MEMMAP(REG_SPE_limitmode)
    End Function
    ''' <summary>
    ''' Pulses the counter reset the same way as DPP_TRIGGER_reset.
    ''' </summary>
    Public Function DPP_SpectrumResetLimitCounter()
        REGISTER_MEMMAP(REG_SPE_resetcounter) = 1
        SyncToDevice()
        REGISTER_MEMMAP(REG_SPE_resetcounter) = 0
        SyncToDevice()
    End Function
    ''' <summary>
    ''' Reads the image only. Call SyncFromDevice first to get current counters.
    ''' </summary>
    Public Function DPP_SpectrumStatus(ByRef status As UInt32, ByRef limitcnt As UInt32, ByRef timecnt As UInt32)
        status = REGISTER_MEMMAP(REG_SPE_timeREG_enable_enableL_limitmode)
        limitcnt = REGISTER_MEMMAP(REG_SPE_limitcnt)
        timecnt = REGISTER_MEMMAP(REG_SPE_timecnt)

    End Function
    ''' <summary>
    ''' Writes the device register directly, so the change takes effect at once and is not part of
    ''' the image.
    ''' </summary>
    Public Function DPP_SetInvertInput(ByVal invert As UInt32)
        HAL.WriteReg(invert, REG_INVERT)
    End Function
    Public Function DPP_GetInvertInput(ByRef invert As UInt32)
        HAL.ReadReg(REG_INVERT, invert)
    End Function
    ''' <summary>
    ''' Writes directly. A negative offset is sent as 65535+offset, so -100 becomes 65435.
    ''' </summary>
    Public Function DPP_SetOffset(ByVal offset As Integer)
        Dim oo As UInt32
        If offset < 0 Then oo = 2 ^ 16 - 1 + offset Else oo = offset
        HAL.WriteReg(oo, REG_OFFSET)
    End Function
    ''' <summary>
    ''' Reads the device directly and decodes values above &amp;H7FFF as negative. For example,
    ''' 65435 becomes -100.
    ''' </summary>
    Public Function DPP_GetOffset(ByRef offset As Integer)
        Dim offin As UInt32
        HAL.ReadReg(REG_OFFSET, offin)
        offset = offin
        If offset > &H7FFF Then
            offset = -(2 ^ 16 - 1 - offset)
        End If
    End Function
    ''' <summary>
    ''' Both mode methods work on the device register directly.
    ''' </summary>
    Public Function DPP_SetShapedMode(ByVal sd As UInt32)
        HAL.WriteReg(sd, REG_DATAPATH)
    End Function
    Public Function DPP_GetShapedMode(ByRef sd As UInt32)
        HAL.ReadReg(REG_DATAPATH, sd)
    End Function
    ''' <summary>
    ''' Stages the window and the two thresholds in the image. Negative thresholds are stored as
    ''' 65535+value.
    ''' </summary>
    Public Function DPP_SetShapeModeParameters(ByVal threshold As Integer, ByVal threshold1 As Integer, ByVal win As UInt32)
        Dim th, th1 As UInt32
        If threshold < 0 Then th = 2 ^ 16 - 1 + threshold Else th = threshold
        If threshold1 < 0 Then th1 = 2 ^ 16 - 1 + threshold1 Else th1 = threshold1
        REGISTER_MEMMAP(REG_SHAPE_maxwin) = win
        REGISTER_MEMMAP(REG_SHAPE_threshold) = th
        REGISTER_MEMMAP(REG_SHAPE_threshold1) = th1
    End Function
    ''' <summary>
    ''' a, b and c are first loaded from the image and then replaced by direct reads of &amp;HE0000
    ''' to &amp;HE0002, so the results come from those device addresses. Thresholds above &amp;H7FFF
    ''' are decoded as negative.
    ''' </summary>
    Public Function DPP_GetShapeModeParameters(ByRef threshold As Integer, ByRef threshold1 As Integer, ByRef win As UInt32)
        Dim a, b, c As UInt32
        a = REGISTER_MEMMAP(REG_SHAPE_maxwin)
        b = REGISTER_MEMMAP(REG_SHAPE_threshold)
        c = REGISTER_MEMMAP(REG_SHAPE_threshold1)
        HAL.ReadReg(&HE0002, c)
        HAL.ReadReg(&HE0001, b)
        HAL.ReadReg(&HE0000, a)
        win = a
        If c > &H7FFF Then
            threshold1 = 0 - ((2 ^ 16 - 1) - c)
        Else
            threshold1 = c
        End If
        If b > &H7FFF Then
            threshold = 0 - ((2 ^ 16 - 1) - b)
        Else
            threshold = b
        End If
    End Function
    Public Function DPP_SetDOUTMode(ByVal mode As UInt32)
        HAL.WriteReg(mode, REG_DIGOUT)
    End Function
    Public Function DPP_GetDOUTMode(ByRef mode As UInt32)
        HAL.ReadReg(REG_DIGOUT, mode)
    End Function
    '-----------DIRECT REG ACCESS
    Public Function DirectRegWrite(ByVal value As UInt32, ByVal address As UInt32)
        HAL.WriteReg(value, address)
    End Function
    Public Function DirectRegRead(ByRef value As UInt32, ByVal address As UInt32)
        HAL.ReadReg(address, value)
    End Function
    ''' <summary>
    ''' Passes len straight to HAL for the bulk transfer. value must hold at least len words.
    ''' </summary>
    Public Function DirectFPGAWrite(ByVal value() As UInt32, ByVal address As UInt32, ByVal len As UInt32)
        HAL.WriteToFPGA(value, address, len)
    End Function
    Public Function DirectFPGARead(ByRef value() As UInt32, ByVal address As UInt32, ByVal len As UInt32)
        HAL.ReadFromFPGA(value, address, len)
    End Function
    '//////PRIVATE
    Private Sub DPP_ANALOG_InputSET(R50 As Integer, div2 As Integer)

    End Sub
    ''' <summary>
    ''' Bit 18 is set when enable is False, and bit 20 is set when inv is True. mode is placed from
    ''' bit 14, and gain*256 is truncated into the low bits. For example, enable True, inv False,
    ''' mode 1 and gain 1.5 give 16384 + 384 = 16768. mode should stay below 16 and gain below 64 to
    ''' avoid overlapping fields. The image is pushed at once.
    ''' </summary>
    Public Sub DPP_DACSET(mode As Integer, enable As Boolean, gain As Double, offset As Integer, inv As Boolean)
        Dim VAL As UInt32
        If enable = True Then VAL = 0 Else VAL = (2 ^ 18)
        If inv = True Then VAL = VAL + (2 ^ 20)
        VAL = VAL + (mode << 14)
        VAL = VAL + Int(gain * (2 ^ 8))
        REGISTER_MEMMAP(REG_DACREG) = VAL
        SyncToDevice()
    End Sub
    ''' <summary>
    ''' The address is pushed first. After 500 ms, the trigger word is pushed, then the image is
    ''' read back. Each step waits 500 ms, and the final SyncFromDevice replaces the image with the
    ''' device's state.
    ''' </summary>
    Public Sub DPP_RebootToAddress(address As UInt32)
        REGISTER_MEMMAP(REG_ICAP_REBOOTADDR) = address
        SyncToDevice()
        Threading.Thread.Sleep(500)
        REGISTER_MEMMAP(REG_ICAP_nREBOOT) = &HABCD1111UI
        SyncToDevice()
        Threading.Thread.Sleep(500)
        SyncFromDevice()
        Threading.Thread.Sleep(500)
    End Sub
    '------------------------------------------------------------------------------------------
    '--------------User FIRMWARE UPDATE FUNCTIONS
    '------------------------------------------------------------------------------------------

    Public Sub DPP_pic_Erase_Flash()
        HAL.STATUS_Erase_Flash()
    End Sub
    Public Function DPP_pic_Send_FW_Chunk(tmp_buf() As Byte, pos_riga As UInt16, tx_len As UInt16)
        HAL.STATUS_Send_FW_Chunk(tmp_buf, pos_riga, tx_len)
    End Function
    Public Sub DPP_pic_Start_FW_Upload()
        HAL.STATUS_Start_FW_Upload()
    End Sub
    Public Sub DPP_pic_Stop_FW_Upload()
        HAL.STATUS_Stop_FW_Upload()
    End Sub
    Public Sub DPP_pic_Start_App()
        HAL.STATUS_Start_App()
    End Sub
    Public Sub DPP_pic_Strobe_FPGA_Power_Supply()
        HAL.STATUS_Strobe_FPGA_Power_Supply()
    End Sub
    Public Sub DPP_pic_Reboot_Board()
        HAL.STATUS_Reboot_Board()
    End Sub
    '-----------------------------------------------------------------------------------------------------
    Public Sub DPP_pic_Change_User_IP(ip1 As UInt32, ip2 As UInt32, ip3 As UInt32, ip4 As UInt32, nm1 As UInt32, nm2 As UInt32, nm3 As UInt32, nm4 As UInt32, gw1 As UInt32, gw2 As UInt32, gw3 As UInt32, gw4 As UInt32, dns1 As UInt32, dns2 As UInt32, dns3 As UInt32, dns4 As UInt32)
        HAL.STATUS_Change_User_IP(ip1, ip2, ip3, ip4, nm1, nm2, nm3, nm4, gw1, gw2, gw3, gw4, dns1, dns2, dns3, dns4)
    End Sub
    ''' <summary>
    ''' sFw and sVersion are filled by HAL through ByRef.
    ''' </summary>
    Public Sub DPP_pic_GetVersion(ByRef sFw As String, ByRef sVersion As String)
        HAL.STATUS_GetVersion(sFw, sVersion)
    End Sub

End Class
