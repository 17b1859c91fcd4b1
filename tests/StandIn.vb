Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions

''' <summary>
''' The network stand-in that tests/run.sh starts (its address and its log), and the update files
''' that the upgrade tests open.
''' </summary>
Public Module StandIn
    Public ReadOnly Address As String = Environment.GetEnvironmentVariable("INSTRUMENT_IP")

    Public Function Log() As String
        Using reader As New StreamReader(New FileStream(Environment.GetEnvironmentVariable("STANDIN_LOG"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>The HEX data bytes that the network stand-in has received in all.</summary>
    Public Function HexBytesReceived() As Integer
        Dim counts = Regex.Matches(Log(), "(\d+) in all")
        Return If(counts.Count = 0, 0, CInt(counts(counts.Count - 1).Groups(1).Value))
    End Function

    ''' <summary>
    ''' An Intel HEX image of records of 16 data bytes, counting up from 0 so that bytes 01, 04
    ''' and 10 occur, then the end record; dataBytes is what the instrument should receive.
    ''' </summary>
    Public Function HexImage(records As Integer, ByRef dataBytes As Integer) As String
        Dim lines As New List(Of String)
        For r = 0 To records - 1
            Dim record As New List(Of Byte) From {16, (r * 16) >> 8, (r * 16) And &HFF, 0}
            For k = 0 To 15
                record.Add((r * 16 + k) And &HFF)
            Next
            record.Add((256 - record.Sum(Function(b) CInt(b)) Mod 256) And &HFF)
            lines.Add(":" & String.Concat(record.Select(Function(b) b.ToString("X2"))))
        Next
        lines.Add(":00000001FF")
        dataBytes = records * 16
        Return String.Join(vbCrLf, lines) & vbCrLf
    End Function

    ''' <summary>A zipped update file whose content.xml names the images given (Nothing: left out).</summary>
    Public Function UpdateFile(fpgaImage As Byte(), ucImage As String, Optional fpgaName As String = "fpga.bin") As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Dim content As String = Path.Combine(folder, "content")
        Directory.CreateDirectory(content)
        Dim xml As String = "<DT5770>"
        If fpgaImage IsNot Nothing Then
            File.WriteAllBytes(Path.Combine(content, fpgaName), fpgaImage)
            xml &= "<FPGA><version>3.1</version><filename>" & fpgaName & "</filename></FPGA>"
        End If
        If ucImage IsNot Nothing Then
            File.WriteAllText(Path.Combine(content, "uc.hex"), ucImage)
            xml &= "<uC><version>1.4</version><filename>uc.hex</filename></uC>"
        End If
        File.WriteAllText(Path.Combine(content, "content.xml"), xml & "</DT5770>")
        Dim zip As String = Path.Combine(folder, "update.niu")
        ZipFile.CreateFromDirectory(content, zip)
        Return zip
    End Function
End Module
