''' <summary>
''' A grid tile button that positions and sizes itself from a row and column, shows an image named
''' after its caption, and adapts its labels to its command string. ConfigureButton parks the tile
''' off the left edge and records TargetLeft and ScrollSpeed so outside code can slide it into
''' place, while ManualConfigure places it directly. Clicks on the tile, on picBtn and, on a PC, on
''' lblExtraText all go through mButton_Click, which raises eClicked with the stored command. The
''' picBtn paint handler draws an unsent-forms count and an LED circle set by SetLED. For record and
''' select tiles without a symbol image, it raises eRequestSymbolPreview so a listener can draw the
''' preview into picBtn.
''' </summary>
Public Class mButton
    ''' <summary>
    ''' Set from bScrollOut at the end of ConfigureButton and forced False by ManualConfigure; it
    ''' decides whether a click latches the clicked state.
    ''' </summary>
    Public gbScrollOut As Boolean
    ''' <summary>
    ''' Becomes True only after a click on a scroll-out tile; ConfigureButton clears it.
    ''' </summary>
    Dim _bClicked As Boolean

    Event eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String)
    Event eRequestSymbolPreview(ByRef pic As PictureBox, ByVal sFeature As String)

    ''' <summary>
    ''' Grid spacing set in New: BX and BY are the column and row pitch, and BXG is the gap between
    ''' tiles.
    ''' </summary>
    Dim BX, BY, BXG As Integer
    Public ScrollSpeed As Integer
    Public TargetLeft As Integer

    ''' <summary>
    ''' Rows below 50 count down from the top. Higher rows are placed against the parent's bottom
    ''' edge: ConfigureButton passes r - 1, so r = 99 gives iRow -1 and a top of Parent.Height -
    ''' 3/4*BY + 1, a three-quarter-height strip at the bottom.
    ''' </summary>
    Function GetRowPixel(ByVal iRow As Integer) As Long
        'return coordinates using bx and by
        If iRow < 50 Then
            Return iRow * BY
        Else
            iRow = iRow - 99
            Return Me.Parent.Height + (iRow * BY * 3) / 4.0 + 1
        End If
    End Function

    Function GetColPixel(ByVal iCol As Integer) As Long
        Return BXG + iCol * BX + 2
    End Function

    ''' <summary>
    ''' One gap less than the pitch, so the next column starts exactly BXG past this tile's right
    ''' edge.
    ''' </summary>
    Function GetTileWidth(ByVal iCols As Integer) As Long
        Return iCols * BX - BXG
    End Function
    Function GetTileHeight(ByVal iRows As Integer) As Long
        Return iRows * BY - BXG
    End Function
    ''' <summary>
    ''' The command returned through eClicked; from its tenth character on, it is also the feature
    ''' name for preview requests.
    ''' </summary>
    Private _sCmd As String
    ''' <summary>
    ''' Set when a record or select tile has no symbol image of its own; reset at the start of
    ''' ConfigureButton.
    ''' </summary>
    Private _bRequestSymbolPreview As Boolean = False

    ''' <summary>
    ''' Tries PNG, then BMP. The bitmap is built from bytes in memory rather than from the path, so
    ''' the file is not kept open. The top-left pixel becomes the tile colour so the image blends
    ''' in. Returns False and clears the image when neither file exists.
    ''' </summary>
    Private Function LoadImage(ByVal sMenuItem As String) As Boolean
        Dim sImagePath As String
        sImagePath = GetMyMobileResourcesFile(sMenuItem & ".PNG")
        If Not IO.File.Exists(sImagePath) Then sImagePath = GetMyMobileResourcesFile(sMenuItem & ".BMP")
        If IO.File.Exists(sImagePath) Then
            Dim bmp As New Bitmap(New IO.MemoryStream(IO.File.ReadAllBytes(sImagePath)))
            Me.BackColor = bmp.GetPixel(0, 0)
            picBtn.BackColor = Me.BackColor
            picBtn.Image = bmp
        Else
            picBtn.Image = Nothing
            Return False
        End If
        Return True
    End Function

    Public Sub ManualConfigure(ByVal r As Integer, ByVal c As Integer, ByVal sText As String, ByVal sCmd As String)
        gbScrollOut = False

        ' Column 99 means the last column: 5 in landscape without split view, otherwise 4.
        If c = 99 Then
            If isLandscape() AndAlso Not isSplitView() Then
                c = 5
            Else
                c = 4
            End If
        End If

        Me.Top = GetRowPixel(r - 1)
        Me.Left = GetColPixel(c - 1)
        Me.Width = GetTileWidth(1)
        ' Height starts as one tile width and is then cut to three quarters.
        Me.Height = GetTileWidth(1)
        Me.Height = Me.Height * 3 / 4

        lblCaption.ForeColor = Color.White
        lblCaption.Text = sText

        ' The result is ignored; with no image, the tile keeps its current BackColor.
        LoadImage(sText)

        picBtn.BackColor = Me.BackColor
        lblCaption.Visible = True
        lblExtraText.Visible = False
        picBtn.Visible = True

        _sCmd = sCmd
        Me.Visible = True
    End Sub


    ''' <summary>
    ''' Falls back to the generic FeaturePreview image and raises the flag, so ShowImage and
    ''' picBtn_Paint ask a listener for the real symbol.
    ''' </summary>
    Private Sub LoadSymbologyPreview(ByVal sFeatureName As String)
        Dim sIconPath As String = "Symbols\" & sFeatureName


        If Not LoadImage(sIconPath) Then
            LoadImage("FeaturePreview")
            _bRequestSymbolPreview = True
        End If
    End Sub

    ''' <summary>
    ''' Adds a space before an uppercase letter only when a lowercase letter came earlier in the
    ''' current word. "RoadSignPost" becomes "Road Sign Post", while "GPSData" is unchanged because
    ''' no lowercase letter precedes D.
    ''' </summary>
    Private Function InsertSpaces(ByVal sText As String) As String
        Dim sNewText As String = ""
        Dim bSpace As Boolean = False
        For i As Integer = 0 To sText.Length - 1
            If Char.IsUpper(sText, i) Then
                If bSpace Then sNewText = sNewText & " "
                bSpace = False
            End If

            If Char.IsLower(sText, i) Then bSpace = True
            sNewText = sNewText & sText.Substring(i, 1)
        Next i
        Return sNewText
    End Function

    ''' <summary>
    ''' Counts job folders by status and ignores every other status. With 3 ongoing and 0 new it
    ''' returns "(3 Ongoing Jobs)"; with 2 new it returns "(3 Ongoing Jobs / 2 New Jobs)".
    ''' </summary>
    Private Function AddJobTotals() As String
        Dim sJobsDir As String = GetMyJobDataFolder()
        Dim jobDirs() As String = IO.Directory.GetDirectories(sJobsDir)

        Dim iNew As Integer = 0
        Dim iOngoing As Integer = 0

        For Each sJobDir As String In jobDirs
            Dim sJobPath As String = GetJobPath(IO.Path.GetFileName(sJobDir))
            Dim sStatus As String = GetJobStatus(sJobPath)

            If sStatus = "Ongoing" Then iOngoing += 1
            If sStatus = "New" Then iNew += 1
        Next sJobDir

        Dim sText As String = "(" & iOngoing.ToString & " Ongoing Jobs"
        If iNew > 0 Then
            sText = sText & " / " & iNew.ToString & " New Jobs)"
        Else
            sText = sText & ")"
        End If
        Return sText
    End Function

    ''' <summary>
    ''' Adds the number in the current job's .unsyncd file (the same path with its extension
    ''' swapped) to the numbers in every .unsyncd file in the Outbox folder.
    ''' </summary>
    Function CalcUnSyncedCounts() As Integer
        Dim sCurrentJob As String = GetConfigSetting("CURRENTJOB")
        Dim filePath As String = IO.Path.ChangeExtension(sCurrentJob, ".unsyncd")
        Dim count As Integer = 0
        Dim sCount As String = ""
        If IO.File.Exists(filePath) Then
            sCount = ReadCompleteFile(filePath)
            count = ToInt(sCount)

        End If
        Dim aFiles() As String
        aFiles = IO.Directory.GetFiles(GetMyDaldarixFolder & "\Outbox", "*.unsyncd")
        For Each afile As String In aFiles
            sCount = ReadCompleteFile(afile)
            count = count + ToInt(sCount)
        Next
        Return count
    End Function

    Private Sub TopText(ByVal g As Graphics, ByVal sMsg As String)
        Dim iWidth As Integer
        iWidth = (Me.picBtn.Height / 2)
        Dim rect As New Rectangle(Me.picBtn.Width - iWidth, 0, iWidth, iWidth)
        Using f As New Font("Tahoma", 8, FontStyle.Regular), br As New SolidBrush(Color.White)
            ' Text starts near the top-left corner of the picture, offset by pixels(4) and
            ' pixels(1).
            g.DrawString(sMsg & " unsent form(s)", f, br, pixels(4), pixels(1))
        End Using
    End Sub

    Private Sub CornerCircle(ByVal g As Graphics, ByVal c As Color)
        Dim iWidth As Integer
        iWidth = (Me.picBtn.Height / 4)
        ' Black means the LED is off; any colour with zero RGB draws nothing, whatever its alpha.
        If c.R = 0 And c.G = 0 And c.B = 0 Then Exit Sub
        ' The diameter is a quarter of the picture height, inset pixels(2) from the top-right
        ' corner.
        Dim rect As New Rectangle(Me.picBtn.Width - iWidth - pixels(2), pixels(2), iWidth, iWidth)
        Using br As New SolidBrush(c), penRing As New Pen(Color.White, 2)
            g.FillEllipse(br, rect)
            g.DrawEllipse(penRing, rect)
        End Using
    End Sub

    ''' <summary>
    ''' Calcuate pixels from row and column and W and H.  
    ''' Width from column iw to iW. Left is iw
    ''' Height from rowH' to H.
    ''' </summary>
    Public Sub ConfigureButton(ByVal r As Integer, ByVal c As Integer, ByVal W As Integer, ByVal H As Integer, _
        ByVal sColor As String, ByVal sText As String, ByVal bScrollOut As Boolean, ByVal sCmd As String)

        ' Cleared first so only the record and select branch can turn it back on for a reused
        ' tile.
        _bRequestSymbolPreview = False


        If c = 99 Then
            If isLandscape() AndAlso Not isSplitView() Then
                c = 5
            Else
                c = 4
            End If
        End If

        Me.Top = GetRowPixel(r - 1)
        ' Only the destination is stored here; Left is set off screen further down.
        TargetLeft = GetColPixel(c - 1)
        Me.Width = GetTileWidth(W)
        ' The last column in landscape gets extra width.
        If c = 5 AndAlso isLandscape() Then Me.Width += pixels(32)
        Me.Height = GetTileWidth(H)
        ' Matches the bottom strip computed by GetRowPixel for row 99.
        If r = 99 Then Me.Height = Me.Height * 3 / 4

        Me.BackColor = GetColorFromName(sColor)

        ' Five tile widths left of zero hides the tile until something moves it toward TargetLeft.
        Me.Left = (-1 * GetTileWidth(5)) ' hide

        lblCaption.ForeColor = Color.White
        lblCaption.Text = sText

        LoadImage(sText)


        picBtn.BackColor = Me.BackColor
        lblCaption.Visible = True
        lblExtraText.Visible = False
        ' State from an earlier configuration is cleared so a reused tile shows no stale count or
        ' LED.
        _sCornerMessage = ""
        _cLED = Color.Black
        _sCmd = sCmd

        ' Restores size 11, because the record and select branch shrinks this font.
        If lblExtraText.Font.Size <> 11 Then lblExtraText.Font = New Font(lblExtraText.Font.Name, 11, lblExtraText.Font.Style)

        ' Commands containing "Farm" are relabelled Task Manager and reduced to "JobManager", so
        ' eClicked carries the plain command.
        If sCmd.StartsWith("JobManager") Then
            lblExtraText.Text = sText
            lblExtraText.Visible = True
            lblExtraText.Left = pixels(72)
            lblExtraText.Width = Me.Width
            lblExtraText.Top = Me.GetTileHeight(1) / 6
            lblExtraText.Height = pixels(60)
            lblCaption.Text = "Job Manager " & AddJobTotals()
            LoadImage("Job Manager")

            If sCmd.Contains("Farm") Then
                lblCaption.Text = "Task Manager " & AddJobTotals()
                _sCmd = "JobManager"
            End If

        ElseIf sCmd = "GPS" Then
            lblCaption.Text = "GPS"
            lblExtraText.Visible = True
            lblExtraText.Text = sText
            lblExtraText.Left = pixels(4)
            lblExtraText.Top = Me.GetTileHeight(1) / 6
            lblExtraText.Width = Me.Width
            lblExtraText.Height = pixels(60)
        ElseIf sCmd = "Sync" Then
            Dim iWaiting As Integer

            ' Message and unsent counts are shown only on tiles wider than one column.
            If _bShowWaitingMessages Then
                iWaiting = GetFileCount(GetMyDaldarixFolder() & "\Cache", "*.msg")
                If iWaiting > 0 And W > 1 Then lblCaption.Text &= " (" & iWaiting & " msgs)"
            End If

            Dim iCount As Integer = CalcUnSyncedCounts()
            If iCount > 0 And W > 1 Then
                ' picBtn_Paint draws this as the unsent-forms text.
                _sCornerMessage = iCount.ToString
            End If
        ElseIf sCmd.StartsWith("DoRecord") Or sCmd.StartsWith("DoSelect") Then
            ' On double-width tiles the name moves to the extra label right of the image. Long
            ' names without spaces are split by InsertSpaces, and the label is raised and
            ' heightened to allow wrapping.
            If W = 2 Then
                lblExtraText.Text = sText
                lblExtraText.Font = New Font(lblExtraText.Font.Name, FixedFontSize(8), lblExtraText.Font.Style)
                lblExtraText.Visible = True
                lblExtraText.Left = pixels(80)
                lblExtraText.Width = Me.Width - lblExtraText.Left
                lblExtraText.Top = picBtn.Top + pixels(30)
                If sText.Length > 10 Then
                    If Not sText.Contains(" ") Then lblExtraText.Text = InsertSpaces(sText)
                    lblExtraText.Top = picBtn.Top + pixels(10)
                    lblExtraText.Height = picBtn.Height
                End If
                lblCaption.Text = ""
            End If

            LoadSymbologyPreview(sText)
        End If

        ' A fifth of the travel distance per step, with a minimum of 5. For example, TargetLeft
        ' 200 and Width 300 give 100.
        ScrollSpeed = ((TargetLeft + Me.Width) / 5)
        If ScrollSpeed < 5 Then ScrollSpeed = 5
        Me.Visible = True
        _bClicked = False
        gbScrollOut = bScrollOut
    End Sub

    Private Sub mButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        _bClicked = True

        ' Scroll-out tiles latch as clicked, hide their image and turn dark brown. Other tiles
        ' clear the flag, so isClicked stays False.
        If gbScrollOut Then
            picBtn.Visible = False
            Me.BackColor = Color.FromArgb(128, 40, 0)
        Else
            _bClicked = False
        End If

        ' Raised for every click, with the command, the scroll-out flag and the control name.
        RaiseEvent eClicked(_sCmd, gbScrollOut, Me.Name)
    End Sub

    ''' <summary>
    ''' Wired up in New only on a PC.
    ''' </summary>
    Private Sub myLabel_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        mButton_Click(Me, e)
    End Sub

    Public Function isClicked() As Boolean
        Return _bClicked
    End Function

    ''' <summary>
    ''' Shows the picture only if one was loaded. For preview tiles it waits a tenth of a second,
    ''' then asks the listener to draw.
    ''' </summary>
    Public Sub ShowImage(ByVal bShow As Boolean)
        If bShow And picBtn.Image IsNot Nothing Then
            picBtn.Visible = True
            If _bRequestSymbolPreview Then
                pauseForSecs(0.1)
                RaiseEvent eRequestSymbolPreview(picBtn, _sCmd.Substring(9))


            End If
        Else
            picBtn.Visible = False
        End If
    End Sub


    ''' <summary>
    ''' Changes only the labels and colours; position and size stay as they were. The centred style
    ''' is light gray with black text, and the other style is dark gray with white text.
    ''' </summary>
    Public Sub ConfigureOptionButton(ByVal sText As String, ByVal bCentre As Boolean, ByVal sCmd As String)
        lblCaption.Visible = False
        lblExtraText.Visible = True
        lblExtraText.Text = sText
        _sCmd = sCmd
        If bCentre Then
            lblExtraText.Top = pixels(16)
            lblExtraText.ForeColor = Color.Black
            Me.BackColor = Color.LightGray
            lblExtraText.TextAlign = ContentAlignment.TopCenter
        Else
            lblExtraText.Top = pixels(10)
            lblExtraText.ForeColor = Color.White
            Me.BackColor = Color.FromArgb(64, 64, 64)
            lblExtraText.TextAlign = ContentAlignment.TopLeft
        End If
    End Sub

    Private Sub picBtn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picBtn.Click
        mButton_Click(sender, e)

    End Sub

    Private _sCornerMessage As String = ""
    Private _bShowWaitingMessages As Boolean = False

    Private _cLED As Color = Color.Black

    Private Sub picBtn_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picBtn.Paint
        ' The request is raised on every repaint while the flag is set.
        If _bRequestSymbolPreview Then RaiseEvent eRequestSymbolPreview(picBtn, _sCmd.Substring(9))


        ' Text is drawn before the circle, so the circle paints over it where they overlap.
        If _sCornerMessage <> "" Then TopText(e.Graphics, _sCornerMessage)
        CornerCircle(e.Graphics, _cLED)
    End Sub

    Private Sub lblExtraText_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblExtraText.ParentChanged

    End Sub

    Private Function NewFontSize(ByVal f As Font, ByVal iSize As Integer) As Font
        ' Sizes below 8 act as multipliers: a 10-point font with iSize 2 gives 20, while 8 or more
        ' is used as the point size.
        If iSize < 8 Then iSize = f.Size * iSize
        Return New Font(f.Name, iSize, f.Style)
    End Function

    Public Sub SetLED(ByVal c As Color)
        _cLED = c
        ' Refresh repaints at once so the new LED colour shows immediately; Color.Black hides it.
        picBtn.Refresh()
    End Sub

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' On a PC, lblExtraText gets a larger font and the same click handling as the tile.
        If isPC() Then
            Me.lblExtraText.Font = New Font("Tahoma", 18, FontStyle.Regular)
            Me.lblExtraText.Height = pixels(64)
            AddHandler Me.lblExtraText.Click, AddressOf myLabel_Click
        End If

        ' Cell pitch and gap are in scaled pixels; the other methods use them for layout.
        BX = pixels(116)
        BY = pixels(116)
        BXG = pixels(12)
        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
