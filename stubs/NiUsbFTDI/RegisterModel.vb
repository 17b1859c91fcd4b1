' STAND-IN for the instrument (a device is not rebuilt): its registers as a map from address to
' 32-bit word, 0 where never written, with the power-on values and the three rules that the
' program's upgrade steps wait for. The USB stand-in and the network stand-in serve this model.
Namespace NiUsbFTDI
    Public Class RegisterModel
        ''' <summary>FPGA version at power-on, major in the high 16 bits: 2.7.</summary>
        Public Const FpgaVersion As UInt32 = &H20007UI
        Private Const WRITESTROBE As UInt32 = &H1001UI
        ''' <summary>The reboot slot of the register block at &amp;H2000 (register 130 of 145, reversed).</summary>
        Private Const REBOOT_SLOT As UInt32 = &H2000UI + 144 - 130
        Private Const BOOT_STATUS As UInt32 = &HFFF02006UI
        Private Const BRIDGE_COMMAND As UInt32 = &HFFFD0000UI
        Private Const BRIDGE_DATA As UInt32 = &HFFFD8000UI

        Private ReadOnly Regs As New Dictionary(Of UInt32, UInt32) From {
            {&HA0004UI, &HAB90FC02UI}, {&HD0009UI, FpgaVersion},
            {&HFFF020FFUI, &HABBA1983UI}, {&HFFF02000UI, 1UI}, {&HFFFD0004UI, &H600DUI}}
        ''' <summary>Data bytes of valid HEX records that reached the uC bootloader.</summary>
        Public HexDataBytes As Integer

        Public Function Read(ByVal address As UInt32) As UInt32
            SyncLock Regs
                Dim value As UInt32 = 0
                Regs.TryGetValue(address, value)
                Return value
            End SyncLock
        End Function
        Public Sub Read(ByVal address As UInt32, ByVal data() As UInt32, ByVal length As Integer)
            For i = 0 To length - 1
                data(i) = Read(CUInt(address + i))
            Next
        End Sub
        Public Sub Write(ByVal address As UInt32, ByVal data() As UInt32, ByVal length As Integer)
            For i = 0 To length - 1
                Write(CUInt(address + i), data(i))
            Next
        End Sub
        Public Sub Write(ByVal address As UInt32, ByVal value As UInt32)
            SyncLock Regs
                Regs(address) = value
                If address = WRITESTROBE AndAlso Read(REBOOT_SLOT) = &HABCD1111UI Then Regs(BOOT_STATUS) = &H5A010000UI
                If address = &HFFF02003UI AndAlso value = 1 Then Regs(BOOT_STATUS) = 0
                If address = BRIDGE_COMMAND Then
                    If value = 1 OrElse value = 3 Then
                        Dim length As Integer = Read(&HFFFD0001UI)
                        Dim bytes(length - 1) As Byte
                        For i = 0 To length - 1
                            bytes(i) = Read(CUInt(BRIDGE_DATA + i)) And &HFF
                        Next
                        CountHexData(bytes)
                    End If
                    Regs(&HFFFD0002UI) = 1
                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Adds the data bytes of the HEX records in bytes (count, address high, address low, type,
        ''' data, checksum) whose checksum holds; type 0 records carry data.
        ''' </summary>
        Public Sub CountHexData(ByVal bytes() As Byte)
            Dim i As Integer = 0
            While i + 5 <= bytes.Length
                Dim size As Integer = bytes(i)
                If i + size + 5 > bytes.Length Then Exit While
                Dim sum As Integer = 0
                For k = i To i + size + 4
                    sum += bytes(k)
                Next
                If (sum And &HFF) = 0 AndAlso bytes(i + 3) = 0 Then HexDataBytes += size
                i += size + 5
            End While
        End Sub
    End Class
End Namespace
