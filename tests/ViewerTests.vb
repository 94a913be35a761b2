Imports System.IO

''' <summary>
''' Each test gets a fresh folder from MakeFolder and its own form, and Dispose removes both;
''' indexes into listing are positions in the program's stepping order, not file names.
''' </summary>
Public Class ViewerTests
    Implements IDisposable

    Private ReadOnly folder As String = MakeFolder()
    ' The order the program steps in: Directory.GetFiles's, which on Linux is not alphabetical.
    Private ReadOnly listing As String() = Directory.GetFiles(folder & Path.DirectorySeparatorChar, "*.png", SearchOption.AllDirectories)
    ''' <summary>
    ''' Stays Nothing until a test opens a form, which Dispose checks before disposing it.
    ''' </summary>
    Private form As Form1

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then form.Dispose()
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub DropOpensThePictureAndItsFolder()
        form = Open(listing(2))
        ' A stale item shows that a second drop clears the list, as well as reloading the folder's
        ' files.
        form.ListBox1.Items.Add("old")
        Drop(form, listing(3))

        Assert.Equal(listing, CType(Field(form, "files"), String()))
        ' The picture in the subfolder appearing in the listing shows that the folder is searched
        ' recursively.
        Assert.Contains(listing, Function(f) f.Contains(Path.DirectorySeparatorChar & "sub" & Path.DirectorySeparatorChar))
        Assert.Equal(3, Field(form, "currentIndex"))
        Assert.Empty(form.ListBox1.Items)
        AssertShows(form, listing(3))
    End Sub

    <Fact>
    Public Sub NextWrapsToTheFirst()
        ' Starting at 5 of 7, Right steps to 6 and then wraps to 0; Down and a left click in fit
        ' mode also step forward.
        form = Open(listing(5))
        Key(form, Keys.Right)
        AssertShows(form, listing(6))
        Key(form, Keys.Right)
        AssertShows(form, listing(0))
        Key(form, Keys.Down)
        AssertShows(form, listing(1))
        Mouse(form.PictureBox1, "OnMouseDown", MouseButtons.Left, 5, 5)
        AssertShows(form, listing(2))
    End Sub

    <Fact>
    Public Sub PreviousWrapsToTheLast()
        ' Left from the first picture wraps to the last, and a right click in fit mode steps back
        ' one.
        form = Open(listing(0))
        Key(form, Keys.Left)
        AssertShows(form, listing(6))
        Mouse(form.PictureBox1, "OnMouseDown", MouseButtons.Right, 5, 5)
        AssertShows(form, listing(5))
    End Sub

    <Fact>
    Public Sub FiveAheadWrapsToTheFirst()
        form = Open(listing(1))
        Key(form, Keys.Oem1)
        AssertShows(form, listing(6))
        ' Five ahead of 6 would be 4 by modulo, but the program goes to the first picture instead.
        Key(form, Keys.Oem1)
        AssertShows(form, listing(0))
    End Sub

    ''' <summary>The picture's whole width fitted to the box's, as all these pictures fit the tall box.</summary>
    Private Function Fitted(file As String) As Rectangle
        Using picture As New Bitmap(file)
            ' For example, a 300x200 picture in a 400-wide box gives 400 by CInt(266.67) = 267.
            Return New Rectangle(0, 0, form.PictureBox1.Width, CInt(form.PictureBox1.Width * picture.Height / picture.Width))
        End Using
    End Function

    Private Sub Wheel(delta As Integer)
        ' The wheel is raised on the form itself; 120 is one notch.
        Mouse(form, "OnMouseWheel", MouseButtons.None, 0, 0, delta)
    End Sub

    <Fact>
    Public Sub HomeAndMiddleClickFitAndStayFitted()
        form = Open(listing(0))
        Assert.Equal(Fitted(listing(0)), Drawn(form))
        Wheel(120)
        ' A hundred notches out leave the picture no pixels, and Home still fits it.
        Wheel(-12000)
        Key(form, Keys.Home)
        Assert.Equal(Fitted(listing(0)), Drawn(form))
        ' Stepping while fitted fits the next picture at its own proportions.
        Key(form, Keys.Right)
        Assert.Equal(Fitted(listing(1)), Drawn(form))
        Wheel(-120)
        ' After a zoom-out has left fit mode, a middle click fits again and does not step.
        Mouse(form.PictureBox1, "OnMouseDown", MouseButtons.Middle, 5, 5)
        Assert.Equal(Fitted(listing(1)), Drawn(form))
    End Sub

    <Fact>
    Public Sub WheelZoomsAboutTheCentreAndEndsFitMode()
        form = Open(listing(0))
        Dim centre As Integer = form.PictureBox1.Width \ 2
        Dim before As Rectangle = Drawn(form)
        Wheel(120)
        Dim after As Rectangle = Drawn(form)

        ' One notch in scales the width by 1.1, give or take a pixel of rounding.
        Assert.InRange(after.Width, before.Width * 1.1 - 1, before.Width * 1.1 + 1)
        ' The picture's point under the centre stays there; Y stays 0 while the picture is lower than the box.
        Assert.InRange((centre - after.X) / after.Width, (centre - before.X) / before.Width - 0.003, (centre - before.X) / before.Width + 0.003)
        Assert.True(after.X < 0)
        Assert.Equal(0, after.Y)
        ' Out of fit mode, a left click neither steps nor refits, so the picture and its size
        ' stay.
        Mouse(form.PictureBox1, "OnMouseDown", MouseButtons.Left, 5, 5)
        AssertShows(form, listing(0))
        Assert.Equal(after.Size, Drawn(form).Size)
        ' Two notches in one event zoom out twice, and half a notch zooms in by half a step.
        Wheel(-240)
        ' Two notches out divide the width by 1.1 squared, which is 1.21.
        Assert.InRange(Drawn(form).Width, after.Width / 1.21 - 1, after.Width / 1.21 + 1)
        Wheel(60)
        ' 60 is half a notch, so the factor is 1.1 to the power 0.5.
        Assert.InRange(Drawn(form).Width, after.Width / 1.21 * Math.Sqrt(1.1) - 1, after.Width / 1.21 * Math.Sqrt(1.1) + 1)
    End Sub

    <Fact>
    Public Sub DragPansWithinTheEdges()
        form = Open(listing(0))
        ' Five notches make the picture about 1.61 times wider, which is wider than the box.
        For notch = 1 To 5
            Wheel(120)
        Next
        Dim zoomed As Rectangle = Drawn(form)
        Mouse(form.PictureBox1, "OnMouseDown", MouseButtons.Left, 100, 100)
        ' Moving from (100,100) to (90,130) shifts X by -10; the 30 downward is dropped because
        ' the height fits.
        Mouse(form.PictureBox1, "OnMouseMove", MouseButtons.Left, 90, 130)
        ' Only the width is larger than the box, so the picture moves sideways only.
        Assert.Equal(New Point(zoomed.X - 10, 0), Drawn(form).Location)
        ' Far moves clamp X at 0 on the left and at the box width less the picture width on the
        ' right.
        Mouse(form.PictureBox1, "OnMouseMove", MouseButtons.Left, 100000, 100)
        Assert.Equal(0, Drawn(form).X)
        Mouse(form.PictureBox1, "OnMouseMove", MouseButtons.Left, -100000, 100)
        Assert.Equal(form.PictureBox1.Width - zoomed.Width, Drawn(form).X)
    End Sub

    <Fact>
    Public Sub NumpadPlusGrowsEvenlyAndMinusUndoesIt()
        form = Open(listing(0))
        Dim frame As Size = form.Size - form.PictureBox1.Size
        form.Bounds = New Rectangle(400, 300, 300, 400)
        Key(form, Keys.Add)
        ' Ten percent growth turns 300x400 into 330x440, and moving by half of it (15, 20) keeps
        ' the centre at (550, 500).
        Assert.Equal(New Rectangle(385, 280, 330, 440), form.Bounds)
        Assert.Equal(form.Size - frame, form.PictureBox1.Size)
        Assert.Equal(Fitted(listing(0)), Drawn(form))
        Key(form, Keys.Subtract)
        Assert.Equal(New Size(300, 400), form.Size)
        Assert.Equal(Fitted(listing(0)), Drawn(form))
    End Sub

    <Fact>
    Public Sub ResizeEndMakesTheBoxAndListFollow()
        form = Open(listing(0))
        Dim frame As Size = form.Size - form.PictureBox1.Size
        ' Setting Size alone does not resize the box; only the raised ResizeEnd does.
        form.Size = New Size(350, 450)
        Raise(form, "OnResizeEnd", EventArgs.Empty)
        Assert.Equal(form.Size - frame, form.PictureBox1.Size)
        Assert.Equal(form.PictureBox1.Size, form.ListBox1.Size)
    End Sub

    <Fact>
    Public Sub BothButtonsListTheFolderAndAClickShowsTheFile()
        form = Open(listing(0))
        Dim press As Point = form.PictureBox1.PointToScreen(New Point(50, 50))
        ' The chord is pressed with the real pointer, with Pump after each step, because the
        ' program reads both buttons from the display.
        Xdotool("mousemove " & press.X & " " & press.Y & " mousedown 1")
        Pump()
        Xdotool("mousedown 3")
        Pump()
        Xdotool("mouseup 3 mouseup 1")
        Pump()

        ' The first press alone, in fit mode, stepped to the next picture.
        Assert.True(form.ListBox1.Visible)
        Assert.Equal(listing, form.ListBox1.Items.Cast(Of String)())
        ' Index 1 is selected because the first press, made in fit mode, had already stepped from
        ' 0 to 1.
        Assert.Equal(1, form.ListBox1.SelectedIndex)
        Dim item As Rectangle = form.ListBox1.GetItemRectangle(4)
        Dim click As Point = form.ListBox1.PointToScreen(New Point(item.X + 5, item.Y + item.Height \ 2))
        ' A click on the fifth item hides the list and shows that file.
        Xdotool("mousemove " & click.X & " " & click.Y & " click 1")
        Pump()
        Assert.False(form.ListBox1.Visible)
        AssertShows(form, listing(4))
    End Sub
End Class
