Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens Form1 as the program does on the test's display, and raises its events through the
''' controls' own protected On... methods so that its Handles clauses run.
''' </summary>
Friend Module Viewer
    Friend ReadOnly Colours As Color() = {Color.Red, Color.Blue, Color.Lime, Color.Yellow, Color.Cyan, Color.Magenta, Color.Orange}

    ''' <summary>Seven pictures of other sizes and colours, the last in a subfolder, and one .jpg.</summary>
    Friend Function MakeFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(folder, "sub"))
        For i = 0 To Colours.Count - 1
            Dim name As String = If(i = Colours.Count - 1, Path.Combine("sub", "p6.png"), "p" & i & ".png")
            Using picture As New Bitmap(300 + 40 * i, 200 + 70 * i)
                Graphics.FromImage(picture).Clear(Colours(i))
                picture.Save(Path.Combine(folder, name), Imaging.ImageFormat.Png)
            End Using
        Next
        Using picture As New Bitmap(50, 50)
            picture.Save(Path.Combine(folder, "other.jpg"), Imaging.ImageFormat.Jpeg)
        End Using
        Return folder
    End Function

    ''' <summary>Shows a Form1 and drops the picture on it.</summary>
    Friend Function Open(picture As String) As Form1
        Dim form As New Form1()
        ' Inside the test host, Form1_Load takes the host's own first argument for a picture and
        ' fails to open it; the program itself is given a picture or nothing.
        Dim ignore As Threading.ThreadExceptionEventHandler = Sub(sender, e)
                                                               End Sub
        AddHandler Application.ThreadException, ignore
        form.Show()
        Application.DoEvents()
        RemoveHandler Application.ThreadException, ignore
        Drop(form, picture)
        Return form
    End Function

    Friend Sub Drop(form As Form1, picture As String)
        Dim data As New DataObject(DataFormats.FileDrop, New String() {picture})
        Raise(form.PictureBox1, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>Runs xdotool on the test's display, for what the program reads from the display itself.</summary>
    Friend Function Xdotool(arguments As String) As String
        Using tool As Process = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output As String = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Lets the form take the events that the display sends it.</summary>
    Friend Sub Pump()
        For wait = 1 To 25
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
    End Sub

    Friend Sub Raise(target As Control, method As String, e As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, {e})
        Application.DoEvents()
    End Sub

    Friend Sub Key(form As Form1, keyCode As Keys)
        Raise(form, "OnKeyDown", New KeyEventArgs(keyCode))
    End Sub

    Friend Sub Mouse(target As Control, method As String, button As MouseButtons, x As Integer, y As Integer, Optional delta As Integer = 0)
        Raise(target, method, New MouseEventArgs(button, 1, x, y, delta))
    End Sub

    Friend Function Field(form As Form1, name As String) As Object
        Return GetType(Form1).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form)
    End Function

    Friend Function Drawn(form As Form1) As Rectangle
        Return CType(Field(form, "drawRectangle"), Rectangle)
    End Function

    ''' <summary>Asserts that PictureBox1 shows the picture file at its top-left corner.</summary>
    Friend Sub AssertShows(form As Form1, file As String)
        Using shot As New Bitmap(form.PictureBox1.Width, form.PictureBox1.Height)
            form.PictureBox1.DrawToBitmap(shot, New Rectangle(Point.Empty, shot.Size))
            Assert.Equal(Colours(CInt(Path.GetFileNameWithoutExtension(file).Substring(1))).ToArgb(), shot.GetPixel(2, 2).ToArgb())
        End Using
    End Sub
End Module
