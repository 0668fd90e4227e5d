''' <summary>
''' Help > About: the program's name and version, taken from the assembly.
''' </summary>
Public Class frmAbout
    Inherits System.Windows.Forms.Form

    Public Sub New()
        Dim info As New Label With {
            .Text = My.Application.Info.ProductName & vbCrLf & "Version " & My.Application.Info.Version.ToString() & vbCrLf & vbCrLf & "Flow charts with ease",
            .TextAlign = ContentAlignment.MiddleCenter,
            .Dock = DockStyle.Fill}
        ' With DialogResult OK and set below as both AcceptButton and CancelButton, this one
        ' button answers Enter and Escape alike.
        Dim okButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Dock = DockStyle.Bottom}
        ' Close is called directly too, since DialogResult closes the form by itself only when it
        ' was opened with ShowDialog.
        AddHandler okButton.Click, Sub() Close()

        Text = "About FloThot"
        ClientSize = New Size(300, 160)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        AcceptButton = okButton
        CancelButton = okButton
        ' Added before the bottom-docked button, the label fills only the space the button leaves.
        Controls.Add(info)
        Controls.Add(okButton)
    End Sub

End Class
