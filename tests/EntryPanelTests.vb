Imports pelrito

''' <summary>A host form holding the entry panel, as a program that uses the library places it.</summary>
Public Class SipHost
    Inherits Form
    ''' <summary>
    ''' WithEvents lets the Handles clauses below record every completion, aux value and dump
    ''' request, so tests compare plain strings and counts.
    ''' </summary>
    Public WithEvents Sip As New pelritoSIPControl
    ''' <summary>
    ''' One entry per eSIPcomplete, as accepted|field|value|advance, e.g. "True|Name|ok|True".
    ''' </summary>
    Public ReadOnly Results As New List(Of String)
    ''' <summary>
    ''' One field=value entry per eSIPAuxEvent, e.g. "Status=Closed".
    ''' </summary>
    Public ReadOnly Aux As New List(Of String)
    Public DumpRequests As Integer

    Public Sub New()
        ClientSize = New Size(755, 640)
        Sip.Size = New Size(755, 618)
        Controls.Add(Sip)
        ' The form is shown in the constructor, so the panel's controls are created and laid out
        ' before any test clicks or taps them.
        Show()
    End Sub

    Private Sub Sip_eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean) Handles Sip.eSIPcomplete
        Results.Add(bAccepted & "|" & sField & "|" & sNewValue & "|" & bAdvance)
    End Sub

    Private Sub Sip_eSIPAuxEvent(ByVal sField As String, ByVal sNewValue As String) Handles Sip.eSIPAuxEvent
        Aux.Add(sField & "=" & sNewValue)
    End Sub

    Private Sub Sip_eDumpRequest() Handles Sip.eDumpRequest
        DumpRequests += 1
    End Sub

    Public Function Part(ByVal sName As String) As Control
        Return Find(Sip, sName)
    End Function

    Public Function Grid() As Resco.Controls.SmartGrid.SmartGrid
        ' gridList is the SmartGrid class above, so row heights, hidden rows and taps follow that
        ' code.
        Return CType(Part("gridList"), Resco.Controls.SmartGrid.SmartGrid)
    End Function

    Public Sub Key(ByVal sKey As String, Optional ByVal bNumericPage As Boolean = False)
        Ui.Key(Sip, sKey, bNumericPage)
    End Sub

    Public Sub Type(ByVal sKeys As String, Optional ByVal bNumericPage As Boolean = False)
        Ui.Type(Sip, sKeys, bNumericPage)
    End Sub

    Public Sub Accept()
        Ui.Click(Part("mButtonAccept"))
    End Sub

    ''' <summary>Taps row iRow of a list of 64 px rows, at x.</summary>
    Public Sub TapRow(ByVal iRow As Integer, Optional ByVal x As Integer = 100)
        ' The + 32 aims at the middle of a 64 px row in an unscrolled list; row 2, for example, is
        ' tapped at y = 160.
        Tap(Grid(), x, iRow * 64 + 32)
    End Sub

    Public ReadOnly Property Text1 As String
        Get
            Return Part("txtText").Text
        End Get
    End Property
End Class

