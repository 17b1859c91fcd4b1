Imports System.Net.Sockets
Imports System.IO
Imports System.Threading
Imports Microsoft.VisualBasic
Imports System.Net
Imports System.Text

''' <summary>
''' Drives a measurement board over two channels: a TCP stream that writes and reads blocks of
''' 32-bit words at board addresses, and a UDP command channel for bootloader and configuration work
''' (version query, flash erase, firmware upload, config read/write, IP change, reboot, application
''' start), plus broadcast discovery and reset. The TCP methods depend on COMM_OpenConnection having
''' set COMM_connesso, which each transfer checks first; COMM_WriteReg and COMM_ReadReg are one-word
''' wrappers over the block methods. The UDP methods depend on STATUS_Open_Connection having built
''' the socket and endpoint and set STATUS_connesso. Every UDP request is framed by
''' STATUS_Create_TX_buf and sent by STATUS_send_frame, and replies that are awaited are checked
''' with STATUS_Parse_RX_buf. The public Board_ fields form an in-memory copy of the board's
''' configuration block: STATUS_Read_Conf fills them from the board, and STATUS_Write_Conf
''' serializes them back at fixed byte offsets.
''' </summary>
Public Class Sock_PMP

#Region "Costanti e variabili di bootloader"
    ''' <summary>
    ''' Command codes go into the command byte of a UDP frame. GET_VERSION, READ_CRC and
    ''' ERASE_CONFIG have the values 1, 4 and 16, which are also the framing bytes, so
    ''' STATUS_Create_TX_buf sends each of them behind a 16 escape byte.
    ''' </summary>
    Public Const GET_VERSION As Byte = &H1
    Public Const ERASE_FLASH As Byte = &H2
    Public Const UPLOAD_FW As Byte = &H3
    Public Const READ_CRC As Byte = &H4
    Public Const RUN_APPLICATION As Byte = &H5
    Public Const ERASE_CONFIG As Byte = &H10
    Public Const WRITE_CONFIG As Byte = &H11
    Public Const READ_CONFIG As Byte = &H12
    Public Const CHANGE_USER_IP As Byte = &H30

    Public Const STROBE_POWER_SUPPLY As Byte = &H55

    Public Const REBOOT_BOARD As Byte = &HFF
    ''' <summary>
    ''' This field and the Board_ fields below are the configuration image. STATUS_Write_Conf copies
    ''' each one to a fixed offset, and STATUS_Read_Conf overwrites them. The char arrays end in
    ''' Chr(0), so the stored text is zero-terminated, and each character passes through
    ''' Convert.ToByte, so a character above 255 throws.
    ''' </summary>
    Public Company_Info As Char() = "Sample Devices Corp s.r.l.s. " + Chr(13) + Chr(10) + "Via Esempio, 1" + Chr(13) + Chr(10) + "00000 Esempio(XX)" + Chr(13) + Chr(10) + "Italy" + Chr(13) + Chr(10) + "Tel: +39 (000) 0000000" + Chr(13) + Chr(10) + "Fax: +39 (000) 0000001" + Chr(13) + Chr(10) + "Email: info@devices.example" + Chr(13) + Chr(10) + "Web: www.devices.example" + Chr(0)
    ''' <summary>
    ''' Addresses are packed big-endian. For example, &amp;HC0A81E7B becomes the bytes C0, A8, 1E,
    ''' 7B at config offsets 0 to 3, and STATUS_Read_Conf rebuilds the same value from those bytes.
    ''' </summary>
    Public Board_IP_Address As UInteger = &HC0A81E7BUI
    Public Board_NetMask As UInteger = &H0
    Public Board_IP_Gateway As UInteger = &HC0A81EFEUI
    Public Board_IP_PriDNS As UInteger = &HC0A81EFEUI
    ''' <summary>
    ''' The MAC address spans two words. Address_1 supplies four bytes at offsets 16 to 19, and only
    ''' the upper 16 bits of Address_2 are stored, at offsets 20 and 21, so its lower half is
    ''' dropped on write and reads back as zero.
    ''' </summary>
    Public Board_MAC_Address_1 As UInteger = &H42100
    Public Board_MAC_Address_2 As UInteger = &H40000
    ''' <summary>
    ''' Both ports are UInteger. The UDP port occupies two config bytes (26, 27), so only its low 16
    ''' bits survive, while the TCP port takes four bytes at 1024 to 1027.
    ''' </summary>
    Public Board_UDP_Port As UInteger = &H185A
    Public Board_HW_Code_Number As UInteger = &HF1CA0BADUI
    Public Board_Friendly_Name As Char() = "DPP" + Chr(0)
    Public Board_HW_Revision As UInteger = &H1
    Public Board_Bootloader_Delay As UInteger = &H18
    Public Board_HW_serial_number1 As UInteger = &H123456FF
    Public Board_HW_serial_number2 As UInteger = &H8765FE21UI
    Public Board_TCP_Port As UInteger = &H2622
    ''' <summary>
    ''' Filled by STATUS_Read_Conf, which turns the eight serial-number bytes (offsets 424 to 431)
    ''' into characters one by one.
    ''' </summary>
    Public Board_SNString As String
    Public Board_Default_IP_Address As UInteger
    Public Board_Activation_IP_address As UInteger
    ''' <summary>
    ''' These are fixed sizes: 64 chars stored at offset 1280 and, below, 112 chars at offset 1152.
    ''' STATUS_Read_Conf copies each array up to and including the first zero byte and leaves any
    ''' later elements as they were.
    ''' </summary>
    Public Board_Activation_User_Name(0 To 63) As Char
    Public Board_Activation_Date As UInteger
    Public Board_Activation_Time As UInteger
    Public Board_Activation_SW_version As UInteger
    Public Board_Activation_SW_name(0 To 111) As Char
    Public NI_getinfo_url As Char() = "http://www.devices.example/devs/get_info.php" + Chr(0)
#End Region

#Region "variabili e costanti privati"
    ''' <summary>
    ''' These TCP objects are replaced by COMM_OpenConnection and closed by COMM_CloseConnection.
    ''' Every block transfer writes to and reads from this stream.
    ''' </summary>
    Private stream As NetworkStream
    Private client As TcpClient
    ''' <summary>
    ''' Bytes per second of the last completed block transfer. Only payload bytes are counted, but
    ''' the timing also covers the 12-byte header write. A transfer timed at zero seconds yields
    ''' Infinity.
    ''' </summary>
    Public LastWriteSpeed As Double
    Public LastReadSpeed As Double
    ''' <summary>
    ''' COMM_connesso gates every TCP transfer. COMM_client_esistente records that a TcpClient was
    ''' created once; after that, COMM_OpenConnection takes the reconnect branch instead of the
    ''' timed first connect.
    ''' </summary>
    Private COMM_connesso As Boolean
    Private COMM_client_esistente As Boolean


    ''' <summary>
    ''' UDP has no connection, so STATUS_connesso only records that STATUS_Open_Connection built the
    ''' socket and endpoint. STATUS_send_frame refuses to send while it is False.
    ''' </summary>
    Private STATUS_IP_ADDRESS As String
    Private STATUS_socket As Socket
    Private STATUS_endpoint As IPEndPoint
    Private STATUS_connesso As Boolean
    ''' <summary>
    ''' Receive timeouts are in milliseconds. The standard one applies to command replies and the
    ''' shorter FWUP one to firmware chunks and config writes. STATUS_Upload_FW sends each chunk up
    ''' to UDP_FWUP_retries times.
    ''' </summary>
    Private UDP_standard_timeout As Integer = 1000
    Private UDP_FWUP_timeout As Integer = 250
    Private UDP_FWUP_retries As Integer = 20
    ''' <summary>
    ''' This 16-entry table is indexed by a 4-bit value. calc_crc uses it to fold each byte into the
    ''' checksum one nibble at a time.
    ''' </summary>
    Private crc_table() As UShort = {0, &H1021, &H2042, &H3063, &H4084, &H50A5, &H60C6, &H70E7, _
        &H8108, &H9129, &HA14A, &HB16B, &HC18C, &HD1AD, &HE1CE, &HF1EF}
#End Region

#Region "Metodi per la comunicazione tramite socket"

    ''' <summary>
    ''' Writes one word by calling COMM_WriteToFPGA with a length of 1. It returns False without
    ''' touching the network when not connected, and True once the write call returns.
    ''' </summary>
    Public Function COMM_WriteReg(ByVal value As UInt32, ByVal addr As UInt64) As Boolean
        Dim tmp_buf(0 To 1) As UInt32

        Dim success As Boolean

        If COMM_connesso Then
            tmp_buf(0) = value
            COMM_WriteToFPGA(tmp_buf, addr, 1)
            success = True
        Else
            success = False
        End If

        Return success
    End Function

    ''' <summary>
    ''' No return type is declared, so the result is an Object: the UInt32 word read from addr when
    ''' connected, or the Integer -1 when not. The word comes from the single-word path of
    ''' COMM_ReadFromFPGA.
    ''' </summary>
    Public Function COMM_ReadReg(ByVal addr As UInt64)

        Dim tmp_buf(0 To 1) As UInt32


        If COMM_connesso Then
            COMM_ReadFromFPGA(tmp_buf, addr, 1)
            Return tmp_buf(0)
        Else
            Return -1
        End If


    End Function


    ''' <summary>
    ''' Sends a 12-byte header and then 4*length payload bytes taken from d. The header is FF 00 AB
    ''' F0, the address as four big-endian bytes, a zero byte, then length-1 as three big-endian
    ''' bytes. For example, addr=&amp;H1000 and length=256 give header bytes 4 to 7 = 00 00 10 00
    ''' and bytes 9 to 11 = 00 00 FF, so 1024 payload bytes follow.
    ''' </summary>
    Public Function COMM_WriteToFPGA(ByRef d() As UInt32, ByVal addr As UInt64, ByVal length As Integer) As Boolean
        ' This staging buffer holds 65537 bytes, and no single copy into it ever exceeds 65536
        ' bytes.
        Dim tmp_buf(65536) As Byte
        Dim max_buffer_length As Integer
        Dim buffer_length_1 As Integer
        Dim buffer_length_2 As Integer
        Dim i As Integer
        Dim [rem] As UInt64
        Dim commbuf(0 To 200) As Byte
        Dim Totalbytes As Double


        Dim start_date As DateTime
        Dim end_date As DateTime
        Dim elapsed_time As TimeSpan

        Dim pos_at_d_buf As Integer

        Dim buf_length As Integer
        [rem] = addr

        Dim temp_length As Integer
        ' The count is sent minus one, so length 1 encodes as 0 and lengths up to 2^24 fit in
        ' header bytes 9 to 11. With length 0, the value -1 cannot be converted to a Byte and
        ' throws, so callers must pass at least 1.
        temp_length = (length - 1)
        Dim success As Boolean

        If COMM_connesso Then
            'assembly del comando da trasferire
            commbuf(0) = &HFF
            commbuf(1) = 0
            commbuf(2) = &HAB
            commbuf(3) = &HF0
            ' The address is split by repeated division, with each quotient assigned to a Byte. An
            ' address of 2^32 or more makes the top quotient exceed 255 and throws
            ' OverflowException, so addresses must fit in 32 bits.
            commbuf(4) = Math.Floor([rem] / (256 * 256 * 256))
            [rem] = [rem] - (Convert.ToUInt64(commbuf(4)) * 256 * 256 * 256)
            commbuf(5) = Math.Floor([rem] / (256 * 256))
            [rem] = [rem] - (Convert.ToUInt64(commbuf(5)) * 256 * 256)
            commbuf(6) = Math.Floor([rem] / 256)
            [rem] = [rem] - (Convert.ToUInt64(commbuf(6)) * 256)
            ' After three subtractions, [rem] is below 256, and the mask keeps exactly the low
            ' byte.
            commbuf(7) = [rem] And &HFF
            commbuf(8) = 0
            ' The three length bytes are produced the same way, most significant first, from the
            ' already-decremented count.
            commbuf(9) = Math.Floor(temp_length / (256 * 256))
            temp_length = temp_length - (commbuf(9) * (256 * 256))
            commbuf(10) = Math.Floor(temp_length / 256)
            temp_length = temp_length - (commbuf(10) * 256)
            commbuf(11) = temp_length And &HFF

            pos_at_d_buf = 0
            start_date = Date.Now
            ' Rebuilds the byte count from the header fields. This equals 4*length, because each
            ' word is four bytes of d copied by Buffer.BlockCopy in memory order.
            Totalbytes = 4 * (commbuf(9) * 65536 + commbuf(10) * 256 + commbuf(11) + 1)
            ' The header must go out before any payload. Stream errors, such as the 100 ms send
            ' timeout set on first connect, are not caught here and propagate to the caller.
            stream.Write(commbuf, 0, 12)
            buf_length = 12
            ' Payloads above 64 KB are written as full 65536-byte pieces followed by a remainder.
            ' Smaller payloads are written in one piece.
            If Totalbytes > 65536 Then 'per trasferimenti superiori a 64k per volta
                If commbuf(8) > 0 Then
                    For i = 0 To commbuf(8) - 1
                        Buffer.BlockCopy(d, pos_at_d_buf, tmp_buf, 0, 65536)
                        stream.Write(tmp_buf, 0, 65536)

                        buf_length = 65536
                        pos_at_d_buf = pos_at_d_buf + buf_length

                        Buffer.BlockCopy(d, pos_at_d_buf, tmp_buf, 0, 65536)
                        stream.Write(tmp_buf, 0, 65536)

                        buf_length = 65536
                        pos_at_d_buf = pos_at_d_buf + buf_length

                        Buffer.BlockCopy(d, pos_at_d_buf, tmp_buf, 0, 65536)
                        stream.Write(tmp_buf, 0, 65536)

                        buf_length = 65536
                        pos_at_d_buf = pos_at_d_buf + buf_length

                        Buffer.BlockCopy(d, pos_at_d_buf, tmp_buf, 0, 65536)
                        stream.Write(tmp_buf, 0, 65536)

                        buf_length = 65536
                        pos_at_d_buf = pos_at_d_buf + buf_length

                    Next
                End If

                ' For example, length 40000 gives Totalbytes=160000, so buffer_length_2 = 2 full
                ' 65536-byte pieces and buffer_length_1 = 160000-131072 = 28928 remainder bytes.
                buffer_length_1 = Totalbytes
                max_buffer_length = 65536 'pow(2,16)
                buffer_length_2 = buffer_length_1 \ max_buffer_length
                buffer_length_1 = buffer_length_1 - buffer_length_2 * max_buffer_length

                For i = 0 To buffer_length_2 - 1

                    Buffer.BlockCopy(d, pos_at_d_buf, tmp_buf, 0, 65536)
                    stream.Write(tmp_buf, 0, 65536)

                    buf_length = 65536
                    pos_at_d_buf = pos_at_d_buf + buf_length
                Next


                ' pos_at_d_buf is a byte offset into d, as Buffer.BlockCopy requires. When
                ' Totalbytes is an exact multiple of 65536, the remainder is 0 and this copy and
                ' write move nothing.
                Buffer.BlockCopy(d, pos_at_d_buf, tmp_buf, 0, buffer_length_1)
                stream.Write(tmp_buf, 0, buffer_length_1)

                buf_length = buffer_length_1
                pos_at_d_buf = pos_at_d_buf + buf_length
            Else 'per trasferimenti inferiori a 64k per volta

                ' The Double Totalbytes is implicitly converted to Integer here for the copy and
                ' write counts.
                Buffer.BlockCopy(d, pos_at_d_buf, tmp_buf, 0, Totalbytes)
                stream.Write(tmp_buf, 0, Totalbytes)

                buf_length = Totalbytes
                pos_at_d_buf = pos_at_d_buf + buf_length


            End If

            end_date = Date.Now
            elapsed_time = end_date - start_date

            ' Throughput is the payload bytes sent divided by the wall-clock time since just
            ' before the header write.
            LastWriteSpeed = pos_at_d_buf / elapsed_time.TotalSeconds
            success = True
        Else
            success = False
        End If

        Return success
    End Function


    ''' <summary>
    ''' The result is returned through the function name. The first call creates the client with a 1
    ''' s bounded connect. Later calls reconnect only if the old client reports disconnected. If it
    ''' is still connected, the method returns False but leaves COMM_connesso True, so False does
    ''' not by itself mean "not connected".
    ''' </summary>
    Public Function COMM_OpenConnection(ByVal ipaddress As String, ByVal port As UInteger) As Boolean

        If Not COMM_client_esistente Then
            Try
                client = New TcpClient()
                ' BeginConnect is started without a callback, and WaitOne caps the wait at one
                ' second. A timeout closes the client and reports failure.
                Dim connessione = client.BeginConnect(ipaddress, port, Nothing, 0)
                Dim successo = connessione.AsyncWaitHandle.WaitOne(TimeSpan.FromSeconds(1))
                ' The 100 ms timeouts apply to every later read and write on this stream.
                ' COMM_ReadFromFPGA's small-transfer path catches the resulting read exceptions
                ' and resends its request.
                client.ReceiveTimeout = 100
                client.SendTimeout = 100
                If successo = False Then
                    client.Close()
                    COMM_connesso = False
                    COMM_OpenConnection = False
                    COMM_client_esistente = False
                    Return False
                End If

            Catch ex As Exception
                COMM_connesso = False
                COMM_OpenConnection = False
                COMM_client_esistente = False
                Return False
            End Try

            Try
                stream = client.GetStream()
            Catch ex As Exception
                COMM_connesso = False
                COMM_OpenConnection = False
                COMM_client_esistente = False
                Return False
            End Try


            ' Set before the Connected check, so any later call takes the reconnect branch even if
            ' this attempt ends with Connected False.
            COMM_client_esistente = True

            If client.Connected Then
                COMM_OpenConnection = True
                COMM_connesso = True
            Else
                COMM_connesso = False
                Return False
            End If
        Else 'esiste un client
            ' Reconnects with the blocking TcpClient constructor. There is no one-second limit
            ' here, and the 100 ms timeouts from the first branch are not applied to the new
            ' client.
            If Not client.Connected Then

                Try
                    client = New TcpClient(ipaddress, port)
                Catch ex As Exception
                    COMM_connesso = False
                    COMM_OpenConnection = False
                    Return False
                End Try

                Try
                    stream = client.GetStream()
                Catch ex As Exception
                    COMM_connesso = False
                    COMM_OpenConnection = False
                    Return False
                End Try

                COMM_OpenConnection = True
                COMM_connesso = True


            Else
                ' The existing client is still connected, so nothing is opened. The method reports
                ' False while marking the channel usable.
                COMM_OpenConnection = False
                COMM_connesso = True
            End If
        End If

    End Function

    ''' <summary>
    ''' Closes only when the client is currently Connected; otherwise COMM_connesso keeps its value.
    ''' COMM_client_esistente stays True, so the next open uses the reconnect branch.
    ''' </summary>
    Public Sub COMM_CloseConnection()
        If COMM_client_esistente Then
            If client.Connected Then
                stream.Close()
                client.Close()
                COMM_connesso = False
            End If


        End If
    End Sub

    ''' <summary>
    ''' Sends the same 12-byte header as COMM_WriteToFPGA but with command byte F1, then reads
    ''' 4*length bytes from the stream into d at byte offsets. Both staging buffers hold 2 MB plus
    ''' one byte, which bounds each single read.
    ''' </summary>
    Public Function COMM_ReadFromFPGA(ByRef d() As UInt32, ByVal addr As UInt64, ByVal length As Integer) As Boolean
        Dim tmp_buf() As Byte
        Dim read_buf() As Byte
        Dim commbuf() As Byte
        Dim current_position As Integer
        Dim max_buffer_length As Integer
        Dim buffer_length_1 As Integer
        Dim buffer_length_2 As Integer
        Dim i As Integer
        Dim [rem] As UInt64
        Dim temp_length As Integer
        Dim start_date As DateTime
        Dim end_date As DateTime
        Dim elapsed_time As TimeSpan
        Dim Totalbytes As Double
        Dim still_to_read, to_read, haveread, just_read As UInt32


        ReDim commbuf(0 To 200)
        ReDim read_buf(2097152)
        ReDim tmp_buf(2097152)

' Retry point. A read exception in the small-transfer path jumps back here, rebuilds and resends
' the whole request, and restarts filling d from offset 0. No retry count is kept.
TENTA_AGAIN:
        [rem] = addr
        temp_length = (length - 1)

        ' A 10 ms pause precedes every request, including each retry.
        Thread.Sleep(10)

        If COMM_connesso Then
            'assembly del comando da trasferire
            commbuf(0) = &HFF
            commbuf(1) = 0
            commbuf(2) = &HAB
            commbuf(3) = &HF1
            commbuf(4) = Math.Floor([rem] / (256 * 256 * 256))
            [rem] = [rem] - (Convert.ToUInt64(commbuf(4)) * 256 * 256 * 256)
            commbuf(5) = Math.Floor([rem] / (256 * 256))
            [rem] = [rem] - (Convert.ToUInt64(commbuf(5)) * 256 * 256)
            commbuf(6) = Math.Floor([rem] / 256)
            [rem] = [rem] - (Convert.ToUInt64(commbuf(6)) * 256)
            commbuf(7) = [rem]
            commbuf(8) = 0
            commbuf(9) = Math.Floor(temp_length / (256 * 256))
            temp_length = temp_length - (commbuf(9) * (256 * 256))
            commbuf(10) = Math.Floor(temp_length / 256)
            temp_length = temp_length - (commbuf(10) * 256)
            commbuf(11) = temp_length

            current_position = 0

            start_date = Date.Now

            stream.Write(commbuf, 0, 12)
            ' The expected byte count is derived from the header fields just sent, which equals
            ' 4*length.
            Totalbytes = 4 * (commbuf(9) * 65536 + commbuf(10) * 256 + commbuf(11) + 1)

            ' 65536*32 is 2097152, the size of tmp_buf. Transfers above it are read in 2 MB pieces
            ' plus a remainder; smaller ones are read in one loop.
            If Totalbytes > 65536 * 32 Then
                If commbuf(8) > 0 Then

                    For i = 0 To commbuf(8) - 1
                        to_read = 0
                        haveread = 65536 * 32
                        still_to_read = haveread
                        ' stream.Read can return fewer bytes than asked, so each piece loops until
                        ' haveread bytes have arrived. The next Read always asks only for
                        ' still_to_read bytes.
                        While to_read < haveread
                            just_read = stream.Read(tmp_buf, 0, still_to_read)
                            ' Each received chunk is appended to d at byte offset current_position
                            ' + to_read, so pieces land contiguously in word order.
                            Buffer.BlockCopy(tmp_buf, 0, d, current_position + to_read, just_read)
                            to_read = to_read + just_read
                            still_to_read = still_to_read - just_read
                        End While
                        current_position = current_position + to_read

                        to_read = 0
                        haveread = 65536 * 32
                        still_to_read = haveread
                        While to_read < haveread
                            just_read = stream.Read(tmp_buf, 0, still_to_read)
                            Buffer.BlockCopy(tmp_buf, 0, d, current_position + to_read, just_read)
                            to_read = to_read + just_read
                            still_to_read = still_to_read - just_read
                        End While
                        current_position = current_position + to_read


                        to_read = 0
                        haveread = 65536 * 32
                        still_to_read = haveread
                        While to_read < haveread
                            just_read = stream.Read(tmp_buf, 0, still_to_read)
                            Buffer.BlockCopy(tmp_buf, 0, d, current_position + to_read, just_read)
                            to_read = to_read + just_read
                            still_to_read = still_to_read - just_read
                        End While
                        current_position = current_position + to_read


                        to_read = 0
                        haveread = 65536 * 32
                        still_to_read = haveread
                        While to_read < haveread
                            just_read = stream.Read(tmp_buf, 0, still_to_read)
                            Buffer.BlockCopy(tmp_buf, 0, d, current_position + to_read, just_read)
                            to_read = to_read + just_read
                            still_to_read = still_to_read - just_read
                        End While
                        current_position = current_position + to_read


                    Next
                End If

                ' For example, length 600000 gives 2400000 bytes: buffer_length_2 = 1 full
                ' 2097152-byte piece and buffer_length_1 = 302848 remainder bytes.
                buffer_length_1 = Totalbytes
                max_buffer_length = 65536 * 32
                buffer_length_2 = buffer_length_1 \ max_buffer_length
                buffer_length_1 = buffer_length_1 - buffer_length_2 * max_buffer_length

                For i = 0 To buffer_length_2 - 1
                    to_read = 0
                    haveread = 65536 * 32
                    still_to_read = haveread
                    While to_read < haveread
                        just_read = stream.Read(tmp_buf, 0, still_to_read)
                        Buffer.BlockCopy(tmp_buf, 0, d, current_position + to_read, just_read)
                        to_read = to_read + just_read
                        still_to_read = still_to_read - just_read
                    End While
                    current_position = current_position + to_read
                Next

                to_read = 0
                haveread = buffer_length_1
                still_to_read = haveread
                While to_read < haveread
                    just_read = stream.Read(tmp_buf, 0, still_to_read)
                    Buffer.BlockCopy(tmp_buf, 0, d, current_position + to_read, just_read)
                    to_read = to_read + just_read
                    still_to_read = still_to_read - just_read
                End While
                current_position = current_position + to_read

            Else 'se il numero di byte richiesto è inferiore a 2M

                ' Requests up to 2 MB are read in one loop. Only this path catches read
                ' exceptions, such as the 100 ms receive timeout, and restarts the request.
                to_read = 0
                haveread = Totalbytes
                still_to_read = haveread
                While to_read < haveread
                    Try
                        just_read = stream.Read(tmp_buf, 0, still_to_read)

                    Catch ex As Exception
                        GoTo TENTA_AGAIN
                    End Try

                    Buffer.BlockCopy(tmp_buf, 0, d, current_position + to_read, just_read)

                    to_read = to_read + just_read
                    still_to_read = still_to_read - just_read
                End While
                current_position = current_position + to_read
            End If



            end_date = Date.Now
            elapsed_time = end_date - start_date

            ' Bytes per second over all received payload, timed from just before the request was
            ' sent.
            LastReadSpeed = current_position / elapsed_time.TotalSeconds

            Return True
        Else

            Return False

        End If
    End Function

    ''' <summary>
    ''' Refreshes COMM_connesso from client.Connected, which reflects the state as of the last
    ''' socket operation rather than a fresh probe.
    ''' </summary>
    Public Function COMM_get_status() As Boolean
        Dim success As Boolean


        If COMM_client_esistente Then

            If client.Connected Then

                success = True
                COMM_connesso = True
            Else
                success = False
                COMM_connesso = False
            End If
        Else
            success = False
            COMM_connesso = False
        End If

        Return success

    End Function

#End Region

#Region "Metodi UDP per la gestione aggiornamento software,firmware, Ethernet, e parametri"

    ''' <summary>
    ''' The return type is Object. An address that does not parse returns False, leaves
    ''' STATUS_connesso unchanged, and leaves the new socket without an endpoint.
    ''' </summary>
    Public Function STATUS_Open_Connection(ByVal ipadd As String, ByVal port As UInteger)
        STATUS_socket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Dim ipee As IPAddress
        Dim fw_str, version As String
        'an address that does not parse opens nothing
        If Not IPAddress.TryParse(ipadd, ipee) Then Return False
        fw_str = ""
        version = ""

        ' The endpoint serves as both the destination of every SendTo and the ByRef source
        ' argument of every ReceiveFrom.
        STATUS_endpoint = New IPEndPoint(ipee, port)
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout

        ' Marked before the probe so that STATUS_send_frame will transmit the version request. The
        ' flag stays True even if the board does not answer.
        STATUS_connesso = True

        ' The open result is the result of a GET_VERSION round trip, so an unreachable board
        ' yields False here.
        Return STATUS_Get_Version(fw_str, version)


    End Function

    ''' <summary>
    ''' Sends GET_VERSION with an empty payload and waits for one reply within the receive timeout.
    ''' It succeeds when the reply's CRC checks, the reply echoes GET_VERSION, and the payload is
    ''' non-empty. The first payload bytes select the firmware description. Bytes from index 4
    ''' onward become the version string.
    ''' </summary>
    Public Function STATUS_Get_Version(ByRef fw_string As String, ByRef version As String) As Boolean
        Dim tmp_buf(0 To 30) As Byte
        Dim rx_buf(0 To 500) As Byte
        Dim buf(0 To 500) As Byte
        Dim tx_len As Byte
        Dim rx_len As Byte
        Dim command As Byte
        Dim paylen As UInt16
        Dim i As UShort

        '=== build GET VERSION request ===
        tmp_buf = STATUS_Create_TX_buf(GET_VERSION, buf, 0, tx_len)

        '=== send TX frame ===
        STATUS_send_frame(tmp_buf)

        Try
            '=== read reply frame ===
            rx_len = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)

            '=== parse reply frame ===

            If STATUS_Parse_RX_buf(rx_buf, rx_len, command, buf, paylen) Then


                ' Returns True even when no signature below matches. In that case, fw_string and
                ' version keep whatever the caller passed in.
                If command = GET_VERSION And paylen > 0 Then 'request processed successfully

                    '=== is the reply from a PIC32 bootloader ?===
                    If (buf(0) = &HB0 And buf(1) = &HFC) Then
                        fw_string = "Sample Devices Corp PIC32 Bootloader"
                        version = ""
                        ' Each byte is appended as decimal followed by a dot. For example, payload
                        ' bytes 4 to 6 = 1, 2, 5 build "1.2.5.", and the Mid below trims the final
                        ' dot to give "1.2.5".
                        For i = 4 To paylen - 1
                            version = version + buf(i).ToString + "."
                        Next

                        ' With exactly four payload bytes, version is empty and Mid gets a length
                        ' of -1 and throws. The Catch then makes the method return False.
                        version = Mid(version, 1, version.Length - 1)
                    End If

                    '=== is the reply from an DPP Ethernet ?===
                    If (buf(0) = &HF1 And buf(1) = &HCA And buf(2) = &H60 And buf(3) = &HD) Then
                        fw_string = "Sample Devices Corp DPP Ethernet"
                        version = ""
                        For i = 4 To paylen - 1
                            version = version + buf(i).ToString + "."
                        Next

                        version = Mid(version, 1, version.Length - 1)
                    End If

                    '=== is the reply from an emulator ?===
                    If (buf(0) = &HF1 And buf(1) = &HCA And buf(2) = &HB And buf(3) = &HAD) Then
                        fw_string = "Sample Devices Corp Emulatore Ethernet"
                        version = ""
                        For i = 4 To paylen - 1
                            version = version + buf(i).ToString + "."
                        Next

                        version = Mid(version, 1, version.Length - 1)
                    End If

                    Return True
                End If
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' An erase can take longer than the normal 1 s reply timeout. If the first receive times out,
    ''' the method waits 5 s and listens once more. If both receives fail, rx_len stays 0 and rx_buf
    ''' stays zeroed, so parsing fails on the first byte and the method returns False.
    ''' </summary>
    Public Function STATUS_Erase_Flash() As Boolean
        Dim command As Byte
        Dim paylen As UInt16

        Dim payload(0 To 10) As Byte
        Dim tx_buf(0 To 100) As Byte
        Dim rx_buf(0 To 100) As Byte
        Dim tx_len As UInt16
        Dim rx_len As UInt16

        If Not STATUS_connesso Then Return False

        '=== build ERASE FLASH request ===
        tx_buf = STATUS_Create_TX_buf(ERASE_FLASH, payload, 0, tx_len)

        '=== send TX frame ===
        STATUS_send_frame(tx_buf)

        '=== read reply frame ===
        Try
            rx_len = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)
        Catch ex As Exception
            ' The second receive uses the same socket timeout, so the total wait is about 1 s + 5
            ' s + 1 s.
            Thread.Sleep(5000)
            Try
                rx_len = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)
            Catch ex2 As Exception

            End Try
        End Try

        '=== parse reply frame ===
        If STATUS_Parse_RX_buf(rx_buf, rx_len, command, payload, paylen) Then
            If command = ERASE_FLASH Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Streams a firmware text file. For each line, the first character is dropped and the rest is
    ''' read as hex byte pairs. Eleven lines at a time are concatenated into one UPLOAD_FW frame.
    ''' Each frame is resent until any reply arrives or the retries run out. The receive timeout is
    ''' switched to the shorter firmware value for the duration and restored at the end.
    ''' </summary>
    Public Function STATUS_Upload_FW(ByVal filename As String) As Boolean

        Dim payload(0 To 64) As Byte
        Dim tmp_buf(0 To 1000) As Byte
        Dim tx_buf(0 To 2000) As Byte
        Dim tmp_str As String
        Dim last_line As String
        Dim strLine As String
        Dim i, j, k, tot_bytes As UShort
        Dim tries As Integer
        Dim success As Boolean
        Dim rx_len As UInt16
        ' The file is opened before any socket setup. A missing file throws here, before the
        ' timeout is changed.
        Dim SR As New System.IO.StreamReader(filename)

        Dim str_buf As String


        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
        Dim tx_len As UInt16
        success = True
        While Not SR.EndOfStream
            ' Each outer pass builds exactly one frame from 11 input lines. tot_bytes is later
            ' passed as the frame's Byte length, so those lines must decode to at most 255 bytes
            ' together, and any single line to at most 65 bytes.
            tot_bytes = 0
            i = 1
            Do
                strLine = SR.ReadLine()
                Try
                    ' Drops the leading character. The remaining characters must be hex digit
                    ' pairs, because Convert.ToByte with base 16 throws on anything else.
                    strLine = Mid(strLine, 2)
                    j = 0
                    For k = 1 To strLine.Length Step 2
                        str_buf = Mid(strLine, k, 2)
                        payload(j) = Convert.ToByte(str_buf, 16)
                        j = j + 1
                    Next

                    Buffer.BlockCopy(payload, 0, tmp_buf, tot_bytes, j)
                    tot_bytes = tot_bytes + j
                    last_line = strLine
                Catch ex As Exception
                    ' When a line cannot be decoded, the previous good line is decoded again
                    ' instead, so its bytes appear twice in the frame. last_line already lacks the
                    ' leading character, so it is not trimmed again.
                    strLine = last_line
                    j = 0
                    For k = 1 To strLine.Length Step 2
                        str_buf = Mid(strLine, k, 2)
                        payload(j) = Convert.ToByte(str_buf, 16)
                        j = j + 1
                    Next


                    Buffer.BlockCopy(payload, 0, tmp_buf, tot_bytes, j)
                    tot_bytes = tot_bytes + j
                End Try
                i = i + 1
            Loop Until i > 11


            ' The frame carries the raw decoded bytes with no address or count fields of its own;
            ' the board relies on the file's content alone.
            tx_buf = STATUS_Create_TX_buf(UPLOAD_FW, tmp_buf, tot_bytes, tx_len)


            rx_len = 0
            tries = 0
            ' Any non-empty reply counts as acknowledgement; it is not parsed or CRC-checked. For
            ' example, with 20 tries and each try costing 20 ms of sleep plus up to 250 ms of
            ' timeout, one chunk can take about 5.4 s before the upload fails.
            While rx_len = 0 And tries < UDP_FWUP_retries
                STATUS_send_frame(tx_buf)
                Thread.Sleep(20)
                Try
                    ' The reply is written into tmp_buf. This does not disturb the frame, which
                    ' was already encoded into tx_buf, and the next pass refills tmp_buf from
                    ' offset 0.
                    rx_len = STATUS_socket.ReceiveFrom(tmp_buf, STATUS_endpoint)
                Catch ex As Exception
                    rx_len = 0
                End Try
                tries = tries + 1
            End While
            'a chunk that the board never acknowledges ends the upload as failed
            If rx_len = 0 Then
                ' Exit While leaves the file loop, so the remaining lines are not sent. The file
                ' is still closed and the timeout restored below.
                success = False
                Exit While
            End If

        End While
        SR.Close()

        ' Restores the normal reply timeout for the other STATUS_ commands.
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout

        Return success
    End Function

    ''' <summary>
    ''' Together with STATUS_Stop_FW_Upload, lets a caller switch to the short firmware timeout
    ''' around a series of STATUS_Send_FW_Chunk calls.
    ''' </summary>
    Public Sub STATUS_Start_FW_Upload()
        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
    End Sub

    Public Sub STATUS_Stop_FW_Upload()
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout
    End Sub

    ''' <summary>
    ''' Sends one caller-built chunk, where pos_riga is the payload length given to the frame
    ''' builder and must fit in a Byte. The frame is resent every 25 ms plus the receive timeout
    ''' until any reply arrives, with no retry limit. The reply is written into the caller's tmp_buf
    ''' array, replacing the chunk data. No value is returned, so the Object result is Nothing.
    ''' </summary>
    Public Function STATUS_Send_FW_Chunk(ByVal tmp_buf() As Byte, ByVal pos_riga As UInt16, ByVal tx_len As UInt16)
        Dim rx_len As UInt16
        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
        Dim tx_buf(0 To 2000) As Byte
        tx_buf = STATUS_Create_TX_buf(UPLOAD_FW, tmp_buf, pos_riga, tx_len)


        rx_len = 0
        While rx_len = 0
            STATUS_send_frame(tx_buf)
            Thread.Sleep(25)
            Try
                rx_len = STATUS_socket.ReceiveFrom(tmp_buf, STATUS_endpoint)
            Catch ex As Exception
                rx_len = 0
            End Try
        End While
        STATUS_socket.ReceiveTimeout = UDP_standard_timeout
    End Function

    ''' <summary>
    ''' 16-bit checksum starting at 0. Each byte is folded in as two 4-bit steps, high nibble first:
    ''' the index is the top four checksum bits XOR the nibble, and the new checksum is the table
    ''' entry XOR the checksum shifted left by 4. The UInt16 shift discards bits above 16. With len
    ''' 0 the result is 0.
    ''' </summary>
    Private Function calc_crc(ByVal data() As Byte, ByVal len As UInt32) As UInt16
        Dim crc_result As UInt16 = 0
        Dim tmp As UInt32 = 0
        Dim i As UInt32 = 0

        ' VB treats any non-zero len as True, so exactly len bytes from index 0 are processed.
        While (len)
            len -= 1
            ' High nibble step. For example, for the single byte 01 with a starting checksum of 0,
            ' the index is 0 XOR 0, giving table(0)=0, so the checksum stays 0.
            tmp = (crc_result >> 12) Xor (data(i) >> 4)
            crc_result = crc_table(tmp And &HF) Xor (crc_result << 4)
            ' Low nibble step; And &HF on the next line keeps only the low four bits of the byte.
            ' Continuing the example, 0 XOR 01 indexes table(1)=&H1021, so the checksum of the
            ' single byte 01 is &H1021.
            tmp = (crc_result >> 12) Xor data(i)
            crc_result = crc_table(tmp And &HF) Xor (crc_result << 4)
            i += 1
        End While
        Return crc_result And &HFFFF
    End Function

    ''' <summary>
    ''' Sends REBOOT_BOARD with no payload and does not wait for a reply, so True only means the
    ''' datagram was handed to the socket. payload can stay Nothing because a zero length skips
    ''' every payload access in the frame builder.
    ''' </summary>
    Public Function STATUS_Reboot_Board() As Boolean

        Dim payload() As Byte
        Dim tmp_buf(0 To 30) As Byte
        Dim tx_len As Byte

        If STATUS_connesso Then
            tmp_buf = STATUS_Create_TX_buf(REBOOT_BOARD, payload, 0, tx_len)

            '=== send TX frame ===


            If STATUS_send_frame(tmp_buf) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The return type is Object. The method waits 1.5 s after sending, then accepts any reply
    ''' whose CRC checks, without comparing the echoed command. A receive timeout returns False
    ''' through the Catch.
    ''' </summary>
    Public Function STATUS_Erase_Conf()
        Dim command As Byte
        Dim paylen As UInt16
        Dim tmp_buf(0 To 30) As Byte
        Dim rx_buf(0 To 32) As Byte
        Dim payload(0 To 32) As Byte
        Dim tx_len As Byte
        Dim rx_len As Byte

        If STATUS_connesso Then
            tmp_buf = STATUS_Create_TX_buf(ERASE_CONFIG, payload, 0, tx_len)

            '=== send TX frame ===


            If STATUS_send_frame(tmp_buf) Then

                Try
                    Thread.Sleep(1500)
                    rx_len = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)
                    If STATUS_Parse_RX_buf(rx_buf, rx_len, command, payload, paylen) Then


                        Return True
                    End If

                Catch ex As Exception
                    Return False
                End Try

            Else
                Return False
            End If


        End If
        Return False
    End Function

    ''' <summary>
    ''' Builds a 4096-byte configuration image from the Board_ fields, big-endian at fixed offsets
    ''' and zero elsewhere. It then sends the image as 32 WRITE_CONFIG frames of 128 data bytes
    ''' each. A failed block clears the result but does not stop the remaining blocks. The return
    ''' type is Object.
    ''' </summary>
    Public Function STATUS_Write_Conf()
        Dim tmp_buf(0 To 30) As Byte
        Dim command As Byte
        Dim tx_len As Byte
        Dim paylen As UInt16
        Dim rx_len As Byte
        Dim i As UInteger
        Dim j As UInteger
        Dim written As Boolean = True

        Dim tmp_config(0 To 4096) As Byte
        Dim rx_buf(0 To 32) As Byte
        Dim tx_buf(0 To 512) As Byte

        ' Clears the image, so unused offsets such as 22 to 25 are sent as zero.
        For i = 0 To 4095
            tmp_config(i) = 0
        Next

        tmp_config(0) = (Board_IP_Address >> 24) And &HFF
        tmp_config(1) = (Board_IP_Address >> 16) And &HFF
        tmp_config(2) = (Board_IP_Address >> 8) And &HFF
        tmp_config(3) = (Board_IP_Address) And &HFF

        tmp_config(4) = (Board_NetMask >> 24) And &HFF
        tmp_config(5) = (Board_NetMask >> 16) And &HFF
        tmp_config(6) = (Board_NetMask >> 8) And &HFF
        tmp_config(7) = (Board_NetMask) And &HFF

        tmp_config(8) = (Board_IP_Gateway >> 24) And &HFF
        tmp_config(9) = (Board_IP_Gateway >> 16) And &HFF
        tmp_config(10) = (Board_IP_Gateway >> 8) And &HFF
        tmp_config(11) = (Board_IP_Gateway) And &HFF

        tmp_config(12) = (Board_IP_PriDNS >> 24) And &HFF
        tmp_config(13) = (Board_IP_PriDNS >> 16) And &HFF
        tmp_config(14) = (Board_IP_PriDNS >> 8) And &HFF
        tmp_config(15) = (Board_IP_PriDNS) And &HFF

        ' Only the top two bytes of the second MAC word are stored, giving a six-byte MAC across
        ' offsets 16 to 21.
        tmp_config(16) = (Board_MAC_Address_1 >> 24) And &HFF
        tmp_config(17) = (Board_MAC_Address_1 >> 16) And &HFF
        tmp_config(18) = (Board_MAC_Address_1 >> 8) And &HFF
        tmp_config(19) = (Board_MAC_Address_1) And &HFF

        tmp_config(20) = (Board_MAC_Address_2 >> 24) And &HFF
        tmp_config(21) = (Board_MAC_Address_2 >> 16) And &HFF

        tmp_config(26) = (Board_UDP_Port >> 8) And &HFF
        tmp_config(27) = (Board_UDP_Port) And &HFF

        tmp_config(28) = (Board_HW_Code_Number >> 24) And &HFF
        tmp_config(29) = (Board_HW_Code_Number >> 16) And &HFF
        tmp_config(30) = (Board_HW_Code_Number >> 8) And &HFF
        tmp_config(31) = (Board_HW_Code_Number) And &HFF

        ' Company_Info is copied before Board_Friendly_Name. After STATUS_Read_Conf resizes it to
        ' 257 chars, its last element lands on offset 288 and is then overwritten by the name's
        ' first character.
        For i = 0 To (Company_Info.Length - 1)
            tmp_config(32 + i) = Convert.ToByte(Company_Info(i))
        Next

        ' The same rule applies here. After a read, the 129th name element reaches offset 416,
        ' which the HW revision written next overwrites.
        For i = 0 To (Board_Friendly_Name.Length - 1)
            tmp_config(288 + i) = Convert.ToByte(Board_Friendly_Name(i))
        Next



        tmp_config(416) = (Board_HW_Revision >> 24) And &HFF
        tmp_config(417) = (Board_HW_Revision >> 16) And &HFF
        tmp_config(418) = (Board_HW_Revision >> 8) And &HFF
        tmp_config(419) = (Board_HW_Revision) And &HFF


        tmp_config(420) = (Board_Bootloader_Delay >> 24) And &HFF
        tmp_config(421) = (Board_Bootloader_Delay >> 16) And &HFF
        tmp_config(422) = (Board_Bootloader_Delay >> 8) And &HFF
        tmp_config(423) = (Board_Bootloader_Delay) And &HFF

        tmp_config(424) = (Board_HW_serial_number1 >> 24) And &HFF
        tmp_config(425) = (Board_HW_serial_number1 >> 16) And &HFF
        tmp_config(426) = (Board_HW_serial_number1 >> 8) And &HFF
        tmp_config(427) = (Board_HW_serial_number1) And &HFF

        tmp_config(428) = (Board_HW_serial_number2 >> 24) And &HFF
        tmp_config(429) = (Board_HW_serial_number2 >> 16) And &HFF
        tmp_config(430) = (Board_HW_serial_number2 >> 8) And &HFF
        tmp_config(431) = (Board_HW_serial_number2) And &HFF

        ' The TCP port gets a full four-byte field here, unlike the two-byte UDP port at offset
        ' 26.
        tmp_config(1024) = (Board_TCP_Port >> 24) And &HFF
        tmp_config(1025) = (Board_TCP_Port >> 16) And &HFF
        tmp_config(1026) = (Board_TCP_Port >> 8) And &HFF
        tmp_config(1027) = (Board_TCP_Port) And &HFF

        tmp_config(1264) = (Board_Activation_IP_address >> 24) And &HFF
        tmp_config(1265) = (Board_Activation_IP_address >> 16) And &HFF
        tmp_config(1266) = (Board_Activation_IP_address >> 8) And &HFF
        tmp_config(1267) = (Board_Activation_IP_address) And &HFF


        tmp_config(1268) = (Board_Activation_Date >> 24) And &HFF
        tmp_config(1269) = (Board_Activation_Date >> 16) And &HFF
        tmp_config(1270) = (Board_Activation_Date >> 8) And &HFF
        tmp_config(1271) = (Board_Activation_Date) And &HFF


        tmp_config(1272) = (Board_Activation_Time >> 24) And &HFF
        tmp_config(1273) = (Board_Activation_Time >> 16) And &HFF
        tmp_config(1274) = (Board_Activation_Time >> 8) And &HFF
        tmp_config(1275) = (Board_Activation_Time) And &HFF


        For i = 0 To (Board_Activation_User_Name.Length - 1)
            tmp_config(1280 + i) = Convert.ToByte(Board_Activation_User_Name(i))
        Next

        For i = 0 To (NI_getinfo_url.Length - 1)
            tmp_config(1408 + i) = Convert.ToByte(NI_getinfo_url(i))
        Next


        tmp_config(1028) = (Board_Default_IP_Address >> 24) And &HFF
        tmp_config(1029) = (Board_Default_IP_Address >> 16) And &HFF
        tmp_config(1030) = (Board_Default_IP_Address >> 8) And &HFF
        tmp_config(1031) = (Board_Default_IP_Address) And &HFF

        tmp_config(1276) = (Board_Activation_SW_version >> 24) And &HFF
        tmp_config(1277) = (Board_Activation_SW_version >> 16) And &HFF
        tmp_config(1278) = (Board_Activation_SW_version >> 8) And &HFF
        tmp_config(1279) = (Board_Activation_SW_version) And &HFF

        For i = 0 To (Board_Activation_SW_name.Length - 1)
            tmp_config(1152 + i) = Convert.ToByte(Board_Activation_SW_name(i))
        Next
        ' The short firmware timeout is used for the block replies. It is set before the
        ' connection check.
        STATUS_socket.ReceiveTimeout = UDP_FWUP_timeout
        If STATUS_connesso Then


            ' 32 blocks of 128 bytes cover offsets 0 to 4095. For example, j=5 gives i=640, sent
            ' as offset bytes 02 80 ahead of the data.
            For j = 0 To 31

                ' The block payload is the byte count (128), the big-endian offset, and then 128
                ' image bytes, 131 bytes in all.
                tx_buf(0) = 128
                i = j * 128
                tx_buf(1) = (i >> 8) And &HFF
                tx_buf(2) = (i) And &HFF

                Buffer.BlockCopy(tmp_config, i, tx_buf, 3, 128)

                ' Every block shares the same command code; the board tells blocks apart only by
                ' the offset bytes inside the payload.
                tmp_buf = STATUS_Create_TX_buf(WRITE_CONFIG, tx_buf, 131, tx_len)


                Try

                    If Not STATUS_send_frame(tmp_buf) Then
                        written = False
                    End If

                    ' The 400 ms pause per block means a full write takes at least about 12.8 s
                    ' before reply waits are added.
                    Thread.Sleep(400)

                    rx_len = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)



                    ' The reply payload is decoded into tx_buf. This is harmless, because the next
                    ' iteration rebuilds its first 131 bytes before they are sent.
                    If Not STATUS_Parse_RX_buf(rx_buf, rx_len, command, tx_buf, paylen) Then
                        written = False
                    End If
                Catch ex As Exception
                    written = False
                End Try


            Next

            ' The normal timeout is restored only on the connected path.
            STATUS_socket.ReceiveTimeout = UDP_standard_timeout

            Return written


        End If
        Return False

    End Function

    ''' <summary>
    ''' Sends one READ_CONFIG request and then expects 32 reply frames. Each frame carries a byte
    ''' count, a big-endian offset, and data, and is placed into config_info by its own offset, so
    ''' arrival order does not matter. After all 32 receives, the fields are decoded from the fixed
    ''' offsets used by STATUS_Write_Conf. The return type is Object.
    ''' </summary>
    Public Function STATUS_Read_Conf()
        Dim command As Byte
        Dim rx_buf(0 To 512) As Byte
        Dim tmp_config(0 To 512) As Byte
        Dim tmp_buf(0 To 30) As Byte
        Dim var_uint As UInteger
        Dim tx_len, j As UInteger
        Dim paylen As UInt16
        Dim rx_len As Byte

        Dim config_info(0 To 4096) As UInteger
        If STATUS_connesso Then
            ' 5000 ms per frame. ReceiveFrom below is outside any Try, so a missing frame raises a
            ' SocketException to the caller after this timeout.
            STATUS_socket.ReceiveTimeout = UDP_standard_timeout * 5
            tmp_buf = STATUS_Create_TX_buf(READ_CONFIG, tmp_config, 0, tx_len)
            If STATUS_send_frame(tmp_buf) Then
                ' tx_len is reused as the frame counter. 32 frames match the 32 blocks of 128
                ' bytes that make up the 4096-byte image.
                For tx_len = 0 To 31

                    rx_len = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)

                    If STATUS_Parse_RX_buf(rx_buf, rx_len, command, tmp_config, paylen) Then

                        If command = READ_CONFIG Then
                            ' The block offset is big-endian. For example, bytes 02 80 give
                            ' 2*256+128 = 640.
                            var_uint = tmp_config(1) * 256 + tmp_config(2)
                            ' Skips any block whose placement would run past config_info (4097
                            ' entries) or whose data would run past the 513-byte receive buffer.
                            If var_uint + tmp_config(0) <= config_info.Length AndAlso 3 + tmp_config(0) <= tmp_config.Length Then
                                For j = 0 To tmp_config(0) - 1
                                    config_info(var_uint + j) = tmp_config(3 + j)
                                Next
                            End If

                        End If
                    End If

                Next

                ' Rebuilds the value big-endian. config_info is UInteger, so the first byte times
                ' 2^24 cannot overflow. The shift and multiplication forms used in these lines
                ' produce the same result.
                Board_IP_Address = (config_info(0) << 24) + (config_info(1) << 16) + (config_info(2) << 8) + (config_info(3))
                Board_NetMask = (config_info(4) * 256 * 256 * 256) + (config_info(5) * 256 * 256) + (config_info(6) * 256) + config_info(7)
                Board_IP_Gateway = (config_info(8) * 256 * 256 * 256) + (config_info(9) * 256 * 256) + (config_info(10) * 256) + config_info(11)
                Board_IP_PriDNS = (config_info(12) * 256 * 256 * 256) + (config_info(13) * 256 * 256) + (config_info(14) * 256) + config_info(15)
                Board_MAC_Address_1 = config_info(16) * 256 * 256 * 256 + config_info(17) * 256 * 256 + config_info(18) * 256 + config_info(19)
                Board_MAC_Address_2 = config_info(20) * 256 * 256 * 256 + config_info(21) * 256 * 256

                Board_UDP_Port = config_info(26) * 256 + config_info(27)

                Board_HW_Code_Number = config_info(28) * 256 * 256 * 256 + config_info(29) * 256 * 256 + config_info(30) * 256 + config_info(31)

                ' ReDim without Preserve resets all 257 elements to Chr(0). Only 256 are filled,
                ' so the last one always terminates the text.
                ReDim Company_Info(0 To 256)
                For tx_len = 0 To 255
                    Company_Info(tx_len) = Chr(config_info(32 + tx_len))
                Next

                ' 128 characters are copied into 129 elements, leaving a final Chr(0).
                ReDim Board_Friendly_Name(0 To 128)
                For tx_len = 0 To 127
                    Board_Friendly_Name(tx_len) = Chr(config_info(288 + tx_len))
                Next

                Board_HW_Revision = config_info(416) * 256 * 256 * 256 + config_info(417) * 256 * 256 + config_info(418) * 256 + config_info(419)
                Board_Bootloader_Delay = config_info(420) * 256 * 256 * 256 + config_info(421) * 256 * 256 + config_info(422) * 256 + config_info(423)
                Board_HW_serial_number1 = config_info(424) * 256 * 256 * 256 + config_info(425) * 256 * 256 + config_info(426) * 256 + config_info(427)
                Board_HW_serial_number2 = config_info(428) * 256 * 256 * 256 + config_info(429) * 256 * 256 + config_info(430) * 256 + config_info(431)
                ' Each of the eight serial bytes becomes one character of Board_SNString, in
                ' stored order.
                Board_SNString = Chr(config_info(424)) + Chr(config_info(425)) + Chr(config_info(426)) + Chr(config_info(427)) + Chr(config_info(428)) + Chr(config_info(429)) + Chr(config_info(430)) + Chr(config_info(431))
                Board_TCP_Port = config_info(1024) * 256 * 256 * 256 + config_info(1025) * 256 * 256 + config_info(1026) * 256 + config_info(1027)

                Board_Activation_IP_address = config_info(1264) * 256 * 256 * 256 + config_info(1265) * 256 * 256 + config_info(1266) * 256 + config_info(1267)
                Board_Activation_Date = config_info(1268) * 256 * 256 * 256 + config_info(1269) * 256 * 256 + config_info(1270) * 256 + config_info(1271)
                Board_Activation_Time = config_info(1272) * 256 * 256 * 256 + config_info(1273) * 256 * 256 + config_info(1274) * 256 + config_info(1275)


                ' Copies up to and including the first zero byte. Elements past it keep earlier
                ' contents.
                For tx_len = 0 To 63
                    Board_Activation_User_Name(tx_len) = Chr(config_info(1280 + tx_len))
                    If config_info(1280 + tx_len) = 0 Then Exit For
                Next

                Board_Default_IP_Address = config_info(1028) * 256 * 256 * 256 + config_info(1029) * 256 * 256 + config_info(1030) * 256 + config_info(1031)
                Board_Activation_SW_version = config_info(1276) * 256 * 256 * 256 + config_info(1277) * 256 * 256 + config_info(1278) * 256 + config_info(1279)


                For tx_len = 0 To 111
                    Board_Activation_SW_name(tx_len) = Chr(config_info(1152 + tx_len))
                    If config_info(1152 + tx_len) = 0 Then Exit For
                Next

                ' The normal timeout is restored only on success. An exception from ReceiveFrom
                ' leaves the 5 s value in place.
                STATUS_socket.ReceiveTimeout = UDP_standard_timeout

                Return True

            Else
                Return False
            End If

        Else

            Return False

        End If


    End Function


    ''' <summary>
    ''' Builds a frame: 01, command, payload, CRC low byte, CRC high byte, 04. Any of the bytes 01,
    ''' 10h or 04 inside the command, payload or CRC is preceded by a 10h escape. The CRC covers the
    ''' unescaped command and payload. len returns the index of the final 04, and the array is
    ''' trimmed to len+1 bytes.
    ''' </summary>
    Private Function STATUS_Create_TX_buf(ByVal command As Byte, ByVal payload() As Byte, ByVal paylen As Byte, ByRef len As UInt16) As Byte()
        Dim i As Byte

        Dim tmp As UShort
        Dim crc As Byte
        Dim tx_buf(0 To 1000) As Byte
        Dim tmp_payload(0 To 1000) As Byte

        ' For example, RUN_APPLICATION (5) with no payload has CRC input {05}, giving &H50A5, so
        ' the frame is 01 05 A5 50 04 with len=4.
        tx_buf(0) = 1
        len = 1
        ' The three byte values that need an escape are the start marker 1, the end marker 4, and
        ' the escape byte 16 itself, so they can never be mistaken for framing.
        If command = 1 Or command = 16 Or command = 4 Then
            tx_buf(len) = 16
            tx_buf(len + 1) = command
            len = len + 2
        Else
            tx_buf(len) = command
            len = len + 1
        End If

        ' paylen is a Byte, so at most 255 payload bytes are sent. Even fully escaped, the frame
        ' fits the 1001-byte buffer.
        If paylen > 0 Then
            For i = 0 To paylen - 1
                If payload(i) = 1 Or payload(i) = 16 Or payload(i) = 4 Then
                    tx_buf(len) = 16
                    tx_buf(len + 1) = payload(i)
                    len = len + 2
                Else
                    tx_buf(len) = payload(i)
                    len = len + 1
                End If
            Next
        End If

        ' The CRC input is the command followed by the raw payload, matching what
        ' STATUS_Parse_RX_buf recomputes on replies.
        tmp_payload(0) = command
        If paylen > 0 Then Buffer.BlockCopy(payload, 0, tmp_payload, 1, paylen)
        tmp = calc_crc(tmp_payload, paylen + 1)


        ' The CRC goes out low byte first, each half escaped by the same rule.
        crc = tmp And &HFF
        If crc = 1 Or crc = 16 Or crc = 4 Then
            tx_buf(len) = 16
            tx_buf(len + 1) = crc
            len = len + 2
        Else
            tx_buf(len) = crc
            len = len + 1
        End If

        crc = (tmp >> 8) And &HFF
        If crc = 1 Or crc = 16 Or crc = 4 Then
            tx_buf(len) = 16
            tx_buf(len + 1) = crc
            len = len + 2
        Else
            tx_buf(len) = crc
            len = len + 1
        End If

        ' The end marker is never escaped; the receiver stops at the first unescaped 04.
        tx_buf(len) = 4

        ' Trims the 1001-byte work buffer so that SendTo transmits only the frame.
        ReDim Preserve tx_buf(0 To len)
        Return tx_buf

    End Function

    ''' <summary>
    ''' Returns True when SendTo reports a non-zero byte count. It returns False when the channel
    ''' was not set up or SendTo throws.
    ''' </summary>
    Private Function STATUS_send_frame(ByVal data() As Byte) As Boolean

        Dim len As UInt16

        If STATUS_connesso Then
            Try
                len = STATUS_socket.SendTo(data, STATUS_endpoint)

            Catch ex As Exception
                Return False
            End Try

            ' A UDP send succeeding says nothing about delivery; replies must be checked
            ' separately.
            If len <> 0 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Decodes a reply frame into command and payload and returns True only when the trailing CRC
    ''' matches a CRC recomputed over command plus payload. payload is written from index 0 and must
    ''' hold the whole decoded reply. A reply with fewer than two bytes before the end marker makes
    ''' the CRC indexing go negative and throws.
    ''' </summary>
    Private Function STATUS_Parse_RX_buf(ByVal data() As Byte, ByVal len_input As UInt16, ByRef command As Byte, ByRef payload() As Byte, ByRef paylen As UInt16) As Boolean
        Dim command_read As Byte
        Dim LSB_Byte As Byte
        Dim MSB_Byte As Byte
        Dim LSB_Byte_Input As Byte
        Dim MSB_Byte_Input As Byte
        Dim i As UInt16
        Dim tmp_payload(0 To 1000) As Byte

        Dim tmp As UShort
        ' paylen is reset so that a rejected frame reports no payload.
        paylen = 0

        ' Byte 0 must be the start marker 1. Anything else, including an all-zero buffer after a
        ' failed receive, returns False.
        If data(0) = 1 Then
            If data(1) <> 16 Then
                command = data(1)
                i = 2
            Else
                command = data(2)
                i = 3
            End If


            ' Modifying i inside the loop skips the byte that follows an escape, so an escaped 1,
            ' 4 or 16 is kept as data. Scanning stops at len_input if no end marker appears.
            For i = i To (len_input - 1)

                If data(i) = 16 Then 'byte da eliminare
                    payload(paylen) = data(i + 1)
                    i = i + 1
                    paylen = paylen + 1
                ElseIf data(i) = 4 Then 'end od frame

                    ' The last two decoded bytes before the end marker are the CRC, low byte
                    ' first. They are removed from the payload and the count.
                    LSB_Byte_Input = payload(paylen - 2)
                    MSB_Byte_Input = payload(paylen - 1)

                    'togliamo l'effetto dei due byte del crc
                    payload(paylen - 2) = 0
                    payload(paylen - 1) = 0
                    paylen = paylen - 2

                    Exit For
                Else
                    payload(paylen) = data(i)
                    paylen = paylen + 1
                End If

            Next

            ' Recomputes the CRC exactly as STATUS_Create_TX_buf does and compares both halves. If
            ' no end marker was found, the expected bytes stay 0, and the frame passes only if the
            ' computed CRC is also 0.
            tmp_payload(0) = command
            Buffer.BlockCopy(payload, 0, tmp_payload, 1, paylen)
            tmp = calc_crc(tmp_payload, paylen + 1)


            MSB_Byte = (tmp >> 8) And &HFF
            LSB_Byte = (tmp) And &HFF

            If MSB_Byte = MSB_Byte_Input And LSB_Byte = LSB_Byte_Input Then
                Return True
            Else

                Return False
            End If

        Else
            Return False
        End If

    End Function

    Public Function Scan_NI_products() As NI_devices
        Dim NI_list As NI_devices
        Dim network_interfaces() As NetworkInformation.NetworkInterface
        Dim current_interface As NetworkInformation.NetworkInterface
        Dim local_endpoint As Net.IPEndPoint
        Dim ipproperties As NetworkInformation.IPInterfaceProperties
        Dim unicastips As NetworkInformation.UnicastIPAddressInformationCollection
        Dim ip As NetworkInformation.UnicastIPAddressInformation
        Dim client As IPEndPoint
        Dim send_bytes() As Byte
        Dim UDPclient As Sockets.UdpClient
        Dim return_bytes() As Byte
        Dim brdcast As Boolean
        Dim i As UShort

        NI_list.initialize()
        'get the addresses of the network interfaces
        network_interfaces = NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()


        brdcast = False

        For Each current_interface In network_interfaces

            ' The interface must be Up and either Ethernet or Wireless80211; other kinds, such as
            ' loopback, are skipped.
            If current_interface.OperationalStatus = NetworkInformation.OperationalStatus.Up AndAlso (current_interface.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Ethernet Or current_interface.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Wireless80211) Then

                brdcast = False


                ' Replies are expected from the broadcast address on port 30303, the same port the
                ' local socket binds below.
                local_endpoint = New Net.IPEndPoint(IPAddress.Broadcast, 30303)

                'get the unicast IP addresses
                ipproperties = current_interface.GetIPProperties()

                If ipproperties.UnicastAddresses.Count > 0 Then
                    For Each ip In ipproperties.UnicastAddresses
                        ' IPv4 only, within the two private ranges tested by IsIPInRange. brdcast
                        ' stops further addresses on this interface once a device has answered.
                        If brdcast = False AndAlso (ip.Address.AddressFamily = AddressFamily.InterNetwork And (IsIPInRange(ip.Address, IPAddress.Parse("10.0.0.0"), IPAddress.Parse("10.255.255.255")) Or IsIPInRange(ip.Address, IPAddress.Parse("192.168.0.0"), IPAddress.Parse("192.168.255.255")))) Then

                            client = New IPEndPoint(ip.Address, 30303)
                            ' Binding to the interface's own address sends the broadcast from this
                            ' interface. Binding fails if port 30303 is already in use there.
                            UDPclient = New Sockets.UdpClient(client)

                            UDPclient.EnableBroadcast = True
                            UDPclient.MulticastLoopback = True

                            send_bytes = System.Text.Encoding.ASCII.GetBytes("Sample Devices Corp Discovery Tool. Who is there?")

                            UDPclient.Send(send_bytes, send_bytes.Length, local_endpoint)
                            ' Waits UDP_standard_timeout (1000 ms) and then reads only what is
                            ' already queued. Replies that arrive after the queue is drained are
                            ' lost when the client closes.
                            Thread.Sleep(UDP_standard_timeout)
                            While UDPclient.Available > 0
                                return_bytes = UDPclient.Receive(client)
                                If return_bytes(0) <> &H4E Then 'N letter
                                    ' Fields are read at fixed reply offsets: MAC at 1 to 6, IP at
                                    ' 10 to 13, HW code at 17 to 20, firmware version at 21 and
                                    ' 22, UDP port at 26 and 27, TCP port at 31 and 32 (both
                                    ' big-endian), and serial at 36 to 43. Shorter replies throw.
                                    NI_list.devices(NI_list.number).initialize()
                                    brdcast = True
                                    For i = 0 To 5
                                        NI_list.devices(NI_list.number).mac_address(i) = return_bytes(i + 1)
                                    Next

                                    For i = 0 To 3
                                        NI_list.devices(NI_list.number).ip_address(i) = return_bytes(i + 10)
                                    Next

                                    For i = 0 To 3
                                        NI_list.devices(NI_list.number).HW_code(i) = return_bytes(i + 17)
                                    Next

                                    NI_list.devices(NI_list.number).pic_version_high = return_bytes(21)
                                    NI_list.devices(NI_list.number).pic_version_low = return_bytes(22)

                                    ' For example, bytes 18 5A give 24*256+90 = 6234.
                                    NI_list.devices(NI_list.number).UDP_port = return_bytes(26) * 256 + return_bytes(27)

                                    NI_list.devices(NI_list.number).TCP_port = return_bytes(31) * 256 + return_bytes(32)

                                    For i = 0 To 7
                                        NI_list.devices(NI_list.number).serial_number(i) = return_bytes(i + 36)
                                    Next
                                    NI_list.number = NI_list.number + 1

                                Else
                                    ' Replies starting with &H4E are not recorded and only add a
                                    ' one-second pause before the queue is checked again.
                                    Thread.Sleep(1000)
                                End If

                            End While
                            UDPclient.Close()

                        End If
                    Next
                End If

            End If

        Next
        Return NI_list


    End Function

    ''' <summary>
    ''' Broadcasts a reset request that carries the target's eight serial bytes. It binds port 30303
    ''' on all interfaces, so it throws if that port is taken. No reply is read, and the Object
    ''' result is Nothing.
    ''' </summary>
    Public Function Reset_NI_product(ByVal serial_number() As Byte)
        Dim local_endpoint As New Net.IPEndPoint(IPAddress.Broadcast, 30303)

        Dim client As New Net.IPEndPoint(IPAddress.Any, 30303)
        Dim UDPclient As New Sockets.UdpClient(client)

        UDPclient.EnableBroadcast = True
        UDPclient.MulticastLoopback = True

        Dim send_bytes() As Byte = System.Text.Encoding.ASCII.GetBytes("Sample Devices Corp Reset Command")
        Dim i As UShort
        ' The ASCII command text is 33 bytes. Growing the array to indices 0 to 41 leaves room for
        ' the serial at 33 to 40 plus one trailing zero byte.
        ReDim Preserve send_bytes(0 To send_bytes.Length + 8)

        For i = 0 To 7
            ' The serial follows the text directly at index 33; serial_number must hold at least
            ' eight bytes.
            send_bytes(33 + i) = serial_number(i)
        Next

        UDPclient.Send(send_bytes, send_bytes.Length, local_endpoint)

        UDPclient.Close()

    End Function
    ''' <summary>
    ''' Inclusive range test for IPv4 addresses; only the first four address bytes are read.
    ''' </summary>
    Private Function IsIPInRange(ByVal ip As IPAddress, ByVal ipStart As IPAddress, ByVal ipEnd As IPAddress) As Boolean
        Dim IpBytes() As Byte = ip.GetAddressBytes().Reverse().ToArray()
        Dim IpStartBytes() As Byte = ipStart.GetAddressBytes().Reverse().ToArray()
        Dim IpEndBytes() As Byte = ipEnd.GetAddressBytes().Reverse().ToArray()
        Dim ipVal As UInteger = BitConverter.ToUInt32(IpBytes, 0)
        Dim startVal As UInteger = BitConverter.ToUInt32(IpStartBytes, 0)
        Dim endVal As UInteger = BitConverter.ToUInt32(IpEndBytes, 0)
        ' And on two Booleans evaluates both comparisons; the result is True only when both hold.
        Return ipVal >= startVal And ipVal <= endVal
    End Function

    ''' <summary>
    ''' Sends RUN_APPLICATION with no payload and no reply wait, so True only reports that the
    ''' datagram was sent.
    ''' </summary>
    Public Function STATUS_Start_App() As Boolean

        Dim payload() As Byte
        Dim tmp_buf(0 To 30) As Byte
        Dim tx_len As Byte

        If STATUS_connesso Then
            tmp_buf = STATUS_Create_TX_buf(RUN_APPLICATION, payload, 0, tx_len)

            '=== send TX frame ===


            If STATUS_send_frame(tmp_buf) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends 16 payload bytes: four octets each of IP address, netmask, gateway and DNS, in that
    ''' order. Each UInt32 argument is narrowed to a Byte, so a value above 255 throws. The return
    ''' type is Object, True once any reply with a valid CRC arrives.
    ''' </summary>
    Public Function STATUS_Change_User_IP(ByVal ip1 As UInt32, ByVal ip2 As UInt32, ByVal ip3 As UInt32, ByVal ip4 As UInt32, ByVal nm1 As UInt32, ByVal nm2 As UInt32, ByVal nm3 As UInt32, ByVal nm4 As UInt32, ByVal gw1 As UInt32, ByVal gw2 As UInt32, ByVal gw3 As UInt32, ByVal gw4 As UInt32, ByVal dns1 As UInt32, ByVal dns2 As UInt32, ByVal dns3 As UInt32, ByVal dns4 As UInt32)
        Dim command As Byte
        Dim paylen As UInt16
        Dim tmp_buf(0 To 30) As Byte
        Dim rx_buf(0 To 32) As Byte
        Dim payload(0 To 512) As Byte
        Dim tx_len As Byte
        Dim rx_len As Byte

        If STATUS_connesso Then
            ' Octets go in the order given. For example, ip1 to ip4 = 10, 0, 0, 7 fill payload
            ' bytes 0 to 3.
            payload(0) = ip1
            payload(1) = ip2
            payload(2) = ip3
            payload(3) = ip4


            payload(4) = nm1
            payload(5) = nm2
            payload(6) = nm3
            payload(7) = nm4


            payload(8) = gw1
            payload(9) = gw2
            payload(10) = gw3
            payload(11) = gw4


            payload(12) = dns1
            payload(13) = dns2
            payload(14) = dns3
            payload(15) = dns4


            ' The payload is escaped where needed, so the 16 bytes may expand within the frame.
            tmp_buf = STATUS_Create_TX_buf(CHANGE_USER_IP, payload, 16, tx_len)


            '=== send TX frame ===


            If STATUS_send_frame(tmp_buf) Then

                Try
                    ' Waits 500 ms before reading. The echoed command is not compared, and a
                    ' timeout returns False through the Catch.
                    Thread.Sleep(500)
                    rx_len = STATUS_socket.ReceiveFrom(rx_buf, STATUS_endpoint)
                    If STATUS_Parse_RX_buf(rx_buf, rx_len, command, payload, paylen) Then


                        Return True
                    End If

                Catch ex As Exception
                    Return False
                End Try

            Else
                Return False
            End If


        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends STROBE_POWER_SUPPLY with no payload and no reply wait. The Object result is True only
    ''' when the send succeeds, and False when not connected or the send fails.
    ''' </summary>
    Public Function STATUS_Strobe_FPGA_Power_Supply()
        Dim tmp_buf(0 To 30) As Byte
        Dim payload(0 To 512) As Byte
        Dim tx_len As Byte

        If STATUS_connesso Then
            tmp_buf = STATUS_Create_TX_buf(STROBE_POWER_SUPPLY, payload, 0, tx_len)

            '=== send TX frame ===


            If STATUS_send_frame(tmp_buf) Then
                Return True
            Else
                Return False
            End If


        End If
        Return False
    End Function
#End Region

End Class
