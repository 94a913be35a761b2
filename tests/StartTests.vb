Imports System.IO

''' <summary>Runs the program as its users do, on the test's display, and looks at its window.</summary>
Public Class StartTests
    Implements IDisposable

    Private ReadOnly folder As String = MakeFolder()
    Private program As Process

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not program.HasExited Then program.Kill()
        program.WaitForExit()
        Directory.Delete(folder, True)
    End Sub

    Private Shared Function Windows() As String()
        Return Xdotool("search --name ^FloatView$").Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>Starts FloatView with the arguments and returns its window once it is shown.</summary>
    Private Function Start(arguments As String) As String
        program = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FloatView.exe") & """ " & arguments) With {.UseShellExecute = False})
        For tries = 1 To 100
            If Windows().Length > 0 Then
                Threading.Thread.Sleep(1000)
                Return Windows()(0)
            End If
            Threading.Thread.Sleep(200)
        Next
        Throw New TimeoutException("FloatView showed no window")
    End Function

    Private Shared Function Geometry(window As String) As Rectangle
        Dim values = Xdotool("getwindowgeometry --shell " & window).Split(ControlChars.Lf).Where(Function(l) l.Contains("=")).ToDictionary(Function(l) l.Split("="c)(0), Function(l) CInt(l.Split("="c)(1)))
        Return New Rectangle(values("X"), values("Y"), values("WIDTH"), values("HEIGHT"))
    End Function

    Private Shared Function ScreenAt(x As Integer, y As Integer) As Integer
        Using shot As New Bitmap(1, 1)
            Graphics.FromImage(shot).CopyFromScreen(x, y, 0, 0, New Size(1, 1))
            Return shot.GetPixel(0, 0).ToArgb()
        End Using
    End Function

    <Fact>
    Public Sub StartsOnAPictureFitted()
        Dim bounds As Rectangle = Geometry(Start(Path.Combine(folder, "p0.png")))
        Dim display As Rectangle = Screen.PrimaryScreen.Bounds

        ' 40% x 95% of the screen, less the frame that Mono leaves to a window manager.
        Assert.InRange(bounds.Width, display.Width * 0.4 - 20, display.Width * 0.4)
        Assert.InRange(bounds.Height, display.Height * 0.95 - 40, display.Height * 0.95)
        ' The red 300x200 picture fills the width and, at its own proportions, not the height.
        Assert.Equal(Color.Red.ToArgb(), ScreenAt(bounds.X + 3, bounds.Y + 3))
        Assert.Equal(Color.Red.ToArgb(), ScreenAt(bounds.Right - 5, bounds.Y + 3))
        Assert.NotEqual(Color.Red.ToArgb(), ScreenAt(bounds.X + 3, bounds.Bottom - 5))
    End Sub

    <Fact>
    Public Sub StartsEmptyWithoutAnArgument()
        Dim bounds As Rectangle = Geometry(Start(""))
        Assert.False(program.HasExited)
        Assert.Equal(SystemColors.Control.ToArgb(), ScreenAt(bounds.X + 3, bounds.Y + 3))
        ' With no picture, the wheel, Home, a middle click, a drag and both buttons leave it running.
        Xdotool("windowfocus --sync " & Windows()(0) & " mousemove " & bounds.X + 50 & " " & bounds.Y + 50 & " click 4 key Home click 2 mousedown 1 mousemove_relative 20 20 mouseup 1 mousedown 1 sleep 0.3 mousedown 3 mouseup 3 mouseup 1")
        Threading.Thread.Sleep(1500)
        Assert.False(program.HasExited)
    End Sub

    <Fact>
    Public Sub EscapeQuits()
        Xdotool("windowfocus --sync " & Start(Path.Combine(folder, "p0.png")) & " key Escape")
        Assert.True(program.WaitForExit(10000))
        Assert.Equal(0, program.ExitCode)
    End Sub

    <Fact>
    Public Sub LShowsAMessageBox()
        Xdotool("windowfocus --sync " & Start(Path.Combine(folder, "p0.png")) & " key l")
        Threading.Thread.Sleep(1500)
        Assert.Equal(2, Windows().Length)
    End Sub
End Class
