Imports System.Reflection

''' <summary>
''' Drives the program's forms as a user does: the main window made by the program's start,
''' controls found by name, and the modal dialogs a job opens answered from a WinForms timer on
''' the test's thread (message boxes are recorded and answered Yes or OK; a file dialog gets
''' FileToOpen typed in and Open pressed).
''' </summary>
Public Class Ui
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public FileToOpen As String
    Private WithEvents Answerer As New Timer With {.Interval = 50}

    Public Sub New()
        Answerer.Start()
    End Sub

    ''' <summary>The main form that My.MyApplication creates, shown so that its Load runs.</summary>
    Public Shared Function MainWindow() As Form
        Dim appType As Type = GetType(WindowsApplication2.DPP).Assembly.GetType("WindowsApplication2.My.MyApplication")
        Dim app As Object = Activator.CreateInstance(appType, True)
        Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
        appType.GetMethod("OnCreateMainForm", flags).Invoke(app, Nothing)
        Dim form As Form = appType.GetProperty("MainForm", flags).GetValue(app)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Public Shared Function Find(form As Form, name As String) As Control
        Return form.Controls.Find(name, True).Single()
    End Function

    ''' <summary>Presses a button, after bringing its tab page to the front.</summary>
    Public Shared Sub Click(form As Form, name As String)
        Dim button As Button = Find(form, name)
        Dim page As TabPage = TryCast(button.Parent, TabPage)
        If page IsNot Nothing Then CType(page.Parent, TabControl).SelectedTab = page
        button.PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Chooses USB, or Ethernet at address, and presses Connect.</summary>
    Public Shared Sub Connect(form As Form, Optional address As String = Nothing)
        CType(Find(form, If(address Is Nothing, "mUSB", "mEth")), RadioButton).Checked = True
        If address IsNot Nothing Then Find(form, "ipddr").Text = address
        Click(form, "Button2")
    End Sub

    ''' <summary>Opens an update file through the Browse button of the Firmware Upgrade tab.</summary>
    Public Sub Browse(form As Form, file As String)
        FileToOpen = file
        Click(form, "Button9")
        FileToOpen = Nothing
    End Sub

    Private Sub Answer() Handles Answerer.Tick
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList()
            Dim buttons = dialog.Controls.OfType(Of Button)().ToList()
            Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Messages.Add(text.GetValue(dialog))
                buttons.First(Function(b) b.Text = "Yes" OrElse b.Text = "OK").PerformClick()
            ElseIf FileToOpen IsNot Nothing Then
                dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileToOpen
                buttons.First(Function(b) b.Text = "Open").PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answerer.Stop()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Close()
        Next
    End Sub
End Class
