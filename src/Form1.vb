' A Windows Forms image viewer: it opens the image given as the first command-line argument or
' dropped on the picture box, gathers every file with the same extension under that file's folder
' and its subfolders, and steps through them with keys, mouse buttons or a list. The image is
' painted by hand into drawRectangle, whose size is the image size times zoomRatio and whose X and
' Y stay at or below zero, so dragging and wheel zoom pan across the image. SizeOptimazeMode marks
' fit-to-box mode: Home, middle click and a new folder load set it, wheel zoom clears it, and
' while it is set each navigation refits the image. Two routines write file-association keys under
' HKEY_CLASSES_ROOT.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' Win32 shell notification; CreateFileAssociation passes &amp;H8000000, the
    ''' association-changed event, so Explorer refreshes its view of file types.
    ''' </summary>
    <DllImport("shell32.dll")> _
Public Shared Sub SHChangeNotify(ByVal wEventId As Integer, ByVal uFlags As Integer, ByVal dwItem1 As Integer, ByVal dwItem2 As Integer)
    End Sub

    ''' <summary>
    ''' Writes three keys: the extension's default value names className, className's default value
    ''' holds the description, and className\Shell\Open\Command runs this executable. Any exception
    ''' while writing returns False; the Finally closes whichever keys were opened, so a partial
    ''' write still releases them.
    ''' </summary>
    Public Function CreateFileAssociation(ByVal [extension] As String, _
                                            ByVal className As String, _
                                            ByVal description As String) _
                                            As Boolean
        ' "jpg" becomes ".jpg". An empty string throws here, outside the Try, so the caller gets
        ' the exception rather than False.
        If [extension].Substring(0, 1) <> "." Then
            [extension] = "." & [extension]
        End If

        Dim regExtension As RegistryKey = Nothing
        Dim regClass As RegistryKey = Nothing
        Dim regCommand As RegistryKey = Nothing

        Try
            regExtension = Registry.ClassesRoot.CreateSubKey([extension])
            regExtension.SetValue("", className)

            regClass = Registry.ClassesRoot.CreateSubKey(className)
            regClass.SetValue("", description)

            regCommand = Registry.ClassesRoot.CreateSubKey(className &
                                                    "\Shell\Open\Command")
            ' The quotes keep a path with spaces as one argument, which Form1_Load then reads as
            ' args(1).
            regCommand.SetValue("", """" & Application.ExecutablePath & """ ""%1""")
        Catch ex As Exception
            Return False

        Finally
            If regExtension IsNot Nothing Then
                regExtension.Close()
            End If
            If regClass IsNot Nothing Then
                regClass.Close()
            End If
            If regCommand IsNot Nothing Then
                regCommand.Close()
            End If
        End Try

        ' Reached only after every key was written, because the Catch returns first.
        SHChangeNotify(&H8000000, 0, 0, 0)

        Return True
    End Function



    ''' <summary>
    ''' Registers ext (given without the dot) to a ProgID built from the product name plus ".0",
    ''' with a named open verb and a DefaultIcon. Nothing catches errors here, so a failing
    ''' CreateSubKey throws and the keys written before it stay in place.
    ''' </summary>
    Private Sub regext(ByVal ext As String)
        ' 登録する拡張子
        Dim extension As String = "." & ext
        ' 登録するコマンドライン（「"」で囲む必要あり）

        Dim commandLine As String = """" & Application.ExecutablePath & """ ""%1"""
        ' 登録するProgID（ファイルタイプ名）

        Dim progId As String = Application.ProductName & ".0"
        ' 登録するExtensionのファイルタイプ説明

        Dim progDescription As String = "Picture File"
        ' 実行するコマンドの動詞・説明（エクスプローラのコンテキストメニュー）

        Dim verb As String = "open"
        ' The & before O makes O the access key of this context-menu entry.
        Dim verbDescription As String = "FloatViewで開く(&O)"
        ' DefaultIconのパスとアイコン番号

        Dim defaultIconPath As String = Application.ExecutablePath
        Dim defaultIconNo As Integer = 0

        ' Extensionの登録
        Dim regClasses As RegistryKey = Registry.ClassesRoot

        '拡張子にプログラムID登録
        Dim k As RegistryKey = regClasses.CreateSubKey(extension)
        k.SetValue("", progId)
        k.Close()

        'プログラムIDの説明
        Dim regPID As RegistryKey = regClasses.CreateSubKey(progId)
        regPID.SetValue("", progDescription)
        regPID.Close()

        '動詞の説明
        Dim regVerb As RegistryKey = regClasses.CreateSubKey(progId & "\shell\" _
            & verb)
        regVerb.SetValue("", verbDescription)
        regVerb.Close()

        '実行するコマンド
        Dim regCommand As RegistryKey = regClasses.CreateSubKey(progId _
            & "\shell\" & verb & "\command")
        regCommand.SetValue("", commandLine)
        regCommand.Close()

        'DefaultIconの登録
        Dim regDefaultIcon As RegistryKey = regClasses.CreateSubKey(progId _
            & "\DefaultIcon")
        ' Produces the executable path followed by ",0", that is, icon index 0 inside the
        ' executable.
        regDefaultIcon.SetValue("", defaultIconPath & "," _
            & defaultIconNo.ToString())
        regDefaultIcon.Close()
    End Sub


    ''' <summary>
    ''' Fits the whole image inside the box at its aspect ratio, anchored top-left, then stores the
    ''' resulting scale in zoomRatio so a later wheel zoom continues from it. Example: a 2000x1000
    ''' image (ratio 2) in an 800x900 box gives 900 &gt; 400, so 800x400 and zoomRatio 0.4.
    ''' </summary>
    Private Sub SizeOptimaze()
        If currentImage Is Nothing Then Exit Sub
        Dim aspectRatio As Double
        ' The aspect ratio is read from the image itself, as a zoomed-out drawRectangle can round
        ' to zero.
        aspectRatio = currentImage.Width / currentImage.Height

        ' True when the box is relatively taller than the image, so width is the limiting side.
        If PictureBox1.Height > PictureBox1.Width / aspectRatio Then
            drawRectangle.Width = PictureBox1.Width
            drawRectangle.Height = PictureBox1.Width / aspectRatio
        Else
            drawRectangle.Width = PictureBox1.Height * aspectRatio
            drawRectangle.Height = PictureBox1.Height
        End If
        drawRectangle.X = 0
        drawRectangle.Y = 0
        PictureBox1.Refresh()

        ' Taken from the integer rectangle width, so zoomRatio matches what is actually drawn.
        zoomRatio = drawRectangle.Width / currentImage.Width

    End Sub

    ''' <summary>
    ''' Form size minus box size, measured once on load; every resize subtracts these to keep the
    ''' box filling the form.
    ''' </summary>
    Dim frameHeight As Integer
    Dim frameWidth As Integer
    ''' <summary>
    ''' Image paths of the current folder tree; Nothing until the first image is loaded, which every
    ''' navigation routine checks.
    ''' </summary>
    Dim files As String()
    Dim folderPath As String
    Dim currentIndex As Integer
    ''' <summary>
    ''' Set only by a mouse press on the list, so selection changes made in code are ignored.
    ''' </summary>
    Dim listPressed As Boolean
    Dim currentImage As Bitmap
    Dim zoomRatio As Double = 1
    Dim drawRectangle As Rectangle

    ''' <summary>
    ''' Pointer position relative to the image origin at the moment of the press, used to keep that
    ''' image point under the pointer while dragging.
    ''' </summary>
    Dim dragOffsetX As Long
    Dim dragOffsetY As Long
    Dim dragging As Integer
    Dim SizeOptimazeMode As Boolean

    ''' <summary>
    ''' Each key is tested on its own. Escape ends the program at once, Home refits, the numpad keys
    ''' resize the form by a tenth, and the remaining keys step through files.
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown


        If e.KeyCode = Keys.L Then
            MsgBox(Application.ExecutablePath)
        End If

        If e.KeyCode = Keys.Escape Then
            End
        End If

        If e.KeyCode = Keys.Home Then


            SizeOptimaze()
            SizeOptimazeMode = True

        End If

        If e.KeyCode = Keys.Add Then

            ' Moving up and left by 5% while growing by 10% keeps the form roughly centred; a
            ' height of 1000 moves the top up 50 and becomes 1100.
            Me.Top = Me.Top - CInt(Me.Height * 0.05)
            Me.Height = Me.Height * 1.1
            Me.Left = Me.Left - CInt(Me.Width * 0.05)
            Me.Width = Me.Width * 1.1

            ' A form taller or wider than the primary screen is cut to 50 pixels less than the
            ' screen.
            If Me.Height > Screen.PrimaryScreen.Bounds.Height Then
                Me.Height = Screen.PrimaryScreen.Bounds.Height - 50
            End If
            If Me.Width > Screen.PrimaryScreen.Bounds.Width Then
                Me.Width = Screen.PrimaryScreen.Bounds.Width - 50
            End If

            ' Keeps at least 20 pixels between the form and the screen's left and top edges.
            If Me.Left < 20 Then
                Me.Left = 20
            End If
            If Me.Top < 20 Then
                Me.Top = 20
            End If
            PictureBox1.Width = Me.Width - frameWidth
            PictureBox1.Height = Me.Height - frameHeight

            PictureBox1.Refresh()
            If SizeOptimazeMode Then SizeOptimaze()
        End If

        If e.KeyCode = Keys.Subtract Then
            ' 0.909... is 1/1.1, so one Subtract undoes the size change of one Add; unlike Add it
            ' keeps the top-left corner fixed.
            Me.Height = Me.Height * 0.9090909090909091
            Me.Width = Me.Width * 0.9090909090909091

            PictureBox1.Width = Me.Width - frameWidth
            PictureBox1.Height = Me.Height - frameHeight

            PictureBox1.Refresh()
            If SizeOptimazeMode Then SizeOptimaze()
        End If

        If e.KeyCode = Keys.Oem1 Then
            next5pic()
        End If


        If e.KeyCode = Keys.Right Or e.KeyCode = Keys.Down Then
            nextpic()
        End If

        If e.KeyCode = Keys.Left Then
            prevpic()
        End If
    End Sub

    ''' <summary>
    ''' Jumps five files; running past the end restarts at 0 rather than wrapping the remainder, so
    ''' with 12 files index 9 goes to 0, with a beep.
    ''' </summary>
    Private Sub next5pic()
        If files Is Nothing Then Exit Sub
        currentIndex = currentIndex + 5
        If currentIndex >= files.Count Then
            currentIndex = 0
            Beep()
        End If


        ' Hidden while the new image loads and is refitted, so the unfitted intermediate size is
        ' not painted.
        PictureBox1.Visible = False
        PictureFileLoad(files(currentIndex))
        If SizeOptimazeMode Then SizeOptimaze()
        PictureBox1.Visible = True
    End Sub

    ''' <summary>
    ''' Wraps from the last file to the first with a beep.
    ''' </summary>
    Private Sub nextpic()
        If files Is Nothing Then Exit Sub
        currentIndex = currentIndex + 1
        If currentIndex = files.Count Then
            currentIndex = 0
            Beep()
        End If

        PictureBox1.Visible = False
        PictureFileLoad(files(currentIndex))
        If SizeOptimazeMode Then SizeOptimaze()
        PictureBox1.Visible = True
    End Sub

    ''' <summary>
    ''' Wraps from the first file to the last with a beep.
    ''' </summary>
    Private Sub prevpic()
        If files Is Nothing Then Exit Sub
        currentIndex = currentIndex - 1

        If currentIndex = -1 Then
            currentIndex = files.Count - 1
            Beep()
        End If

        PictureBox1.Visible = False
        PictureFileLoad(files(currentIndex))
        If SizeOptimazeMode Then SizeOptimaze()
        PictureBox1.Visible = True

    End Sub

    ''' <summary>
    ''' Clearing the list forces it to be rebuilt from the new folder on the next two-button press;
    ''' only the first dropped file is used.
    ''' </summary>
    Private Sub PictureBox1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PictureBox1.DragDrop
        ListBox1.Items.Clear()

        Dim aryFileName() As String
        aryFileName = e.Data.GetData(DataFormats.FileDrop, False)
        InitialPicLoad(aryFileName(0))
    End Sub

    ''' <summary>
    ''' Only file drops are accepted, and they show the copy cursor.
    ''' </summary>
    Private Sub PictureBox1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles PictureBox1.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        dragging = 0
    End Sub

    ''' <summary>
    ''' drawRectangle's negative X and Y shift the image so the panned part shows in the box.
    ''' </summary>
    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        If currentImage IsNot Nothing Then
            e.Graphics.DrawImage(currentImage, drawRectangle)
        End If
    End Sub

    ''' <summary>
    ''' Holding left and right together opens the file list; the current button state is read
    ''' because e.Button names only the button just pressed. Otherwise, in fit mode left and right
    ''' step through files, middle refits, and any non-middle press also records a drag start.
    ''' </summary>
    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown

        If ((System.Windows.Forms.Control.MouseButtons And System.Windows.Forms.MouseButtons.Left) = System.Windows.Forms.MouseButtons.Left) And ((System.Windows.Forms.Control.MouseButtons And System.Windows.Forms.MouseButtons.Right) = System.Windows.Forms.MouseButtons.Right) Then
            If files Is Nothing Then Return
            ' DoEvents lets the new title appear before the possibly long list fill.
            Me.Text = "FloatView (ファイルの一覧を取得中です)"
            Application.DoEvents()
            ' Filled once per folder; the drop handler clears it for a new folder.
            If ListBox1.Items.Count = 0 Then
                ListBox1.Items.AddRange(files)
            End If
            ListBox1.Visible = True
            ListBox1.Width = PictureBox1.Width
            ListBox1.Height = PictureBox1.Height
            PictureBox1.Visible = False
            ' Setting this raises SelectedIndexChanged, which does nothing because listPressed is
            ' still False.
            ListBox1.SelectedIndex = currentIndex
            ListBox1.Focus()
            Me.Text = "FloatView"
            Return
        End If

        ' While the list covers the view, presses on the picture box do nothing else.
        If ListBox1.Visible Then
            Return
        End If

        If SizeOptimazeMode And (e.Button = MouseButtons.Left) Then
            nextpic()
        End If
        If SizeOptimazeMode And (e.Button = MouseButtons.Right) Then
            prevpic()
        End If

        If e.Button = MouseButtons.Middle Then
            SizeOptimaze()
            SizeOptimazeMode = True
        Else

            ' With the image at X = -200 and a press at 300, the offset is 500, so moving to 350
            ' puts X at -150.
            dragOffsetX = e.X - drawRectangle.X
            dragOffsetY = e.Y - drawRectangle.Y
            dragging = 1
        End If


    End Sub


    ''' <summary>
    ''' Pans with the left button only along an axis where the scaled image is larger than the box,
    ''' otherwise that axis stays at 0. X is clamped between box width minus scaled width and 0; a
    ''' 1200-wide image in an 800-wide box allows -400 to 0.
    ''' </summary>
    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        If e.Button = MouseButtons.Left Then
            If PictureBox1.Width < drawRectangle.Width Then
                drawRectangle.X = e.X - dragOffsetX
            Else
                drawRectangle.X = 0
            End If
            If PictureBox1.Height < drawRectangle.Height Then
                drawRectangle.Y = e.Y - dragOffsetY
            Else
                drawRectangle.Y = 0
            End If

            If drawRectangle.X > 0 Then
                drawRectangle.X = 0
            Else
                If (PictureBox1.Width < drawRectangle.Width) AndAlso (drawRectangle.X < (-CInt(currentImage.Width * zoomRatio) + PictureBox1.Width)) Then
                    drawRectangle.X = -CInt(currentImage.Width * zoomRatio) + PictureBox1.Width
                End If
            End If


            If drawRectangle.Y > 0 Then
                drawRectangle.Y = 0
            Else
                If (PictureBox1.Height < drawRectangle.Height) AndAlso (drawRectangle.Y < (-CInt(currentImage.Height * zoomRatio) + PictureBox1.Height)) Then
                    drawRectangle.Y = -CInt(currentImage.Height * zoomRatio) + PictureBox1.Height
                End If
            End If

            PictureBox1.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' The frame sizes are measured before the form is resized, so they reflect the designed
    ''' layout. The form then takes 95% of the screen height from 2.5% down and 40% of its width
    ''' from 10% across.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        PictureBox1.AllowDrop = True
        frameWidth = Me.Width - PictureBox1.Width
        frameHeight = Me.Height - PictureBox1.Height
        zoomRatio = 1

        Me.Height = Int(Screen.PrimaryScreen.Bounds.Height * 0.95)
        Me.Top = Int(Screen.PrimaryScreen.Bounds.Height * 0.025)

        Me.Width = Int(Screen.PrimaryScreen.Bounds.Width * 0.4)
        Me.Left = Int(Screen.PrimaryScreen.Bounds.Width * 0.1)

        Dim args As String() = Environment.GetCommandLineArgs()
        ' args(0) is the executable itself, so a file is present only from index 1.
        If args.GetUpperBound(0) < 1 Then
            Exit Sub
        End If
        InitialPicLoad(args(1))
    End Sub

    ''' <summary>
    ''' Loads the image, sizes the box to the form, collects the sibling files, then fits the image;
    ''' the fit comes last because it needs both the image and the final box size.
    ''' </summary>
    Private Sub InitialPicLoad(ByVal picfile As String)
        PictureBox1.Visible = False
        PictureBox1.SizeMode = PictureBoxSizeMode.Zoom
        PictureFileLoad(picfile)
        PictureBox1.Width = Me.Width - frameWidth
        PictureBox1.Height = Me.Height - frameHeight

        ' For a path ending in "\a.jpg" this gives ".jpg" and the folder with its trailing
        ' separator. A name without a dot makes InStrRev return 0, and Mid throws for that start
        ' position.
        Dim ext As String = Mid(picfile, InStrRev(picfile, "."))
        folderPath = Strings.Left(picfile, InStrRev(picfile, IO.Path.DirectorySeparatorChar))


        ' AllDirectories includes every subfolder, so files from nested folders join the same
        ' sequence.
        files = IO.Directory.GetFiles(folderPath, "*" & ext, System.IO.SearchOption.AllDirectories)

        ' If picfile matches no entry exactly, for instance by letter case, currentIndex keeps its
        ' previous value.
        For a = 0 To files.Count - 1
            If picfile = files(a) Then
                currentIndex = a
            End If
        Next


        SizeOptimaze()
        SizeOptimazeMode = True
        PictureBox1.Visible = True
    End Sub

    ''' <summary>
    ''' Creates a new Bitmap and sizes drawRectangle by the current zoomRatio, keeping the previous
    ''' X and Y; an unreadable file throws to the caller.
    ''' </summary>
    Private Sub PictureFileLoad(ByVal picfile As String)
        currentImage = New Bitmap(picfile)
        drawRectangle.Width = CInt(currentImage.Width * zoomRatio)
        drawRectangle.Height = CInt(currentImage.Height * zoomRatio)
        PictureBox1.Refresh()
    End Sub

    ''' <summary>
    ''' Each 120-unit wheel notch multiplies zoomRatio by 1.1 or by 1/1.1, so a delta of 240 gives
    ''' 1.21. The new size and offset are then clamped like a drag.
    ''' </summary>
    Private Sub Form1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
        'Sizeを変更
        If currentImage Is Nothing Then Exit Sub
        Dim before As Double
        before = zoomRatio

        If e.Delta > 0 Then
            zoomRatio *= 1.1 ^ (e.Delta / 120)
        End If

        If e.Delta < 0 Then
            zoomRatio *= 0.9090909090909091 ^ (Math.Abs(e.Delta) / 120)
        End If

        Dim zoomFactor As Double
        ' Ratio of new to old scale, used to move the offset with the zoom.
        zoomFactor = zoomRatio / before

        drawRectangle.Width = CInt(currentImage.Width * zoomRatio)
        drawRectangle.Height = CInt(currentImage.Height * zoomRatio)

        ' Keeps the image point under the box centre fixed while zooming; with X = -100, box width
        ' 800 and zoomFactor 1.1, the centre point 500 becomes 550, so X becomes -150.
        drawRectangle.X = -((-drawRectangle.X + PictureBox1.Width \ 2) * zoomFactor - PictureBox1.Width \ 2)
        drawRectangle.Y = -((-drawRectangle.Y + PictureBox1.Height \ 2) * zoomFactor - PictureBox1.Height \ 2)


        '幅or高さをベースに位置をAdjustします(PictureBox1のほうが大きかったら)
        If drawRectangle.X > 0 Then
            drawRectangle.X = 0
        Else
            ' An image narrower than the box is pinned to the left edge.
            If (drawRectangle.X < 0) And (PictureBox1.Width > drawRectangle.Width) Then
                drawRectangle.X = 0
            Else
                ' Stops the image's right edge from moving inside the box.
                If (drawRectangle.X < (-CInt(currentImage.Width * zoomRatio) + PictureBox1.Width)) And (PictureBox1.Width < drawRectangle.Width) Then
                    drawRectangle.X = -CInt(currentImage.Width * zoomRatio) + PictureBox1.Width
                End If
            End If

        End If

        If drawRectangle.Y > 0 Then
            drawRectangle.Y = 0
        Else

            If (drawRectangle.Y < 0) And (PictureBox1.Height > drawRectangle.Height) Then
                drawRectangle.Y = 0
            Else
                If (drawRectangle.Y < (-CInt(currentImage.Height * zoomRatio) + PictureBox1.Height)) And (PictureBox1.Height < drawRectangle.Height) Then
                    drawRectangle.Y = -CInt(currentImage.Height * zoomRatio) + PictureBox1.Height
                End If
            End If

        End If

        PictureBox1.Refresh()

        ' Leaving fit mode lets navigation keep the chosen zoom instead of refitting.
        SizeOptimazeMode = False
    End Sub

    ''' <summary>
    ''' The box and list follow the new form size; the image itself is not refitted here.
    ''' </summary>
    Private Sub Form1_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        PictureBox1.Width = Me.Width - frameWidth
        PictureBox1.Height = Me.Height - frameHeight
        ListBox1.Width = PictureBox1.Width
        ListBox1.Height = PictureBox1.Height
    End Sub

    Private Sub ListBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles ListBox1.MouseDown
        listPressed = True
    End Sub

    ''' <summary>
    ''' Acts only after a mouse press on the list: it shows the chosen file, refits it in fit mode,
    ''' clears the flag and returns focus to the form so its key handler works again. Selection
    ''' changes by keyboard alone are ignored until the next press.
    ''' </summary>
    Private Sub ListBox1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ListBox1.SelectedIndexChanged
        If listPressed = False Then
            Exit Sub
        End If
        PictureBox1.Visible = True
        ListBox1.Visible = False
        currentIndex = ListBox1.SelectedIndex
        PictureFileLoad(files(currentIndex))
        If SizeOptimazeMode Then SizeOptimaze()
        listPressed = False
        Me.Focus()
    End Sub

End Class
