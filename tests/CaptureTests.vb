''' <summary>Photo, sketch and scanner capture through the entry panel.</summary>
<Collection("UI")>
Public Class CaptureTests
    Implements IDisposable

    Private ReadOnly _h As New SipHost
    ''' <summary>
    ''' Each test names its capture targets under Job, and the Outbox is where the copies sent on
    ''' accept are looked for.
    ''' </summary>
    Private ReadOnly _sJob As String = Path.Combine(KMatic, "Job")
    Private ReadOnly _sOutbox As String = Path.Combine(KMatic, "Outbox")

    Public Sub New()
        FreshData()
        ' This comes after FreshData, so the folder exists for the targets each test names under
        ' it.
        Directory.CreateDirectory(_sJob)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _h.Close()
    End Sub

    Private Function Preview() As PictureBox
        Return CType(_h.Part("picPreview"), PictureBox)
    End Function

    ''' <summary>The preview holds a picture and the start button is ready again.</summary>
    Private Function Loaded(ByVal sButton As String) As Boolean
        ' sButton is the start label expected once a capture has finished: "Activate Camera" for
        ' photos, "Open Sketchpad" for sketches.
        Return Preview().Image IsNot Nothing AndAlso _h.Part("lblCameraStart").Text = sButton
    End Function

    Private Sub SavePicture(ByVal sFile As String, ByVal w As Integer, ByVal h As Integer)
        ' Plants a plain teal JPEG of a chosen size where the panel will pick it up, so that the
        ' resizing and the choice of file can be checked by size.
        Using bmp As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Teal)
            End Using
            bmp.Save(sFile, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

    <Fact>
    Public Sub CameraPhotoIsMovedToTheTargetAndCopiedToTheOutboxResizedWhenSet()
        Dim sTarget As String = Path.Combine(_sJob, "P1.jpg")
        _h.Sip.ShowCamera("Photo", "", sTarget, "Photo")
        ' The CameraApp program draws a 640 x 480 JPEG into pelritoPreview.jpg, which is what the
        ' width check below sees.
        Click(_h.Part("panelCamera"))
        Assert.True(WaitFor(Function() Loaded("Activate Camera")))
        Assert.Equal(640, Preview().Image.Width)
        _h.Accept()
        ' With no size setting, the Outbox copy matches the target byte for byte.
        Assert.Equal(File.ReadAllBytes(sTarget), File.ReadAllBytes(Path.Combine(_sOutbox, "P1.jpg")))
        ' A photo named after the field waits in temp, and SENDPHOTOSIZE makes the Outbox copy 320 wide.
        File.WriteAllText(Path.Combine(KMatic, "K-Config.txt"), "SENDPHOTOSIZE:""320"",")
        SavePicture(Path.Combine(Temp, "Photo.JPG"), 800, 600)
        _h.Sip.ShowCamera("Photo", "", Path.Combine(_sJob, "P2.jpg"), "Photo")
        Click(_h.Part("panelCamera"))
        Assert.True(WaitFor(Function() Loaded("Activate Camera")))
        _h.Accept()
        ' Each accept adds one accepted|field|value|advance entry, and the value is only the
        ' target's file name.
        Assert.Equal({"True|Photo|P1.jpg|False", "True|Photo|P2.jpg|False"}, _h.Results)
        ' 800 x 600 scaled to 320 wide keeps its 4:3 shape, giving 320 x 240, while the target
        ' keeps the full size.
        Assert.Equal(New Size(800, 600), ReadPicture(Path.Combine(_sJob, "P2.jpg")).Size)
        Assert.Equal(New Size(320, 240), ReadPicture(Path.Combine(_sOutbox, "P2.jpg")).Size)
    End Sub

    <Fact>
    Public Sub MultiPhotosGiveNumberedFilesAndACommaList()
        _h.Sip.ShowCamera("Pics", "", Path.Combine(_sJob, "M.jpg"), "Multi photos")
        ' No click is made here, so the test waits for the result to arrive on its own.
        Assert.True(WaitFor(Function() _h.Results.Count > 0))
        ' The multi camera program leaves two numbered photos. They come back named after the
        ' target M.jpg as M1.JPG and M2.JPG, with a comma after each name, the last one included.
        Assert.Equal({"True|Pics|M1.JPG,M2.JPG,|False"}, _h.Results)
        For Each sName As String In {"M1.JPG", "M2.JPG"}
            Assert.True(File.Exists(Path.Combine(_sJob, sName)))
            Assert.True(File.Exists(Path.Combine(_sOutbox, sName)))
        Next
    End Sub

    <Fact>
    Public Sub ExternalCameraTakesThePictureFromItsFolder()
        ' DCIM does not exist at first. The shots are made in Shots and moved in later, so the
        ' panel has to keep looking for the folder.
        Dim sDcim As String = Path.Combine(KMatic, "DCIM"), sShots As String = Path.Combine(KMatic, "Shots")
        Directory.CreateDirectory(sShots)
        SavePicture(Path.Combine(sShots, "picture1.jpg"), 300, 200)
        ' Older shots wait beside it, listed after it on this disk; the last by name comes in.
        SavePicture(Path.Combine(sShots, "picture01.jpg"), 200, 100)
        SavePicture(Path.Combine(sShots, "picture05.jpg"), 200, 100)
        File.WriteAllText(Path.Combine(KMatic, "K-Config.txt"), "CAMERAMODE:""External"",EXTERNALPHOTOFOLDER:""" & sDcim & "/*.jpg"",")
        ' Dialogs are collected while the folder is missing, and the last assert expects none of
        ' them.
        Dim dialogs As List(Of String) = DismissDialogs(_h)
        _h.Sip.ShowCamera("Ext", "", Path.Combine(_sJob, "E.jpg"), "Ext")
        ' The camera's folder appears, with its shots, only after a few polls.
        Pump(1200)
        Directory.Move(sShots, sDcim)
        Assert.True(WaitFor(Function() Loaded("Activate Camera")))
        ' 300 wide is picture1.jpg, which sorts last because its '1' follows the '0' of picture01
        ' and picture05. The empty folder shows that all three shots were taken out of it.
        Assert.Equal(300, Preview().Image.Width)
        Assert.Empty(Directory.GetFiles(sDcim))
        _h.Accept()
        Assert.Equal({"True|Ext|E.jpg|False"}, _h.Results)
        Assert.Equal(300, ReadPicture(Path.Combine(_sJob, "E.jpg")).Width)
        Assert.Empty(dialogs)
    End Sub

    <Fact>
    Public Sub PocketMultiPhotosKeepEachShotWithAddAndListThemAll()
        ' With this COMPANY value, Label3 keeps the current shot, adds its name to the text box
        ' and starts another capture.
        File.WriteAllText(Path.Combine(KMatic, "K-Config.txt"), "COMPANY:""MELNEDOR"",")
        _h.Sip.ShowCamera("Pics", "", Path.Combine(_sJob, "A.jpg"), "Pics")
        Click(_h.Part("panelCamera"))
        Assert.True(WaitFor(Function() Loaded("Activate Camera")))
        Click(_h.Part("Label3"))
        Assert.Equal("A.jpg, ", _h.Text1)
        Assert.True(WaitFor(Function() Loaded("Activate Camera")))
        _h.Accept()
        ' The second shot is named after the target with (1) added. Names are joined by ", " and
        ' the list ends with a comma.
        Assert.Equal({"True|Pics|A.jpg, A(1).jpg,|False"}, _h.Results)
        Assert.True(File.Exists(Path.Combine(_sOutbox, "A(1).jpg")))
    End Sub

    <Fact>
    Public Sub MarkupOpensThePadOnThePhotoAndReloadsItAfterSave()
        _h.Sip.ShowCamera("Photo", "", Path.Combine(_sJob, "P.jpg"), "Photo")
        Click(_h.Part("panelCamera"))
        Assert.True(WaitFor(Function() Loaded("Activate Camera")))
        Click(_h.Part("lnkMarkup"))
        ' Markup raises eDumpRequest once, which the host counts, and opens the pad on the photo.
        Assert.Equal(1, _h.DumpRequests)
        DrawAndSaveInThePad()
        ' The pad saves the photo at its own size, so the reloaded preview is no longer 640 wide.
        Assert.True(WaitFor(Function() Preview().Image IsNot Nothing AndAlso Preview().Image.Width <> 640))
        ' The marker the pad writes when it saves over an opened picture is gone after the reload.
        Assert.False(File.Exists(Path.Combine(Temp, "SketchMarker.txt")))
    End Sub

    <Fact>
    Public Sub SketchIsDrawnInThePadMovedToTheTargetAndReopenedLater()
        Dim sTarget As String = Path.Combine(_sJob, "S.jpg")
        _h.Sip.ShowSketch("Sketch", sTarget, "Sketch")
        Click(_h.Part("panelCamera"))
        DrawAndSaveInThePad()
        Assert.True(WaitFor(Function() Loaded("Open Sketchpad")))
        _h.Accept()
        Assert.Equal({"True|Sketch|S.jpg|False"}, _h.Results)
        Assert.True(File.Exists(Path.Combine(_sOutbox, "S.jpg")))
        ' The pad saves a new sketch as zalroRia.jpg in temp, and the file is no longer there once
        ' it has been moved to the target.
        Assert.False(File.Exists(Path.Combine(Temp, "zalroRia.jpg")))
        Dim before As DateTime = File.GetLastWriteTime(sTarget)
        ' Showing the same target again puts the saved sketch in the preview at once, before any
        ' click.
        _h.Sip.ShowSketch("Sketch", sTarget, "Sketch")
        Dim shown As Image = Preview().Image
        Assert.NotNull(shown)
        Click(_h.Part("panelCamera"))
        DrawAndSaveInThePad()
        ' The comparison is by reference: the reload after the second save puts a new Image in the
        ' preview, and the target's write time moves on.
        Assert.True(WaitFor(Function() Preview().Image IsNot shown AndAlso Preview().Image IsNot Nothing))
        Assert.True(File.GetLastWriteTime(sTarget) > before)
        _h.Accept()
        Assert.Equal("True|Sketch|S.jpg|False", _h.Results.Last)
    End Sub

    <Fact>
    Public Sub ScannerPortThatWillNotOpenSaysSoInTheTextBox()
        _h.Sip.ShowText("Scan", "", "Scan")
        _h.Sip.OpenComPort(Path.Combine(Temp, "no-such-port"))
        ' A path that is not a port fails to open, and the failure is written into the text box.
        Assert.Equal("Port Open Failed", _h.Text1)
    End Sub
End Class
