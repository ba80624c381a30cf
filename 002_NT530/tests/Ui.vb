Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the forms on one UI thread with its own message loop, as the program's Application.Run
''' does, each form in a fresh working folder that holds C:/NT2406_Tool/Log.
''' </summary>
Public NotInheritable Class Ui
    Private Shared ReadOnly Invoker As Control = StartUiThread()

    Private Shared Function StartUiThread() As Control
        Dim ready As New ManualResetEventSlim()
        Dim c As Control = Nothing
        Dim t As New Thread(Sub()
                                c = New Control()
                                c.CreateControl()
                                ready.Set()
                                Application.Run()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.Wait()
        Return c
    End Function

    Public Shared Function Run(Of T)(f As Func(Of T)) As T
        Return CType(Invoker.Invoke(f), T)
    End Function

    Public Shared Sub Run(a As Action)
        Invoker.Invoke(a)
    End Sub

    ''' <summary>Polls cond on the UI thread until it holds or the time is up.</summary>
    Public Shared Function WaitFor(cond As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim until = Date.Now.AddSeconds(seconds)
        Do
            If Run(cond) Then Return True
            Thread.Sleep(50)
        Loop While Date.Now < until
        Return False
    End Function

    ''' <summary>
    ''' Form1_Load closes the window unless CommandSetDic.flx stands beside the exe; under dotnet test
    ''' the exe is the test host, so the shipped file is put beside it once.
    ''' </summary>
    Shared Sub New()
        Dim beside = Path.Combine(Application.StartupPath, "CommandSetDic.flx")
        If Not File.Exists(beside) Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CommandSetDic.flx"), beside)
    End Sub

    Public Shared Sub NewWorkFolder()
        Dim folder = Path.Combine(Path.GetTempPath(), "nt530-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "C:", "NT2406_Tool", "Log"))
        Directory.SetCurrentDirectory(folder)
    End Sub

    ''' <summary>Creates and shows Form1 in the current working folder, as My.Application does.</summary>
    Public Shared Function StartForm(Optional newFolder As Boolean = True) As Form1
        If newFolder Then NewWorkFolder()
        ' As run.sh does: File.Exists takes a relative path as written, so once the saved table
        ' exists the form's own "C:\NT2406_Tool\CommandSetDic.flx" is made a link to it.
        If File.Exists("C:/NT2406_Tool/CommandSetDic.flx") AndAlso Not File.Exists("C:\NT2406_Tool\CommandSetDic.flx") Then
            Process.Start(New ProcessStartInfo("ln", "-s C:/NT2406_Tool/CommandSetDic.flx 'C:\NT2406_Tool\CommandSetDic.flx'") With {.UseShellExecute = False}).WaitForExit()
        End If
        Return Run(Function()
                       Dim f As New Form1()
                       f.Show()
                       Return f
                   End Function)
    End Function

    Public Shared Sub Close(f As Form1)
        Run(Sub() f.Close())
    End Sub

    ''' <summary>Calls one of Form1's private members on the UI thread.</summary>
    Public Shared Function CallPrivate(f As Form1, name As String, ParamArray args As Object()) As Object
        Dim m = GetType(Form1).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Return Run(Function() m.Invoke(f, args))
    End Function

    ''' <summary>
    ''' A press of a button or tool-strip button, raising its Click as the user's press does, also
    ''' while the control sits in the hidden advanced view.
    ''' </summary>
    Public Shared Sub Press(control As Object)
        Dim onClick = control.GetType().GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {GetType(EventArgs)}, Nothing)
        Run(Sub() onClick.Invoke(control, {EventArgs.Empty}))
    End Sub

    ''' <summary>A user's left click on a grid cell, at a point the grid maps to that cell.</summary>
    Public Shared Sub ClickCell(grid As FlexCell.Grid, row As Integer, col As Integer)
        Dim hitTest = GetType(FlexCell.Grid).GetMethod("HitTest", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim mouseDown = GetType(Control).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic)
        Run(Sub()
                For y = 1 To grid.Height - 1 Step 4
                    For x = 1 To grid.Width - 1 Step 4
                        Dim args As Object() = {New Point(x, y), 0, 0}
                        If hitTest.Invoke(grid, args) AndAlso args(1) = row AndAlso args(2) = col Then
                            mouseDown.Invoke(grid, {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
                            Return
                        End If
                    Next
                Next
                Throw New InvalidOperationException($"cell {row},{col} is not on screen")
            End Sub)
    End Sub

    Public Shared ReadOnly Property RepoRoot As String
        Get
            Dim d = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(d, "stubs", "device", "device.py"))
                d = Path.GetDirectoryName(d)
            Loop
            Return d
        End Get
    End Property
End Class

''' <summary>
''' The device stand-in on a link of its own, started for a test and stopped after it; extra
''' arguments go to the simulator (for example "--offset 600").
''' </summary>
Public NotInheritable Class Device
    Implements IDisposable

    ''' <summary>A name the port list shows (tty, a known kind, digits), so a test can pick it there.</summary>
    Public ReadOnly Port As String = "/dev/ttyV" & (90000 + Process.GetCurrentProcess().Id)
    Private ReadOnly _process As Process

    Public Sub New(Optional args As String = "")
        Dim script = Path.Combine(Ui.RepoRoot, "stubs", "device", "device.py")
        _process = Process.Start(New ProcessStartInfo("python3", $"""{script}"" --link {Port} {args}") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        _process.BeginErrorReadLine()
        _process.StandardOutput.ReadLine()
    End Sub

    ''' <summary>Chooses this port in Form1 and opens it with Button19, as a user does.</summary>
    Public Sub OpenIn(f As Form1)
        Ui.Run(Sub()
                   f.ComboBox8.Text = Port
                   f.Button19.PerformClick()
               End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        _process.WaitForExit()
        File.Delete(Port) ' killed, the stand-in leaves its link behind, which the port list would show
    End Sub
End Class
