' Opens the Add Ethernet Device dialog and prints the device that it hands back.
Module AddDevice
    Sub Main()
        Dim dialog As New WindowsApplication2.AddDeviceManual
        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            System.Console.WriteLine("Added " & dialog.Controls("TextBox1").Text & ", remote port " &
                                     dialog.Controls("TextBox2").Text & ", control port " & dialog.Controls("TextBox3").Text)
        Else
            System.Console.WriteLine("Nothing added")
        End If
    End Sub
End Module
