' Adds to Form1 the setup done when the window loads, a search across .fjson files, text
' extraction from one .fjson file, and small view helpers. Form1_Load reads the auto-save interval
' from the application config and sizes the window. It also sets menu icons, opens a file given on
' the command line and builds the canvas, shape, connection and label context menus. The search
' and extraction methods both read the "Text" values under the "Boxes" and "Labels" arrays and
' show the result in a modal window that is disposed once it closes. Zoom, pan, coordinate display
' and double-click editing work on shared form fields such as zoomFactor, panOffset and
' isReadOnly, through ToLogical.
Imports System.Configuration
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq

Partial Public Class Form1
    Inherits Form

    Public Sub SearchFJsonFiles(ByRef currentFilePath As String)

        ' The folder is taken from the currently loaded file, so with no file loaded (null or
        ' blank path) the user is warned and nothing is searched.
        Dim folderPath As String = If(String.IsNullOrWhiteSpace(currentFilePath), "", Path.GetDirectoryName(currentFilePath))
        If String.IsNullOrWhiteSpace(folderPath) Then
            MessageBox.Show("Please load a .fjson file first!", "Search in folder", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim searchWords As String = InputBox("Enter search words separated by ;", "Search in folder")
        If String.IsNullOrWhiteSpace(searchWords) Then Return

        ' Terms are split on ";", trimmed and emptied entries dropped, so " flow; start ;;" gives
        ' {"flow", "start"}; input made only of separators returns quietly.
        Dim terms = searchWords.Split(";"c).Select(Function(w) w.Trim()).Where(Function(w) Not String.IsNullOrEmpty(w)).ToArray()
        If terms.Length = 0 Then Return

        ' Only the top folder is scanned, not subfolders.
        Dim fjsonFiles = Directory.GetFiles(folderPath, "*.fjson", SearchOption.TopDirectoryOnly)
        Dim matchingFiles As New List(Of FileInfo)

        For Each fjsonPath In fjsonFiles
            Try
                ' Each file is read and parsed inside its own Try, so one unreadable file or bad
                ' JSON does not stop the rest of the search.
                Dim jsonText = File.ReadAllText(fjsonPath)
                Dim jObj = JObject.Parse(jsonText)

                Dim combinedText As New StringBuilder()

                ' Extract "Boxes" Text
                If jObj("Boxes") IsNot Nothing Then
                    For Each box In jObj("Boxes")
                        ' The null-conditional guards boxes without a "Text" property; empty texts
                        ' are skipped.
                        Dim txt = box("Text")?.ToString()
                        If Not String.IsNullOrEmpty(txt) Then combinedText.AppendLine(txt)
                    Next
                End If

                ' Extract "Labels" Text
                If jObj("Labels") IsNot Nothing Then
                    For Each label In jObj("Labels")
                        Dim txt = label("Text")?.ToString()
                        If Not String.IsNullOrEmpty(txt) Then combinedText.AppendLine(txt)
                    Next
                End If

                ' Append the base file name (without extension) so that it can be matched by the search terms.
                combinedText.AppendLine(Path.GetFileNameWithoutExtension(fjsonPath))

                ' Check if all search terms appear in the combined text.
                Dim allTermsMatch = terms.All(Function(term) combinedText.ToString().IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0)

                ' A file matches only when every term appears somewhere in its box texts, label
                ' texts or file name, as a case-insensitive substring; with terms
                ' {"flow","start"}, a file named "FlowStart.fjson" with no texts still matches.
                If allTermsMatch Then
                    matchingFiles.Add(New FileInfo(fjsonPath))
                End If

            Catch ex As Exception
                ' The exception is dropped and the file is simply left out of the results.
                Continue For ' Skip unreadable files
            End Try
        Next

        ' Create UI to show results
        Dim resultForm As New Form With {
        .Text = "Search Result",
        .Width = 700,
        .Height = 500,
        .StartPosition = FormStartPosition.CenterScreen,
        .MaximizeBox = False,
        .Icon = New Icon(Application.StartupPath & "\icons\Folder-search.ico")
    }

        ' The grid is read-only with whole-row selection so a double-click or key press acts on
        ' one file row.
        Dim dgv As New DataGridView With {
        .Dock = DockStyle.Fill,
        .ReadOnly = True,
        .AllowUserToAddRows = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
        .Font = New Font("Segoe UI", 11)
    }

        resultForm.Controls.Add(dgv)
        dgv.Columns.Add("FileName", "File Name")
        dgv.Columns.Add("FullPath", "Full Path")
        ' The full path is kept in a hidden column so Dgv_CellDoubleClick can open the file while
        ' only the name is shown.
        dgv.Columns("FullPath").Visible = False

        For Each fileInfo In matchingFiles
            dgv.Rows.Add(fileInfo.Name, fileInfo.FullName)
        Next

        ' Double-click opens the file in the row; key presses go to dgv_KeyDown.
        AddHandler dgv.CellDoubleClick, AddressOf Dgv_CellDoubleClick
        AddHandler dgv.KeyDown, AddressOf dgv_KeyDown
        ' Show the row number in the row header
        AddHandler dgv.RowPostPaint, Sub(sender As Object, e As DataGridViewRowPostPaintEventArgs)
                                         Dim grid = DirectCast(sender, DataGridView)
                                         ' RowIndex is zero-based, so the first row shows "1".
                                         Dim rowNumber As String = (e.RowIndex + 1).ToString()
                                         Dim sf As New StringFormat With {
                                             .Alignment = StringAlignment.Center,
                                             .LineAlignment = StringAlignment.Center
                                         }
                                         ' The text is centred in the header strip at the left of
                                         ' the row, as wide as RowHeadersWidth and as tall as the
                                         ' row.
                                         Dim headerBounds As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, grid.RowHeadersWidth, e.RowBounds.Height)
                                         e.Graphics.DrawString(rowNumber, grid.Font, SystemBrushes.ControlText, headerBounds, sf)
                                     End Sub

        ' The window is modal, so this method returns only after it closes. When nothing matches,
        ' the window opens with an empty grid. A closed modal window is only hidden, so it is
        ' disposed here, with the icon and font it was given.
        resultForm.ShowDialog()
        resultForm.Dispose()
        resultForm.Icon.Dispose()
        dgv.Font.Dispose()
    End Sub

    ''' <summary>
    ''' Opens the file of the double-clicked row with the program the shell associates with its
    ''' extension.
    ''' </summary>
    Private Sub Dgv_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A double-click on the column header gives RowIndex -1, which is ignored.
        If e.RowIndex >= 0 Then
            Dim dgv = DirectCast(sender, DataGridView)
            Dim filePath = dgv.Rows(e.RowIndex).Cells("FullPath").Value.ToString()
            Try
                ' UseShellExecute makes Process.Start open the document through the shell rather
                ' than try to run it as an executable; any failure is reported in a message box
                ' instead of being thrown.
                Process.Start(New ProcessStartInfo(filePath) With {.UseShellExecute = True})
            Catch ex As Exception
                MessageBox.Show("Unable to open file: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Returns the view to the normal state: zoom factor 1, editing allowed again, white background
    ''' and the default status message, then repaints.
    ''' </summary>
    Public Sub RestoreZoom()
        zoomFactor = 1.0F
        isReadOnly = False
        BackColor = Color.White
        Me.Invalidate()
        ToolStripStatusLabel1.Text = gStatusMessage
    End Sub

    ''' <summary>
    ''' Pans so the given point lands at the middle of the client area, by making panOffset the
    ''' difference between the two.
    ''' </summary>
    Private Sub CenterCanvasAt(ByVal target As Point)
        ' Integer division: an 800x600 client area gives the centre (400, 300); for a target of
        ' (1000, 500) panOffset becomes (-600, -200).
        Dim screenCenter As New Point(Me.ClientSize.Width \ 2, Me.ClientSize.Height \ 2)
        panOffset = New Point(screenCenter.X - target.X, screenCenter.Y - target.Y)
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' Shows the position under the mouse in canvas coordinates, converted from the screen point
    ''' through ToLogical, in the second status label.
    ''' </summary>
    Private Sub DisplayCanvasCoords(ByVal screenPoint As Point)
        Dim logicalPoint As Point = ToLogical(screenPoint)
        ToolStripStatusLabel2.Text = $"X={logicalPoint.X}, Y={logicalPoint.Y}"
    End Sub
    ''' <summary>
    ''' Rebuilds the Recent Files submenu from scratch each time, so it always mirrors
    ''' RecentFilesManager's current list.
    ''' </summary>
    Private Sub UpdateRecentMenu()

        mnuRecentFiles.DropDownItems.Clear()
        Dim files As List(Of String) = RecentFilesManager.GetRecentFiles()
        ' An empty list gets one disabled placeholder item so the submenu never opens blank.
        If files.Count = 0 Then
            Dim dummy As New ToolStripMenuItem("(No recent files)")
            dummy.Enabled = False
            mnuRecentFiles.DropDownItems.Add(dummy)
        Else
            For Each f As String In files
                ' The path is copied into a local so each item's click handler keeps its own file
                ' path.
                Dim fName As String = f
                ' The menu shows only the file name; the full path is in the tooltip.
                Dim item As New ToolStripMenuItem(System.IO.Path.GetFileName(fName))
                item.ToolTipText = fName
                ' Clicking loads the file, moves it in the recent list, rebuilds this menu and
                ' redraws, in that order, so the menu reflects the list as updated by
                ' AddRecentFile.
                AddHandler item.Click, Sub()
                                           LoadFlowchart(fName)
                                           RecentFilesManager.AddRecentFile(fName)
                                           UpdateRecentMenu()
                                           RedrawAndReset()
                                       End Sub
                mnuRecentFiles.DropDownItems.Add(item)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Collects every box and label text from one .fjson file and shows them, one per line, in a
    ''' modal read-only window over the given owner.
    ''' </summary>
    Public Sub ExtractTextFromFjson(filePath As String, owner As Form)
        ' Load the file and parse its JSON.
        Dim jObj As JObject = JObject.Parse(File.ReadAllText(filePath, Encoding.UTF8))
        ' The file is read as UTF-8 and parsed without a Try, so a missing file or invalid JSON
        ' throws to the caller.
        Dim texts As New List(Of String)()

        ' 1. Extract texts from "Boxes"
        Dim boxesToken = jObj("Boxes")
        If boxesToken IsNot Nothing Then
            ' Unlike the folder search, empty texts are kept here; only a missing "Text" property
            ' is skipped.
            For Each boxToken In boxesToken
                ' Each box token should have a Text property.
                Dim boxTextToken = boxToken("Text")
                If boxTextToken IsNot Nothing Then
                    texts.Add(boxTextToken.ToString())
                End If
            Next
        End If

        ' 2. Extract texts from "Labels"
        Dim labelsToken = jObj("Labels")
        If labelsToken IsNot Nothing Then
            For Each label In labelsToken
                Dim labelTextToken = label("Text")
                If labelTextToken IsNot Nothing Then
                    texts.Add(labelTextToken.ToString())
                End If
            Next
        End If

        ' 3. Remove duplicates while preserving order.
        texts = texts.Distinct().ToList()

        ' Prepare the extracted texts for display.
        Dim resultText As String = String.Join(Environment.NewLine, texts)

        ' No StartPosition is set, so the window opens at the default Windows position.
        Dim extractedTextForm As New Form With {
        .Text = "Extracted Text",
        .Width = 600,
        .Height = 400,
        .MaximizeBox = False
    }
        Dim txt As New TextBox With {
        .Multiline = True,
        .ScrollBars = ScrollBars.Vertical,
        .Dock = DockStyle.Fill,
        .ReadOnly = True,
        .Text = resultText,
        .Font = New Font("Courier New", 12)
    }
        extractedTextForm.Controls.Add(txt)
        ' ShowDialog blocks until the window closes, so the dispose calls below run only
        ' afterwards.
        extractedTextForm.ShowDialog(owner)
        extractedTextForm.Dispose()
        txt.Font.Dispose()
    End Sub

    ' Recursive helper to extract all "Text" fields from nested JSON.
    Private Sub ExtractTextFieldsRecursive(token As JToken, texts As List(Of String))
        ' Walks a JSON tree depth-first: objects are scanned by property and arrays by element,
        ' while other token kinds add nothing.
        If token.Type = JTokenType.Object Then
            For Each prop As JProperty In token.Children(Of JProperty)()
                ' The name check is case-sensitive. A "Text" value is added as its string form and
                ' not walked further, even if it is itself an object or array.
                If prop.Name = "Text" Then
                    texts.Add(prop.Value.ToString())
                Else
                    ExtractTextFieldsRecursive(prop.Value, texts)
                End If
            Next
        ElseIf token.Type = JTokenType.Array Then
            For Each child As JToken In token.Children()
                ExtractTextFieldsRecursive(child, texts)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs once as the form loads: checks the config file, sizes and places the window, assigns
    ''' menu icons, opens a file passed on the command line, then builds the context menus.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Without the application's config file the settings below cannot be read, so the program
        ' exits; the Return stops the rest of this setup from running meanwhile.
        If Not System.IO.File.Exists(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile) Then
            MessageBox.Show("Cannot open config file." & vbCrLf & "Program will exit.", "Config error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
            Return
        End If
        ' The setting is in seconds and the timer needs milliseconds, so a value of 30 becomes
        ' 30000; a missing or non-numeric value makes Integer.Parse throw.
        AutoSaveInterval = Integer.Parse(ConfigurationManager.AppSettings("AutoSaveInterval")) * 1000 ' Convert seconds to milliseconds
        timSave.Interval = AutoSaveInterval
        DefaultColor = LoadDefaultColor()


        ' WorkingArea excludes the taskbar, so the sizes below fit the usable screen.
        Dim screenBounds As Rectangle = Screen.PrimaryScreen.WorkingArea
        ' Set form size to 70% of screen width and 80% of screen height.
        Me.Width = CInt(screenBounds.Width * 0.7)
        ' On a 1920x1040 working area this gives 1344x832; StartPosition must be Manual for the
        ' Left and Top values below to take effect.
        Me.Height = CInt(screenBounds.Height * 0.8)
        Me.StartPosition = FormStartPosition.Manual

        ' Center the form (horizontally centered, vertically slightly above center).
        Me.Left = CInt((screenBounds.Width - Me.Width) / 2)
        ' With those numbers Left = (1920-1344)/2 = 288 and Top = (1040-832)/2 - 20 = 84.
        Me.Top = CInt((screenBounds.Height - Me.Height) / 2) - 20

        ' Enable keyboard preview and double buffering.
        Me.KeyPreview = True
        ' KeyPreview lets the form see key presses before the focused control does; double
        ' buffering stops the canvas flickering when it is repainted.
        Me.DoubleBuffered = True

        ' The check only warns, because the program can still draw without the JSON library; only
        ' opening and saving files need it.
        If Not File.Exists(Path.Combine(Application.StartupPath, "Newtonsoft.Json.dll")) Then
            MessageBox.Show("Newtonsoft.Json.dll is missing!" & vbCrLf & "File Open/Save will not work!" _
                            , "DLL error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        If Not HasStandardMouse() Then
            MessageBox.Show("No suitable mouse detected." + vbCrLf +
                    "You may face difficulty using this application.",
                    "Unsupported Mouse",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning)
        End If
        ' The recent-files menu is built here once; later changes rebuild it through
        ' UpdateRecentMenu.
        ToolStripStatusLabel1.Text = gStatusMessage
        UpdateRecentMenu()
        ' Each icon is loaded by file name through LoadIcon; some icons are shared by several
        ' items, such as find.ico by Find and Find Next.
        NewToolStripMenuItem.Image = LoadIcon("blank.ico")
        EraseAllToolStripMenuItem.Image = LoadIcon("del.ico")
        ReloadToolStripMenuItem.Image = LoadIcon("refresh.ico")
        OpenToolStripMenuItem.Image = LoadIcon("open.ico")
        SaveToolStripMenuItem.Image = LoadIcon("save.ico")
        SaveAsToolStripMenuItem.Image = LoadIcon("save.ico")
        QuitToolStripMenuItem.Image = LoadIcon("exit.ico")
        CopyToClipboardToolStripMenuItem.Image = LoadIcon("duplicate.ico")
        HowToUseToolStripMenuItem.Image = LoadIcon("book.ico")
        AboutToolStripMenuItem.Image = LoadIcon("info.ico")
        ListToBoxesToolStripMenuItem.Image = LoadIcon("cog.ico")
        ExportAsPPTXToolStripMenuItem.Image = LoadIcon("Power-Point.ico")
        View100ToolStripMenuItem.Image = LoadIcon("maximize.ico")
        CutToolStripMenuItem.Image = LoadIcon("cut.ico")
        CopyToolStripMenuItem.Image = LoadIcon("copy.ico")
        PasteToolStripMenuItem.Image = LoadIcon("paste.ico")
        UpdateColorOfSelectedObjectsToolStripMenuItem.Image = LoadIcon("paint.ico")
        FindToolStripMenuItem.Image = LoadIcon("find.ico")
        FindNextToolStripMenuItem.Image = LoadIcon("find.ico")
        FindInFolderToolStripMenuItem.Image = LoadIcon("Folder-search.ico")
        ArrangeToolStripMenuItem.Image = LoadIcon("warning.ico")
        TabbedTextToDiagramToolStripMenuItem.Image = LoadIcon("Arrows-Right.ico")
        JSONDataToolStripMenuItem.Image = LoadIcon("warning.ico")
        DrawCustomShapeToolStripMenuItem.Image = LoadIcon("star.ico")
        UndoArrangeToolStripMenuItem.Image = LoadIcon("undo.ico")

        SnapToGridToolStripMenuItem.Image = LoadIcon("magnet.ico")
        AutoArrangeHierarchyToolStripMenuItem.Image = LoadIcon("hierarchy.ico")
        AutoArrangeHierarchyLRToolStripMenuItem.Image = LoadIcon("split.ico")
        AutoArrangeMindMapToolStripMenuItem.Image = LoadIcon("mindmap.ico")
        AlignLeftToolStripMenuItem.Image = LoadIcon("x-align-left.ico")
        AlignTopToolStripMenuItem.Image = LoadIcon("x-align-top.ico")
        AlignCenterToolStripMenuItem.Image = LoadIcon("x-align-center.ico")
        FixOverlappingToolStripMenuItem.Image = LoadIcon("separate.ico")
        DistributeHorizontallyToolStripMenuItem.Image = LoadIcon("horizontal-distribute.ico")
        DistributeVerticallyToolStripMenuItem.Image = LoadIcon("vertical-distribute.ico")
        mnuRecentFiles.Image = LoadIcon("folder-recent.ico")
        BackgroundImageToolStripMenuItem.Image = LoadIcon("images.ico")
        ExtractTextFromJSONToolStripMenuItem.Image = LoadIcon("text.ico")


        ' Element 0 is the program itself, so args(1) is the first argument, such as a file opened
        ' by double-clicking it in Explorer; a path that does not exist is silently ignored.
        Dim args() As String = Environment.GetCommandLineArgs()
        If args.Length > 1 Then
            Dim fileToOpen As String = args(1)
            If System.IO.File.Exists(fileToOpen) Then
                LoadFlowchart(fileToOpen)
            End If
        End If
        ' --- Create the right-click context menu for the canvas ---
        Dim addBox As New ToolStripMenuItem("Add &Box")
        addBox.Image = LoadIcon("box.ico")
        AddHandler addBox.Click, AddressOf AddBoxToolStripMenuItem_Click
        canvasContextMenu.Items.Add(addBox)

        Dim addCircle As New ToolStripMenuItem("Add &Circle")
        addCircle.Image = LoadIcon("circle.ico")
        AddHandler addCircle.Click, AddressOf AddCircleToolStripMenuItem_Click
        canvasContextMenu.Items.Add(addCircle)

        Dim addDiamond As New ToolStripMenuItem("Add &Diamond")
        addDiamond.Image = LoadIcon("diamond.ico")
        AddHandler addDiamond.Click, AddressOf AddDiamondToolStripMenuItem_Click
        canvasContextMenu.Items.Add(addDiamond)

        Dim addRoundedBox As New ToolStripMenuItem("Add &Rounded Box")
        addRoundedBox.Image = LoadIcon("rounded.ico")
        AddHandler addRoundedBox.Click, AddressOf AddRoundedBoxToolStripMenuItem_Click
        canvasContextMenu.Items.Add(addRoundedBox)

        Dim addPolygon As New ToolStripMenuItem("Add Poly&gon")
        addPolygon.Image = LoadIcon("hexagon.ico")
        AddHandler addPolygon.Click, AddressOf AddPolygonToolStripMenuItem_Click
        canvasContextMenu.Items.Add(addPolygon)

        Dim addLabel As New ToolStripMenuItem("Add &Label")
        addLabel.Image = LoadIcon("tag.ico")

        AddHandler addLabel.Click, AddressOf AddLabelToolStripMenuItem_Click
        canvasContextMenu.Items.Add(addLabel)

        Dim pasteImage As New ToolStripMenuItem("&Paste Image")
        pasteImage.Image = LoadIcon("images.ico")
        AddHandler pasteImage.Click, AddressOf PasteImageToolStripMenuItem_Click
        canvasContextMenu.Items.Add(pasteImage)

        ' --- Create the right-click context menu for shapes ---
        ' 1. Change Color
        Dim changeColorItem As New ToolStripMenuItem("C&hange Color")
        changeColorItem.Image = LoadIcon("palette.ico")
        AddHandler changeColorItem.Click, AddressOf ChangeBoxColor
        boxContextMenu.Items.Add(changeColorItem)

        ' 2. Transparent
        Dim transparentItem As New ToolStripMenuItem("Transparent")
        transparentItem.Image = LoadIcon("no-entry.ico")
        AddHandler transparentItem.Click, AddressOf MakeBoxTransparent
        boxContextMenu.Items.Add(transparentItem)

        ' 3. Align Left
        Dim alignLeftItem As New ToolStripMenuItem("Align &Left")
        alignLeftItem.Image = LoadIcon("align-left.ico")
        ' The lambda reads rightClickedBox when the item is clicked, not when the menu is built,
        ' so it acts on whichever shape was right-clicked last.
        AddHandler alignLeftItem.Click, Sub() AlignBoxTextLeft(rightClickedBox)
        boxContextMenu.Items.Add(alignLeftItem)

        ' 4. Align Center
        Dim alignCenterItem As New ToolStripMenuItem("Align &Center")
        alignCenterItem.Image = LoadIcon("align-center.ico")
        AddHandler alignCenterItem.Click, Sub() AlignBoxTextCenter(rightClickedBox)
        boxContextMenu.Items.Add(alignCenterItem)

        ' 5. Delete Shape
        Dim deleteShapeItem As New ToolStripMenuItem("&Delete Shape")
        deleteShapeItem.Image = LoadIcon("del.ico")
        AddHandler deleteShapeItem.Click, AddressOf DeleteSelectedShape
        boxContextMenu.Items.Add(deleteShapeItem)

        ' 6. Duplicate Shape
        Dim duplicateShapeItem As New ToolStripMenuItem("Du&plicate Shape")
        duplicateShapeItem.Image = LoadIcon("duplicate.ico")
        AddHandler duplicateShapeItem.Click, AddressOf DuplicateSelectedBox
        boxContextMenu.Items.Add(duplicateShapeItem)

        ' 7. Bring to Front
        Dim bringToFrontItem As New ToolStripMenuItem("&Bring to Front")
        bringToFrontItem.Image = LoadIcon("bring-forward.ico")
        AddHandler bringToFrontItem.Click, AddressOf BringToFront
        boxContextMenu.Items.Add(bringToFrontItem)

        ' 8. Send to Back
        Dim sendToBackItem As New ToolStripMenuItem("&Send to Back")
        sendToBackItem.Image = LoadIcon("send-backward.ico")
        AddHandler sendToBackItem.Click, AddressOf SendToBack
        boxContextMenu.Items.Add(sendToBackItem)

        ' The connection menu is filled in place, like the canvas and shape menus.
        Dim changeConnColorItem As New ToolStripMenuItem("C&hange Connector Color")
        changeConnColorItem.Image = LoadIcon("palette.ico")
        AddHandler changeConnColorItem.Click, AddressOf ChangeConnectionColor
        connectionContextMenu.Items.Add(changeConnColorItem)

        Dim deleteConnectionItem As New ToolStripMenuItem("&Delete Connection")
        deleteConnectionItem.Image = LoadIcon("del.ico")
        AddHandler deleteConnectionItem.Click, AddressOf DeleteConnection
        connectionContextMenu.Items.Add(deleteConnectionItem)

        ' Create a "Connector Style" submenu
        Dim connStyleItem As New ToolStripMenuItem("Connector &Style")
        connStyleItem.Image = LoadIcon("Arrows-Right.ico")

        ' Create the three style menu items with icons
        Dim straightStyleItem As New ToolStripMenuItem("&Straight")
        straightStyleItem.Image = LoadIcon("Arrows-Right.ico") ' Icon for straight lines
        AddHandler straightStyleItem.Click, AddressOf ChangeConnectionStyleToStraight

        Dim curvedStyleItem As New ToolStripMenuItem("&Curved")
        curvedStyleItem.Image = LoadIcon("curve.ico") ' Bezier icon
        AddHandler curvedStyleItem.Click, AddressOf ChangeConnectionStyleToCurved

        Dim orthogonalStyleItem As New ToolStripMenuItem("&Orthogonal")
        orthogonalStyleItem.Image = LoadIcon("orthogonal.ico") ' Icon for orthogonal style
        AddHandler orthogonalStyleItem.Click, AddressOf ChangeConnectionStyleToOrthogonal

        ' Add these submenu items to the connStyleItem parent
        connStyleItem.DropDownItems.AddRange(New ToolStripItem() {
        straightStyleItem,
        curvedStyleItem,
        orthogonalStyleItem
    })

        ' Add the parent menu item to the context menu
        connectionContextMenu.Items.Add(connStyleItem)

        ' Added after the AddRange call, so Line appears as the fourth entry in the Connector
        ' Style submenu.
        Dim lineStyleItem As New ToolStripMenuItem("&Line")
        lineStyleItem.Image = LoadIcon("line.ico")
        AddHandler lineStyleItem.Click, AddressOf ChangeConnectionStyleToLine
        connStyleItem.DropDownItems.Add(lineStyleItem)

        Dim increaseThicknessItem As New ToolStripMenuItem("Increase Thickness")
        increaseThicknessItem.Image = LoadIcon("thick.ico")
        AddHandler increaseThicknessItem.Click, AddressOf IncreaseConnectionThickness
        connectionContextMenu.Items.Add(increaseThicknessItem)

        ' --- Context menu item for decreasing connection thickness ---
        Dim decreaseThicknessItem As New ToolStripMenuItem("Decrease Thickness")
        decreaseThicknessItem.Image = LoadIcon("thin.ico")
        AddHandler decreaseThicknessItem.Click, AddressOf DecreaseConnectionThickness
        connectionContextMenu.Items.Add(decreaseThicknessItem)


        ' Create the label context menu
        labelContextMenu = New ContextMenuStrip()

        ' --- Context menu for Label ---
        Dim deleteLabelItem As New ToolStripMenuItem("&Delete Label")
        deleteLabelItem.Image = LoadIcon("del.ico")
        AddHandler deleteLabelItem.Click, AddressOf DeleteSelectedLabel
        labelContextMenu.Items.Add(deleteLabelItem)

        Dim duplicateLabelItem As New ToolStripMenuItem("Du&plicate Label")
        duplicateLabelItem.Image = LoadIcon("duplicate.ico")
        AddHandler duplicateLabelItem.Click, AddressOf DuplicateSelectedLabel
        labelContextMenu.Items.Add(duplicateLabelItem)

        Dim increaseFontItem As New ToolStripMenuItem("&Increase font size")
        increaseFontItem.Image = LoadIcon("font-size.ico")
        AddHandler increaseFontItem.Click, AddressOf IncreaseLabelFontSize
        labelContextMenu.Items.Add(increaseFontItem)

        Dim decreaseFontItem As New ToolStripMenuItem("Decrease &font size")
        decreaseFontItem.Image = LoadIcon("font-size.ico")
        AddHandler decreaseFontItem.Click, AddressOf DecreaseLabelFontSize
        labelContextMenu.Items.Add(decreaseFontItem)


    End Sub

    ''' <summary>
    ''' Double-clicking the canvas starts text editing at that spot, unless the view is read-only.
    ''' </summary>
    Private Sub Form1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles Me.MouseDoubleClick
        If isReadOnly Then Return
        ' The mouse position is in screen pixels, so it is turned into canvas coordinates through
        ' ToLogical before being used to find what to edit.
        Dim logicalPoint As Point = ToLogical(e.Location)
        StartEditingAtPoint(logicalPoint)
    End Sub

End Class
