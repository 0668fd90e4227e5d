Imports FloThot

Public Class StartTests
    <Fact>
    Public Sub StartCommandOpensTheFileGivenAsArgument()
        Dim diagram = Sample.NewFile()
        Dim config = TempFile("start-config")
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FloThot.exe")
        ' The program runs as a separate mono process with the diagram's path as its argument.
        ' Standard error is redirected so a crash can be reported.
        Dim psi As New ProcessStartInfo("mono", $"""{exe}"" ""{diagram}""") With {.UseShellExecute = False, .RedirectStandardError = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        ' A fresh config folder means recentfiles.json there can only come from this run.
        psi.EnvironmentVariables("XDG_CONFIG_HOME") = config
        Dim recent = Path.Combine(config, "FloThot", "recentfiles.json")
        Using p = Process.Start(psi)
            Try
                ' A file is recorded in the recent files once it has been loaded.
                Dim until = DateTime.Now.AddSeconds(60)
                ' Waits for up to 60 seconds, stopping early if the program exits.
                While Not (IO.File.Exists(recent) AndAlso IO.File.ReadAllText(recent).Contains(Path.GetFileName(diagram))) AndAlso DateTime.Now < until AndAlso Not p.HasExited
                    Threading.Thread.Sleep(200)
                End While
                ' If the program has exited, its error output becomes the failure message.
                Assert.False(p.HasExited, If(p.HasExited, p.StandardError.ReadToEnd(), ""))
                Assert.Contains(Path.GetFileName(diagram), IO.File.ReadAllText(recent))
            Finally
                ' Killed in Finally so that the program does not outlive the test.
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Nested so that these checks get a shown form whose Load has run, while the launch test above
    ''' does not.
    ''' </summary>
    Public Class WithShownForm
        Inherits FormTest

        <Fact>
        Public Sub LoadReadsTheShippedConfigAndBuildsTheMenus()
            ' A 30000 ms autosave interval, read at Load.
            Assert.Equal(30000, DirectCast(Field(f, "timSave"), Timer).Interval)
            Run(f, "AddBoxAtMouse", New Point(10, 10))
            Assert.Equal(Color.LightBlue, Boxes(f)(0).Color)
            Assert.StartsWith("RMB = add shape", DirectCast(Field(f, "ToolStripStatusLabel1"), ToolStripStatusLabel).Text)
            ' The item counts include every entry of each menu, separators as well.
            Assert.Equal(7, DirectCast(Field(f, "canvasContextMenu"), ContextMenuStrip).Items.Count)
            Assert.Equal(8, DirectCast(Field(f, "boxContextMenu"), ContextMenuStrip).Items.Count)
        End Sub
    End Class
End Class
