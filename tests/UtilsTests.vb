Imports pelrito.pelritoUtils

''' <summary>The shared helpers of pelritoUtils, called as other programs call them.</summary>
<Collection("UI")>
Public Class UtilsTests
    ''' <summary>
    ''' Every test writes its own files under this folder, which the constructor recreates after
    ''' FreshData empties K-matic.
    ''' </summary>
    Private ReadOnly _sWork As String = Path.Combine(KMatic, "work")

    Public Sub New()
        FreshData()
        Directory.CreateDirectory(_sWork)
    End Sub

    ''' <summary>The helpers join paths with backslashes, which Mono maps to these.</summary>
    Private Function Unix(ByVal sPath As String) As String
        ' Only backslashes change, so a path that already uses slashes compares as it is.
        Return sPath.Replace("\"c, "/"c)
    End Function

    <Fact>
    Public Sub SettingsAreWrittenReadAndReplaced()
        SetConfigSetting("COMPANY", "Acme")
        SetConfigSetting("CAMERAMODE", "External")
        ' The first write creates K-Config.txt with COMPANY as its first entry.
        Assert.StartsWith("COMPANY:", File.ReadAllText(Path.Combine(KMatic, "K-Config.txt")))
        SetConfigSetting("COMPANY", "Birch")
        Assert.Equal("Birch", GetConfigSetting("COMPANY"))
        Assert.Equal("External", GetConfigSetting("CAMERAMODE"))
        ' A key that is absent reads as an empty string, not Nothing.
        Assert.Equal("", GetConfigSetting("MISSING"))
        Dim sFile As String = Path.Combine(_sWork, "other.txt")
        SetSetting("A", "1", sFile)
        ' Keys match regardless of case: "A" is written and "a" reads it back.
        Assert.Equal("1", GetSetting("a", sFile))
        ' The split count minus one is the number of "COMPANY:" entries; exactly one means setting
        ' COMPANY again replaced it rather than adding a second entry.
        Assert.Equal(1, File.ReadAllText(Path.Combine(KMatic, "K-Config.txt")).Split({"COMPANY:"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub JsonStyleFieldsAreReadChangedAndListed()
        Dim sJSON As String = "{AA:""123"",BB:""234"",CC:""345""}"
        Assert.Equal("234", ExtractJSONfield("BB", sJSON))
        ' Field lookup ignores case, and an absent field gives an empty string.
        Assert.Equal("123", ExtractJSONfield("aa", sJSON))
        Assert.Equal("", ExtractJSONfield("ZZ", sJSON))
        Assert.Equal({"AA", "BB", "CC"}, ExtractJSONFieldNames(sJSON).ToArray)
        ' The text after BB's value and its comma is returned, closing brace included.
        Assert.Equal("CC:""345""}", ExtractJSONRemainingfields("BB", sJSON))
        Assert.Equal("AA:""1"",CC:""3""", RemoveJSONfield("BB", "AA:""1"",BB:""2"",CC:""3"""))
        Assert.Equal("AA:""1"",BB:""new"",CC:""3""", ReplaceJSONfield("BB", "new", "AA:""1"",BB:""2"",CC:""3"""))
        ' ReplaceJSONfield on an absent field adds it before the closing brace.
        Assert.Equal("{AA:""1"",DD:""4""}", ReplaceJSONfield("DD", "4", "{AA:""1""}"))
        ' UpdateJSONField moves the field to the end, so BB lands after CC here and AA after BB
        ' below.
        Assert.Equal("AA:""1"",CC:""3"",BB:""new""", UpdateJSONField("BB", "new", "AA:""1"",BB:""2"",CC:""3"""))
        Assert.Equal("AA:""1"",BB:""new""", UpdateJSONField("BB", "new", "AA:""1"",BB:""2"""))
        Assert.Equal("BB:""2"",AA:""new""", UpdateJSONField("AA", "new", "AA:""1"",BB:""2"""))
        ' The N field with value x is skipped, and the two photo values keep their order.
        Assert.Equal({"001.JPG", "002.JPG"}, ExtractJSONListOfPhotos("{P1:""001.JPG"",N:""x"",P2:""002.JPG""}").ToArray)
    End Sub

    <Fact>
    Public Sub CsvFieldsAreCutByTheirDelimiter()
        ' Indexes start at zero, and an index past the last field gives an empty string.
        Assert.Equal("b", getCSVField(1, "a,b,c"))
        Assert.Equal("c", getCSVField(2, "a,b,c"))
        Assert.Equal("", getCSVField(3, "a,b,c"))
        Assert.Equal("y", getCSVField(1, "x~y", "~"))
        ' Fields from the given index onward are returned with their commas.
        Assert.Equal("b,c", getCSVRemainingFields(1, "a,b,c"))
        Assert.Equal(2.5, getCSVFieldN(1, "a,2.5"))
        ' A non-numeric field converts to 0.
        Assert.Equal(0, getCSVFieldI(0, "a,2"))
        Assert.Equal(7, getCSVFieldI(1, "a,7"))
        Assert.Equal(2, getCharCount("a,b,c", ","))
    End Sub

    <Fact>
    Public Sub FilesAreCopiedMovedCountedAndNamedUniquely()
        Dim sA As String = Path.Combine(_sWork, "a.txt"), sB As String = Path.Combine(_sWork, "b.txt")
        WriteCompleteFile(sA, "one")
        Assert.True(AppendToFile(sA, "two"))
        ' No line break is put between "one" and "two", so the file reads as one line.
        Assert.Equal({"onetwo"}, ReadAllLines(sA).ToArray)
        ' For an existing file MkUnique inserts "(1)" before the extension; a free name comes back
        ' unchanged.
        Assert.Equal(Path.Combine(_sWork, "a(1).txt"), Unix(MkUnique(sA)))
        Assert.Equal(sB, MkUnique(sB))
        Assert.True(CopyFile(sA, sB))
        Assert.Equal("onetwo" & Environment.NewLine, ReadCompleteFile(sB))
        ' A missing source gives False rather than an exception.
        Assert.False(CopyFile(Path.Combine(_sWork, "none.txt"), sB))
        Assert.True(RenameFile(sB, Path.Combine(_sWork, "c.txt")))
        Assert.Equal(2, GetFileCount(_sWork, "*.txt"))
        ' a.txt holds the six characters plus one trailing line break.
        Assert.Equal(6 + Environment.NewLine.Length, CInt(GetFileLength(sA)))
        ' b.txt was renamed away, so its length reads as -1.
        Assert.Equal(-1, CInt(GetFileLength(sB)))
        Dim sSub As String = Path.Combine(_sWork, "sub")
        ' The sub folder does not exist beforehand and -1 is expected; the later steps only need
        ' sub to hold no .txt files.
        Assert.Equal(-1, FileCopyAll(_sWork, "*.txt", sSub))
        ' The destination is a folder, and the file keeps its name inside it.
        Assert.True(MoveFile(sA, Path.Combine(_sWork, "moved")))
        Assert.True(File.Exists(Path.Combine(_sWork, "moved", "a.txt")))
        Assert.True(MoveFiles(sSub, "*.txt", Path.Combine(_sWork, "moved")))
        Assert.Equal(0, GetFileCount(sSub, "*.txt"))
        Assert.True(DeleteFiles(Path.Combine(_sWork, "moved"), "*.txt"))
        Assert.Equal(0, GetFileCount(Path.Combine(_sWork, "moved"), "*"))
    End Sub

    <Fact>
    Public Sub FoldersFollowRedirectAndStorage()
        Assert.Equal(KMatic, Unix(GetMyDaldarixFolder()))
        Assert.Equal(KMatic & "/temp", Unix(GetTempFolder()))
        Assert.Equal(KMatic & "/MobileData", Unix(GetMyJobDataFolder()))
        SetConfigSetting("STORAGE", "Card")
        ' With STORAGE set to Card the job folder is expected as this fixed backslash path, so it
        ' is compared without Unix.
        Assert.Equal("\Card\K-Matic\MobileData", GetMyJobDataFolder())
        Dim sRedirect As String = Path.Combine(getAppPath(), "Redirect.txt")
        ' Redirect.txt in the app folder replaces the K-matic folder with its first line; Finally
        ' deletes it so later tests get the default again.
        File.WriteAllText(sRedirect, _sWork & Environment.NewLine)
        Try
            Assert.Equal(_sWork, GetMyDaldarixFolder())
            Assert.Equal(_sWork & "\Forms\Report.JSN", GetFormFilePath("Report"))
        Finally
            File.Delete(sRedirect)
        End Try
    End Sub

    <Fact>
    Public Sub DatesAndNumbersAreFormattedAndConverted()
        Dim d As New DateTime(2009, 9, 28, 23, 35, 12)
        Assert.Equal("28/09/2009", StandardDate(d, False))
        Assert.Equal("28/09/2009 23:35:12", StandardDate(d, True))
        Assert.Equal("28Sep09", ShortReadableDate(d))
        ' The time is given as hours and minutes only, then the short date: 2335 plus 28Sep09.
        Assert.Equal("233528Sep09", ShortReadableTimeAndDate(d))
        Assert.Equal("2009-09-28 23:35:12", SQLDate(d, True))
        Assert.Equal("09/28/2009 23:35:12", StandardURLDate(d))
        Assert.Equal(d, ToDate("2009-09-28 23:35:12"))
        ' Text that cannot be parsed gives a date in the previous year; only the year is checked.
        Assert.Equal(Date.Now.Year - 1, ToDate("not a date").Year)
        Assert.Equal({12, 0, 0}, {ToInt("12"), ToInt("x"), ToInt("")})
        ' The value exceeds Integer's range, so ToLong must not convert through Integer.
        Assert.Equal(9876543210L, ToLong("9876543210"))
        Assert.Equal(0.5, ToDouble("0.5"))
        Assert.True(isOdd(3))
        Assert.False(isOdd(4))
    End Sub

    <Fact>
    Public Sub PinIsFourDigitsAndFollowsCompanyAndUser()
        Dim sPin As String = GeneratePIN("Acme", "Jo")
        Assert.Matches("^\d{4}$", sPin)
        ' The PIN ignores the case of both inputs, while a different user changes it.
        Assert.Equal(sPin, GeneratePIN("ACME", "jo"))
        Assert.NotEqual(sPin, GeneratePIN("Acme", "Al"))
        Assert.Equal("1359", GeneratePIN("", ""))
    End Sub

    <Fact>
    Public Sub JflFilesAreEncryptedAndDecryptedBack()
        Dim sFile As String = Path.Combine(_sWork, "job.JFL")
        WriteCompleteFile(sFile, "{Job:""J1"",Site:""North""}")
        Assert.True(EncryptJFL(sFile))
        Assert.DoesNotContain("North", File.ReadAllText(sFile))
        ' Encrypting a file that is already encrypted returns False.
        Assert.False(EncryptJFL(sFile))
        Assert.True(DecryptJFL(sFile))
        Assert.Equal("{Job:""J1"",Site:""North""}", ReadCompleteFile(sFile))
        WriteCompleteFile(sFile, "plain")
        ' Decrypting plain text returns False.
        Assert.False(DecryptJFL(sFile))
    End Sub

    <Fact>
    Public Sub JobStatusPathsAndHeader()
        Dim sJob As String = GetJobPath("J1")
        Assert.Equal(KMatic & "/MobileData/J1/J1.JFL", Unix(sJob))
        Directory.CreateDirectory(Path.Combine(KMatic, "MobileData", "J1"))
        ' The status comes from sibling files: with neither present the job is New, .STS makes it
        ' Ongoing, and .FIN gives Finished even with .STS still present.
        Assert.Equal("New", GetJobStatus(sJob))
        File.WriteAllText(Path.ChangeExtension(sJob, ".STS"), "")
        Assert.Equal("Ongoing", GetJobStatus(sJob))
        File.WriteAllText(Path.ChangeExtension(sJob, ".FIN"), "")
        Assert.Equal("Finished", GetJobStatus(sJob))
        ' The formatted name drops the folder, the extension and everything from the "~".
        Assert.Equal("Site 4", FormatedJobName("c:\jobs\Site 4~0912.JFL".Replace("\", Path.DirectorySeparatorChar)))
        WriteCompleteFile(sJob, "{Client:""Acme"",Ref:""77""}" & Environment.NewLine & "{row}")
        SetConfigSetting("CURRENTJOB", sJob)
        ' GetJobHeader finds the job through CURRENTJOB and reads fields from the first line only.
        Assert.Equal("77", GetJobHeader("Ref"))
    End Sub
End Class
