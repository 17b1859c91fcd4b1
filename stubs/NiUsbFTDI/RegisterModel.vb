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

        Private Shared ReadOnly PowerOn As New Dictionary(Of UInt32, UInt32) From {
            {&HA0004UI, &HAB90FC02UI}, {&HD0009UI, FpgaVersion},
            {&HFFF020FFUI, &HABBA1983UI}, {&HFFF02000UI, 1UI}, {&HFFFD0004UI, &H600DUI}}
        ''' <summary>The words in pages of 64K by the high 16 bits of their address, so that a block is a few array copies.</summary>
        Private ReadOnly Pages As New Dictionary(Of UInt32, UInt32())
        ''' <summary>Data bytes of valid HEX records that reached the uC bootloader.</summary>
        Public HexDataBytes As Integer

        Public Sub New()
            For Each pair In PowerOn
                Write(pair.Key, pair.Value)
            Next
        End Sub

        Private Function Page(ByVal address As UInt32) As UInt32()
            Dim words As UInt32() = Nothing
            If Not Pages.TryGetValue(address >> 16, words) Then
                words = New UInt32(&HFFFF) {}
                Pages(address >> 16) = words
            End If
            Return words
        End Function

        ''' <summary>Copies a block into the pages (store) or out of them, one page at a time.</summary>
        Private Sub Copy(ByVal address As UInt32, ByVal data() As UInt32, ByVal length As Integer, ByVal store As Boolean)
            Dim i As Integer = 0
            While i < length
                Dim a As UInt32 = CUInt(address + i)
                Dim n As Integer = Math.Min(length - i, &H10000 - (a And &HFFFF))
                If store Then Array.Copy(data, i, Page(a), a And &HFFFF, n) Else Array.Copy(Page(a), a And &HFFFF, data, i, n)
                i += n
            End While
        End Sub

        Public Function Read(ByVal address As UInt32) As UInt32
            SyncLock Pages
                Return Page(address)(address And &HFFFF)
            End SyncLock
        End Function
        Public Sub Read(ByVal address As UInt32, ByVal data() As UInt32, ByVal length As Integer)
            SyncLock Pages
                Copy(address, data, length, False)
            End SyncLock
        End Sub
        ''' <summary>Stores the block, then applies the rules of the registers that it holds.</summary>
        Public Sub Write(ByVal address As UInt32, ByVal data() As UInt32, ByVal length As Integer)
            SyncLock Pages
                Copy(address, data, length, True)
                For Each trigger In {WRITESTROBE, &HFFF02003UI, BRIDGE_COMMAND}
                    If trigger >= address AndAlso trigger - address < length Then Write(trigger, data(trigger - address))
                Next
            End SyncLock
        End Sub
        Public Sub Write(ByVal address As UInt32, ByVal value As UInt32)
            SyncLock Pages
                Page(address)(address And &HFFFF) = value
                If address = WRITESTROBE AndAlso Read(REBOOT_SLOT) = &HABCD1111UI Then Write(BOOT_STATUS, &H5A010000UI)
                If address = &HFFF02003UI AndAlso value = 1 Then Write(BOOT_STATUS, 0)
                If address = BRIDGE_COMMAND Then
                    If value = 1 OrElse value = 3 Then
                        Dim length As Integer = Read(&HFFFD0001UI)
                        Dim bytes(length - 1) As Byte
                        For i = 0 To length - 1
                            bytes(i) = Read(CUInt(BRIDGE_DATA + i)) And &HFF
                        Next
                        CountHexData(bytes)
                    End If
                    Write(&HFFFD0002UI, 1)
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
