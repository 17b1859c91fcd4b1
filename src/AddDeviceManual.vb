''' <summary>
''' Tests whether a device at the typed address answers, then lets the user accept it. The test
''' opens a TCP connection on the first port box, then a UDP status connection on the second, both
''' through one temporary Sock_PMP. Only the UDP result decides whether the add button is enabled.
''' UDP success with TCP failure is reported as bootloader mode.
''' </summary>
Public Class AddDeviceManual

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim tempSocketDevice As New Sock_PMP
        Dim TestStatusTCP As Boolean = False
        Dim TestStatusUDP As Boolean = False
        Dim remotePort, controlPort As UShort
        'Start the Handshake routine...
        Label4.Text = "Starting test... (TCP)"
        ' DoEvents lets the label repaint before the connection attempt runs on the UI thread.
        Application.DoEvents()
        ' A port box that holds no port number fails its part of the test.
        If UShort.TryParse(TextBox2.Text, remotePort) AndAlso tempSocketDevice.COMM_OpenConnection(TextBox1.Text, remotePort) Then
            Label4.Text = "Connection Successful. (TCP)"
            Application.DoEvents()
            TestStatusTCP = True
        End If
        ' The connection is closed whether or not the TCP open succeeded, because the same object
        ' is then used for the UDP test.
        tempSocketDevice.COMM_CloseConnection()

        Label4.Text = "Starting test... (UDP)"
        Application.DoEvents()
        ' TryParse rejects text outside 0 to 65535, such as "70000", so the UDP attempt is skipped
        ' and the test fails.
        If UShort.TryParse(TextBox3.Text, controlPort) AndAlso tempSocketDevice.STATUS_Open_Connection(TextBox1.Text, controlPort) = True Then
            Label4.Text = "Connection Successful. (UDP)"
            TestStatusUDP = True
            Application.DoEvents()

        End If

        If TestStatusUDP = True Then
            Label4.Text = "Connection Successful. Press add now."
            Button2.Enabled = True
        Else
            Label4.Text = "Test failed!"
            Button2.Enabled = False
        End If
        If TestStatusUDP = True And TestStatusTCP = False Then
            MsgBox("You can add the instrument but it is in bootloader mode.", MsgBoxStyle.Information)
        End If
        Button1.Enabled = True
    End Sub

    Private Sub AddDeviceManual_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub TextBox1_TextChanged(sender As Object, e As EventArgs) Handles TextBox1.TextChanged
        Label4.Text = "Press test to open connection and test..."
    End Sub

    Private Sub TextBox2_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged
        Label4.Text = "Press test to open connection and test..."
    End Sub

    Private Sub TextBox3_TextChanged(sender As Object, e As EventArgs) Handles TextBox3.TextChanged
        Label4.Text = "Press test to open connection and test..."
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Setting DialogResult closes a modal dialog and returns OK to the caller of ShowDialog.
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
