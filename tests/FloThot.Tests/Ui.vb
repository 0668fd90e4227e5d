Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports FloThot

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives Form1 as the program does: a shown form whose Load has run, its handlers and
''' Private members reached by reflection, modal dialogs answered from a timer and modifier
''' keys held in Mono's keyboard state.
''' </summary>
Public Module Ui
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' A folder for the tests' files. The program's recent-files list goes there too, away
    ''' from the user's own.
    ''' </summary>
    Public ReadOnly TempDir As String = MakeTempDir()

    Private Function MakeTempDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "flothot-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", dir)
        Return dir
    End Function

    Public Function TempFile(name As String) As String
        Return Path.Combine(TempDir, name)
    End Function

    Public Function Open() As Form1
        Dim f As New Form1()
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' A field, or a WithEvents control (which VB keeps behind a property).
    ''' </summary>
    Public Function Field(target As Object, name As String) As Object
        Dim fi = target.GetType().GetField(name, Any)
        Return If(fi IsNot Nothing, fi.GetValue(target), target.GetType().GetProperty(name, Any).GetValue(target))
    End Function

    Public Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Any).SetValue(target, value)
    End Sub

    ''' <summary>
    ''' Calls the member of that name that takes as many arguments as given.
    ''' </summary>
    Public Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Dim m = target.GetType().GetMethods(Any).First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Try
            Return m.Invoke(target, args)
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    Public Function Boxes(f As Form1) As List(Of Box)
        Return DirectCast(Field(f, "boxes"), List(Of Box))
    End Function

    Public Function Labels(f As Form1) As List(Of LabelItem)
        Return DirectCast(Field(f, "labels"), List(Of LabelItem))
    End Function

    Public Function Connections(f As Form1) As List(Of Connection)
        Return DirectCast(Field(f, "connections"), List(Of Connection))
    End Function

    Public Sub Mouse(f As Form1, handler As String, button As MouseButtons, x As Integer, y As Integer, Optional delta As Integer = 0)
        Run(f, handler, f, New MouseEventArgs(button, 1, x, y, delta))
    End Sub

    ''' <summary>
    ''' Presses a key (with its modifiers) with the mouse at the client point.
    ''' </summary>
    Public Sub Key(f As Form1, keyData As Keys, Optional x As Integer = 0, Optional y As Integer = 0)
        Cursor.Position = f.PointToScreen(New Point(x, y))
        Run(f, "Form1_KeyDown", f, New KeyEventArgs(keyData))
    End Sub

    ''' <summary>
    ''' Holds Shift or Ctrl (Keys.ShiftKey, Keys.ControlKey) for Control.ModifierKeys until
    ''' disposed.
    ''' </summary>
    Public Function Holding(modifier As Keys) As IDisposable
        Dim keyboard = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11").GetField("Keyboard", Any).GetValue(Nothing)
        Dim table = DirectCast(keyboard.GetType().GetField("key_state_table", Any).GetValue(keyboard), Byte())
        table(modifier) = &H80
        Return New Release(Sub() table(modifier) = 0)
    End Function

    Private Class Release
        Implements IDisposable
        Private ReadOnly undo As Action
        Public Sub New(undo As Action)
            Me.undo = undo
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            undo()
        End Sub
    End Class

    ''' <summary>
    ''' Runs action; the first modal dialog it opens is shown to inspect, then answered with
    ''' the button captioned button (closed when button is Nothing). Returns the dialog's
    ''' caption, or Nothing when none opened.
    ''' </summary>
    Public Function Answering(button As String, action As Action, Optional inspect As Action(Of Form) = Nothing) As String
        Dim caption As String = Nothing
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim dlg = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal)
                               If dlg Is Nothing Then Return
                               t.Stop()
                               caption = dlg.Text
                               inspect?.Invoke(dlg)
                               If button Is Nothing Then
                                   dlg.Close()
                               Else
                                   Descendants(dlg).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = button).PerformClick()
                               End If
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Dispose()
        End Try
        Return caption
    End Function

    Public Function Descendants(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(child) {child}.Concat(Descendants(child)))
    End Function

End Module

''' <summary>
''' A shown Form1 for each test, closed afterwards without the unsaved-changes prompt.
''' </summary>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected ReadOnly f As Form1 = Open()

    Public Sub Dispose() Implements IDisposable.Dispose
        SetField(f, "contentChanged", False)
        f.Close()
        f.Dispose()
    End Sub
End Class

Public Module Sample
    ''' <summary>
    ''' Two boxes joined by a connector and a label, as a saved file holds them.
    ''' </summary>
    Public Const Json As String = "{""Meta"":{""LastPanX"":10,""LastPanY"":20}," &
        """Boxes"":[{""Position"":""50, 60"",""Size"":""100, 60"",""Text"":""Start"",""Color"":""LightBlue""}," &
        "{""Position"":""300, 200"",""Size"":""80, 80"",""Text"":""End"",""Color"":""Orange"",""Shape"":1}]," &
        """Connections"":[{""FromIndex"":0,""ToIndex"":1}]," &
        """Labels"":[{""Position"":""100, 300"",""Text"":""a note"",""FontSize"":14}]}"

    Public Function NewFile() As String
        Dim p = TempFile(Guid.NewGuid().ToString("N") & ".fjson")
        IO.File.WriteAllText(p, Json)
        Return p
    End Function
End Module
