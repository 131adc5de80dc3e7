' A sketch window that draws onto an off-screen bitmap and saves it as a JPEG. All drawing goes
' into _bmp, is then copied to picSketch, and the Paint handler redraws it later. The constructor
' picks the target file. If the first argument names an existing file, the form works in append
' mode: that picture is scaled into the buffer and a marker file is written on save. Otherwise a
' file in the temp folder is used. Setup waits for the first TimerStart tick. btnArrows cycles the
' pen through free-hand, arrow, text and crosshair, and mouse-up runs the chosen shape.
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO


Public Class Form1

    ''' <summary>
    ''' Last mouse point. In free-hand mode it moves with each segment so strokes join up. In arrow
    ''' mode it is the press point, where the head is drawn, and in crosshair mode it is the centre.
    ''' </summary>
    Private _pixDown As System.Drawing.Point
    ''' <summary>
    ''' Set by MouseDown and cleared by MouseUp; MouseMove draws nothing unless it is set.
    ''' </summary>
    Private _bDown As Boolean
    ''' <summary>
    ''' The file loaded in append mode and overwritten by Save.
    ''' </summary>
    Private _sJPG As String
    ''' <summary>
    ''' Off-screen drawing buffer at picSketch's size, rebuilt by CreateNewBitmapBuffer, which
    ''' discards any strokes.
    ''' </summary>
    Private _bmp As Bitmap
    ''' <summary>
    ''' True only when args(0) named an existing file.
    ''' </summary>
    Private _bAppend As Boolean
    Private _bLineSketched As Boolean
    ''' <summary>
    ''' 1 = free-hand, 2 = arrow, 3 = text, 4 = crosshair, cycled by btnArrows_Click.
    ''' </summary>
    Private _iPenMode As Integer = 1

    Private Sub picSketch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picSketch.Click

    End Sub

    ''' <summary>
    ''' Attached with AddHandler in the constructor rather than Handles.
    ''' </summary>
    Private Sub picSketch_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        _pixDown.X = e.X
        _pixDown.Y = e.Y
        _bDown = True
    End Sub

    Private Sub picSketch_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picSketch.MouseMove
        If _bDown = False Then
            Return
        End If
        ' Draws a 3 px segment from the previous point to this one into the buffer, copies the
        ' buffer to the control, then advances _pixDown so the next segment starts here.
        If _iPenMode = 1 Then
            Dim g As Graphics
            Dim gg As Graphics
            gg = Graphics.FromImage(_bmp)
            Using penStroke As New System.Drawing.Pen(Color.Black, 3)
                gg.DrawLine(penStroke, _pixDown.X, _pixDown.Y, e.X, e.Y)
            End Using
            gg.Dispose()

            g = picSketch.CreateGraphics
            g.DrawImage(_bmp, 0, 0)
            g.Dispose()

            _pixDown.X = e.X
            _pixDown.Y = e.Y
            _bLineSketched = True
        Else
            If _iPenMode = 2 Then
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws an orange 50 px ring round the press point plus four ticks from 55 px out to 27.5 px
    ''' out. For a centre of (100,100) the ring's box starts at (75,75), and the left tick runs from
    ''' x 45 to x 72, since CInt rounds 72.5 to even.
    ''' </summary>
    Private Sub AddCrossHair()
        Dim g As System.Drawing.Graphics
        Dim pxRadius As Integer = 50
        Dim pxOut As Integer = 55
        Dim cx As Integer
        Dim cy As Integer
        cx = _pixDown.X
        cy = _pixDown.Y

        g = System.Drawing.Graphics.FromImage(_bmp)
        g.DrawEllipse(New System.Drawing.Pen(Color.Orange, 5), CInt(cx - (pxRadius / 2)), CInt(cy - (pxRadius / 2)), pxRadius, pxRadius)
        g.DrawLine(New System.Drawing.Pen(Color.Orange, 2), CInt(cx - pxOut), cy, CInt(cx - (pxOut / 2)), cy)
        g.DrawLine(New System.Drawing.Pen(Color.Orange, 2), cx, CInt(cy - pxOut), cx, CInt(cy - (pxOut / 2)))
        g.DrawLine(New System.Drawing.Pen(Color.Orange, 2), CInt(cx + pxOut), cy, CInt(cx + (pxOut / 2)), cy)
        g.DrawLine(New System.Drawing.Pen(Color.Orange, 2), cx, CInt(cy + pxOut), cx, CInt(cy + (pxOut / 2)))
        g.Dispose()

        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Paints the buffer straight onto the control at (0,0) without invalidating it, so the result
    ''' shows at once.
    ''' </summary>
    Private Sub RefreshDisplay()
        Dim g As System.Drawing.Graphics
        g = picSketch.CreateGraphics
        g.DrawImage(_bmp, 0, 0)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Flips Y about the bitmap height so that GetBearing and BrgDistCalc2D work with Y pointing
    ''' up. From the head p2 it steps 1.8 × dLen along the bearing, then goes dLen to each side at
    ''' ±90° to find the two barb ends, and flips their Y back for drawing. On a working area 800 px
    ''' wide, dLen is 8, so the barbs sit 14.4 back and 8 to each side.
    ''' </summary>
    Private Sub AddArrow(ByVal p1 As System.Drawing.Point, ByVal p2 As System.Drawing.Point)
        Dim dPTB As New dPT(p1.X, _bmp.Height - p1.Y)
        Dim dPTE As New dPT(p2.X, _bmp.Height - p2.Y)

        Dim dBrg As Double = GetBearing(dPTE.X, dPTE.Y, dPTB.X, dPTB.Y)
        Dim dLen As Double
        Dim dPT1 As New dPT(0, 0)
        Dim dPT2 As New dPT(0, 0)
        Dim dPT3 As New dPT(0, 0)

        dLen = (Screen.PrimaryScreen.WorkingArea.Width / 100)
        If isHighResMobile() = True Then dLen *= 2

        BrgDistCalc2D(dPTE.X, dPTE.Y, dBrg, dLen * 1.8, dPT1.X, dPT1.Y)
        BrgDistCalc2D(dPT1.X, dPT1.Y, dBrg - Math.PI / 2, dLen, dPT2.X, dPT2.Y)
        BrgDistCalc2D(dPT1.X, dPT1.Y, dBrg + Math.PI / 2, dLen, dPT3.X, dPT3.Y)

        Dim graph As System.Drawing.Graphics
        graph = System.Drawing.Graphics.FromImage(_bmp)
        graph.DrawLine(New Pen(Color.Orange, 4), p1.X, p1.Y, p2.X, p2.Y)
        graph.DrawLine(New Pen(Color.Orange, 4), p2.X, p2.Y, CInt(dPT2.X), CInt(_bmp.Height - dPT2.Y))
        graph.DrawLine(New Pen(Color.Orange, 4), p2.X, p2.Y, CInt(dPT3.X), CInt(_bmp.Height - dPT3.Y))
        graph.Dispose()

        RefreshDisplay()
    End Sub


    ''' <summary>
    ''' Centres a label on p1 by shifting it up and left by half its measured size, then fills a
    ''' dark orange box and writes white text over it. On a working area 800 px wide the font is 8
    ''' pt Tahoma. Text measuring 60×14 at (200,100) starts at (170,93).
    ''' </summary>
    Private Sub AddText(ByVal p1 As System.Drawing.Point, ByVal sText As String)
        Dim g As System.Drawing.Graphics
        g = System.Drawing.Graphics.FromImage(_bmp)
        Dim iFontSize As Integer
        Dim myFont As System.Drawing.Font

        iFontSize = CInt(System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width / 100)
        If isHighResMobile() Then iFontSize *= 2
        myFont = New System.Drawing.Font("Tahoma", iFontSize, FontStyle.Regular)

        'Find the size of the string
        Dim sf As SizeF
        sf = g.MeasureString(sText, myFont)
        p1.X = CInt(p1.X - (sf.Width / 2.0F))
        p1.Y = CInt(p1.Y - (sf.Height / 2.0F))
        Using brBack As New System.Drawing.SolidBrush(Color.DarkOrange), brText As New System.Drawing.SolidBrush(Color.White)
            g.FillRectangle(brBack, p1.X, p1.Y, CInt(sf.Width), CInt(sf.Height))
            g.DrawString(sText, myFont, brText, p1.X, p1.Y)
        End Using
        myFont.Dispose()
        g.Dispose()

        RefreshDisplay()
    End Sub

    ''' <summary>
    ''' Free-hand needs nothing here because it drew during the moves. An arrow runs from the
    ''' release point to its head at the press point. Text goes at the release point, but only if
    ''' the combo text is non-empty. The crosshair is centred on the press point. _bDown is cleared
    ''' in every mode.
    ''' </summary>
    Private Sub picSketch_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picSketch.MouseUp
        If _iPenMode = 1 Then ' FREEHAND
        Else
            If _iPenMode = 2 Then ' ARROW
                AddArrow(New Point(e.X, e.Y), _pixDown)
            Else
                If _iPenMode = 3 Then ' TEXT
                    If cboText.Text <> "" Then
                        AddText(New Point(e.X, e.Y), cboText.Text)
                    End If
                Else
                    If _iPenMode = 4 Then
                        AddCrossHair()
                    End If
                End If
            End If
        End If
        _bDown = False
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the saved file's path into SketchMarker.txt in the temp folder.
    ''' </summary>
    Private Sub DropMarker(ByVal sComment As String)
        Dim sFile As String
        sFile = GetTempFolder() & "\SketchMarker.txt"
        WriteCompleteFile(sFile, sComment)
    End Sub

    ''' <summary>
    ''' FileMode.Create overwrites the file, so in append mode the loaded picture is replaced. The
    ''' marker is written only in append mode.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Using fs As New FileStream(_sJPG, FileMode.Create)
            _bmp.Save(fs, Imaging.ImageFormat.Jpeg)
        End Using
        If _bAppend = True Then DropMarker(_sJPG)

        Me.Close()
    End Sub

    ''' <summary>
    ''' On PC, the bitmap is read through a stream and copied into a new Bitmap while the stream is
    ''' still open. The result is then detached from the stream that the Using block closes. ByRef
    ''' hands the new object back to the caller.
    ''' </summary>
    Private Sub LoadImage(ByRef bmp As Bitmap, ByVal sFile As String)
        If isPC() = True Then
            Using sr As New StreamReader(sFile), bmpFile As New Bitmap(sr.BaseStream)
                bmp = New Bitmap(bmpFile)
            End Using
        Else
            bmp = New Bitmap(sFile)
        End If
    End Sub

    ''' <summary>
    ''' Shrinks myRect to the reference's aspect ratio and centres it within its old size. With a
    ''' 400×300 reference and a 1000×500 image, 500 × 1.333 &lt; 1000, so the width becomes 667 and
    ''' X becomes 166. Used as the source rectangle, this crops the image's centre to fit without
    ''' distortion.
    ''' </summary>
    Private Sub MatchAspectRatio(ByVal myReferenceRect As System.Drawing.Rectangle, ByRef myRect As System.Drawing.Rectangle)
        Dim fAspectRatio As Single

        fAspectRatio = myReferenceRect.Width / myReferenceRect.Height
        If myRect.Height * fAspectRatio < myRect.Width Then
            Dim iWidth As Integer = CInt(myRect.Height * fAspectRatio)
            myRect.X = CInt((myRect.Width - iWidth) / 2)
            myRect.Width = iWidth
        Else
            Dim iHeight As Integer = CInt(myRect.Width / fAspectRatio)
            myRect.Y = CInt((myRect.Height - iHeight) / 2)
            myRect.Height = iHeight
        End If
    End Sub


    ''' <summary>
    ''' Each call starts a fresh WhiteSmoke buffer. In append mode it also reloads the file, so
    ''' Clear and resizing both restore the original picture and drop every stroke.
    ''' </summary>
    Private Sub CreateNewBitmapBuffer()
        Dim g As System.Drawing.Graphics


        If _bmp Is Nothing = False Then
            _bmp.Dispose()
            _bmp = Nothing
        End If

        _bmp = New Bitmap(picSketch.Width, picSketch.Height)
        g = System.Drawing.Graphics.FromImage(_bmp)
        g.Clear(Color.WhiteSmoke)

        If _bAppend = True Then
            Dim bmpSketch As Bitmap = Nothing

            ' The file is read again on every call, because the buffer keeps no copy of the
            ' original picture.
            LoadImage(bmpSketch, _sJPG)
            Dim rectbmp As New Rectangle(0, 0, picSketch.Width, picSketch.Height)
            Dim rectPic As New Rectangle(0, 0, bmpSketch.Width, bmpSketch.Height)
            MatchAspectRatio(rectbmp, rectPic)
            g.DrawImage(bmpSketch, rectbmp, rectPic, GraphicsUnit.Pixel)
            bmpSketch.Dispose()
        End If

        g.Dispose()
    End Sub

    ''' <summary>
    ''' On PC the window is inset by 1/50 of the working height, half on each side. With a height of
    ''' 1000, iReduce is 20, Left and Top are 10, and width and height shrink by 20. The buffer is
    ''' built after sizing so that it matches the final size.
    ''' </summary>
    Private Sub StartSketchPad(ByVal sArg As String)
        picSketch.Dock = DockStyle.Fill
        If isPC() = False Then
            Me.WindowState = FormWindowState.Maximized
        Else ' PC DEVELOPMENT SETUP
            Dim iReduce As Integer
            iReduce = CInt(Screen.PrimaryScreen.WorkingArea.Height / 50)
            Me.Left = CInt(iReduce / 2)
            Me.Top = CInt(iReduce / 2)
            Me.Width = Screen.PrimaryScreen.WorkingArea.Width - iReduce
            Me.Height = Screen.PrimaryScreen.WorkingArea.Height - iReduce
        End If
        CreateNewBitmapBuffer()

        ' Paint and Resize return early while picSketch is disabled.
        picSketch.Enabled = True
        picSketch.Refresh()
    End Sub

    ''' <summary>
    ''' REPAINT
    ''' </summary>
    Private Sub picSketch_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picSketch.Paint
        If picSketch.Enabled = False Then Return 'GDI+ EXCEPTION THROWN FROM PAINT EVENT WHEN SCREEN LOCKS 
        ' Copies the buffer 1:1 at the top-left corner with no scaling.
        e.Graphics.DrawImage(_bmp, New Rectangle(0, 0, _bmp.Width, _bmp.Height()), New Rectangle(0, 0, _bmp.Width, _bmp.Height()), GraphicsUnit.Pixel)
    End Sub

    Private Sub picSketch_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picSketch.Resize
        If picSketch.Enabled = False Then Return
        ' Resizing rebuilds the buffer, so everything sketched so far is lost.
        CreateNewBitmapBuffer()
        picSketch.Refresh()
    End Sub

    ''' <summary>
    ''' Sizes the options panel to half the working height and a tenth of its width, places it above
    ''' picTools at the right edge, and stacks four buttons below btnClear.Top. Each button gets a
    ''' quarter of the remaining height: with a 400 px panel and btnClear.Top of 20, each is 95 px.
    ''' </summary>
    Private Sub ExpandMenu()
        panelOptions.Height = CInt(Screen.PrimaryScreen.WorkingArea.Height / 2)
        panelOptions.Top = picTools.Top - panelOptions.Height
        panelOptions.Width = CInt(Screen.PrimaryScreen.WorkingArea.Width / 10)
        panelOptions.Left = Me.Width - panelOptions.Width
        Dim iHeight As Integer
        iHeight = CInt((panelOptions.Height - btnClear.Top) / 4)
        btnClear.Height = iHeight
        btnArrows.Top = btnClear.Top + btnClear.Height
        btnArrows.Height = iHeight
        btnSave.Top = btnArrows.Top + btnArrows.Height
        btnSave.Height = iHeight
        btnClose.Top = btnSave.Top + btnSave.Height
        btnClose.Height = iHeight
    End Sub

    Private Sub btnOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        panelOptions.Visible = Not panelOptions.Visible
        If isPC() = True Then ExpandMenu()
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        panelOptions.Visible = False

        CreateNewBitmapBuffer()
        picSketch.Refresh()
    End Sub


    ''' <summary>
    ''' The target defaults to a file in the temp folder and is replaced by args(0) only if that
    ''' file exists. Real setup waits for the first timer tick.
    ''' </summary>
    Public Sub New(ByVal args() As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _sJPG = GetTempFolder() & "\zalroRia.jpg"
        If args.Count > 0 Then
            If System.IO.File.Exists(args(0)) Then
                _sJPG = args(0)
                _bAppend = True
            End If
        End If
        TimerStart.Enabled = True
        AddHandler picSketch.MouseDown, AddressOf picSketch_MouseDown
    End Sub


    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        ' Disabled first so that the setup runs only once.
        TimerStart.Enabled = False
        StartSketchPad(_sJPG)
    End Sub

    ''' <summary>
    ''' Fills the combo with the non-empty values of every field in Cache\Current.jsn except
    ''' "_STYLE". If the file is absent, only "&lt;Other&gt;" is added, and it always goes last,
    ''' which mySIP_eSIPcomplete relies on.
    ''' </summary>
    Private Sub LoadStandardText()
        Dim sCurrentGroupFile As String
        Dim sPayload As String
        Dim aPrompt As List(Of String)
        Dim sPrompt As String, sItemText As String

        cboText.Items.Clear()

        'LOAD STANDARD FIELDS
        sCurrentGroupFile = GetMyDaldarixFolder() & "\Cache\Current.jsn"
        If IO.File.Exists(sCurrentGroupFile) = True Then
            sPayload = ReadCompleteFile(sCurrentGroupFile)
            aPrompt = ExtractJSONFieldNames(sPayload)
            For Each sPrompt In aPrompt
                If sPrompt = "_STYLE" Then
                Else
                    sItemText = ExtractJSONfield(sPrompt, sPayload)
                    If sItemText <> "" Then
                        cboText.Items.Add(sItemText)
                    End If
                End If
            Next
        End If
        cboText.Items.Add("<Other>")
    End Sub

    ''' <summary>
    ''' The label on btnArrows decides the next mode: Free → Arrow → Text → Xhair. Any label holding
    ''' none of those words, including "Mode:Xhair", goes back to Free. The text panel is hidden on
    ''' each press and shown only in text mode.
    ''' </summary>
    Private Sub btnArrows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnArrows.Click
        PanelText.Visible = False
        If btnArrows.Text.Contains("Free") = True Then
            _iPenMode = 2
            btnArrows.Text = "Mode:Arrow"
        Else
            If btnArrows.Text.Contains("Arrow") = True Then
                _iPenMode = 3
                If isPC() = True Then PanelText.Width = CInt(Me.Width / 3)
                LoadStandardText()
                PanelText.Visible = True
                btnArrows.Text = "Mode:Text"
            Else
                If btnArrows.Text.Contains("Text") = True Then
                    _iPenMode = 4
                    btnArrows.Text = "Mode:Xhair"
                Else 'BACK TO FREEHAND
                    _iPenMode = 1
                    btnArrows.Text = "Mode:Free"
                End If
            End If
        End If
    End Sub

    Private Sub panelOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelOptions.Click
        panelOptions.Visible = False
    End Sub

    Private Sub panelOptions_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelOptions.GotFocus

    End Sub

    Private Sub btnText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If PanelText.Visible = False Then

        Else
            PanelText.Visible = False
        End If
    End Sub

    Private Sub cboText_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboText.GotFocus
        panelOptions.Visible = False
    End Sub

    Private Sub cboText_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboText.SelectedIndexChanged
    End Sub

    ''' <summary>
    ''' The question is stored in Tag so that the completion handler knows what was asked. "PIN"
    ''' opens numeric entry and anything else opens text entry with a default. The panel covers from
    ''' the top down to 2 px above the bottom of picTools.
    ''' </summary>
    Private Sub StartSipEntry(ByVal sQuestion As String, ByVal sPrompt As String, ByVal sDefault As String)
        mySIP.Top = 0
        mySIP.Left = 0
        If isPC() = True Then
            mySIP.Width = 480
        Else
            mySIP.Width = Me.Width
        End If

        mySIP.Height = picTools.Top + picTools.Height - 2
        mySIP.Visible = True
        mySIP.BringToFront()
        mySIP.Tag = sQuestion
        If sQuestion = "PIN" Then
            mySIP.ShowNumeric(sPrompt, "", "", 4, 0, "", "")
        Else
            mySIP.ShowText(sPrompt, sDefault, "", 32)
        End If
    End Sub

    Private Sub cboText_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboText.SelectedValueChanged
        ' Choosing "<Other>" opens free-text entry rather than drawing that text.
        If cboText.Text = "<Other>" Then
            StartSipEntry("FREETEXT", "Free Text", "")
        End If
    End Sub

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = Keys.Up Then

        End If

        If e.KeyCode = Keys.Down Then

        End If

        If e.KeyCode = Keys.Left Then

        End If

        If e.KeyCode = Keys.Right Then

        End If

        If e.KeyCode = Keys.Enter Then

        End If
    End Sub

    Private Sub picTools_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picTools.Click
        panelOptions.Visible = Not panelOptions.Visible
        If isPC() = True Then ExpandMenu()
    End Sub

    Private Sub mySIP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mySIP.Click

    End Sub

    ''' <summary>
    ''' On an accepted FREETEXT, the trailing "&lt;Other&gt;" is removed, the new value is added and
    ''' selected, and "&lt;Other&gt;" is appended again. So [A, B, &lt;Other&gt;] becomes [A, B,
    ''' typed, &lt;Other&gt;]. Selecting the typed value fires SelectedValueChanged again, but it is
    ''' not "&lt;Other&gt;", so entry does not reopen. The panel hides in every case.
    ''' </summary>
    Private Sub mySIP_eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean) Handles mySIP.eSIPcomplete
        If bAccepted = True Then
            If mySIP.Tag = "FREETEXT" Then
                cboText.Items.RemoveAt(cboText.Items.Count - 1)
                cboText.Items.Add(sNewValue)
                cboText.SelectedIndex = cboText.Items.Count - 1
                cboText.Items.Add("<Other>")
            End If
        End If
        mySIP.Visible = False
    End Sub

End Class
