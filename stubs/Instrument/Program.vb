Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports NiUsbFTDI.NiUsbFTDI

' STAND-IN for the instrument on the network (a device is not rebuilt). Its one argument is the
' address to listen on (default 127.0.0.1). It serves the register model of stubs/NiUsbFTDI on
' TCP 9762, the control commands on UDP 6234 (with a 4096-byte configuration block) and the
' discovery question on UDP 30303, and prints one line for each command it carries out.
Module Program
    Private Const TCP_PORT As Integer = 9762
    Private Const UDP_PORT As Integer = 6234
    Private Const DISCOVERY_PORT As Integer = 30303
    Private Const SERIAL As String = "STANDIN1"
    Private ReadOnly UcVersion As Byte() = {1, 3}
    ''' <summary>The hardware code that GET_VERSION and discovery answer with.</summary>
    Private ReadOnly HwCode As Byte() = {&HF1, &HCA, &H60, &HD}
    Private ReadOnly Registers As New RegisterModel
    Private ReadOnly Config(4095) As Byte
    Private Address As IPAddress

    Sub Main(args As String())
        Address = IPAddress.Parse(If(args.Length > 0, args(0), "127.0.0.1"))
        Dim listener As New TcpListener(Address, TCP_PORT)
        listener.Start()
        Start(AddressOf ServeControl)
        Start(AddressOf ServeDiscovery)
        Log("listening on " & Address.ToString())
        While True
            Dim client As TcpClient = listener.AcceptTcpClient()
            Start(Sub() ServeRegisters(client))
        End While
    End Sub

    Private Sub Start(work As ThreadStart)
        Dim t As New Thread(work) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub Log(line As String)
        Console.WriteLine(line)
    End Sub

    ''' <summary>
    ''' Register transport: a 12-byte header FF 00 AB F0 (write) or F1 (read), the address and
    ''' length-1 big-endian, then the words little-endian.
    ''' </summary>
    Private Sub ServeRegisters(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim head(11) As Byte
            While ReadFully(stream, head) AndAlso head(0) = &HFF AndAlso head(2) = &HAB
                Dim addr As UInt32 = (CUInt(head(4)) << 24) Or (CUInt(head(5)) << 16) Or (CUInt(head(6)) << 8) Or head(7)
                Dim count As Integer = ((CInt(head(9)) << 16) Or (CInt(head(10)) << 8) Or head(11)) + 1
                Dim words(count - 1) As UInt32
                Dim bytes(count * 4 - 1) As Byte
                If head(3) = &HF0 Then
                    If Not ReadFully(stream, bytes) Then Exit While
                    Buffer.BlockCopy(bytes, 0, words, 0, bytes.Length)
                    Registers.Write(addr, words, count)
                    Log(String.Format("TCP write {0} word(s) at &H{1:X}: &H{2:X}", count, addr, words(0)))
                ElseIf head(3) = &HF1 Then
                    Registers.Read(addr, words, count)
                    Buffer.BlockCopy(words, 0, bytes, 0, bytes.Length)
                    stream.Write(bytes, 0, bytes.Length)
                    Log(String.Format("TCP read {0} word(s) at &H{1:X}", count, addr))
                End If
            End While
        End Using
    End Sub

    Private Function ReadFully(stream As NetworkStream, buffer As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buffer.Length
            Dim n As Integer
            Try
                n = stream.Read(buffer, got, buffer.Length - got)
            Catch ex As Exception
                Return False
            End Try
            If n = 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ''' <summary>UDP control port: frames 01, command, payload, CRC low, CRC high, 04.</summary>
    Private Sub ServeControl()
        Dim socket As New UdpClient(New IPEndPoint(Address, UDP_PORT))
        While True
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Dim frame As Byte() = socket.Receive(sender)
            Dim command As Byte
            Dim payload As List(Of Byte) = Nothing
            If Not Unframe(frame, command, payload) Then
                Log("UDP frame with a wrong CRC refused")
                Continue While
            End If
            Dim answer As Action(Of Byte()) = Sub(reply)
                                                  Dim f As Byte() = MakeFrame(command, reply)
                                                  socket.Send(f, f.Length, sender)
                                              End Sub
            Select Case command
                Case &H1 ' GET_VERSION
                    answer(HwCode.Concat(UcVersion).ToArray())
                    Log("GET_VERSION")
                Case &H2 ' ERASE_FLASH
                    answer({})
                    Log("ERASE_FLASH")
                Case &H3 ' UPLOAD_FW
                    Dim before As Integer = Registers.HexDataBytes
                    Registers.CountHexData(payload.ToArray())
                    answer({})
                    Log(String.Format("UPLOAD_FW {0} HEX data bytes, {1} in all", Registers.HexDataBytes - before, Registers.HexDataBytes))
                Case &H5
                    Log("RUN_APPLICATION")
                Case &H10 ' ERASE_CONFIG
                    Array.Clear(Config, 0, Config.Length)
                    answer({})
                    Log("ERASE_CONFIG")
                Case &H11 ' WRITE_CONFIG: [length, offset high, offset low, data]
                    Dim offset As Integer = payload(1) * 256 + payload(2)
                    payload.CopyTo(3, Config, offset, payload(0))
                    answer({})
                    Log(String.Format("WRITE_CONFIG {0} bytes at {1}", payload(0), offset))
                Case &H12 ' READ_CONFIG
                    For offset = 0 To Config.Length - 1 Step 128
                        answer(New Byte() {128, offset >> 8, offset And &HFF}.Concat(Config.Skip(offset).Take(128)).ToArray())
                    Next
                    Log("READ_CONFIG")
                Case &H30 ' CHANGE_USER_IP
                    payload.CopyTo(0, Config, 0, 16)
                    answer({})
                    Log("CHANGE_USER_IP ip " & String.Join(".", payload.Take(4)) & " mask " & String.Join(".", payload.Skip(4).Take(4)) &
                        " gateway " & String.Join(".", payload.Skip(8).Take(4)) & " dns " & String.Join(".", payload.Skip(12).Take(4)))
                Case &H55
                    Log("STROBE_POWER_SUPPLY")
                Case &HFF
                    Log("REBOOT_BOARD")
                Case Else
                    Log(String.Format("unknown command &H{0:X}", command))
            End Select
        End While
    End Sub

    Private Function Crc(data As IEnumerable(Of Byte)) As Integer
        Dim value As Integer = 0
        For Each b In data
            value = value Xor (CInt(b) << 8)
            For bit = 1 To 8
                value = If((value And &H8000) <> 0, (value << 1) Xor &H1021, value << 1) And &HFFFF
            Next
        Next
        Return value
    End Function

    ''' <summary>Bytes 01, 04 and 10 inside a frame are sent with a 10 before them.</summary>
    Private Function MakeFrame(command As Byte, payload As Byte()) As Byte()
        Dim body As New List(Of Byte)({command})
        body.AddRange(payload)
        Dim check As Integer = Crc(body)
        body.Add(check And &HFF)
        body.Add(check >> 8)
        Dim frame As New List(Of Byte)({1})
        For Each b In body
            If b = 1 OrElse b = 4 OrElse b = &H10 Then frame.Add(&H10)
            frame.Add(b)
        Next
        frame.Add(4)
        Return frame.ToArray()
    End Function

    Private Function Unframe(frame As Byte(), ByRef command As Byte, ByRef payload As List(Of Byte)) As Boolean
        Dim body As New List(Of Byte)
        Dim i As Integer = 1
        While i < frame.Length AndAlso frame(i) <> 4
            If frame(i) = &H10 Then i += 1
            body.Add(frame(i))
            i += 1
        End While
        If frame(0) <> 1 OrElse body.Count < 3 Then Return False
        Dim received As Integer = body(body.Count - 2) Or (CInt(body(body.Count - 1)) << 8)
        body.RemoveRange(body.Count - 2, 2)
        command = body(0)
        payload = body.Skip(1).ToList()
        Return Crc(body) = received
    End Function

    ''' <summary>Discovery on UDP 30303: answers the question, logs a reset of its serial number.</summary>
    Private Sub ServeDiscovery()
        Dim socket As New UdpClient(New IPEndPoint(IPAddress.Any, DISCOVERY_PORT))
        While True
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Dim data As Byte() = socket.Receive(sender)
            Dim text As String = Encoding.ASCII.GetString(data)
            If text = "Sample Devices Corp Discovery Tool. Who is there?" Then
                Dim record(43) As Byte
                record(0) = Asc("D")
                Array.Copy(New Byte() {2, 0, 0, 0, 0, 1}, 0, record, 1, 6)
                Address.GetAddressBytes().CopyTo(record, 10)
                HwCode.CopyTo(record, 17)
                UcVersion.CopyTo(record, 21)
                record(26) = UDP_PORT >> 8 : record(27) = UDP_PORT And &HFF
                record(31) = TCP_PORT >> 8 : record(32) = TCP_PORT And &HFF
                Encoding.ASCII.GetBytes(SERIAL).CopyTo(record, 36)
                Thread.Sleep(20) ' an instrument on a network answers after a moment, not at once
                socket.Send(record, record.Length, sender)
                Log("DISCOVERY answered " & sender.ToString())
            ElseIf text.StartsWith("Sample Devices Corp Reset Command") AndAlso data.Length >= 41 AndAlso
                   Encoding.ASCII.GetString(data, 33, 8) = SERIAL Then
                Log("RESET " & SERIAL)
            End If
        End While
    End Sub
End Module
