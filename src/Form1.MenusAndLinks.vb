' Handles the main form's menu commands, label clicks, the auto-save timer and disposal. The
' layout commands pass the boxes, and for two of them the connections, to Arrange, then set
' contentChanged and repaint. The file commands either save through SaveFlowchart or work on
' currentFilePath, and several of them warn or stop when currentFilePath is Nothing. A
' Ctrl+left-click on a label either centres the canvas on coordinates written in the label or
' opens the label text as a web link. The auto-save checkbox turns the timer on and off, and each
' tick saves to the current path.
Option Strict On
Option Explicit On

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each layout command follows the same pattern: call Arrange, set contentChanged, then call
    ''' Invalidate so the form repaints with the new positions.
    ''' </summary>
    Private Sub AutoArrangeMindMapToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoArrangeMindMapToolStripMenuItem.Click
        Arrange.SafeAutoArrangeMindMap(boxes, connections, 200, 8) ' layouts with safe spacing
        contentChanged = True
        Invalidate()  ' redraw
    End Sub
    Private Sub TabbedTextToDiagramToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TabbedTextToDiagramToolStripMenuItem.Click
        ImportHierarchyAndLoad()
    End Sub

    Private Sub FixOverlappingToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FixOverlappingToolStripMenuItem.Click
        Arrange.ResolveOverlaps(boxes, 15, 1000) ' run collision avoidance
        contentChanged = True
        Invalidate()   ' redraw
    End Sub

    Private Sub AutoArrangeHierarchyLRToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoArrangeHierarchyLRToolStripMenuItem.Click
        ' Builds a parent-to-children map from the connections, with children kept in connection
        ' order. For example, A→B, A→C and B→D give {A:[B,C], B:[D]}. A box with no outgoing
        ' connection gets no key, and a repeated connection adds its target twice.
        Dim children = New Dictionary(Of Box, List(Of Box))()
        For Each connection In connections
            If Not children.ContainsKey(connection.From) Then
                children(connection.From) = New List(Of Box)()
            End If
            children(connection.From).Add(connection.To)
        Next

        ' The current client width and height are passed as the area to lay out in, so resizing
        ' the window before this command changes the result.
        Arrange.AutoArrangeHierarchicalLeftToRight(boxes, children, Me.ClientSize.Width, Me.ClientSize.Height, 80, 50)
        contentChanged = True
        Invalidate()
    End Sub

    Private Sub ReloadToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReloadToolStripMenuItem.Click
        LoadFlowchart(currentFilePath)
    End Sub

    Private Sub JSONDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles JSONDataToolStripMenuItem.Click

        ' Validate that a file is available. 
        If currentFilePath Is Nothing Then
            MessageBox.Show(
                "File must be saved to edit JSON data!",
                "JSON",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
            Exit Sub
        End If

        ' Notepad runs as a separate process, and this handler does not wait for it to close.
        Process.Start("notepad.exe", currentFilePath)
    End Sub

    Private Sub FindInFolderToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles FindInFolderToolStripMenuItem.Click
        SearchFJsonFiles(currentFilePath) ' search and load the file code 
    End Sub

    ''' <summary>
    ''' Ctrl+left-click on a label acts as a hyperlink or a jump. Nothing happens when the diagram
    ''' is read-only.
    ''' </summary>
    Private Sub Form1_MouseClick(sender As Object, e As MouseEventArgs) Handles Me.MouseClick

        If isReadOnly Then
            Exit Sub
        End If

        ' The check is for Keys.Control exactly, so Ctrl+Shift+click or Ctrl+Alt+click does not
        ' count.
        If ModifierKeys = Keys.Control AndAlso e.Button = System.Windows.Forms.MouseButtons.Left Then
            ' The click point is converted with ToLogical before it is tested against the label
            ' bounds, so it matches labels however the canvas is shown.
            Dim clickPoint = ToLogical(e.Location)

            ' find the first label whose bounds contain the click
            Dim lbl = labels.FirstOrDefault(Function(l) l.Bounds.Value.Contains(clickPoint))
            If lbl IsNot Nothing Then
                Dim txt = lbl.Text.Trim()
                If Not String.IsNullOrEmpty(txt) Then

                    'test if relative pan/center command first 
                    If txt.StartsWith("@=", StringComparison.OrdinalIgnoreCase) Then
                        ' The text after "@=" must split into exactly two parts that are both
                        ' integers. "@=120,-40" centres on (120,-40), and because TryParse allows
                        ' spaces around a number, "@= 10, 20" also works. "@=1,2,3" or "@=a,b"
                        ' falls through to the link check below and shows the error message.
                        Dim coords = txt.Substring(2).Split(","c)

                        If coords.Length = 2 Then
                            Dim x As Int32, y As Int32

                            If Int32.TryParse(coords(0), x) AndAlso Int32.TryParse(coords(1), y) Then
                                ' it’s “@=x,y”, so just centre
                                CenterCanvasAt(New Point(x, y))
                                Exit Sub
                            End If
                        End If
                    End If

                    Dim linkUri As Uri = Nothing
                    ' Only absolute http or https URIs pass this check. A host name with no scheme
                    ' is not an absolute URI and is rejected, as are file, mailto and any other
                    ' schemes.
                    If Not Uri.TryCreate(txt, UriKind.Absolute, linkUri) OrElse
                        (linkUri.Scheme <> Uri.UriSchemeHttp AndAlso linkUri.Scheme <> Uri.UriSchemeHttps) Then
                        MessageBox.Show("Unable to open link: only http and https links can be opened.",
                                        "Link open error",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If

                    ' UseShellExecute must be True for a URL to open in the default browser
                    ' through the shell. AbsoluteUri passes the parsed, normalised form of the
                    ' link rather than the raw label text.
                    Try
                        ' open with default browser
                        Process.Start(New ProcessStartInfo(linkUri.AbsoluteUri) With {
                            .UseShellExecute = True
                        })
                    Catch ex As Exception
                        MessageBox.Show($"Unable to open link: {ex.Message}",
                                        "Link open error",
                                        MessageBoxButtons.OK,
                                        MessageBoxIcon.Exclamation)
                    End Try
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Save writes straight to currentFilePath when it is set, and only asks for a name on the
    ''' first save.
    ''' </summary>
    Private Sub SaveToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveToolStripMenuItem.Click
        If currentFilePath Is Nothing Then
            ' SaveFileDialog stuff
            Using dlg As New SaveFileDialog()
                dlg.Filter = "FloThot JSON|*.fjson"
                dlg.Title = "Save Flowchart"
                dlg.DefaultExt = "fjson"
                dlg.AddExtension = True
                ' The suggested name is "~FloThot" followed by a 14-digit local timestamp (year,
                ' month, day, 24-hour hour, minute, second), so repeated saves suggest different
                ' names.
                dlg.FileName = "~FloThot" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".fjson"

                If dlg.ShowDialog() = DialogResult.OK Then
                    SaveFlowchart(dlg.FileName)
                End If
            End Using
        Else
            SaveFlowchart(currentFilePath)
        End If
    End Sub
    ''' <summary>
    ''' Save As always shows the dialog, even when a path is already set. Errors from the dialog or
    ''' from SaveFlowchart are shown in a message box here.
    ''' </summary>
    Private Sub SaveAsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SaveAsToolStripMenuItem.Click
        Try
            Using dlg As New SaveFileDialog()
                dlg.Filter = "FloThot JSON|*.fjson"
                dlg.Title = "Save Flowchart"
                dlg.DefaultExt = "fjson"
                dlg.AddExtension = True

                dlg.FileName = "~FloThot" & DateTime.Now.ToString("yyyyMMddHHmmss") & ".fjson"

                If dlg.ShowDialog() = DialogResult.OK Then
                    ' SaveFlowchart holds all the JSON logic
                    SaveFlowchart(dlg.FileName)

                End If
            End Using

        Catch ex As Exception
            MessageBox.Show(ex.Message,
                            "SaveAs Error",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub DrawCustomShapeToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DrawCustomShapeToolStripMenuItem.Click
        Form2.Show()

    End Sub
    Private Sub View100ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles View100ToolStripMenuItem.Click
        RestoreZoom()

    End Sub

    Private Sub chkAutoSave_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoSave.CheckedChanged
        ' Turning the timer on or off follows the checkbox, the same as timSave.Enabled =
        ' chkAutoSave.Checked.
        If chkAutoSave.Checked Then
            timSave.Enabled = True
        Else
            timSave.Enabled = False
        End If

    End Sub

    Private Sub timSave_Tick(sender As Object, e As EventArgs) Handles timSave.Tick
        ' A tick saves only when a path is set and that file still exists. If the file has been
        ' moved or deleted, nothing is saved and no message is shown.
        If Not currentFilePath Is Nothing Then
            If System.IO.File.Exists(currentFilePath) Then
                SaveFlowchart(currentFilePath)
            End If
        Else
            ' This status message is set again on every tick until the diagram has a path.
            ToolStripStatusLabel1.Text = "⚠️ For auto save to work, diagram must be saved once manually."
        End If
    End Sub

    Private Sub BackgroundImageToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles BackgroundImageToolStripMenuItem.Click
        Try
            Dim ofd As New OpenFileDialog()
            ofd.Filter = "Image Files|*.jpg;*.jpeg;*.png;*.bmp;*.gif"
            ofd.Title = "Select background image"

            If ofd.ShowDialog() = DialogResult.OK Then
                gBgImg = ofd.FileName

                ' Image.FromFile keeps the image file open for as long as the image is in use, so
                ' the image it replaces is disposed, which lets go of that file.
                Dim oldImage = BackgroundImage
                ' If FromFile throws, for example on an unreadable or non-image file, the
                ' assignment never happens, so the old background stays in place and the error is
                ' shown.
                BackgroundImage = Image.FromFile(gBgImg)
                oldImage?.Dispose()
                BackgroundImageLayout = bgLayout
            End If
            ofd.Dispose()

        Catch ex As Exception
            MessageBox.Show(ex.Message,
            "Add background image",
             MessageBoxButtons.OK,
             MessageBoxIcon.Error)

        End Try
    End Sub

    Private Sub ExtractTextFromJSONToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExtractTextFromJSONToolStripMenuItem.Click
        If currentFilePath Is Nothing Then
            ' No file is currently open/saved, so alert the user.
            MessageBox.Show(
                "File must be saved to extract from JSON!",
                "Text extract",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning
            )
            Exit Sub  ' Stop further processing.
        End If

        ' Like the JSON editing command, this works on the file on disk, so it stops first when no
        ' path is set.
        ExtractTextFromFjson(currentFilePath, Me)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Dispose runs even if disposing the designer
        ' components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
