' Stand-in for the camera programs that the entry panel starts from its own folder
' (pelritoTabletCameraApp.exe, pelritoWifiCameraApp.exe, pelritoMultiCameraApp.exe): the build
' copies this one program beside zalroRia.exe under those names. It "takes" a picture by drawing a
' JPEG itself into pelritoPreview.jpg in the K-matic temp folder under the Documents folder. Started
' as the multi camera app it first leaves two numbered photos, pelritoPreview1.JPG and
' pelritoPreview2.JPG, and then writes their count into pelritoPreview.jpg.
Public Class CameraApp
    Public Shared Sub Main()
        Dim sTemp As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "K-matic", "temp")
        Dim sPreview As String = Path.Combine(sTemp, "pelritoPreview.jpg")
        If Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location).Contains("Multi") Then
            For i As Integer = 1 To 2
                TakePicture(Path.Combine(sTemp, "pelritoPreview" & i & ".JPG"), i)
            Next
            File.WriteAllText(sPreview & ".part", "2")
            File.Move(sPreview & ".part", sPreview)
        Else
            TakePicture(sPreview, 1)
        End If
    End Sub

    ''' <summary>Draws a 640 x 480 picture with the shot number and the time, written whole before it appears.</summary>
    Private Shared Sub TakePicture(ByVal sFile As String, ByVal iShot As Integer)
        Using bmp As New Bitmap(640, 480)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.SteelBlue)
                g.FillEllipse(Brushes.Gold, 220, 140, 200, 200)
                g.DrawString("Shot " & iShot & " " & DateTime.Now.ToString("HH:mm:ss"), New Font(FontFamily.GenericSansSerif, 24), Brushes.White, 20, 20)
            End Using
            Using fs As New FileStream(sFile & ".part", FileMode.Create)
                bmp.Save(fs, Imaging.ImageFormat.Jpeg)
            End Using
        End Using
        File.Delete(sFile)
        File.Move(sFile & ".part", sFile)
    End Sub
End Class
