Imports FloThot

Public Class HostTests
    Inherits FormTest

    <Fact>
    Public Sub SendToPowerPointSendsAShapePerBoxALinePerConnectorAndATextBoxPerLabel()
        ' The export prints each call it makes as a line on the console, so the test points
        ' Console.Out at a StringWriter and reads the calls back from it.
        Run(f, "LoadFlowchart", Sample.NewFile())
        Dim sent As New StringWriter()
        Dim console0 = Console.Out
        Console.SetOut(sent)
        Try
            DirectCast(Field(f, "ExportAsPPTXToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Finally
            ' Restored in Finally so that a throwing export does not leave later tests writing
            ' into the captured writer.
            Console.SetOut(console0)
        End Try
        Dim lines = sent.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)

        ' Places are in points (0.75 of a pixel) from the diagram's top-left, (50, 60).
        Assert.Contains("AddShape 1: type=1 left=0 top=0 width=75 height=45", lines)
        ' Shapes, lines and text boxes share one running number in call order: the two boxes are 1
        ' and 2, the connector 3 and the label 4.
        Assert.Contains("AddShape 1 text: Start", lines)
        Assert.Contains("AddShape 1 fill colour: " & ColorTranslator.ToOle(Color.LightBlue), lines)
        ' End at (300, 200), 80 by 80, gives ((300 − 50) × 0.75, (200 − 60) × 0.75) = (187.5, 105)
        ' and a width and height of 60.
        Assert.Contains("AddShape 2: type=9 left=187.5 top=105 width=60 height=60", lines)
        Assert.Contains("AddShape 2 text: End", lines)
        ' From the edge of Start towards End's centre, (148, 120), to the edge of End towards
        ' Start's, (300, 215).
        Assert.Contains("AddLine 3: from=73.5,45 to=187.5,116.25", lines)
        ' The pixel ends convert the same way: ((148 − 50) × 0.75, (120 − 60) × 0.75) = (73.5, 45)
        ' and ((300 − 50) × 0.75, (215 − 60) × 0.75) = (187.5, 116.25).
        Assert.Contains("AddLine 3 end arrowhead: 2", lines)
        ' The label at (100, 300) gives left 37.5 and top 180. Only the prefix is matched, so the
        ' text box's width and height are not pinned.
        Assert.Single(lines, Function(l) l.StartsWith("AddTextbox 4: orientation=1 left=37.5 top=180 "))
        Assert.Contains("AddTextbox 4 text: a note", lines)
        Assert.Contains("AddTextbox 4 font size: 14", lines)
    End Sub

    <Fact>
    Public Sub JsonDataOpensTheSavedFileInNotepad()
        ' With no file loaded, the command shows a dialog captioned JSON instead of launching
        ' anything.
        Assert.Equal("JSON", Answering("OK", Sub() DirectCast(Field(f, "JSONDataToolStripMenuItem"), ToolStripMenuItem).PerformClick()))

        Dim file = Sample.NewFile()
        Run(f, "LoadFlowchart", file)
        Dim bin = TempFile("bin")
        Directory.CreateDirectory(bin)
        Dim marker = Path.Combine(bin, "asked.txt")
        ' A shell script named notepad.exe that writes its first argument into the marker file.
        IO.File.WriteAllText(Path.Combine(bin, "notepad.exe"), "#!/bin/sh" & vbLf & "echo ""$1"" > '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "notepad.exe")).WaitForExit()
        Dim path0 = Environment.GetEnvironmentVariable("PATH")
        ' Putting the script's folder first on PATH, with the Unix colon separator, makes the
        ' program's launch of notepad.exe find the script.
        Environment.SetEnvironmentVariable("PATH", bin & ":" & path0)
        Try
            DirectCast(Field(f, "JSONDataToolStripMenuItem"), ToolStripMenuItem).PerformClick()
        Finally
            Environment.SetEnvironmentVariable("PATH", path0)
        End Try
        ' The launched process runs on its own, so the test polls every 100 ms for up to 10
        ' seconds for the marker.
        Dim until = DateTime.Now.AddSeconds(10)
        While Not IO.File.Exists(marker) AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        ' Trim drops the newline that echo adds.
        Assert.Equal(file, IO.File.ReadAllText(marker).Trim())
    End Sub
End Class
