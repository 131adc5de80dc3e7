Imports pelrito

''' <summary>The sketch pad, driven through Form1's own handlers and its saved file.</summary>
<Collection("UI")>
Public Class SketchPadTests
    ''' <summary>
    ''' A pad started without a picture saves to zalroRia.jpg. When it saves over an opened picture,
    ''' it writes that picture's path into the marker instead.
    ''' </summary>
    Private ReadOnly _sJPG As String = Path.Combine(Temp, "zalroRia.jpg")
    Private ReadOnly _sMarker As String = Path.Combine(Temp, "SketchMarker.txt")

    Public Sub New()
        FreshData()
    End Sub

    Private Function StartPad(ByVal ParamArray args() As String) As Form
        ' The arguments go to Form1 as its start arguments, and a picture path opens that picture.
        ' Drawing waits until picSketch is enabled.
        Dim f As New Form1(args)
        f.Show()
        Assert.True(WaitFor(Function() Find(f, "picSketch").Enabled))
        Return f
    End Function

    Private Function Sketch(ByVal f As Form) As Control
        Return Find(f, "picSketch")
    End Function

    ''' <summary>Opens the options with the tools icon when they are hidden, then taps the button.</summary>
    Private Sub Menu(ByVal f As Form, ByVal sButton As String)
        If Not Find(f, "panelOptions").Visible Then Click(Find(f, "picTools"))
        Click(Find(f, sButton))
    End Sub

    Private Sub SetMode(ByVal f As Form, ByVal sMode As String)
        ' Each press of btnArrows moves to the next mode, so pressing until the label matches
        ' reaches any mode. picTools then hides the options again.
        Do Until Find(f, "btnArrows").Text = "Mode:" & sMode
            Menu(f, "btnArrows")
        Loop
        Click(Find(f, "picTools"))
    End Sub

    Private Function SaveAndRead(ByVal f As Form, Optional ByVal sFile As String = Nothing) As Bitmap
        ' Saving closes and disposes the form. With sFile left as Nothing, the default
        ' zalroRia.jpg is read.
        Menu(f, "btnSave")
        Assert.True(f.IsDisposed)
        Return ReadPicture(If(sFile, _sJPG))
    End Function

    <Fact>
    Public Sub BlankPadSavesAWhiteSmokeJpegWithoutMarker()
        Dim f As Form = StartPad()
        Dim sz As Size = Sketch(f).Size
        Dim bmp As Bitmap = SaveAndRead(f)
        Assert.Equal(sz, bmp.Size)
        Dim c As Color = bmp.GetPixel(sz.Width \ 2, sz.Height \ 2)
        ' WhiteSmoke has 245 in each channel, and the range allows for JPEG error.
        Assert.InRange(CInt(c.R), 240, 250)
        Assert.False(File.Exists(_sMarker))
    End Sub

    <Fact>
    Public Sub OpenedPictureIsCentreCroppedAndSavedOverWithMarker()
        ' A very wide picture: blue outer quarters and a red middle. A centre crop to the pad's
        ' shape keeps only red at the pad's left edge; a stretch would show blue there.
        Dim sPic As String = Path.Combine(KMatic, "wide.jpg")
        Using src As New Bitmap(4000, 500)
            Using g As Graphics = Graphics.FromImage(src)
                g.Clear(Color.Blue)
                g.FillRectangle(Brushes.Red, 1000, 0, 2000, 500)
            End Using
            src.Save(sPic, Imaging.ImageFormat.Jpeg)
        End Using
        Dim f As Form = StartPad(sPic)
        Dim h As Integer = Sketch(f).Height
        Stroke(Sketch(f), 20, 20, 120, 20)
        Dim bmp As Bitmap = SaveAndRead(f, sPic)
        Dim c As Color = bmp.GetPixel(5, h \ 2)
        Assert.True(c.R > 200 AndAlso c.B < 60, c.ToString)
        ' The stroke from (20,20) to (120,20) darkens the point (70,20) on it.
        Assert.True(bmp.GetPixel(70, 20).GetBrightness < 0.3)
        ' The picture is saved back over its own file, and the marker holds its path.
        Assert.Equal(sPic, File.ReadAllText(_sMarker))
        Assert.False(File.Exists(_sJPG))
    End Sub

    <Fact>
    Public Sub FreehandDrawsAlongTheStroke()
        Dim f As Form = StartPad()
        Stroke(Sketch(f), 100, 100, 300, 100)
        Dim bmp As Bitmap = SaveAndRead(f)
        ' Points on the line are dark, and 20 px below it stays near white.
        Assert.True(bmp.GetPixel(150, 100).GetBrightness < 0.3)
        Assert.True(bmp.GetPixel(250, 100).GetBrightness < 0.3)
        Assert.True(bmp.GetPixel(200, 120).GetBrightness > 0.9)
    End Sub

    <Fact>
    Public Sub ArrowHeadSitsAtThePressPoint()
        Dim f As Form = StartPad()
        SetMode(f, "Arrow")
        Stroke(Sketch(f), 300, 300, 600, 300)
        Dim bmp As Bitmap = SaveAndRead(f)
        ' The arrow scales with the screen. On a 1920-wide working area dLen is 19.2, so x =
        ' CInt(317.28) = 317 and dy = CInt(9.6) = 10.
        Dim dLen As Double = Screen.PrimaryScreen.WorkingArea.Width / 100
        ' Halfway along each wing, from the tip toward a point 1.8 dLen back and dLen aside.
        Dim x As Integer = CInt(300 + 0.9 * dLen), dy As Integer = CInt(dLen / 2)
        Assert.True(IsOrange(bmp.GetPixel(x, 300 - dy)), "upper wing")
        Assert.True(IsOrange(bmp.GetPixel(x, 300 + dy)), "lower wing")
        Assert.True(IsOrange(bmp.GetPixel(450, 300)), "shaft")
        Assert.False(IsOrange(bmp.GetPixel(CInt(600 - 0.9 * dLen), 300 - dy)), "no head at the release point")
    End Sub

    <Fact>
    Public Sub TextStampIsCentredOnTheTapAndListsTheStandardTexts()
        Directory.CreateDirectory(Path.Combine(KMatic, "Cache"))
        ' Keys starting with _ and empty values are left out, so the list is Hello World, Pump and
        ' then <Other>.
        File.WriteAllText(Path.Combine(KMatic, "Cache", "Current.jsn"), "{Site:""Hello World"",_STYLE:""Bold"",Empty:"""",Unit:""Pump""}")
        Dim f As Form = StartPad()
        SetMode(f, "Text")
        Dim cbo As ComboBox = CType(Find(f, "cboText"), ComboBox)
        Assert.True(Find(f, "PanelText").Visible)
        Assert.Equal({"Hello World", "Pump", "<Other>"}, cbo.Items.Cast(Of String).ToArray)
        cbo.SelectedIndex = 0
        ' A press and release at the same point stamps the text there.
        Stroke(Sketch(f), 400, 300, 400, 300)
        Dim bmp As Bitmap = SaveAndRead(f)
        ' A 400 x 30 band around y 300 is scanned for orange to find the stamp's edges. Their
        ' midpoint must lie within 4 px of the tap at x 400.
        Dim iLeft As Integer = 999, iRight As Integer = 0
        For x As Integer = 200 To 600
            For y As Integer = 285 To 315
                If IsOrange(bmp.GetPixel(x, y)) Then
                    iLeft = Math.Min(iLeft, x)
                    iRight = Math.Max(iRight, x)
                End If
            Next
        Next
        Assert.True(iRight - iLeft > 40, "box width " & (iRight - iLeft))
        Assert.InRange((iLeft + iRight) \ 2, 396, 404)
    End Sub

    <Fact>
    Public Sub OtherTextTypedOnTheEntryPanelJoinsTheListSelected()
        Dim f As Form = StartPad()
        SetMode(f, "Text")
        Dim cbo As ComboBox = CType(Find(f, "cboText"), ComboBox), sip As Control = Find(f, "mySIP")
        ' Without Current.jsn only <Other> is listed. Choosing it opens mySIP, and the accepted
        ' text is capitalised, put before <Other> and selected.
        cbo.SelectedIndex = 0
        Assert.True(sip.Visible)
        Type(sip, "gate")
        Click(Find(sip, "mButtonAccept"))
        Assert.False(sip.Visible)
        Assert.Equal({"Gate", "<Other>"}, cbo.Items.Cast(Of String).ToArray)
        Assert.Equal("Gate", cbo.SelectedItem)
        cbo.SelectedIndex = 1
        Type(sip, "x")
        ' Cancel on <Other> closes the panel and adds nothing.
        Click(Find(sip, "mButtonCancel"))
        Assert.False(sip.Visible)
        Assert.Equal({"Gate", "<Other>"}, cbo.Items.Cast(Of String).ToArray)
        f.Close()
    End Sub

    <Fact>
    Public Sub CrosshairIsCentredOnThePressPoint()
        Dim f As Form = StartPad()
        SetMode(f, "Xhair")
        ' The drag ends elsewhere, but the mark sits at the press point: a ring 25 px out, a tick
        ' 40 px below and an open centre.
        Stroke(Sketch(f), 300, 300, 500, 400)
        Dim bmp As Bitmap = SaveAndRead(f)
        Assert.True(IsOrange(bmp.GetPixel(325, 300)), "ring")
        Assert.True(IsOrange(bmp.GetPixel(300, 340)), "tick")
        Assert.False(IsOrange(bmp.GetPixel(300, 300)), "open centre")
        ' Nothing is drawn at the release point.
        Assert.False(IsOrange(bmp.GetPixel(500, 400)))
    End Sub

    <Fact>
    Public Sub ToolsIconTogglesOptionsAndModeButtonCycles()
        Dim f As Form = StartPad()
        Dim panel As Control = Find(f, "panelOptions"), btn As Control = Find(f, "btnArrows")
        Click(Find(f, "picTools"))
        Assert.True(panel.Visible)
        ' Clicking the options panel itself also hides it.
        Click(panel)
        Assert.False(panel.Visible)
        Dim modes As New List(Of String)
        For i As Integer = 1 To 4
            Menu(f, "btnArrows")
            modes.Add(btn.Text & If(Find(f, "PanelText").Visible, "+list", ""))
        Next
        ' Starting from Free the cycle runs Arrow, Text, Xhair and back to Free, and only Text
        ' shows the text list.
        Assert.Equal({"Mode:Arrow", "Mode:Text+list", "Mode:Xhair", "Mode:Free"}, modes.ToArray)
        f.Close()
    End Sub

    <Fact>
    Public Sub ClearWipesTheStrokesAndHidesTheOptions()
        Dim f As Form = StartPad()
        Stroke(Sketch(f), 100, 100, 300, 100)
        Menu(f, "btnClear")
        Assert.False(Find(f, "panelOptions").Visible)
        Dim bmp As Bitmap = SaveAndRead(f)
        ' Clear wipes the stroke, so its midpoint saves near white.
        Assert.True(bmp.GetPixel(200, 100).GetBrightness > 0.9)
    End Sub

    <Fact>
    Public Sub CancelClosesAndWritesNothing()
        Dim f As Form = StartPad()
        Stroke(Sketch(f), 100, 100, 300, 100)
        Menu(f, "btnClose")
        Assert.True(f.IsDisposed)
        ' Closing writes nothing to temp, neither the JPEG nor the marker.
        Assert.Empty(Directory.GetFiles(Temp))
    End Sub
End Class