<Collection("UI")>
Public Class EntryPanelTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own host, which Dispose closes.
    ''' </summary>
    Private ReadOnly _h As New SipHost

    Public Sub New()
        FreshData()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _h.Close()
    End Sub

    <Fact>
    Public Sub KeyboardTypesShiftsSwitchesPagesAndKeepsTheLimit()
        ' The last argument, 5, is the length limit. Once HiAB is typed, only c still fits and d
        ' is dropped.
        _h.Sip.ShowText("Name", "", "Name", 5)
        ' The description reads "Enter" followed by the third argument.
        Assert.Equal("Enter Name", _h.Part("lblDesc").Text)
        _h.Type("hi")
        ' The first letter comes out in upper case without a shift.
        Assert.Equal("Hi", _h.Text1)
        _h.Type("^^ab^cd")
        Assert.Equal("HiABc", _h.Text1)
        _h.Type("<1")
        _h.Type("1", True)
        _h.Key("<", True)
        _h.Key("^", True)
        _h.Key("+", True)
        Assert.Equal("HiAB@", _h.Text1)
        _h.Key("\", True)
        _h.Key("A", True)
        _h.Type("ok")
        ' Only "ok" is left, so the keys just before cleared the box.
        Assert.Equal("ok", _h.Text1)
        ' Enter in the text box accepts with the advance flag set to True, which the Accept button
        ' does not do.
        Raise(_h.Part("txtText"), "OnKeyUp", New KeyEventArgs(Keys.Enter))
        Assert.Equal({"True|Name|ok|True"}, _h.Results)
    End Sub

    <Fact>
    Public Sub TextDescriptionsLinesDashFieldsInstructionsAndBack()
        _h.Sip.ShowText("Code", "", "Code (CAPS)")
        _h.Type("a^b")
        _h.Accept()
        _h.Sip.ShowText("Count", "", "Number of items")
        _h.Type("2", True)
        _h.Accept()
        _h.Sip.ShowText("Notes", "one<cr>two", "Notes")
        Assert.Equal("one" & Environment.NewLine & "two", _h.Text1)
        _h.Accept()
        _h.Sip.ShowText("-Info", "x", "Info")
        Assert.False(_h.Part("mButtonAccept").Visible)
        Click(_h.Part("mButtonNext"))
        _h.Sip.ShowText("State", "Done.(Status:Closed)", "State")
        _h.Accept()
        _h.Sip.ShowText("Gone", "typed", "Gone")
        Click(_h.Part("mButtonCancel"))
        ' Each entry shows one rule. "(CAPS)" upper-cases a^b to AB. A field that starts with "-"
        ' hides Accept, and Next accepts with advance set. "<cr>" shows as a line break but
        ' returns as given. A trailing "(Status:Closed)" is cut off and raised as aux. Cancel
        ' gives False and an empty value.
        Assert.Equal({"True|Code|AB|False", "True|Count|2|False", "True|Notes|one<cr>two|False", "True|-Info|x|True",
                      "True|State|Done|False", "False|Gone||False"}, _h.Results)
        Assert.Equal({"Status=Closed"}, _h.Aux)
    End Sub

    <Fact>
    Public Sub RailMileageNeedsAllSevenBoxes()
        _h.Sip.ShowText("RailMileage", "", "Mileage")
        Assert.True(_h.Part("PanelRailMilage").Visible)
        Dim digits() As String = {"1", "2", "3", "0", "4", "5", "9"}
        For i As Integer = 1 To 6
            CType(_h.Part("cboRailMile" & i), ComboBox).SelectedItem = digits(i - 1)
        Next
        _h.Accept()
        ' With only six of the seven boxes set, Accept gives no result.
        Assert.Empty(_h.Results)
        CType(_h.Part("cboRailMile7"), ComboBox).SelectedItem = "9"
        _h.Accept()
        ' The seven digits are joined in box order: 1230459.
        Assert.Equal({"True|RailMileage|1230459|False"}, _h.Results)
    End Sub

    <Fact>
    Public Sub NumericRefusesLettersWarnsOutsideLimitsAndFormatsTimeAndDate()
        Dim warnings As List(Of String) = DismissDialogs(_h)
        ' 10 and 50 are the limits. Neither A nor * enters the box on the numeric page, so only 5
        ' remains.
        _h.Sip.ShowNumeric("Qty", "", "Quantity", 5, 0, "10", "50")
        _h.Key("A", True)
        _h.Type("*5", True)
        Assert.Equal("5", _h.Text1)
        _h.Accept()
        _h.Key("\", True)
        _h.Type("60", True)
        _h.Accept()
        ' Both 5 and 60 lie outside 10 to 50, so each Accept shows one Warning and gives no
        ' result.
        Assert.Equal({"Warning", "Warning"}, warnings)
        Assert.Empty(_h.Results)
        ' The box now ends as just 20, so "\" on the numeric page cleared the 60.
        _h.Key("\", True)
        _h.Type("20", True)
        _h.Accept()
        _h.Sip.ShowNumeric("Start", "09:30", "Start", 0, 0, "", "")
        _h.Key("\", True)
        ' Starting from 09:30, the field is a time, and the digits 1415 come back as 14:15.
        _h.Type("1415", True)
        _h.Accept()
        Dim gb As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' Dates follow the current culture, so en-GB is set to get dd/MM/yyyy, and Finally puts
        ' the culture back even if an assert fails.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            _h.Sip.ShowNumeric("Day", "15/04/2026", "Day", 0, 0, "", "")
            Assert.True(_h.Part("panelEasyDate").Visible)
            ' Label1 steps back one day and Label2 steps forward one: 15/04 goes to 14/04, then
            ' twice forward to 16/04.
            Click(_h.Part("Label1"))
            Assert.Equal("14/04/2026", _h.Text1)
            Click(_h.Part("Label2"))
            Click(_h.Part("Label2"))
            Assert.Equal("16/04/2026", _h.Text1)
            _h.Key("\", True)
            ' The eight digits 01052026 come back as 01/05/2026.
            _h.Type("01052026", True)
            _h.Accept()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = gb
        End Try
        Assert.Equal({"True|Qty|20|False", "True|Start|14:15|False", "True|Day|01/05/2026|False"}, _h.Results)
    End Sub

    <Fact>
    Public Sub ListTapLeftAcceptsTapRightSelectsAndLookupsFill()
        _h.Sip.ShowList("Colour", "Blue", "Colour", "Red,Blue,Green,!TE,!DE", "")
        Dim g As Resco.Controls.SmartGrid.SmartGrid = _h.Grid()
        ' The given value Blue is selected as row 1. The !TE and !DE rows hold the current time
        ' and date.
        Assert.Equal(1, g.ActiveRowIndex)
        Assert.Equal(Date.Now.ToString("HH:mm"), g.Rows(3).Item(0))
        Assert.Equal(Date.Now.ToString("dd/MM/yyyy"), g.Rows(4).Item(0))
        ' A tap near the right at x 700 only selects row 0, while a tap at the default x 100 on
        ' row 2 accepts Green with advance set.
        _h.TapRow(0, 700)
        Pump(800)
        Assert.Equal(0, g.ActiveRowIndex)
        Assert.Empty(_h.Results)
        _h.TapRow(2)
        Pump(800)
        Assert.Equal({"True|Colour|Green|True"}, _h.Results)
        _h.Sip.ShowList("Side", "", "Side", "Left,Right", "")
        ' A new list with no value leaves no row selected.
        Assert.Equal(-1, g.ActiveRowIndex)
    End Sub

    <Fact>
    Public Sub OneItemListAcceptsItselfAndTwoItemListIsLarge()
        _h.Sip.ShowList("One", "", "", "Only", "")
        Pump(800)
        ' A list of one item accepts that item with no tap.
        Assert.Equal({"True|One|Only|True"}, _h.Results)
        _h.Sip.ShowList("Two", "", "", "Yes,No", "")
        Dim g As Resco.Controls.SmartGrid.SmartGrid = _h.Grid()
        ' With two items the rows are 128 px tall and the grid sits at x 76. The tap at 128 + 64
        ' is the middle of row 1.
        Assert.Equal(128, g.Rows(1).Height)
        Assert.Equal(76, g.Left)
        Assert.True(g.Columns(0).CustomizeCells)
        Tap(g, 100, 128 + 64)
        Pump(800)
        Assert.Equal("True|Two|No|True", _h.Results.Last)
    End Sub

    <Fact>
    Public Sub MultiChoiceTicksAndUnticksAndJoinsWithTheSeparator()
        _h.Sip.ShowList("Tags", "Red;Green", "Tags", "Red,Blue,Green", ";")
        ' With a separator the list is multi-choice and the box shows the ticked values. Tapping
        ' Blue ticks it, tapping Red unticks it, and the result keeps list order: Blue;Green.
        Assert.Equal("Red;Green", _h.Text1)
        _h.TapRow(1)
        _h.TapRow(0)
        Pump(800)
        Assert.Empty(_h.Results)
        _h.Accept()
        Assert.Equal({"True|Tags|Blue;Green|False"}, _h.Results)
    End Sub

    <Fact>
    Public Sub OtherGivesFreeEntryAndAddOtherLearnsTheValue()
        Directory.CreateDirectory(Path.Combine(KMatic, "CACHE"))
        _h.Sip.ShowList("Site", "", "Site", "North,South,<Other>", "")
        _h.TapRow(2)
        Pump(800)
        Assert.True(_h.Part("picKeyboard").Visible)
        ' Other opens the keyboard with a limit of 99.
        Assert.Equal("99", _h.Part("lblLength").Text)
        _h.Type("depot")
        _h.Accept()
        ' Plain Other learns nothing, so no SiteExtra.TXT is written in CACHE.
        Assert.False(File.Exists(Path.Combine(KMatic, "CACHE", "SiteExtra.TXT")))
        _h.Sip.ShowList("Site", "", "Site", "North,South,<Add Other>", "")
        _h.TapRow(2)
        _h.Type("yard")
        _h.Accept()
        Assert.Equal({"True|Site|Depot|False", "True|Site|Yard|False"}, _h.Results)
        _h.Sip.ShowList("Site", "", "Site", "North,South,<Add Other>", "")
        ' The learnt Yard now sits before <Add Other>, and the first letter of typed values is
        ' capitalised (depot gives Depot).
        Assert.Equal({"North", "South", "Yard", "<Add Other>"}, _h.Grid().Rows.Select(Function(r) CStr(r.Item(0))).ToArray)
        ' In a multi-choice list Add Other shows the ticked items and the typed value ticked.
        _h.Sip.ShowList("Tags", "", "Tags", "Red,Blue,<Add Other>", ";")
        _h.TapRow(0)
        _h.TapRow(2)
        _h.Type("grey")
        _h.Accept()
        Assert.Equal("Select Tags", _h.Part("lblDesc").Text)
        Assert.Equal("Red;Grey", _h.Text1)
        _h.Accept()
        Assert.Equal({"True|Tags|Red;Grey|False"}, _h.Results.Skip(2))
    End Sub

    <Fact>
    Public Sub FilterHidesRowsThatDoNotMatch()
        ' The items are Item001 to Item120, with numbers padded to three digits.
        Dim items = Enumerable.Range(1, 120).Select(Function(i) "Item" & i.ToString("000"))
        _h.Sip.ShowList("Part", "", "Part", String.Join(",", items), "")
        Click(_h.Part("lnkFilter"))
        _h.Type("item1")
        _h.Type("11", True)
        _h.Accept()
        Dim g As Resco.Controls.SmartGrid.SmartGrid = _h.Grid()
        ' The filter leaves exactly Item110 to Item119 shown. Hidden rows get Height 0, so they
        ' are the ones left out here.
        Assert.Equal(Enumerable.Range(110, 10).Select(Function(i) "Item" & i).ToArray,
                     g.Rows.Where(Function(r) r.Height > 0).Select(Function(r) CStr(r.Item(0))).ToArray)
        Click(_h.Part("lnkFilter"))
        _h.Key("1")
        _h.Type("^^*9", True)
        _h.Accept()
        ' The second filter shows the names containing a 9: twelve end in 9 and ten run from 090
        ' to 099, with 099 counted once, which makes 21.
        Assert.Equal(21, g.Rows.Where(Function(r) r.Height > 0).Count)
        ' Row 0's position hits Item009, the first shown row, because zero-height rows take no
        ' space in RowAt.
        _h.TapRow(0)
        Pump(800)
        Assert.Equal({"True|Part|Item009|True"}, _h.Results)
    End Sub

    <Fact>
    Public Sub ReadOnlyIgnoresKeysAndList()
        ' While read-only, typing leaves the text unchanged and list taps give no result.
        _h.Sip.SetReadOnly(True)
        _h.Sip.ShowText("Name", "abc", "Name")
        _h.Type("xy")
        Assert.Equal("abc", _h.Text1)
        _h.Sip.ShowList("Colour", "", "Colour", "Red,Blue", "")
        _h.TapRow(0)
        Pump(800)
        Assert.Empty(_h.Results)
    End Sub
End Class
