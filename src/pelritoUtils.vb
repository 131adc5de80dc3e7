Imports System.Threading.Thread
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography



Public Class pelritoUtils


    Shared Function GetAppArea(ByVal bHeight As Boolean) As Integer
        GetAppArea = 0
        Dim sScreen As String = ""
        If isPC() Then sScreen = GetConfigSetting("SCREENSIZE")

        If bHeight = True Then
            If sScreen = "" Then
                Return System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
            End If
            Return getCSVFieldI(1, sScreen)
        End If

        'Widht now

        If sScreen = "" Then
            Return System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
        End If
        Return getCSVFieldI(0, sScreen)
    End Function


    Shared Function isMETesting() As Boolean
        If isPC() = False Then Return False
        Return getAppPath.Contains("Release")
    End Function


    Shared Function isLandscape() As Boolean
        Dim r As System.Drawing.Rectangle
        r = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
        If r.Width > System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height Then Return True
        Return False
    End Function

    Shared Function hasKeyboard() As Boolean
        If isPC() = True Then Return False
        Return isLandscape()
    End Function

    Shared Function isSplitView() As Boolean
        If isPC() = False Then Return False
        If isLandscape() = False Then Return False
        If System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width < 800 Then Return False
        Return True
    End Function

    Shared Function GetColorFromName(ByVal sColor As String) As System.Drawing.Color
        Select Case sColor

            Case "Black" : Return System.Drawing.Color.Black
            Case "White" : Return System.Drawing.Color.White
            Case "Gray" : Return System.Drawing.Color.Gray
            Case "Red" : Return System.Drawing.Color.Red
            Case "Green" : Return System.Drawing.Color.Green
            Case "Blue" : Return System.Drawing.Color.Blue
            Case "Yellow" : Return System.Drawing.Color.Yellow
            Case "Purple" : Return System.Drawing.Color.Purple
            Case "Cyan" : Return System.Drawing.Color.Cyan
            Case "Fushia" : Return System.Drawing.Color.Fuchsia
            Case "Navy" : Return System.Drawing.Color.Navy
            Case "Teal" : Return System.Drawing.Color.Teal
            Case "Lime" : Return System.Drawing.Color.Lime
            Case "Olive" : Return System.Drawing.Color.Olive
            Case "Maroon" : Return System.Drawing.Color.Maroon
            Case "Silver" : Return System.Drawing.Color.Silver
            Case "Daldarix" : Return System.Drawing.Color.FromArgb(255, 80, 0)

        End Select
        Return System.Drawing.Color.Yellow

    End Function
    Shared Function PixFactor(Optional ByVal Setfactor As Integer = 0) As Integer

        Dim rv As Integer = 1

        If Setfactor > 0 Then
            rv = Setfactor
        End If

        Return rv
    End Function


    Shared Sub PlaySoundFile(ByVal soundFile As String)

        If soundFile.IndexOf("\") < 0 Then soundFile = GetMyMobileResourcesFile(soundFile)
        Try


            If isPC() = True Then
                W32_PlaySound(soundFile, IntPtr.Zero, &H20000)
            Else
                WCE_PlaySound(soundFile, IntPtr.Zero, &H20000)
            End If
        Catch

        End Try

    End Sub


    Private Declare Function WCE_PlaySound Lib "CoreDll.dll" Alias _
     "PlaySound" (ByVal szSound As String, ByVal hMod As IntPtr, _
     ByVal flags As Integer) As Integer

    Private Declare Function W32_PlaySound Lib "winmm.dll" Alias _
     "PlaySoundA" (ByVal lpszName As String, ByVal hModule As IntPtr, _
     ByVal flags As Integer) As Integer


    Shared Sub pauseForSecs(ByVal dSecs As Double)
        If dSecs < 1 Then
            Application.DoEvents()
            Exit Sub
        End If

        Dim dTimeNow As DateTime = DateTime.Now
        Dim dTimeLater As DateTime
        Dim dElapsedTime As TimeSpan

        Do
            Application.DoEvents()

            dTimeLater = DateTime.Now

            dElapsedTime = dTimeLater.Subtract(dTimeNow)

        Loop Until dElapsedTime.TotalSeconds >= dSecs


    End Sub

    Public Shared Function pixels(ByVal iHiResPixels As Integer) As Integer
        If System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width < 350 Then
            Return iHiResPixels / 2
        End If
        Return iHiResPixels
    End Function


    Public Shared Function isHighResMobile() As Boolean
        ' Returns TRUE if running in Windows mobile on a high resolution screen
        Dim myOSVersion As OperatingSystem = System.Environment.OSVersion
        If myOSVersion.Platform <> PlatformID.WinCE Then Return False
        If pixels(2) <> 2 Then Return False
        Return True

    End Function

    Shared Function GetMyMobileResourcesFile(ByVal sFile As String) As String
        Dim sLowresResources As String
        If pixels(2) = 2 Then
        Else
            sLowresResources = getAppPath() & "\LowResResources\" & sFile
            If File.Exists(sLowresResources) = True Then Return sLowresResources
        End If
        Return getAppPath() & "\Resources\" & sFile
    End Function

    Shared Sub PowerGPRS(ByVal iPowerMode As Integer)
        'Runs an EXE file to switch the phone's GPRS Radio on/off
        'iPowerMode=1 => Switch on
        '0=>switch off
        '-1 => Reset, by switching it off and then on again
        Dim sEXE As String
        sEXE = getAppPath() & "\WWANRadioPower.exe"
        If iPowerMode = 1 Then
            StartNewApp(sEXE, "-a on", True, False, True)
        ElseIf iPowerMode = 0 Then
            StartNewApp(sEXE, "-a off", True, False, True)
        ElseIf iPowerMode = -1 Then
            StartNewApp(sEXE, "-a off", True, True, True)
            pauseForSecs(2)
            StartNewApp(sEXE, "-a on", True, True, True)
        End If
    End Sub

    Shared Function ToDate(ByVal sVal As String) As DateTime
        Dim d As DateTime = DateTime.Now.AddYears(-1)
        Try
            d = Convert.ToDateTime(sVal)
        Catch ex As Exception

        End Try
        Return d
    End Function

    Private Sub FileReadEg(ByVal sFile As String)

        Dim strLine As String
        'Open the file
        Dim objStreamReader As New StreamReader(sFile)
        'Loop until end of file
        Do

            'Read one line
            strLine = objStreamReader.ReadLine()

            'Check if end of file is reached
            If strLine Is Nothing Then
                Exit Do
            End If

        Loop Until strLine Is Nothing
        'Close the StreamReader object
        objStreamReader.Close()

    End Sub

    Shared Sub WriteCompleteFile(ByVal sFile As String, ByVal sContents As String)
        Dim objStreamWriter As New StreamWriter(sFile)
        objStreamWriter.Write(sContents)
        objStreamWriter.Close()
    End Sub
    Shared Function ReadCompleteFile(ByVal sFile As String) As String
        Dim sCon As String = ""

        If File.Exists(sFile) = False Then Return sCon

        Dim objStreamReader As New StreamReader(sFile)
        sCon = objStreamReader.ReadToEnd
        objStreamReader.Close()
        Return sCon
    End Function

    Shared Function AppendToFile(ByVal sFile As String, ByVal sLine As String) As Boolean
        Try
            Dim objStreamWriter As New StreamWriter(sFile, True)
            objStreamWriter.WriteLine(sLine)
            objStreamWriter.Close()
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Shared Function ReadAllLines(ByVal sFile As String) As List(Of String)
        ReadAllLines = New List(Of String)
        If File.Exists(sFile) = False Then Exit Function

        Dim strLine As String
        'Open the file
        Dim objStreamReader As New StreamReader(sFile)
        'Loop until end of file
        Do

            'Read one line
            strLine = objStreamReader.ReadLine()

            'Check if end of file is reached
            If strLine Is Nothing Then
                Exit Do
            End If

            ReadAllLines.Add(strLine)

        Loop Until strLine Is Nothing
        'Close the StreamReader object
        objStreamReader.Close()
    End Function

    Shared Function isPC() As Boolean
        Dim myOSVersion As OperatingSystem = System.Environment.OSVersion
        If myOSVersion.Platform = PlatformID.WinCE Then Return False
        Return True
    End Function
    Shared Function getAppPath() As String

        Dim strEXE As String
        strEXE = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName)
        strEXE.Trim("\"c)
        Return strEXE


    End Function
    Shared Function getCharCount(ByVal sStr As String, ByVal sChar As String) As Integer
        getCharCount = 0
        Dim iPos As Integer
        iPos = sStr.IndexOf(sChar, 0) 'Finds the first occurence
        While iPos >= 0
            getCharCount += 1
            iPos = sStr.IndexOf(sChar, iPos + 1)
        End While
    End Function

    Shared Function getCSVField(ByVal iField As Integer, ByVal strline As String, Optional ByVal delim As String = ",") As String
        Dim start As Integer = -1
        getCSVField = ""
        For i = 1 To iField
            'finding the required field
            start = strline.IndexOf(delim, start + 1)
            If start = -1 Then
                Exit Function
            End If

        Next
        'finding the end of the required field
        Dim endPos As Integer = strline.IndexOf(delim, start + 1)
        If endPos = -1 Then
            endPos = strline.Length 'this must be the last field
        End If

        getCSVField = strline.Substring(start + 1, endPos - start - 1)

    End Function
    Shared Function getCSVRemainingFields(ByVal iField As String, ByVal strLine As String, Optional ByVal delim As String = ",") As Object
        Dim start As Integer = -1
        getCSVRemainingFields = ""

        For i As Integer = 1 To iField
            'finding the required field
            start = strLine.IndexOf(delim, start + 1)
            If start = -1 Then
                Return ""
            End If
        Next

        Return strLine.Substring(start + 1) 'leaves the remaining line from ths desired field
    End Function

    Shared Function getCSVFieldN(ByVal iField As Integer, ByVal strline As String, Optional ByVal delim As String = ",") As Double
        Try
            Dim str As String = getCSVField(iField, strline, delim)
            If str = "" Then Return 0
            getCSVFieldN = Convert.ToDouble(str)
        Catch
            getCSVFieldN = 0
        End Try
    End Function

    Shared Function getCSVFieldI(ByVal iField As Integer, ByVal strline As String, Optional ByVal delim As String = ",") As Integer
        Try
            Dim str As String = getCSVField(iField, strline, delim)
            If str = "" Then Return 0
            getCSVFieldI = ToInt(str)
        Catch
            getCSVFieldI = 0
        End Try
    End Function

    Shared Function StartNewApp(ByVal strEXE As String, ByVal strArg As String, Optional bCheckexists As Boolean = True, Optional bWait As Boolean = False, Optional bMinimized As Boolean = False) As Boolean
        If bCheckexists AndAlso System.IO.File.Exists(strEXE) = False Then Return False
        ' The started program finds its own folder, and the files beside it, from this path.
        strEXE = strEXE.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        Dim startInfo As New ProcessStartInfo
        startInfo.FileName = strEXE
        startInfo.Arguments = strArg
        startInfo.WorkingDirectory = System.IO.Path.GetDirectoryName(strEXE)
        Try
            Dim proc As Process = Process.Start(startInfo)
            If bWait Then proc.WaitForExit()
        Catch
            Return False
        End Try

        Return True

    End Function

    Shared Function ToInt(ByVal sVal As String) As Integer
        Dim val As Integer = 0
        Try
            If sVal = "" Then Return 0
            val = Convert.ToInt32(sVal)

        Catch ex As Exception

        End Try
        Return val
    End Function

    Shared Function ToLong(ByVal sVal As String) As Long
        Dim val As Long = 0
        Try
            If sVal = "" Then Return 0
            val = Convert.ToInt64(sVal)

        Catch ex As Exception

        End Try
        Return val
    End Function

    Shared Function ToDouble(ByVal sVal As String) As Double
        Dim val As Double = 0
        Try
            If sVal = "" Then Return 0
            val = Convert.ToDouble(sVal)

        Catch ex As Exception

        End Try
        Return val
    End Function

    Shared Function UpdateJSONField(ByVal sFieldName As String, ByVal sNewValue As String, ByVal sJSON As String) As String

        ' e.g. {AA:"123",BB:"234"} => {AA:"newvalue",BB:"234}
        Dim sNewJSON As String = sJSON
        If sFieldName = "" Then
            Return ""
        End If

        Dim bIsTheLast As Boolean
        Dim sEntry As String = "," & sFieldName & ":"
        sJSON = "," & sJSON

        Dim startpos As Integer = sJSON.IndexOf(sEntry)
        If startpos = -1 Then
            startpos = sJSON.ToLower.IndexOf(sEntry.ToLower)
        End If

        If startpos > -1 Then
            Dim begin As Integer = sJSON.IndexOf("""", startpos + 1)
            Dim endPos As Integer = sJSON.IndexOf("""", begin + 1)
            If endPos > 0 Then
                sNewJSON = sJSON.Substring(0, startpos) & sJSON.Substring(endPos + 1)
            End If
        End If


        If sNewJSON.EndsWith("},") = True Then
            sNewJSON = sNewJSON.Substring(0, sNewJSON.Length - 2)
            bIsTheLast = True
        End If

        sNewJSON &= "," & sFieldName & ":" + """" + sNewValue + """"
        If bIsTheLast = True Then sNewJSON &= "},"
        Return sNewJSON.TrimStart(","c)

    End Function
    Shared Function ExtractJSONfield(ByVal sField As String, ByVal sJSON As String) As String
        If sField = "" Then Return ""
        sField = "," & sField & ":"
        sJSON = "," & sJSON.Replace(Environment.NewLine, "").Trim("{"c)


        Dim startpos As Integer = sJSON.IndexOf(sField)
        If startpos = -1 Then
            startpos = sJSON.ToLower.IndexOf(sField.ToLower)
        End If
        If startpos = -1 Then Return ""
        startpos = startpos + sField.Length
        Dim begin As Integer = sJSON.IndexOf("""", startpos + 1)
        If begin = -1 Then Return ""
        Dim value As String = sJSON.Substring(startpos + 1, begin - startpos - 1)
        Return value
    End Function

    Shared Function ExtractJSONFieldNames(ByVal sJSON As String) As List(Of String)
        Dim desc As New List(Of String)
        Dim startpos As Integer = 0
        If sJSON.StartsWith("{") = True Then startpos = 1
        Do
            Dim p As Integer = sJSON.IndexOf(":", startpos)
            If p = -1 Then Exit Do
            Dim s As String = sJSON.Substring(startpos, p - startpos)
            desc.Add(s)
            startpos = sJSON.IndexOf("""" & ",", p)
            If startpos = -1 Then Exit Do
            startpos = startpos + 2
        Loop
        Return desc
    End Function

    Shared Function ExtractJSONRemainingfields(ByVal sField As String, ByVal sJSON As String) As String

        Dim startpos As Integer = sJSON.IndexOf(sField & ":")
        If startpos = -1 Then
            startpos = sJSON.ToLower.IndexOf(sField.ToLower & ":")
        End If
        If startpos = -1 Then Return ""
        startpos = startpos + sField.Length + 1
        Dim begin As Integer = sJSON.IndexOf("""", startpos + 1)
        If begin = -1 Then Return ""
        Dim value As String = sJSON.Substring(begin + 2)
        Return value
    End Function

    Shared Function ExtractJSONListOfPhotos(ByVal sJSON As String) As List(Of String)

        'Return List of expected project jobdata photo names in Ascending order as in 001.jpg...
        ExtractJSONListOfPhotos = New List(Of String)

        Dim iStartpos As Integer = 0
        Dim iEndPos As Integer = 0
        Do
            iEndPos = sJSON.IndexOf(".JPG", iEndPos)  'get the first photo name
            If iEndPos = -1 Then Exit Do
            iEndPos = iEndPos + 4

            Dim s As String = sJSON.Substring(0, iEndPos - iStartpos)
            Dim iQuotePos As Integer = s.LastIndexOf("""")
            If iQuotePos = -1 Then Exit Do
            s = s.Substring(iQuotePos + 1)
            ExtractJSONListOfPhotos.Add(s)
        Loop

    End Function
    Shared Function RemoveJSONfield(ByVal sField As String, ByVal sJSON As String) As String
        'e.g. {AA:"12",BB:"23",CC:"45"} removing BB yields {AA:"12",CC:"45"}
        sJSON = "," & sJSON
        Dim startpos As Integer = sJSON.IndexOf("," & sField & ":")
        If startpos = -1 Then
            startpos = sJSON.ToLower.IndexOf("," & sField.ToLower & ":")
        End If
        If startpos = -1 Then Return sJSON.Substring(1)
        Dim fpos As Integer = startpos + ("," & sField & ":").Length
        Dim begin As Integer = sJSON.IndexOf("""", fpos + 1)
        If begin = -1 Then Return ""
        Dim value As String = sJSON.Substring(0, startpos) & sJSON.Substring(begin + 1)
        Return value.TrimStart(","c)

    End Function

    Shared Function ReplaceJSONfield(ByVal sField As String, ByVal sNewVal As String, ByVal sJSON As String) As String
        sJSON = "," & sJSON
        Dim sSearch As String = "," & sField & ":"
        Dim startpos As Integer = sJSON.IndexOf(sSearch)
        If startpos = -1 Then
            startpos = sJSON.ToLower.IndexOf(sSearch.ToLower)
        End If

        If startpos = -1 Then
            'field not yet defined , so we have to insert it
            Dim p As Integer = sJSON.IndexOf("}")
            If p = -1 Then Return sJSON.TrimStart(","c)
            Dim rest As String = sJSON.Substring(p)
            sJSON = sJSON.Substring(0, p) & "," & sField & ":""" & sNewVal & """" & rest
            Return sJSON.TrimStart(","c)
        End If
        Dim fpos As Integer = startpos + sSearch.Length
        Dim begin As Integer = sJSON.IndexOf("""", fpos + 1)
        If begin = -1 Then Return ""

        sJSON = sJSON.Substring(0, startpos) & "," & sField & ":""" & sNewVal & """" & sJSON.Substring(begin + 1)
        Return sJSON.TrimStart(","c)

    End Function

    Shared Function GetJobHeader(ByVal sField As String) As String
        'Return a particular field from the header of the currently selected job in K-config.txt
        Dim sJob As String = pelritoUtils.GetConfigSetting("CURRENTJOB")

        If File.Exists(sJob) = False Then Return ""

        Dim objStreamReader As StreamReader = New StreamReader(sJob)
        Dim sHeader As String = objStreamReader.ReadLine() & ""
        objStreamReader.Close()
        Return ExtractJSONfield(sField, sHeader)


    End Function

    Shared Function GetMyDocsFolder() As String
        Try
            Dim myDocumentsFolder As System.IO.DirectoryInfo = _
                New System.IO.DirectoryInfo(Environment.GetFolderPath( _
                    Environment.SpecialFolder.MyDocuments))
            Return myDocumentsFolder.FullName
        Catch
            Return ""
        End Try
    End Function

    Shared Function GetMyJobDataFolder() As String
        Dim sStorage As String = GetConfigSetting("STORAGE")
        If sStorage = "Internal" Or sStorage = "" Then Return GetMyDaldarixFolder() & "\MobileData"
        Return "\" & sStorage & "\K-Matic\MobileData"
    End Function


    Shared Function GetMyMappingMobileFolder() As String
        'Returns the folder at which mobile device 2D images can be found
        Dim sFolder As String = GetMyDocsFolder() & "\OS DATA"
        If Directory.Exists(sFolder) = False Then
            sFolder = GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")
        End If
        Return sFolder
    End Function

    Shared Function GetMyMappingDeskTopFolder() As String
        'Returns the folder at which Desktop 2D images can be found
        Dim sFolder As String = GetMyDaldarixFolder() & "\OS Data"
        If Directory.Exists(sFolder) = True Then Return sFolder
        Dim sAltFolder As String = GetSetting("ALTERNATIVEFOLDER", GetMyDaldarixFolder() & "\K-Overlay.txt")
        If Directory.Exists(sAltFolder) = True Then Return sAltFolder
        Return sFolder
    End Function

    Shared Function FormatedJobName(ByVal sJob As String) As String
        Dim p As Integer
        FormatedJobName = Path.GetFileNameWithoutExtension(sJob)
        p = FormatedJobName.LastIndexOf("~")
        If p > 0 Then FormatedJobName = FormatedJobName.Substring(0, p)

    End Function

    Shared Function GetMyDaldarixFolder() As String

        If isPC() = True Then
            'Does the appPath contain a line to redirect the location of the K-matic folder?
            Dim sRedirectFile As String = getAppPath() & "\Redirect.txt"
            If File.Exists(sRedirectFile) = True Then
                Dim sFile As String = ReadCompleteFile(sRedirectFile)
                sFile = sFile.Replace(Environment.NewLine, "") 'remove any trailing CR/LF
                If System.IO.Directory.Exists(sFile) = True Then
                    Return sFile
                    'Application is redirected to a different local or remote folder.
                End If

            End If
        End If
        Return GetMyDocsFolder() & "\K-matic"

    End Function

    Shared Function GetMyDaldarixDesktopDataFolder() As String

        ' The folder from which the Map app will read JFL files in the Desktop or in a customized mobile setting

        Dim sCustomConfig As String = GetConfigSetting("DESKTOPDATAFOLDER")
        If sCustomConfig <> "" Then Return sCustomConfig

        'Else, we use it only for desktop configuration stories
        Return GetMyDaldarixFolder() & "\DesktopData"

    End Function



    Shared Function GetMyDaldarixDesktopImageLibraryFolder() As String
        ' The folder container of 2D maps , Reports and Photos for DESKTOP MODULES

        Dim sCustomConfig As String = GetConfigSetting("DESKTOPIMAGEFOLDER")
        If sCustomConfig <> "" Then Return sCustomConfig

        Return GetMyDaldarixDesktopDataFolder() & "\ImageLibrary"

    End Function

    Shared Function GetMyDaldarixDesktopPostProFolder() As String
        'The folder containing all the default and customized report and Export formatting forms 
        Return GetMyDaldarixDesktopDataFolder() & "\PostProLibrary"

    End Function

    Shared Function GetMyDaldarixFormsFolder() As String

        'The folder containing all the default and customized report, map filter, Export and RAW data settings
        'This is the Forms folder as specified in the DESKTOPFORMSFOLDER setting in K-Config.txt

        If isPC() = True Then
            'Does the custom configuration specify a custom Forms folder ?
            Dim sCustomConfig As String = GetConfigSetting("DESKTOPFORMSFOLDER")
            If sCustomConfig <> "" Then Return sCustomConfig
        End If
        Return GetMyDaldarixFolder() & "\Forms" 'standard Forms folder located in the K-matic folder
    End Function

    Shared Function GetJobPath(ByVal sJOBname As String) As String
        Return GetMyJobDataFolder() & "\" & sJOBname & "\" & sJOBname & ".JFL"
    End Function

    Shared Function GetTempFolder() As String
        If isPC() = True Then
            Return GetMyDaldarixFolder() & "\temp"
        Else
            Return "\temp"
        End If
    End Function

    Shared Function GetFormFilePath(ByVal sFormName As String) As String
        Return GetMyDaldarixFormsFolder() & "\" & sFormName & ".JSN"
    End Function


    Shared Sub SetSetting(ByVal strSetting As String, ByVal strSetTo As String, ByVal strSettingFile As String)
        Dim strSearch As String = ""
        Dim sNewLine As String

        sNewLine = strSetting & ":" & """" & strSetTo & """" & ","


        If File.Exists(strSettingFile) Then
            'Read the entire Config File, to insert or update the newly proposed Config field.....
            Dim objStreamReader As New StreamReader(strSettingFile)
            strSearch = objStreamReader.ReadToEnd().Replace(Environment.NewLine, "")
            objStreamReader.Close()

            ' e.g. {AA:"123",BB:"234"} => {AA:"newvalue",BB:"234}

            Dim sOldVal As String = ExtractJSONfield(strSetting, strSearch)

            If sOldVal = strSetTo Then
                'app is already set to the same value, so no need to rewrite the file
                Exit Sub
            End If

            strSearch = RemoveJSONfield(strSetting, strSearch)
        End If

        'Appending a new setting
        strSearch &= sNewLine

        Dim objStreamWriter As New StreamWriter(strSettingFile, False)

        objStreamWriter.Write(strSearch.Replace("""" & ",", """" & "," & Environment.NewLine))
        objStreamWriter.Close()
        Exit Sub


    End Sub


    Shared Function GetSetting(ByVal strSetting As String, ByVal strSettingFile As String, Optional ByRef ln As Integer = -1) As String
        ' Return current CONFIG setting located in strSettingFile

        If File.Exists(strSettingFile) = False Then Return ""

        Dim objStreamReader As New StreamReader(strSettingFile)
        Dim strSearch As String = objStreamReader.ReadToEnd()
        objStreamReader.Close()
        Return ExtractJSONfield(strSetting, strSearch)


    End Function


    Shared Function GetConfigSetting(ByVal sSetting As String) As String
        Return GetSetting(sSetting, GetMyDaldarixFolder() & "\K-Config.txt")
    End Function
    Shared Sub SetConfigSetting(ByVal sSetting As String, ByVal sValue As String)
        SetSetting(sSetting, sValue, GetMyDaldarixFolder() & "\K-Config.txt")
    End Sub
#Region "Various folder functions"

    Shared Function GetFileCount(ByVal sFolder As String, ByVal sWild As String) As Integer
        Try
            Dim asFiles() As String = Directory.GetFiles(sFolder, sWild)
            Return asFiles.Length
        Catch ex As Exception
            Return 0
        End Try
    End Function


    Shared Function GetFileLength(ByVal sFile As String) As Long

        If File.Exists(sFile) = False Then Return -1
        Dim fi As New System.IO.FileInfo(sFile)
        Return fi.Length

    End Function

    Shared Function MoveFile(ByVal sFile As String, ByVal sMoveToFolder As String) As Boolean

        'Moves the file given in the first param to the folder that is specified in the second parameter

        If File.Exists(sFile) = False Then Return True

        'Create the target folder in case it does not exist
        System.IO.Directory.CreateDirectory(sMoveToFolder)
        Dim sTarget As String = sMoveToFolder & "\" & Path.GetFileName(sFile)
        If File.Exists(sTarget) Then
            File.Delete(sTarget)
            If File.Exists(sTarget) Then Return False
        End If
        File.Move(sFile, sTarget)
        If File.Exists(sTarget) = False Then Return False
        Return True

    End Function
    Shared Function MoveFiles(ByVal sFolder As String, ByVal sWild As String, ByVal sMoveToFolder As String) As Boolean
        'the wild path folder is emptied and its files moved to the nominated MoveTo Folder.
        Try
            Dim asFiles() As String = Directory.GetFiles(sFolder, sWild)
            Dim sFile As String
            For Each sFile In asFiles
                MoveFile(sFile, sMoveToFolder)
            Next
        Catch
            Return False
        End Try
        Return True
    End Function

    Shared Function FileCopyAll(ByVal sSourceFolder As String, ByVal sWild As String, ByVal sTargetFolder As String) As Integer
        'Copies all files that match the wildcard and makes sure that the target folder is created if not already there before the operation
        'Returns True (-1) if all went well. If not it returns 0
        Try
            'If the TARGET folder does not exist, ensure that it does by creating it.....
            System.IO.Directory.CreateDirectory(sTargetFolder)

            'Just in case that the TempFolder contains subfolders within it ( not expected), eensure that only files which comply to the wild 
            ' specified file specification are processed.....
            Dim asFiles() As String = Directory.GetFiles(sSourceFolder, sWild)
            Dim sFile As String
            Dim sTargetFile As String
            'copy each file found
            For Each sFile In asFiles
                sTargetFile = sTargetFolder & "\" & Path.GetFileName(sFile)
                System.IO.File.Copy(sFile, sTargetFile, True)
            Next

        Catch
            Return 0
        End Try
        Return True
    End Function

#End Region

    Shared Function isOdd(ByVal inumber As Integer) As Boolean
        'TRUE if odd

        If Math.Floor(inumber / 2) * 2 <> inumber Then Return True
        Return False
    End Function


    Shared Function StandardDate(ByVal d As DateTime, ByVal bWithTime As Boolean) As String
        ' e.g. to display 15/04/2006 represented by "06/09/2007 02:17:23"  in the KSP page 
        Dim sDate As String = d.ToString("dd/MM/yyyy")

        If bWithTime = True Then sDate &= " " & d.ToString("HH:mm:ss")
        Return sDate
    End Function

    Shared Function ShortReadableDate(ByVal d As DateTime) As String
        ' e.g. "28Sep09" as required by the tablet app to display this date instead of
        ' the usual SQL date format "06/09/2007 02:17:23" which is fine for DB but clumsy for humans.


        Dim sDate As String = d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
        Return sDate
    End Function

    Shared Function ShortReadableTimeAndDate(ByVal d As DateTime) As String
        ' e.g. "2335 28Sep09" as required by mobile device online FAULT TabPage to remain short
        ' the usual SQL date format "06/09/2007 02:17:23" which is fine for DB but clumsy for humans.


        Dim sDate As String = d.ToString("HHmm") & d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
        Return sDate
    End Function

    Shared Function LongReadableDate(ByVal d As DateTime) As String
        ' e.g. "28Sep09" as required by the tablet app to display this date instead of
        ' the usual SQL date format "06/09/2007 02:17:23" which is fine for DB but clumsy for humans.


        Dim sDate As String = d.ToString("ddMMM") & (d.Year - 2000).ToString("00")
        Return sDate
    End Function

    Shared Function SQLDate(ByVal d As DateTime, ByVal bWithTime As Boolean) As String
        Dim sDate As String = d.ToString("yyyy-MM-dd")
        If bWithTime = True Then sDate &= " " & d.ToString("HH:mm:ss")
        Return sDate
    End Function

    Shared Function StandardURLDate(ByVal d As DateTime) As String
        Dim sDate As String = d.ToString("MM/dd/yyyy HH:mm:ss")
        Return sDate
    End Function


    Shared Function FixedFontSize(ByVal emSize As Single) As Single
        If isPC() = True Then Return emSize * 2
        Return emSize
    End Function


    Shared Function GetAppVer() As String
        'Returns the current deployment version of this app, so that in the event of an upgrade,
        'it is easy to figure out which version number is running in a mobile device by calling GetAppVer.....

        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Major & "." &
                   System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Minor & "." &
                        System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.Build

    End Function

#Region "Small Delimited Files functions-CSV,JSON etc"
    Shared Function MkUnique(ByVal sFile As String) As String
        MkUnique = sFile
        'Returns a unique name from the file name by adding a number between ( and ) after th file title part of the file name
        'So say if sFile=1.jpg, one would get
        '1(1).jpg
        '1(2).jpg
        '1(3).jpg

        If File.Exists(MkUnique) = False Then Exit Function

        Dim sDir As String = System.IO.Path.GetDirectoryName(sFile)
        Dim sFileTitle As String = System.IO.Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = System.IO.Path.GetExtension(sFile)
        Dim iPos As Integer = sFileTitle.LastIndexOf("(")
        If iPos > 0 Then sFileTitle = sFileTitle.Substring(0, iPos)
        Dim i As Integer = 0

        ' ensure that there is no identical filename in case of multiple report extracts from the same file...
        While File.Exists(MkUnique) = True
            i += 1
            MkUnique = sDir & "\" & sFileTitle & "(" & i & ")" & sExt
        End While
        Exit Function

    End Function

    Shared Function MkTimeStampedUnique(ByVal sFile As String)
        'Returns a name from the file name by adding a time stamp between ( and ) after th file title part of the file name
        'So say if sFile=1.jpg, one would get e.g. 1(28Sep233512).jpg

        Dim sDir As String = System.IO.Path.GetDirectoryName(sFile)
        Dim sFileTitle As String = System.IO.Path.GetFileNameWithoutExtension(sFile)
        Dim sExt As String = System.IO.Path.GetExtension(sFile)

        Return sDir & "\" & sFileTitle & "(" & Date.Now.ToString("ddMMMHHmmss") & ")" & sExt

    End Function
#End Region

    Shared Function GetJobStatus(ByVal sJob As String) As String
        If System.IO.File.Exists(System.IO.Path.ChangeExtension(sJob, ".FIN")) = True Then
            Return "Finished"
        End If
        If System.IO.File.Exists(System.IO.Path.ChangeExtension(sJob, ".STS")) = True Then
            Return "Ongoing"
        End If
        Return "New"
    End Function

    Shared Function GeneratePIN(ByVal sCompany As String, ByVal sUser As String) As String
        Dim sID As Long = 1010
        Dim sVal As String = "K-" & sUser & sCompany
        sVal = sVal.ToLower
        Dim ibyte As Integer
        Dim i As Integer
        Dim iWeight As Integer
        For i = 0 To sVal.Length - 1
            iWeight = (i Mod 5) + 2
            Dim ch As Char = CType(sVal.Substring(i, 1), Char)

            ibyte = System.Convert.ToByte(ch)
            sID = sID + (iWeight * System.Convert.ToByte(ch))
        Next

        While sID > 9999
            sID = sID - 1357
        End While

        Return sID.ToString("0000")

    End Function


#Region "DLL functions for File Operations and CheckSumming"


    Shared Function DeleteFile(ByVal sTarget As String) As Boolean
        If File.Exists(sTarget) = False Then Return True
        Try
            File.Delete(sTarget)
        Catch
        End Try
        If File.Exists(sTarget) = True Then Return False
        Return True
    End Function

    Shared Function CopyFile(ByVal sSource As String, ByVal sTarget As String) As Boolean
        'Copies a file from the aource path to the target path , deleting first the target file if need be...
        'At the end of the operation, it must not be triggered that the target file does not exist....
        Try
            If File.Exists(sSource) = False Then Return False
            If File.Exists(sTarget) = True Then
                If DeleteFile(sTarget) = False Then Return False
            End If
            File.Copy(sSource, sTarget, True)
            If File.Exists(sTarget) = False Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True

    End Function


    Shared Function RenameFile(ByVal sSource As String, ByVal sTarget As String) As Boolean
        'Moves a file from the source path to the target path , deleting first the target file if need be...
        Try
            If File.Exists(sSource) = False Then Return False
            If File.Exists(sTarget) = True Then
                If DeleteFile(sTarget) = False Then Return False
            End If
            File.Move(sSource, sTarget)
            If File.Exists(sTarget) = False Then Return False
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Shared Function DeleteFiles(ByVal sFolder As String, ByVal sWild As String) As Boolean
        Dim bSuccess As Boolean = True
        If Directory.Exists(sFolder) = False Then Return True
        Dim asFiles() As String = Directory.GetFiles(sFolder, sWild)
        Dim sFile As String
        'delete each file found
        For Each sFile In asFiles
            If DeleteFile(sFile) = False Then bSuccess = False
        Next
        Return bSuccess
    End Function

    Shared Function GenerateStartingFOID() As Long

        Return DateTime.Now.Ticks
    End Function

    Shared Sub logtofile(ByVal sLine As String)
        Dim sFile As String = GetTempFolder() & "\K-Log.txt"
        sLine = StandardDate(Date.Now, True) & " : " & sLine
        AppendToFile(sFile, sLine)
        Exit Sub
    End Sub
    Shared Function GetFileCheckSum(ByVal sFile As String) As Long

        Try

            Dim objReader As System.IO.BinaryReader
            Dim intnum As Byte   'Get a number
            '  Open the binary file for READ access only.
            objReader = New System.IO.BinaryReader( _
            System.IO.File.Open(sFile, IO.FileMode.Open, IO.FileAccess.Read))
            Dim nCheckSum As Long = 0
            Do  'Loop until end of file.
                Try
                    '  Read bytes until and error occurs.
                    intnum = objReader.ReadByte
                    nCheckSum += intnum
                Catch
                    ' It is expected that an error will occur when the end of
                    ' the file has been reached because the file length is
                    ' unknown.
                    Exit Do
                End Try
            Loop
            objReader.Close()
            Return nCheckSum

        Catch ex As Exception
            Return -1
        End Try
    End Function

    Shared Function GetStringCheckSum(ByVal s As String) As Integer

        'Adds a few chars in the ASCII set together, removing 20(decimal) from each character
        Dim ncs As Integer = 0
        Dim i As Integer
        Dim bA() As Byte

        Try
            bA = ASCIIEncoding.ASCII.GetBytes(s)
            For i = 0 To bA.Length - 1
                ncs += bA(i) - 20
            Next
            Return ncs
        Catch ex As Exception
            Return -1
        End Try

    End Function



#End Region
    Shared Function ReplaceExtendedChars(ByVal sText As String)
        Dim s = sText
        s = s.Replace("½", " 1/2")
        s = s.Replace("¼", " 1/4")
        s = s.Replace("¾", " 3/4")
        s = s.Replace("á", "a")
        s = s.Replace("ó", "o")
        Return s
    End Function
    Shared Sub ShowError(ByVal sMsg As String)
        Dim sFile As String = GetTempFolder() & "\" & ShortReadableDate(Date.Now) & ".Err"
        Dim sLine As String = "Error at " & StandardDate(Date.Now, True) & Environment.NewLine
        sLine &= sMsg & Environment.NewLine & "---------------------------------"
        AppendToFile(sFile, sLine)
        If isPC() = True Then StartNewApp("notepad", sFile, False, False, False)
    End Sub

    Shared Function EncryptJFL(ByVal sFile As String) As Boolean

        '2b) Encrypt this file
        Try


            Dim sData As String = ReadCompleteFile(sFile)
            If sData.StartsWith("{") = False Then Return False 'not a JFL file


            ' Initialize a RijndaelManaged object
            ' with the specified protocol key.
            Dim arrKey As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes("YOUR-16CHAR-KEY!")

            Dim alg As SymmetricAlgorithm = New RijndaelManaged()
            alg.Key = arrKey
            alg.IV = arrKey


            ' Use CryptoStream to write the encrypted
            ' bytes into the file.
            Dim encrypt As ICryptoTransform = alg.CreateEncryptor()

            Dim fileWriter As Stream = New FileStream(sFile, FileMode.Create)
            Dim cs As New CryptoStream(fileWriter, encrypt, CryptoStreamMode.Write)

            Dim swt As TextWriter
            swt = New StreamWriter(cs)
            swt.Write(sData) ' then you can do this
            swt.Close()

        Catch ex As Exception
            Exit Function
        End Try
        Return True
    End Function

    Shared Function DecryptJFL(ByVal sFile As String) As Boolean
        Dim fileReader As Stream = Nothing

        Try

            Dim arrKey As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes("YOUR-16CHAR-KEY!")

            Dim alg As SymmetricAlgorithm = New RijndaelManaged()
            alg.Key = arrKey
            alg.IV = arrKey


            Dim decrypt As ICryptoTransform = alg.CreateDecryptor()

            ' Initialize the stream from
            ' which data will be read...
            fileReader = New FileStream(sFile, FileMode.Open)
            Dim fs As Stream = New CryptoStream(fileReader, decrypt, CryptoStreamMode.Read)


            Dim swt As TextReader
            Dim sData As String
            swt = New StreamReader(fs)
            sData = swt.ReadToEnd()
            swt.Close()
            fs.Close()
            fileReader.Close()
            If sData.StartsWith("{") = False Then Return False ' not a JFL file

            WriteCompleteFile(sFile, sData)

        Catch ex As Exception
            If fileReader IsNot Nothing Then
                fileReader.Close()
            End If
            Return False
        End Try
        Return True
    End Function

    Private Structure SYSTEM_POWER_STATUS
        Dim ACLineStatus As Byte
        Dim BatteryFlag As Byte
        Dim BatteryLifePercent As Byte
        Dim Reserved1 As Byte
        Dim BatteryLifeTime As Integer
        Dim BatteryFullLifeTime As Integer
    End Structure
    Private Structure SYSTEM_POWER_STATUS_EX
        Dim ACLineStatus As Byte
        Dim BatteryFlag As Byte
        Dim BatteryLifePercent As Byte
        Dim Reserved1 As Byte
        Dim BatteryLifeTime As Integer
        Dim BatteryFullLifeTime As Integer
        Dim Reserved2 As Byte
        Dim BatteryBackupFlag As Byte
        Dim BackupBatteryLifePercent As Byte
        Dim Reserved3 As Byte
        Dim BackupBatteryLifeTime As Integer
        Dim BackupBatteryFullLifeTime As Integer
    End Structure
    Private Declare Function GetSystemPowerStatus Lib "kernel32.dll" _
            (ByRef pStatus As SYSTEM_POWER_STATUS) As Boolean
    Private Declare Function GetSystemPowerStatusEx Lib "coredll.dll" _
           (ByRef pStatus As SYSTEM_POWER_STATUS_EX, ByVal fUpdate As Boolean) _
            As Boolean
    Shared Function GetBatteryStrength() As Integer
        Dim PowerStat As SYSTEM_POWER_STATUS
        Dim PowerStatEx As SYSTEM_POWER_STATUS_EX

        If isPC() = True Then
            If GetSystemPowerStatus(PowerStat) = True Then
                'Other settings: PowerStat.BatteryLifeTime, PowerStat.BatteryFullLifeTime, PowerStat.BatteryFlag
                Return PowerStat.BatteryLifePercent
            End If
        Else
            If GetSystemPowerStatusEx(PowerStatEx, True) = True Then
                Return PowerStatEx.BatteryLifePercent
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Bearing in radians from point 1 to point 2, clockwise from the Y axis, with Y increasing upwards.
    ''' </summary>
    Shared Function GetBearing(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Return Math.Atan2(x2 - x1, y2 - y1)
    End Function

    ''' <summary>
    ''' Returns through x2 and y2 the point dist along the bearing brg (as GetBearing gives it) from x, y.
    ''' </summary>
    Shared Sub BrgDistCalc2D(ByVal x As Double, ByVal y As Double, ByVal brg As Double, ByVal dist As Double, ByRef x2 As Double, ByRef y2 As Double)
        x2 = x + dist * Math.Sin(brg)
        y2 = y + dist * Math.Cos(brg)
    End Sub

    Shared Function FixTypeDesc(ByVal iFixType As Integer) As String
        Select Case iFixType
            Case 1
                Return "Atn"
            Case 2
                Return "Dif"
            Case 3
                Return "Flt"
            Case 4
                Return "Fix"
            Case 101
                Return "TS Fix"
            Case Else
                Return "No Fix"
        End Select
    End Function

End Class

Public Class dPT
    Public X As Double
    Public Y As Double

    Public Sub New(ByVal dX As Double, ByVal dY As Double)
        X = dX
        Y = dY
    End Sub
End Class
