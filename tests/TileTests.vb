Imports pelrito

''' <summary>Tiles on a host form, as the entry panel and other programs place them.</summary>
<Collection("UI")>
Public Class TileTests
    Implements IDisposable

    ''' <summary>
    ''' A fixed client size keeps the form's height, which the placement assertions read, the same
    ''' in every test.
    ''' </summary>
    Private ReadOnly _form As New Form With {.ClientSize = New Size(1000, 700)}
    ''' <summary>
    ''' WithEvents lets the Handles clauses below record the tile's eClicked and
    ''' eRequestSymbolPreview events into _clicks and _previews.
    ''' </summary>
    Private WithEvents _tile As New mButton
    ''' <summary>
    ''' Each click is stored as function and scroll-out flag joined by "|", e.g. "Menu|True", so a
    ''' test can compare the whole sequence with one array.
    ''' </summary>
    Private ReadOnly _clicks As New List(Of String)
    Private ReadOnly _previews As New List(Of String)
    Private ReadOnly _sResources As String = Path.Combine(pelritoUtils.getAppPath(), "Resources")
    ''' <summary>
    ''' Every icon PNG written by Icon is listed here so Dispose can delete it after the test.
    ''' </summary>
    Private ReadOnly _icons As New List(Of String)

    Public Sub New()
        ' FreshData runs first so the job and sync counts the tile reads start from an empty
        ' K-matic folder.
        FreshData()
        _form.Controls.Add(_tile)
        ' The form is shown because Click ignores controls whose Visible is False, and a control
        ' on a form that was never shown reports False.
        _form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _form.Close()
        _icons.ForEach(Sub(f) File.Delete(f))
    End Sub

    Private Sub Tile_eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles _tile.eClicked
        ' The sender name is not recorded; the assertions only need the function and the
        ' scroll-out flag.
        _clicks.Add(sFuction & "|" & bScrollOut)
    End Sub

    Private Sub Tile_eRequestSymbolPreview(ByRef pic As PictureBox, ByVal sFeature As String) Handles _tile.eRequestSymbolPreview
        ' pic is left unchanged, so the tests check only which features were requested.
        _previews.Add(sFeature)
    End Sub

    ''' <summary>
    ''' The one coloured corner pixel matters: after ManualConfigure with this icon, the camera test
    ''' expects the tile's back colour to equal that pixel's colour.
    ''' </summary>
    Private Sub Icon(ByVal sName As String, ByVal c As Color)
        Dim sFile As String = Path.Combine(_sResources, sName & ".PNG")
        Using bmp As New Bitmap(32, 32)
            bmp.SetPixel(0, 0, c)
            bmp.Save(sFile, Imaging.ImageFormat.Png)
        End Using
        _icons.Add(sFile)
    End Sub

    Private Function Part(ByVal sName As String) As Control
        ' Controls.Find searches the tile's whole tree and the first match is taken, so a name
        ' that is not present throws IndexOutOfRangeException instead of returning Nothing.
        Return Find(_tile, sName)
    End Function

    <Fact>
    Public Sub ConfigurePlacesColoursAndLoadsTheIcon()
        ' With a 2 by 1 size the tile is expected to start left of the form, apart from the
        ' TargetLeft it records.
        _tile.ConfigureButton(99, 99, 2, 1, "Teal", "Plain", False, "Plain")
        Assert.Equal(Color.Teal, _tile.BackColor)
        Assert.Equal(_form.Height - 86, _tile.Top)
        Assert.Equal(78, _tile.Height)
        Assert.Equal(220, _tile.Width)
        Assert.True(_tile.Left < 0)
        ' The expected TargetLeft depends on both landscape and split view, so the test reads the
        ' same two helpers.
        Assert.Equal(If(pelritoUtils.isLandscape() AndAlso Not pelritoUtils.isSplitView(), 14 + 4 * 116, 14 + 3 * 116), _tile.TargetLeft)
        Icon("Camera", Color.FromArgb(255, 10, 200, 30))
        ' Unlike ConfigureButton, ManualConfigure is expected to place the tile directly and take
        ' its colour and picture from the icon written just before.
        _tile.ManualConfigure(2, 1, "Camera", "TakePhoto")
        Assert.Equal(New Point(14, 116), _tile.Location)
        Assert.Equal(Color.FromArgb(255, 10, 200, 30), _tile.BackColor)
        Assert.NotNull(CType(Part("picBtn"), PictureBox).Image)
        Assert.Equal("Camera", Part("lblCaption").Text)
    End Sub

    <Fact>
    Public Sub JobManagerGpsSyncAndRecordVariants()
        Dim sJobs As String = Path.Combine(KMatic, "MobileData")
        For Each sJob As String In {"J1", "J2", "J3", "J4"}
            Directory.CreateDirectory(Path.Combine(sJobs, sJob))
        Next
        File.WriteAllText(Path.Combine(sJobs, "J1", "J1.STS"), "")
        File.WriteAllText(Path.Combine(sJobs, "J2", "J2.STS"), "")
        File.WriteAllText(Path.Combine(sJobs, "J3", "J3.FIN"), "")
        _tile.ConfigureButton(1, 1, 2, 1, "Blue", "Site A", False, "JobManager")
        ' J1 and J2 have .STS files and count as ongoing, J3 has .FIN and is not counted, and J4
        ' with no status file is the one new job.
        Assert.Equal("Job Manager (2 Ongoing Jobs / 1 New Jobs)", Part("lblCaption").Text)
        _tile.ConfigureButton(1, 1, 2, 1, "Blue", "Site A", False, "JobManagerFarm")
        Assert.Equal("Task Manager (2 Ongoing Jobs / 1 New Jobs)", Part("lblCaption").Text)
        ' The tile was last set up as JobManagerFarm, yet the click is expected to raise plain
        ' "JobManager".
        Click(_tile)
        Assert.Equal({"JobManager|False"}, _clicks)

        _tile.ConfigureButton(1, 1, 2, 1, "Blue", "12 satellites", False, "GPS")
        Assert.Equal("GPS", Part("lblCaption").Text)
        Assert.Equal("12 satellites", Part("lblExtraText").Text)

        ' CURRENTJOB points at J1, so the count is J1.unsyncd plus both Outbox files: 3 + 2 + 4 =
        ' 9.
        File.WriteAllText(Path.Combine(KMatic, "K-Config.txt"), "CURRENTJOB:""" & Path.Combine(sJobs, "J1", "J1.JFL") & """,")
        File.WriteAllText(Path.Combine(sJobs, "J1", "J1.unsyncd"), "3")
        File.WriteAllText(Path.Combine(KMatic, "Outbox", "a.unsyncd"), "2")
        File.WriteAllText(Path.Combine(KMatic, "Outbox", "b.unsyncd"), "4")
        _tile.ConfigureButton(1, 1, 2, 1, "Blue", "Sync", False, "Sync")
        Assert.Equal(9, _tile.CalcUnSyncedCounts())

        Icon("FeaturePreview", Color.White)
        ' For a DoRecord function the feature name is expected in lblExtraText split into words,
        ' with lblCaption left empty.
        _tile.ConfigureButton(1, 1, 2, 1, "Green", "TreeRowSurvey", False, "DoRecord:TreeRowSurvey")
        Assert.Equal("Tree Row Survey", Part("lblExtraText").Text)
        Assert.Equal("", Part("lblCaption").Text)
        _tile.ShowImage(True)
        Assert.Contains("TreeRowSurvey", _previews)
        Pump(100)
        ' Repeated requests are allowed, but after pumping every request must still name the same
        ' feature.
        Assert.Equal({"TreeRowSurvey"}, _previews.Distinct())
    End Sub

    <Fact>
    Public Sub ScrollOutTilesStayClickedAndDarken()
        _tile.ConfigureButton(1, 1, 1, 1, "Blue", "Menu", True, "Menu")
        Click(_tile)
        Assert.True(_tile.isClicked())
        ' A clicked scroll-out tile is expected to stay clicked, take this colour and hide its
        ' picture.
        Assert.Equal(Color.FromArgb(128, 40, 0), _tile.BackColor)
        Assert.False(Part("picBtn").Visible)
        _tile.ManualConfigure(1, 1, "Back", "Cancel")
        ' Click skips hidden controls, so this step also checks that ManualConfigure shows picBtn
        ' again; the Cancel click is expected to clear the clicked state.
        Click(Part("picBtn"))
        Assert.False(_tile.isClicked())
        Assert.Equal({"Menu|True", "Cancel|False"}, _clicks)
    End Sub

    <Fact>
    Public Sub LedLightsTheCornerAndBlackTurnsItOff()
        _tile.ManualConfigure(1, 1, "Status", "Status")
        Dim pic As Control = Part("picBtn")
        Dim iLed As Integer = pic.Height \ 4
        ' The LED centre is inset by pixels(2) plus half of iLed from the top and right; e.g. a
        ' 200 by 100 picture gives iLed 25 and, if pixels(2) were 2, the point (186, 14).
        Dim corner As New Point(pic.Width - pelritoUtils.pixels(2) - iLed \ 2, pelritoUtils.pixels(2) + iLed \ 2)
        _tile.SetLED(Color.Lime)
        Assert.Equal(Color.Lime.ToArgb, Snapshot(pic).GetPixel(corner.X, corner.Y).ToArgb)
        _tile.SetLED(Color.Black)
        ' Black is expected to switch the LED off; the test only requires that the corner is no
        ' longer lime.
        Assert.NotEqual(Color.Lime.ToArgb, Snapshot(pic).GetPixel(corner.X, corner.Y).ToArgb)
    End Sub

    Private Function Snapshot(ByVal ctl As Control) As Bitmap
        Dim bmp As New Bitmap(ctl.Width, ctl.Height)
        ctl.DrawToBitmap(bmp, New Rectangle(0, 0, ctl.Width, ctl.Height))
        Return bmp
    End Function

    <Fact>
    Public Sub OptionButtonShowsItsTextAndRaisesItsCommand()
        _tile.ConfigureOptionButton("Centred", True, "OptA")
        Dim lbl As Label = CType(Part("lblExtraText"), Label)
        ' A selected option is expected to show light grey with black, top-centred text and a
        ' hidden caption.
        Assert.Equal({"Centred", "LightGray", "Black", "TopCenter"}, {lbl.Text, _tile.BackColor.Name, lbl.ForeColor.Name, lbl.TextAlign.ToString})
        Assert.False(Part("lblCaption").Visible)
        _tile.ConfigureOptionButton("Left", False, "OptB")
        ' An unselected option is expected to switch to dark grey with white, top-left text.
        Assert.Equal({Color.FromArgb(64, 64, 64), Color.White}, {_tile.BackColor, lbl.ForeColor})
        Assert.Equal(ContentAlignment.TopLeft, lbl.TextAlign)
        ' The click goes to the label rather than the tile, and the last configured command, OptB,
        ' is expected with scroll-out False.
        Click(lbl)
        Assert.Equal({"OptB|False"}, _clicks)
    End Sub
End Class
