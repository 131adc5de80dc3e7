' Shows one entry panel for a single field, in one of several modes: free text with a drawn
' keyboard, numeric, time or date entry, a single or multi-select list, a photo capture or a
' sketch. Each Show method first calls ShowSIP to reset the shared state and layout, then sets its
' own mode flags. The keyboard, grid and timer handlers then edit txtText. Accept, Next, Enter and
' the auto-accept timer all end in DoAcceptProcess, which finalises txtText and raises
' eSIPcomplete; Cancel raises it with bAccepted False. Photos and sketches return through a
' preview file that TimerNewPhoto polls.
Imports System.IO
Imports System.IO.Ports
Imports Resco.Controls.SmartGrid

Public Class pelritoSIPControl

#Region "Variables"

    ''' <summary>
    ''' X coordinate of the last mouse-down on the grid, or -1 when there has been none since
    ''' ConfigureListControl. gridList_Click reads it to decide whether a tap auto-accepts.
    ''' </summary>
    Private giGridMouseDown As Integer = -1

    ''' <summary>
    ''' _iShift is the keyboard shift state: 0 is off, 1 is one-shot (cleared after the next
    ''' character) and 2 is locked. It cycles 0, 1, 2, 0 on the ^ key, and picKeyboard_Paint draws a
    ''' coloured dot for 1 and 2. _isABC picks the letter layout over the digit and symbol layout.
    ''' </summary>
    Private _iShift As Integer = 0, _isABC As Boolean = True, _sField As String, _bIsSketch As Boolean = False, _sTargetFileName As String
    ''' <summary>
    ''' A non-empty _sMultiSepChar turns the list into multi-select and is the separator that joins
    ''' the ticked items. _iLength caps the text length that InsertKey allows, and 999 works as no
    ''' limit.
    ''' </summary>
    Private _sMultiSepChar As String = "", _bReadOnly As Boolean = False, _iLength As Integer, _bNumericOnly As Boolean = False, _iDecimals As Integer
    Private _bIsTime As Boolean = False, _bIsDate As Boolean = False, _bWatchForFileUpdate As Boolean = False
    Private _bFilterKeyboardOn As Boolean = False, _bIsRFID As Boolean = False, _sMin As String, _sMax As String
    ''' <summary>
    ''' Created by OpenPort and released by DestroyPort on accept or cancel. Its DataReceived
    ''' handler appends incoming characters to _sComBuffer.
    ''' </summary>
    Private WithEvents _Port As SerialPort = Nothing
    Private _sComBuffer As String = ""
    Private _bAddToLearningList As Boolean = False
    ''' <summary>
    ''' There are two multi-photo modes. _bMultiPocketPhotos collects photos one at a time through
    ''' the Add panel. _bMultiYumaPhoto launches the multi camera app, which leaves numbered files
    ''' and a count in the preview file. _sOriginalList keeps the list given to ShowList so it can
    ''' be shown again after an other value is typed.
    ''' </summary>
    Private _bCAPSonly As Boolean = False, _bExternalCamera As Boolean = False, _sOriginalList As String, _bMultiPocketPhotos As Boolean, _bMultiYumaPhoto As Boolean = False
    ''' <summary>
    ''' _sCurrentSelection holds the multi-select ticks compiled when an 'other&gt;' row is chosen,
    ''' so the typed value can be added to them on accept. _bAddingOtherToList marks that the
    ''' keyboard is open for such a value.
    ''' </summary>
    Private _bLanviVan As Boolean = False, _sCurrentSelection As String, _bAddingOtherToList As Boolean = False
    ''' <summary>
    ''' When True, the description gets an Enter, Select or Take prefix. The constructor clears it
    ''' for one COMPANY setting.
    ''' </summary>
    Private _bUseTypeDescriptors As Boolean = True

#End Region

#Region "Events"

    ''' <summary>
    ''' bAccepted is False only from Cancel. bAdvance is True when Next, Enter or auto-accept ended
    ''' the entry, and in that case the control is not hidden first.
    ''' </summary>
    Public Event eSIPcomplete(ByVal bAccepted As Boolean, ByVal sField As String, ByVal sNewValue As String, ByVal bAdvance As Boolean)
    ''' <summary>
    ''' Carries side values: the name and value parsed from an instruction in accepted text, or the
    ''' Review checkbox state.
    ''' </summary>
    Public Event eSIPAuxEvent(ByVal sField As String, ByVal sNewValue As String)
    ''' <summary>
    ''' Raised just before the markup sketch app is started from lnkMarkup_Click.
    ''' </summary>
    Public Event eDumpRequest()


#End Region

#Region "Functions"

    ''' <summary>
    ''' Sketch and photo use different preview names in the temp folder, so the result depends on
    ''' _bIsSketch at the time of the call. TimerNewPhoto_Tick, SavePhotoIntoPlace and
    ''' PrepareStartCamera all locate the capture result through this name.
    ''' </summary>
    Private Function GetPreviewFileName() As String
        If _bIsSketch Then
            Return pelritoUtils.GetTempFolder() + "\zalroRia.jpg"
        Else
            Return pelritoUtils.GetTempFolder() + "\pelritoPreview.jpg"
        End If
    End Function

    ''' <summary>
    ''' TimerNewPhoto_Tick treats this file's appearance as the sign that an edited sketch was
    ''' saved. It is deleted before the sketch app starts and again when it is seen.
    ''' </summary>
    Private Function GetUpdatedFileMarkerFileName() As String
        Return pelritoUtils.GetTempFolder() + "\SketchMarker.txt"
    End Function

    ''' <summary>
    ''' In multi-select mode each row begins with a status character, a space for unticked and a
    ''' plus for ticked. ProcessGridClick and SelectCurrentTest swap only that first character, so
    ''' the prefix has to be added here. Single-select rows keep their text as given.
    ''' </summary>
    Private Sub AddGridListRow(ByVal strSeg As String)
        If _sMultiSepChar <> "" Then
            strSeg = " " & strSeg 'Allows selection move between unselected and selected items
        End If
        Dim row As New Row(1)

        gridList.Rows.Add(row)
        row.Item(0) = strSeg
        row.Height = pelritoUtils.pixels(64)

    End Sub

    ''' <summary>
    ''' Replaces the current selection with strKey, or appends when the caret is at the end. Nothing
    ''' is inserted once the text has reached _iLength, so with _iLength 6 a seventh key is dropped
    ''' even when it would replace a selection.
    ''' </summary>
    Private Sub InsertKey(ByVal strKey As String)
        If txtText.Text.Length >= _iLength Then Exit Sub
        Dim i As Integer = txtText.SelectionStart, j As Integer = txtText.SelectionLength
        If i = txtText.Text.Length Then
            txtText.Text = txtText.Text & strKey
            txtText.SelectionStart = txtText.Text.Length - txtText.SelectionStart
        Else
            If txtText.SelectionLength >= 0 Then
                txtText.Text = txtText.Text.Substring(0, i) & strKey & txtText.Text.Substring(i + j)
                txtText.SelectionStart = i + 1
                txtText.SelectionLength = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works like backspace: it deletes a selection, otherwise the character before the caret.
    ''' </summary>
    Private Sub RemoveKey()
        Dim i As Integer = txtText.SelectionStart, j As Integer = txtText.SelectionLength
        If txtText.Text.Length = 0 Then Exit Sub
        ' A caret at position 0 with no selection also ends up here. That means the last branch
        ' below always has i of at least 1, and Substring(0, i - 1) stays in range.
        If i = txtText.Text.Length Or (i = 0 And j = 0) Then
            txtText.Text = txtText.Text.Substring(0, txtText.Text.Length - 1)
            txtText.SelectionStart = txtText.Text.Length

        Else
            If txtText.SelectionLength > 0 Then
                txtText.Text = txtText.Text.Substring(0, i) & txtText.Text.Substring(i + j)
                txtText.SelectionStart = i
            ElseIf txtText.SelectionLength = 0 Then
                txtText.Text = txtText.Text.Substring(0, i - 1) & txtText.Text.Substring(i)
                txtText.SelectionStart = i - 1

            End If
        End If

    End Sub

    ''' <summary>
    ''' Resets every per-entry setting to its default, so each Show method must call this first and
    ''' set its own state afterwards. _sMultiSepChar, _bReadOnly, _bIsSketch and _bLanviVan are not
    ''' reset here. _sMultiSepChar in particular carries over from ShowList into the keyboard opened
    ''' for an "other" value.
    ''' </summary>
    Private Sub ShowSIP()
        ' The control stays hidden while every part is relaid out and is shown again at the end of
        ' this method.
        Me.Visible = False
        If pelritoUtils.isPC Then
            lblDesc.Height = 56
            Panel1.Height = lblDesc.Height

        End If


        txtText.Top = Panel1.Height
        _bIsTime = False
        _bIsDate = False
        txtText.Left = 0
        txtText.Text = ""
        ' 999 for length and decimals works as no limit. ShowText and ShowNumeric then set their
        ' own values.
        _iLength = 999
        _iDecimals = 999
        lblLength.Visible = False
        _bNumericOnly = False
        _bFilterKeyboardOn = False
        _bMultiYumaPhoto = False
        _bMultiPocketPhotos = False
        _bIsRFID = False
        _sMin = ""
        _sMax = ""
        _bAddToLearningList = False
        _bExternalCamera = False
        _bCAPSonly = False
        _sCurrentSelection = ""
        _bAddingOtherToList = False

        chkReview.Visible = False
        chkReview.CheckState = CheckState.Unchecked

        panelEasyDate.Visible = False


        ' With a physical keyboard, the drawn keyboard gets zero height, so the text box sized
        ' below stretches down to the Accept button.
        If pelritoUtils.hasKeyboard Then
            picKeyboard.Height = 0
        End If
        mButtonCancel.ManualConfigure(99, 1, "Back", "Cancel")
        mButtonNext.ManualConfigure(99, 99, "Next", "Next")
        mButtonAccept.ManualConfigure(99, 3, "Accept", "Accept")
        mButtonAccept.Visible = True

        txtText.Width = Me.Width - (txtText.Left * 2)
        txtText.Visible = False


        gridList.Left = txtText.Left
        gridList.Top = txtText.Top
        gridList.Width = txtText.Width
        gridList.Height = mButtonCancel.Top - gridList.Top
        If gridList.Columns.Count > 0 Then gridList.Columns(0).CustomizeCells = False

        gridList.Visible = False


        picPreview.Top = txtText.Top
        picPreview.Left = txtText.Left
        picPreview.Width = txtText.Width
        ' Gives a 4:3 preview: a width of 480 gives a height of about 360. It is then clipped to
        ' end above panelCamera, and in landscape it is recalculated from the height instead.
        picPreview.Height = picPreview.Width / 1.3333
        picPreview.Visible = False
        panelCamera.Visible = False
        panelAnother.Visible = False

        PanelRailMilage.Visible = False

        panelCamera.Left = (Me.Width - panelCamera.Width) / 2
        picPreview.Image = Nothing
        picPreview.Tag = ""


        If pelritoUtils.isPC() Then
            panelCamera.Top = mButtonAccept.Top - panelCamera.Height
        End If
        panelCamera.BringToFront()
        If picPreview.Top + picPreview.Height > panelCamera.Top Then
            picPreview.Height = panelCamera.Top - picPreview.Top
        End If

        mButtonAccept.Left = (Me.Width - mButtonAccept.Width) / 2

        ' The keyboard sits directly above the Accept button, and txtText fills the space from the
        ' description panel down to the keyboard. Both depend on the keyboard height set above.
        picKeyboard.Top = mButtonAccept.Top - picKeyboard.Height
        picKeyboard.Visible = False
        picKeyboard.Left = 0

        txtText.Height = picKeyboard.Top - txtText.Top - 1

        lnkMarkup.Visible = False
        lnkFilter.Visible = False

        ' In landscape, the preview reaches down to the bottom of the camera panel, its width is
        ' 1.333 times that height, and it is centred.
        If pelritoUtils.isLandscape() Then
            picPreview.Height = (panelCamera.Top + panelCamera.Height) - picPreview.Top
            picPreview.Width = picPreview.Height * 1.333
            picPreview.Left = (Me.Width - picPreview.Width) / 2
        End If
        Me.Visible = True

        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Joins every ticked row (text starting with '+') and turns the markers into the separator.
    ''' With separator ';' and rows '+Red', ' Blue', '+Green', the loop builds '+Red+Green'.
    ''' Trimming gives 'Red+Green', and the replace gives 'Red;Green'. With nothing ticked the
    ''' result is empty.
    ''' </summary>
    Private Function CompileMultiSelect() As String
        Dim strList As String = ""
        For Each row As Resco.Controls.SmartGrid.Row In gridList.Rows
            If row.Item(0).ToString.StartsWith("+") Then
                strList &= row.Item(0).ToString
            End If
        Next
        strList = strList.Trim("+"c).Replace("+", _sMultiSepChar)
        Return strList
    End Function

    ''' <summary>
    ''' Copies the chosen row's text to txtText. It switches to the keyboard for an 'other&gt;' row
    ''' or to the numeric pad for '&lt;othernumeric&gt;', toggles the tick in multi-select mode, and
    ''' starts TimerAutoAccept when bAutoAccept is still True. The accept itself then runs on the
    ''' timer tick.
    ''' </summary>
    Private Sub ProcessGridClick(ByVal iActiveRowIndex As Integer, ByVal bAutoAccept As Boolean)

        If iActiveRowIndex < 0 Then Exit Sub

        Dim row As Resco.Controls.SmartGrid.Row

        row = gridList.Rows.Item(iActiveRowIndex)

        txtText.Text = row.Item(0)

        ' An 'other>' row opens the text keyboard with the list's description minus 'Select '. A
        ' row that also contains '<add' marks the typed value for the learning file. Both flags
        ' are set after ShowText because the ShowSIP call inside it resets them. In multi-select
        ' mode the ticks are saved first, and the method returns so the 'other' row is not
        ' toggled.
        If txtText.Text.ToLower.Contains("other>") Then
            Dim bAdd As Boolean = False
            bAutoAccept = False
            If (txtText.Text.ToLower.Contains("<add")) Then
                bAdd = True
            End If
            ShowText(_sField, "", lblDesc.Text.Replace("Select ", ""), _iLength)
            _bAddingOtherToList = True

            If bAdd Then
                _bAddToLearningList = True
            End If

            If _sMultiSepChar <> "" Then
                _sCurrentSelection = CompileMultiSelect()
                Exit Sub
            End If



        ElseIf txtText.Text.ToLower = "<othernumeric>" Then
            ' Opens numeric entry with 3 decimals and no limits. The code below still runs, so in
            ' multi-select mode this row's tick is also toggled.
            bAutoAccept = False
            ShowNumeric(_sField, "", lblDesc.Text.Replace("Select ", ""), _iLength, 3, "", "")

        End If

        If _sMultiSepChar <> "" Then

            ' Swaps the first character between space and '+', which is why AddGridListRow gives
            ' every row a prefix. txtText then shows the joined ticked items.
            If row.Item(0).ToString.StartsWith("+") Then
                row.Item(0) = " " & row.Item(0).ToString.Substring(1)
            Else
                row.Item(0) = "+" & row.Item(0).ToString.Substring(1)
            End If

            txtText.Text = Me.CompileMultiSelect()


            gridList.Refresh()

        End If


        If bAutoAccept Then
            TimerAutoAccept.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' A label of 25 characters or more drops 4 points. With iNormalFont 12, 'Enter Name' stays at
    ''' 12 and a 30-character description gets 8, both passed through pelritoUtils.FixedFontSize.
    ''' </summary>
    Private Sub doFontCheck(ByRef lbl As Label, ByVal iMaxLen As Integer, ByVal iNormalFont As Integer)
        If lbl.Text.Length < iMaxLen Then
            lbl.Font = New Font(lbl.Font.Name, pelritoUtils.FixedFontSize(iNormalFont), lbl.Font.Style)
        Else
            lbl.Font = New Font(lbl.Font.Name, pelritoUtils.FixedFontSize(iNormalFont - 4), lbl.Font.Style)
        End If
    End Sub

    ''' <summary>
    ''' Opens the letter keyboard for free text. An iLength of 0 or less means no limit (999) and
    ''' the length label stays hidden; any real limit is shown. A field name starting with '-' hides
    ''' the Accept button.
    ''' </summary>
    Public Sub ShowText(ByVal sField As String, ByVal sCurrentValue As String, ByVal sDesc As String, Optional ByVal iLength As Integer = 0)

        ShowSIP()
        _sField = sField
        _iLength = iLength
        If _iLength <= 0 Then _iLength = 999
        If _iLength < 999 Then
            lblLength.Text = _iLength.ToString
            lblLength.Visible = True
        End If

        If sDesc = "" Then sDesc = sField

        lblDesc.Text = If(_bUseTypeDescriptors, "Enter ", "") & sDesc
        doFontCheck(lblDesc, 25, 12)

        If sField.StartsWith("-") Then
            mButtonAccept.Visible = False
        End If

        picKeyboard.Visible = True
        txtText.Text = sCurrentValue

        ' Multi-line values are stored with '<cr>' markers. Here they become real line breaks and
        ' a fixed-width font is used, and read-only text takes over the keyboard area.
        ' DoAcceptProcess converts the breaks back to markers.
        If txtText.Text.Contains("<cr>") Then
            txtText.Text = txtText.Text.Replace("<cr>", Environment.NewLine)
            txtText.Font = New Font("Courier New", pelritoUtils.FixedFontSize(12), FontStyle.Regular)
            If _bReadOnly Then
                txtText.Height = (picKeyboard.Top + picKeyboard.Height) - txtText.Top
                picKeyboard.Visible = False
            End If
        End If

        txtText.Visible = True
        txtText.Focus()

        If pelritoUtils.hasKeyboard Then
            picKeyboard.Visible = False
        End If

        ' Shift starts as one-shot for an empty value so the first letter is a capital, while an
        ' existing value starts unshifted. The existing text is then selected so the first key
        ' replaces it, except in read-only mode.
        _isABC = True
        If sCurrentValue = "" Then
            _iShift = 1
        Else
            _iShift = 0
        End If
        SetKeyboardImage(0)

        If Me.txtText.Text.Length > 0 Then
            Me.txtText.SelectionStart = 0
            Me.txtText.SelectionLength = Me.txtText.Text.Length

        End If

        If _bReadOnly Then
            Me.txtText.SelectionLength = 0

        End If


        ' '(CAPS)' in the description locks shift, makes the ^ key do nothing and upper-cases the
        ' text on accept. A description containing 'Number' then opens the digit layout with shift
        ' off.
        If sDesc.Contains("(CAPS)") Then
            _bCAPSonly = True
            _iShift = 2
        End If


        If sDesc.Contains("Number") Then
            _isABC = False
            _iShift = 0
            SetKeyboardImage(1)

        End If

        ' A field name containing 'RailMileage' covers the text box and keyboard with seven
        ' drop-downs, cleared here. DoAcceptProcess then builds the value from them.
        If sField.Contains("RailMileage") Then
            PanelRailMilage.Location = txtText.Location
            PanelRailMilage.Width = txtText.Width
            PanelRailMilage.Height = (picKeyboard.Top + picKeyboard.Height) - PanelRailMilage.Top
            PanelRailMilage.Visible = True
            ClearMilageEntry()

        End If


    End Sub


    ''' <summary>
    ''' Places the day buttons along the bottom edge inside the text box. Tapping the left half
    ''' subtracts a day and the right half adds one.
    ''' </summary>
    Private Sub ShowEasyDatePanel()
        panelEasyDate.Top = (txtText.Top + txtText.Height) - (panelEasyDate.Height + 2)
        panelEasyDate.Left = txtText.Left + 2
        panelEasyDate.Width = txtText.Width - 4
        panelEasyDate.Visible = True

    End Sub

    ''' <summary>
    ''' Opens the digit keyboard with numeric-only filtering. A length of 0 or less defaults to 10
    ''' and decimals to 3. The shape of the current value picks a sub-mode: a colon at index 2
    ''' (hh:mm) means time with length 6, and a slash at index 2 with no colon (dd/mm/yyyy) means
    ''' date with length 11 and the day buttons. CheckLimitsOK tests min and max on accept.
    ''' </summary>
    Public Sub ShowNumeric(ByVal sField As String, ByVal sCurrentValue As String, ByVal sDesc As String, ByVal iLength As Integer, ByVal iDecimals As Integer, ByVal sMin As String, ByVal sMax As String)
        ShowSIP()
        _bNumericOnly = True
        _sField = sField

        _iLength = iLength
        _iDecimals = iDecimals
        _sMin = sMin
        _sMax = sMax
        If _iLength <= 0 Then _iLength = 10
        If _iDecimals <= 0 Then _iDecimals = 3

        If sCurrentValue.IndexOf(":") = 2 Then
            _bIsTime = True
            _iLength = 6 ' hhmm
        End If

        If sCurrentValue.IndexOf("/") = 2 And sCurrentValue.Contains(":") = False Then
            _bIsDate = True
            _iLength = 11 'dd/mm/yyyy
            ShowEasyDatePanel()

        End If

        lblLength.Text = _iLength.ToString
        lblLength.Visible = True

        If sDesc = "" Then sDesc = sField

        lblDesc.Text = If(_bUseTypeDescriptors, "Enter ", "") & sDesc
        doFontCheck(lblDesc, 25, 12)

        txtText.Text = sCurrentValue

        txtText.Visible = True
        txtText.Focus()
        picKeyboard.Visible = True
        If pelritoUtils.hasKeyboard Then
            picKeyboard.Visible = False
        End If


        ' The numeric pad always starts on the digit layout with shift off and caps disabled. The
        ' 'A' key cannot leave it, because _bNumericOnly is set.
        _isABC = False
        _iShift = 0
        _bCAPSonly = False


        SetKeyboardImage(1)

        If Me.txtText.Text.Length > 0 Then
            Me.txtText.SelectionStart = 0
            Me.txtText.SelectionLength = Me.txtText.Text.Length

        End If


    End Sub


    ''' <summary>
    ''' Adds the designer column only once, sizes it to the grid, and empties the rows. Resetting
    ''' giGridMouseDown means a click with no fresh mouse-down on this list will not auto-accept.
    ''' </summary>
    Private Sub ConfigureListControl()
        gridList.ScrollWidth = 0
        If gridList.Columns.Count < 1 Then
            gridList.Columns.Add(Column1)
        End If
        gridList.Columns(0).Width = gridList.Width - 2
        gridList.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)
        gridList.Rows.Clear()


        giGridMouseDown = -1


    End Sub

    ''' <summary>
    ''' Called right after each row is added, so it always works on the last row. In single-select
    ''' mode an exact match makes that row active and fills txtText. In multi-select mode a
    ''' substring match ticks the row, so current value 'Red;Green' ticks the row 'Red'.
    ''' </summary>
    Private Sub SelectCurrentTest(ByVal sSingle As String, ByVal sCurrentValue As String)
        If _sMultiSepChar = "" Then
            If sSingle = sCurrentValue Then
                gridList.ActiveRowIndex = gridList.Rows.Count - 1
                txtText.Text = sCurrentValue
            End If
        Else
            If sCurrentValue.Contains(sSingle) Then
                Dim row As Resco.Controls.SmartGrid.Row = gridList.Rows.Item(gridList.Rows.Count - 1)
                row.Item(0) = "+" & row.Item(0).ToString.Substring(1)
            End If
        End If

    End Sub

    ''' <summary>
    ''' '!TE' becomes the current time as HH:mm and '!DE' becomes the current date from
    ''' pelritoUtils.StandardDate, so a list item can show the moment the list was opened.
    ''' </summary>
    Private Function ReplaceLookups(ByVal sSingle As String) As String
        sSingle = sSingle.Replace("!TE", Date.Now.ToString("HH:mm"))
        sSingle = sSingle.Replace("!DE", pelritoUtils.StandardDate(DateTime.Now, False))

        Return sSingle

    End Function

    ''' <summary>
    ''' Used for lists of two items. The grid is inset by a tenth of the control width at the top
    ''' and on both sides, rows are 128 scaled pixels tall, and the grid is exactly tall enough for
    ''' them. With a width of 480 the inset is 48 and the grid is 384 wide. CustomizeCells lets
    ''' gridList_CustomizeCell centre the text, and ShowSIP turns it off again.
    ''' </summary>
    Private Sub CentraliseList(ByVal iNumOptions As Integer)
        Dim iHt As Integer
        Dim iShrinkWidth As Integer

        iShrinkWidth = Me.Width / 10

        iHt = pelritoUtils.pixels(128)

        gridList.Top += iShrinkWidth
        gridList.Left += iShrinkWidth
        gridList.Width -= iShrinkWidth * 2
        gridList.Height = (iHt + pelritoUtils.pixels(2)) * iNumOptions
        gridList.Columns(0).Width = gridList.Width - 2
        gridList.Columns(0).CustomizeCells = True

        For Each r As Resco.Controls.SmartGrid.Row In gridList.Rows
            r.Height = iHt
        Next


    End Sub

    ''' <summary>
    ''' Fills the grid from a comma-separated list after the field's learned entries are merged in.
    ''' Empty items are skipped, '!' lookups are expanded, and any entry longer than 32 characters
    ''' shrinks the font for every row. A list with more than 100 rows shows the filter link.
    ''' </summary>
    Public Sub ShowList(ByVal sField As String, ByVal sCurrentValue As String, ByVal sDesc As String, ByVal sList As String, ByVal sMultiSeparator As String, Optional ByVal iLength As Integer = 99)
        ShowSIP()

        _sField = sField
        _sOriginalList = sList
        ' Set before any row is added, because AddGridListRow, SelectCurrentTest and
        ' CompileMultiSelect all read it.
        _sMultiSepChar = sMultiSeparator
        _iLength = iLength

        ConfigureListControl()


        If sDesc = "" Then sDesc = sField

        lblDesc.Text = If(_bUseTypeDescriptors, "Select ", "") & sDesc
        doFontCheck(lblDesc, 25, 12)

        ' sList is passed ByRef, so after this call it holds the learned entries, with '<Add
        ' Other>' moved to the end.
        Me.AppendLearningEntries(sField, sList)

        If sField.StartsWith("-") Then
            mButtonAccept.Visible = False
        End If

        Dim i As Integer
        Dim strX As String
        Dim List() As String
        Dim size As Integer
        Dim bLongEntriesExist As Boolean


        List = sList.Split(","c)
        size = List.GetLength(0)

        bLongEntriesExist = False

        For i = 0 To size - 1
            strX = List(i)
            If strX.Contains("!") Then
                strX = ReplaceLookups(strX)


            End If

            If strX <> "" Then
                AddGridListRow(strX)
                If strX.Length > 32 Then
                    bLongEntriesExist = True
                End If

                SelectCurrentTest(strX, sCurrentValue)

            End If
        Next

        ' In multi-select mode txtText starts as the joined pre-ticked items.
        If _sMultiSepChar <> "" Then
            txtText.Text = Me.CompileMultiSelect

        End If

        If bLongEntriesExist Then
            gridList.Font = New Font(gridList.Font.Name, pelritoUtils.FixedFontSize(8), gridList.Font.Style)

        Else
            gridList.Font = New Font(gridList.Font.Name, pelritoUtils.FixedFontSize(12), gridList.Font.Style)

        End If

        ' size counts every split item, including empty ones, so this runs only for a list without
        ' commas. ProcessGridClick with auto-accept then starts the timer, and the grid stays
        ' hidden.
        If size = 1 Then
            ProcessGridClick(0, True)
            Exit Sub
        End If

        If size > 1 And size < 3 Then
            CentraliseList(size)


        End If

        gridList.Visible = True
        If _bReadOnly Then
            gridList.Enabled = False
        Else
            gridList.Enabled = True
        End If


        If gridList.Rows.Count > 100 Then
            lnkFilter.Visible = True
        End If
    End Sub


    ''' <summary>
    ''' True when the target exists or its first numbered photo does. For 'P7.JPG', ChangeExtension
    ''' with '' gives 'P7.', trimming the dot gives 'P7', and 'P71.JPG' is checked.
    ''' </summary>
    Private Function AnyMultiPhotosExist(ByVal sTargetFileName As String) As Boolean
        If File.Exists(sTargetFileName) Then
            Return True
        End If

        Dim sMultiPic1 As String = System.IO.Path.ChangeExtension(sTargetFileName, "")
        sMultiPic1 = sMultiPic1.Trim("."c) & "1.JPG"

        If File.Exists(sMultiPic1) Then
            Return True
        End If


        Return False

    End Function

    ''' <summary>
    ''' Sets up photo capture. CAMERAMODE 'External' switches to polling a folder for new pictures,
    ''' and one COMPANY setting turns on the Add-another flow. The existing photo name is looked up
    ''' in the new photo's folder; failing that, the new path itself is tried. Whichever exists is
    ''' previewed and named in txtText. _sTargetFileName is where an accepted capture is moved.
    ''' </summary>
    Public Sub ShowCamera(ByVal sField As String, ByVal sExisitngPhotoName As String, ByVal sNewPhotoFullPath As String, ByVal sDesc As String)

        ShowSIP()

        If pelritoUtils.GetConfigSetting("CAMERAMODE") = "External" Then
            _bExternalCamera = True
        End If


        If pelritoUtils.GetConfigSetting("COMPANY") = "MELNEDOR" Then
            _bMultiPocketPhotos = True
        End If


        _sField = sField

        If sDesc = "" Then sDesc = sField

        lblDesc.Text = If(_bUseTypeDescriptors, "Take ", "") & sDesc

        picPreview.Visible = True
        panelCamera.Visible = True
        lblCameraStart.Text = "Activate Camera"
        If sField.StartsWith("-") Then
            mButtonAccept.Visible = False
        End If

        _bIsSketch = False
        Dim sShowFile As String = ""

        sShowFile = Path.GetDirectoryName(sNewPhotoFullPath) & "\" & sExisitngPhotoName

        If Not System.IO.File.Exists(sShowFile) Then
            sShowFile = ""

            If System.IO.File.Exists(sNewPhotoFullPath) Then
                sShowFile = sNewPhotoFullPath
            End If
        End If

        If sShowFile <> "" Then
            Try
                LoadImage(picPreview, sShowFile)
            Catch
            End Try

            txtText.Text = System.IO.Path.GetFileName(sShowFile)
            lnkMarkup.Visible = True
            ' The control must sit on a Form, or DirectCast throws. Setting TopMost on and off
            ' with a refresh in between raises the host window and repaints it with the preview.
            Dim frmHost As Form = DirectCast(Me.TopLevelControl, Form)
            frmHost.TopMost = True
            frmHost.Refresh()
            frmHost.TopMost = False

            Call ShowAddOption()

        End If

        _sTargetFileName = sNewPhotoFullPath

        ' Checked before the Lanvivan branch below replaces the description text. On PC, multi
        ' photos use the multi camera app; elsewhere they use the Add button.
        If lblDesc.Text.ToLower.Contains("multi") Then
            If pelritoUtils.isPC Then
                _bMultiYumaPhoto = True
            Else
                _bMultiPocketPhotos = True
                ' The Add option above was checked before this flag was set.
                If sShowFile <> "" Then Call ShowAddOption()
            End If


            ' When there is nothing on disk yet under either the plain or the first numbered name,
            ' a multi-photo entry starts the camera straight away.
            If Not Me.AnyMultiPhotosExist(sNewPhotoFullPath) Then
                PrepareStartCamera(True)
            End If
        End If


        If _bExternalCamera Then
            ' No app is launched in external mode. TimerNewPhoto polls the picture folder through
            ' CheckForNewPhoto, which copies any picture it finds to the preview file.
            lblCameraStart.Text = "Waiting..."

            ' The preview name depends on _bIsSketch, which is cleared above, so this deletes
            ' pelritoPreview.jpg.
            EnsureFileDeleted(GetPreviewFileName)
            Me.TimerNewPhoto.Enabled = True

            _bWatchForFileUpdate = False

        End If

        ' With the Lanvivan workflow set in the constructor, non-PC devices show the Review
        ' checkbox, whose clicks raise eSIPAuxEvent, and the description is fixed to 'Take
        ' Photos'.
        If _bLanviVan Then

            If Not pelritoUtils.isPC Then
                chkReview.Visible = True
            End If
            lblDesc.Text = "Take Photos"

        End If

    End Sub

    ''' <summary>
    ''' Uses the same layout as the camera, but sets _bIsSketch, so the preview name and
    ''' panelCamera_Click switch to the sketch app. ShowSIP does not reset _bIsSketch, which is why
    ''' ShowCamera clears it. An existing target is previewed.
    ''' </summary>
    Public Sub ShowSketch(ByVal sField As String, ByVal sTargetFileName As String, ByVal sDesc As String)
        ShowSIP()
        _sField = sField

        If sDesc = "" Then sDesc = sField
        lblDesc.Text = If(_bUseTypeDescriptors, "Take ", "") & sDesc

        picPreview.Visible = True
        panelCamera.Visible = True
        lblCameraStart.Text = "Open Sketchpad"

        _bIsSketch = True

        If System.IO.File.Exists(sTargetFileName) Then

            LoadImage(picPreview, sTargetFileName)
            txtText.Text = System.IO.Path.GetFileName(sTargetFileName)

        End If

        _sTargetFileName = sTargetFileName
    End Sub

#End Region

    Private Sub picCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub picAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DoAcceptProcess(False)




    End Sub

    ''' <summary>
    ''' A SENDPHOTOSIZE that is empty, 'Original', or turned into 0 by pelritoUtils.ToInt gives a
    ''' plain copy. Otherwise the setting is the target width and the height keeps the aspect ratio.
    ''' The source is read into memory before the bitmap is built. A failed resize shows a message.
    ''' </summary>
    Private Sub CopyPhoto(ByVal sSource As String, ByVal sDest As String)
        Dim bResize As Boolean = True
        Dim iResize As Integer = 0
        Dim s As String = pelritoUtils.GetConfigSetting("SENDPHOTOSIZE")
        If s = "" Or s = "Original" Then
            bResize = False
        End If

        If bResize Then
            iResize = pelritoUtils.ToInt(s)
        End If

        If iResize = 0 Then
            bResize = False
        End If

        If Not bResize Then
            System.IO.File.Copy(sSource, sDest, True)
        Else
            'resizing...
            Try
                Dim bm As New Bitmap(New MemoryStream(File.ReadAllBytes(sSource)))
                ' Integer arithmetic: a width of 1024 on a 4000 by 3000 photo gives (1024 * 3000)
                ' / 4000 = 768.
                Dim iScaleW As Integer = iResize, iScaleH As Integer = (iScaleW * bm.Height) / bm.Width
                Dim x As New Bitmap(iScaleW, iScaleH)
                Dim g As Graphics = Graphics.FromImage(x)
                g.DrawImage(bm, New Rectangle(0, 0, iScaleW, iScaleH), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
                g.Dispose()
                Using fs As New FileStream(sDest, FileMode.Create)
                    x.Save(fs, System.Drawing.Imaging.ImageFormat.Jpeg)
                End Using
                bm.Dispose()
                x.Dispose()
            Catch ex As Exception
                MessageBox.Show("Uable to resize image, reduce original resolution")
            End Try

        End If

    End Sub

    Private Function GenPhotoOutboxFolder() As String
        Return pelritoUtils.GetMyDaldarixFolder & "\Outbox"


    End Function


    ''' <summary>
    ''' Moves the capture from the preview name to its final name, copies it to the outbox and
    ''' records the file name in txtText. A missing preview, a failed move or a missing destination
    ''' ends the method early and leaves txtText as it was.
    ''' </summary>
    Private Sub SavePhotoIntoPlace()
        Dim sPreviewFile As String = GetPreviewFileName()
        Dim sOutbox As String = Me.GenPhotoOutboxFolder

        picPreview.Image = Nothing


        If Not System.IO.File.Exists(sPreviewFile) Then
            Exit Sub
        End If

        ' Single photo: the preview becomes the target, and txtText holds only its file name.
        If Not _bMultiYumaPhoto And Not _bMultiPocketPhotos Then
            If Not NiceFileMove(sPreviewFile, _sTargetFileName) Then
                Exit Sub
            End If

            If Not System.IO.File.Exists(_sTargetFileName) Then
                Exit Sub
            End If

            CopyPhoto(_sTargetFileName, sOutbox & "\" & System.IO.Path.GetFileName(_sTargetFileName))


            txtText.Text = System.IO.Path.GetFileName(_sTargetFileName)
        Else

            ' Pocket multi mode appends 'name,' after any names panelAnother_Click has already
            ' listed.
            If _bMultiPocketPhotos Then
                If Not NiceFileMove(sPreviewFile, _sTargetFileName) Then
                    Exit Sub
                End If

                If Not System.IO.File.Exists(_sTargetFileName) Then
                    Exit Sub
                End If

                CopyPhoto(_sTargetFileName, sOutbox & "\" & System.IO.Path.GetFileName(_sTargetFileName))

                txtText.Text = txtText.Text & System.IO.Path.GetFileName(_sTargetFileName) & ","


            ElseIf pelritoUtils.GetFileLength(sPreviewFile) <= 3 Then
                ' In Yuma multi mode the preview file is at most 3 bytes and holds only the photo
                ' count; the photos are numbered files beside it. A count of 3 moves
                ' pelritoPreview1.JPG to pelritoPreview3.JPG onto the target name with 1 to 3
                ' appended, and copies each one to the outbox.
                Dim iNumPhotos As Integer = pelritoUtils.ToInt(pelritoUtils.ReadCompleteFile(sPreviewFile))

                Dim s1, s2 As String

                txtText.Text = ""

                For x As Integer = 1 To iNumPhotos
                    s1 = System.IO.Path.GetDirectoryName(sPreviewFile) & "\" & System.IO.Path.GetFileNameWithoutExtension(sPreviewFile) & x.ToString & ".JPG"
                    s2 = System.IO.Path.GetDirectoryName(_sTargetFileName) & "\" & System.IO.Path.GetFileNameWithoutExtension(_sTargetFileName) & x.ToString & ".JPG"
                    If Not NiceFileMove(s1, s2) Then
                        Exit Sub
                    End If

                    If Not System.IO.File.Exists(s2) Then
                        Exit Sub
                    End If

                    CopyPhoto(s2, sOutbox & "\" & System.IO.Path.GetFileName(s2))

                    txtText.Text = txtText.Text & System.IO.Path.GetFileName(s2) & ","


                Next
                pelritoUtils.DeleteFile(sPreviewFile)

            End If

        End If



    End Sub

    ''' <summary>
    ''' Hides rows by giving them zero height instead of removing them. A leading '*' matches
    ''' anywhere, otherwise the row must start with the text, compared in upper case. '*ST' keeps
    ''' 'Post' and 'Stop', while 'ST' keeps only 'Stop'.
    ''' </summary>
    Private Sub FilterTheListNow(ByVal sStart As String)
        Dim bInternal As Boolean = False
        If sStart.StartsWith("*") Then
            bInternal = True
            sStart = sStart.Substring(1)

        End If
        For Each row As Resco.Controls.SmartGrid.Row In gridList.Rows
            Dim bShow As Boolean = False

            If bInternal Then
                If row.Item(0).ToString.ToUpper.Contains(sStart) Then
                    bShow = True
                End If
            Else
                If row.Item(0).ToString.ToUpper.StartsWith(sStart) Then
                    bShow = True
                End If
            End If

            If bShow Then
                row.Height = pelritoUtils.pixels(64)
            Else
                row.Height = 0
            End If
        Next

        ' ShowSIP hides the keyboard that lnkFilter_Click opened. It leaves the rows and
        ' _sMultiSepChar in place, and the grid is shown again here.
        Me.ShowSIP()
        gridList.Visible = True
        gridList.Refresh()
        lnkFilter.Visible = True

    End Sub


    ''' <summary>
    ''' Learned values go one per call into CACHE\&lt;field&gt;Extra.TXT under the data folder.
    ''' ShowList reads them back through AppendLearningEntries.
    ''' </summary>
    Private Sub AppendLearningListEntry(ByVal sField As String, ByVal sNewValue As String)
        pelritoUtils.AppendToFile(pelritoUtils.GetMyDaldarixFolder() + "\CACHE\" & sField & "Extra.TXT", sNewValue)
    End Sub

    ''' <summary>
    ''' Merges a field's learned values into its list and keeps '&lt;Add Other&gt;' last. For list
    ''' 'A,B,&lt;Add Other&gt;' with a file holding 'C' and 'D', each followed by a line break, the
    ''' steps are 'A,B,', then 'A,B,C,D,', then 'A,B,C,D,&lt;Add Other&gt;'. A missing or empty file
    ''' leaves the list unchanged.
    ''' </summary>
    Private Sub AppendLearningEntries(ByVal sField As String, ByRef sList As String)
        Dim s As String
        Dim sFile As String

        sFile = pelritoUtils.GetMyDaldarixFolder + "\CACHE\" + sField + "Extra.TXT"

        If Not System.IO.File.Exists(sFile) Then
            Exit Sub
        End If

        s = pelritoUtils.ReadCompleteFile(sFile)
        If s = "" Then Exit Sub

        sList = sList.Replace("<Add Other>", "")
        sList = sList & s.Replace(Environment.NewLine, ",")
        sList = sList & "<Add Other>"

    End Sub

#Region "Code Instructions"


    Private Function CheckLimitsOK() As Boolean
        If _sMin <> "" Then
            If pelritoUtils.ToDouble(txtText.Text) < pelritoUtils.ToDouble(_sMin) Then
                MessageBox.Show("Entry below minimum(" + _sMin + ")", "Warning")
                Return False
            End If
        End If
        If _sMax <> "" Then
            If pelritoUtils.ToDouble(txtText.Text) > pelritoUtils.ToDouble(_sMax) Then
                MessageBox.Show("Entry above maximum(" + _sMax + ")", "Warning")
                Return False
            End If
        End If
        Return True
    End Function

#End Region

#Region "Accept/Next Processing"
    ''' <summary>
    ''' Counts as an instruction only when the text has a dot, a colon and an opening bracket
    ''' somewhere, in any order.
    ''' </summary>
    Private Function ContainsInstruction(ByVal sText As String) As Boolean

        If Not sText.Contains(".") Then
            Return False
        End If

        If Not sText.Contains(":") Then
            Return False
        End If

        If Not sText.Contains("(") Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Brackets become '~' so the bracketed part can be taken as field 1 of a '~' list. That part
    ''' is split on ':' into a name and a value raised through eSIPAuxEvent. The text returned is
    ''' the part before the first dot, trimmed.
    ''' </summary>
    Private Function PerformInstruction(ByVal sText As String) As String
        Dim s As String, sTrans As String
        sTrans = sText.Replace("(", "~")
        sTrans = sTrans.Replace(")", "~")
        sTrans = pelritoUtils.getCSVField(1, sTrans, "~")

        RaiseEvent eSIPAuxEvent(pelritoUtils.getCSVField(0, sTrans, ":"), pelritoUtils.getCSVField(1, sTrans, ":"))
        s = pelritoUtils.getCSVField(0, sText, ".").Trim
        Return s

    End Function

    ''' <summary>
    ''' All seven drop-downs need a value. An empty one gives '', and DoAcceptProcess then stops and
    ''' the panel stays open. The values are joined in order.
    ''' </summary>
    Private Function CompileMilageDistance() As String
        If cboRailMile1.Text = "" Or cboRailMile2.Text = "" Or cboRailMile3.Text = "" Or cboRailMile4.Text = "" Or cboRailMile5.Text = "" Or cboRailMile6.Text = "" Or cboRailMile7.Text = "" Then Return ""
        Return cboRailMile1.Text + cboRailMile2.Text + cboRailMile3.Text + cboRailMile4.Text + cboRailMile5.Text + cboRailMile6.Text + cboRailMile7.Text

    End Function

    Private Sub ClearMilageEntry()
        cboRailMile1.SelectedIndex = -1
        cboRailMile2.SelectedIndex = -1
        cboRailMile3.SelectedIndex = -1
        cboRailMile4.SelectedIndex = -1
        cboRailMile5.SelectedIndex = -1
        cboRailMile6.SelectedIndex = -1
        cboRailMile7.SelectedIndex = -1

    End Sub

    ''' <summary>
    ''' Every accept path runs through here, and the order matters. The mileage and filter cases
    ''' return early, limits can veto, the serial port is closed, an other value may be learned or
    ''' merged into the ticks, and photos are moved into place. Only then is the text normalised and
    ''' reported. With bAdvance False the control is hidden first; with True it stays visible.
    ''' </summary>
    Private Sub DoAcceptProcess(ByVal bAdvance As Boolean)

        'Convert keyboard into milage
        If PanelRailMilage.Visible = True Then
            txtText.Text = Me.CompileMilageDistance
            If txtText.Text = "" Then
                Exit Sub

            End If



        End If

        ' When the keyboard was opened by the filter link, accepting applies the typed text as a
        ' filter and goes back to the list without raising eSIPcomplete.
        If _bFilterKeyboardOn Then
            _bFilterKeyboardOn = False
            FilterTheListNow(txtText.Text.ToUpper)

            Exit Sub
        End If


        If _bNumericOnly Then
            If CheckLimitsOK() = False Then Exit Sub
        End If

        If _bIsRFID Then
            ' Scanned tags sit on separate lines. They are joined with '+' and outer '+' signs are
            ' trimmed, so lines A and B with a final break become 'A+B'.
            txtText.Text = txtText.Text.Replace(Environment.NewLine, "+").Trim("+"c)
        End If

        If Not _Port Is Nothing Then
            DestroyPort()
        End If


        ' _bAddingOtherToList is set only by ProcessGridClick for an 'other>' row, after its
        ' ShowText call.
        If _bAddingOtherToList Then
            If _bAddToLearningList Then
                AppendLearningListEntry(_sField, txtText.Text)
            End If

            If _sMultiSepChar <> "" Then

                If _sOriginalList.Contains("<Add") Then
                    ' Re-shows the list with the ticked items and the new value as the current
                    ' value, so they come back ticked. eSIPcomplete is not raised on this path.
                    ShowList(_sField, _sCurrentSelection & _sMultiSepChar & txtText.Text, lblDesc.Text.Replace("Enter ", ""), _sOriginalList, _sMultiSepChar)


                    Exit Sub
                Else
                    ' Without '<Add' the list is not shown again; the typed value is added after
                    ' the earlier ticks. With ';' as separator, 'Red;Green' and 'Blue' give
                    ' 'Red;Green;Blue'.
                    If _sCurrentSelection <> "" Then txtText.Text = _sCurrentSelection & _sMultiSepChar & txtText.Text

                End If

            End If
        End If

        ' The polling timer is stopped before SavePhotoIntoPlace moves the preview file, so no
        ' tick acts on that file during the move.
        TimerNewPhoto.Enabled = False

        If (picPreview.Visible) Then
            SavePhotoIntoPlace()
        End If

        picKeyboard.Image = Nothing

        If bAdvance = False Then
            Me.Hide()
        End If
        ' Line breaks go back to '<cr>' markers, matching what ShowText converts on the way in.
        ' One trailing marker (4 characters) is dropped, so 'A<cr>B<cr>' is stored as 'A<cr>B'.
        txtText.Text = txtText.Text.Replace(Environment.NewLine, "<cr>")
        If txtText.Text.Contains("<cr>") Then
            If txtText.Text.EndsWith("<cr>") Then
                txtText.Text = txtText.Text.Substring(0, txtText.Text.Length - 4)
            End If
            txtText.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)
        End If

        If _bCAPSonly Then
            txtText.Text = txtText.Text.ToUpper
        End If

        ' Instructions are handled after upper-casing, so in CAPS mode the name and value raised
        ' are upper case.
        If ContainsInstruction(txtText.Text) Then
            txtText.Text = PerformInstruction(txtText.Text)
        End If

        _bAddToLearningList = False
        RaiseEvent eSIPcomplete(True, _sField, txtText.Text, bAdvance)

    End Sub
#End Region

#Region "Event Handlers"
    Private Sub picNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        DoAcceptProcess(True)
    End Sub

    Private Sub pelritoSIPControl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Click
    End Sub

    ''' <summary>
    ''' A tap auto-accepts only when it lands on the left two thirds of the grid. On a 480-wide grid
    ''' a mouse-down at X 300 accepts, but one at X 330 (past 320) only selects. Multi-select does
    ''' not auto-accept except on an 'other&gt;' row, and ProcessGridClick turns that off again
    ''' because it opens the keyboard.
    ''' </summary>
    Private Sub gridList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gridList.Click
        Dim bAutoAccept As Boolean = True
        If gridList.ActiveRowIndex < 0 Then Exit Sub

        If giGridMouseDown < 0 Or giGridMouseDown > gridList.Width - (gridList.Width / 3) Then
            bAutoAccept = False
        End If

        If _sMultiSepChar <> "" Then
            bAutoAccept = False
        End If

        If _sMultiSepChar <> "" Then
            If gridList.Rows(gridList.ActiveRowIndex).Item(0).ToString.ToLower.Contains("other>") Then
                bAutoAccept = True
            End If

        End If


        ProcessGridClick(gridList.ActiveRowIndex, bAutoAccept)
    End Sub

    ''' <summary>
    ''' CentraliseList turns CustomizeCells on for the two-item layout and ShowSIP turns it off.
    ''' This handler centres the cell text.
    ''' </summary>
    Private Sub gridList_CustomizeCell(ByVal sender As System.Object, ByVal e As Resco.Controls.SmartGrid.CustomizeCellEventArgs) Handles gridList.CustomizeCell
        e.Cell.Style.TextAlignment = Resco.Controls.SmartGrid.Alignment.Center

    End Sub


    Private Sub gridList_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridList.MouseDown
        giGridMouseDown = e.X

    End Sub
    Private Sub gridList_SelectionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles gridList.SelectionChanged

    End Sub


    ''' <summary>
    ''' Disabled first so one selection leads to a single accept, which advances to the next field.
    ''' </summary>
    Private Sub TimerAutoAccept_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAutoAccept.Tick
        TimerAutoAccept.Enabled = False
        DoAcceptProcess(True)
    End Sub

    ''' <summary>
    ''' The delegate BeginInvoke uses in Port_DataReceived to run UpdateMainTextBox on the UI
    ''' thread.
    ''' </summary>
    Public Delegate Sub MethodInvoker()


    ''' <summary>
    ''' When the temp folder holds '&lt;field&gt;.JPG', or for photos 'DemoPhoto.JPG', that file is
    ''' copied to the preview name instead of launching an app. TimerNewPhoto then picks it up like
    ''' a real capture.
    ''' </summary>
    Private Function DemoPhotoAvailable() As Boolean

        Dim sPhotoAvailable As String
        sPhotoAvailable = pelritoUtils.GetTempFolder() & "\" & _sField & ".JPG"
        If Not System.IO.File.Exists(sPhotoAvailable) And Not _bIsSketch Then
            sPhotoAvailable = pelritoUtils.GetTempFolder() & "\DemoPhoto.JPG"


        End If

        If Not System.IO.File.Exists(sPhotoAvailable) Then
            Return False
        End If

        Dim sPreviewPhoto As String = GetPreviewFileName()


        pelritoUtils.CopyFile(sPhotoAvailable, sPreviewPhoto)

        Return True

    End Function

    ''' <summary>
    ''' Non-PC devices use the default camera app. On PC the tablet app is the base; it is replaced
    ''' when either of two camera programs is installed, by the wifi app when the description
    ''' mentions wifi, and by the multi app in Yuma multi mode, with later checks winning. The timer
    ''' is armed before launch, and a demo photo skips the launch.
    ''' </summary>
    Private Sub StartCameraProcess()
        Dim sAppToStart As String = "pelritoCameraApp.exe"
        If pelritoUtils.isPC Then
            sAppToStart = "pelritoTabletCameraApp.exe"
            If System.IO.File.Exists("c:\program files\Trimble\Camera\Yuma2Camera.exe") Then
                sAppToStart = "pelritoYumaCameraApp.exe"

            End If

            If System.IO.File.Exists("C:\Program Files\GTC\G-Camera\G-Camera.exe") Then
                sAppToStart = "pelritoYumaCameraApp.exe"

            End If

            If lblDesc.Text.ToLower.Contains("wifi") Then
                sAppToStart = "pelritoWifiCameraApp.exe"
            End If

            If _bMultiYumaPhoto Then
                sAppToStart = "pelritoMultiCameraApp.exe"
            End If

        End If

        sAppToStart = pelritoUtils.getAppPath() + "\" + sAppToStart
        If Not File.Exists(sAppToStart) Then
            MessageBox.Show("Camera App Not Found:" & Environment.NewLine & sAppToStart)
            Exit Sub

        End If


        lblCameraStart.Text = "Activating..."
        lblCameraStart.Refresh()

        Me.TimerNewPhoto.Enabled = True

        _bWatchForFileUpdate = False

        If DemoPhotoAvailable() Then
            Exit Sub
        End If

        pelritoUtils.StartNewApp(sAppToStart, "", True, False, False)


    End Sub

    ''' <summary>
    ''' With no earlier sketch (neither the target nor a '&lt;field&gt;.JPG' in temp, which is
    ''' copied to the target), the sketch app starts blank and the timer watches the preview file.
    ''' With one, the marker is cleared, the app gets the target path in quotes, and
    ''' _bWatchForFileUpdate makes the timer wait for the marker and reload from picPreview.Tag.
    ''' </summary>
    Private Sub StartScratchPadProcess()

        lblCameraStart.Text = "Loading..."
        lblCameraStart.Refresh()


        Dim sAppToStart As String = pelritoUtils.getAppPath + "\zalroRia.exe", bPreviousSketchAvailable As Boolean

        _bWatchForFileUpdate = False


        bPreviousSketchAvailable = False


        If File.Exists(_sTargetFileName) Then bPreviousSketchAvailable = True

        If bPreviousSketchAvailable = False Then
            Dim sPrevSketch As String = pelritoUtils.GetTempFolder & "\" & _sField & ".JPG"

            If System.IO.File.Exists(sPrevSketch) Then
                pelritoUtils.CopyFile(sPrevSketch, _sTargetFileName)
                txtText.Text = System.IO.Path.GetFileName(_sTargetFileName)
                picPreview.Tag = _sTargetFileName
                bPreviousSketchAvailable = True

            End If

        End If

        If bPreviousSketchAvailable = False Then
            pelritoUtils.StartNewApp(sAppToStart, "", True, False, False)

        Else
            File.Delete(Me.GetUpdatedFileMarkerFileName)

            pelritoUtils.StartNewApp(sAppToStart, Chr(34) + _sTargetFileName + Chr(34), True, False, False)
            _bWatchForFileUpdate = True
        End If

        TimerNewPhoto.Enabled = True

    End Sub

    ''' <summary>
    ''' True when the file is absent afterwards, including when it never existed. An exception, or a
    ''' file still present after Delete, gives False.
    ''' </summary>
    Private Function EnsureFileDeleted(ByVal sFile As String) As Boolean

        Try
            If File.Exists(sFile) Then
                File.Delete(sFile)
                If File.Exists(sFile) Then
                    Return False

                End If

            End If
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Clears the old preview first, and starts nothing if that fails, because TimerNewPhoto treats
    ''' any existing preview file as a new capture. bClearOriginal False, from the Add-another flow,
    ''' keeps the names already in txtText.
    ''' </summary>
    Private Sub PrepareStartCamera(ByVal bClearOriginal As Boolean)
        Dim sPreviewPhoto As String = GetPreviewFileName()

        If EnsureFileDeleted(sPreviewPhoto) = False Then
            MessageBox.Show("Unable To Clear Preview Photo")
            Exit Sub
        End If


        If _bIsSketch = False Then
            If bClearOriginal Then
                txtText.Text = ""
                picPreview.Image = Nothing
            End If

            StartCameraProcess()

        Else
            StartScratchPadProcess()
        End If

    End Sub

    Private Sub panelCamera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelCamera.Click

        PrepareStartCamera(True)

    End Sub

    ''' <summary>
    ''' Copies then deletes. The destination is cleared first and success depends on the destination
    ''' existing. False when the source is missing, the destination cannot be cleared, or no file
    ''' appears after the copy; a copy error is also shown. The result of deleting the source is
    ''' ignored.
    ''' </summary>
    Private Function NiceFileMove(ByVal sFile As String, ByVal sNewFile As String) As Boolean
        If Not System.IO.File.Exists(sFile) Then Return False

        If EnsureFileDeleted(sNewFile) = False Then Return False

        Try
            System.IO.File.Copy(sFile, sNewFile)
        Catch ex As Exception
            MessageBox.Show("File Move Failed" & Environment.NewLine & sNewFile & Environment.NewLine & ex.Message)

        End Try

        If Not System.IO.File.Exists(sNewFile) Then Return False

        EnsureFileDeleted(sFile)

        Return True
    End Function

    ''' <summary>
    ''' The loaded bitmap is copied into a new Bitmap and the reader is disposed, so the picture box
    ''' keeps only the copy. On non-PC devices the width follows the image's aspect ratio at the
    ''' current height and is centred: 300 high with a 4:3 image gives 400 wide. Tag keeps the path
    ''' for markup and sketch reloads. Any load error gives False.
    ''' </summary>
    Private Function LoadImage(ByVal pic As PictureBox, ByVal sPreviewFile As String) As Boolean


        Try
            If pelritoUtils.isPC() Then
                Using sr As IO.StreamReader = New StreamReader(sPreviewFile), bmpFile As New Bitmap(sr.BaseStream)
                    pic.Image = New Bitmap(bmpFile)
                End Using
            Else
                Using sr As IO.StreamReader = New StreamReader(sPreviewFile), bmpFile As New Bitmap(sr.BaseStream)
                    pic.Image = New Bitmap(bmpFile)
                End Using

                Dim dRatio As Double = pic.Image.Width / pic.Image.Height

                pic.Width = pic.Height * dRatio
                pic.Left = (Me.Width - pic.Width) / 2

            End If

            pic.Tag = sPreviewFile

        Catch
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' EXTERNALPHOTOFOLDER holds a folder plus a file pattern, which are split apart. Without it, a
    ''' fixed location and pattern are used for each device kind. Matches are sorted by name, and
    ''' the last one is copied to the preview path for the rest of TimerNewPhoto_Tick to load.
    ''' </summary>
    Private Function CheckForNewPhoto(ByVal sPreviewPhoto As String) As Boolean

        Dim sFolder As String

        sFolder = pelritoUtils.GetConfigSetting("EXTERNALPHOTOFOLDER")

        Dim sPath, sFileFilter As String


        If sFolder <> "" Then
            sPath = System.IO.Path.GetDirectoryName(sFolder)
            sFileFilter = System.IO.Path.GetFileName(sFolder)
        Else

            'is it a PC
            If Not pelritoUtils.isPC Then
                sPath = "\my documents"
                sFileFilter = "20*.jpg"

            Else
                ' The '\Documents' part is removed from the documents path so the user's
                ' Pictures\Camera Roll folder is reached.
                sPath = pelritoUtils.GetMyDocsFolder().Replace("\Documents", "") + "\Pictures\Camera Roll"
                sFileFilter = "picture*.jpg"

            End If
        End If


        Dim sPictures() As String

        If Not System.IO.Directory.Exists(sPath) Then Return False
        sPictures = System.IO.Directory.GetFiles(sPath, sFileFilter)
        Array.Sort(sPictures)


        If sPictures.Count <= 0 Then
            Return False
        End If

        ' Polling is paused while the file is copied and the matches deleted, then turned on
        ' again.
        Me.TimerNewPhoto.Enabled = False
        pelritoUtils.PlaySoundFile("CameraClick.WAV")

        lblCameraStart.Text = "Loading..."
        lblCameraStart.Refresh()
        picPreview.Image = Nothing

        pelritoUtils.pauseForSecs(1)


        ' The last file by name is copied to the preview. Every file matching the filter is
        ' then deleted, so the next poll does not pick it up again.
        File.Copy(sPictures(sPictures.Count - 1), sPreviewPhoto, True)
        pelritoUtils.DeleteFiles(sPath, sFileFilter)
        Me.TimerNewPhoto.Enabled = True
    End Function

    ''' <summary>
    ''' Acts only in pocket multi mode. The camera panel moves left and the Add-another panel is
    ''' placed beside it at the same height.
    ''' </summary>
    Private Sub ShowAddOption()
        If _bMultiPocketPhotos = False Then Exit Sub
        panelCamera.Left = mButtonCancel.Width / 4

        panelAnother.Left = panelCamera.Left + panelCamera.Width + 2
        panelAnother.Top = panelCamera.Top

        panelAnother.Visible = True

    End Sub
    ''' <summary>
    ''' With an external camera, each tick first pulls any new picture into the preview file. In
    ''' sketch-edit watch mode it waits only for the marker, reloads picPreview.Tag and stops.
    ''' Otherwise, once the preview exists, it stops polling, loads the file, restores the button
    ''' text and offers Add-another. Polling stays off until another capture is started.
    ''' </summary>
    Private Sub TimerNewPhoto_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerNewPhoto.Tick
        Dim sPreviewPhoto As String = GetPreviewFileName()

        If _bExternalCamera Then
            CheckForNewPhoto(sPreviewPhoto)
        End If

        If _bWatchForFileUpdate Then
            If File.Exists(Me.GetUpdatedFileMarkerFileName) Then
                Me.TimerNewPhoto.Enabled = False
                File.Delete(Me.GetUpdatedFileMarkerFileName)
                Me.LoadImage(picPreview, picPreview.Tag)
            End If
            Exit Sub

        End If

        If File.Exists(sPreviewPhoto) Then
            Try
                Me.TimerNewPhoto.Enabled = False
                pelritoUtils.PlaySoundFile("CameraClick.WAV")

                lblCameraStart.Text = "Loading..."
                lblCameraStart.Refresh()
                picPreview.Image = Nothing


                pelritoUtils.pauseForSecs(1)
                ' The multi camera app leaves numbered files, so the first one is previewed, and
                ' the entry is accepted below without waiting for the user.
                If _bMultiYumaPhoto Then
                    sPreviewPhoto = System.IO.Path.GetDirectoryName(sPreviewPhoto) & "\" & System.IO.Path.GetFileNameWithoutExtension(sPreviewPhoto) & "1.JPG"
                End If



                Dim bOKPhoto As Boolean
                bOKPhoto = Me.LoadImage(picPreview, sPreviewPhoto)


                If _bIsSketch Then
                    lblCameraStart.Text = "Open Sketchpad"

                Else
                    lblCameraStart.Text = "Activate Camera"
                    lnkMarkup.Visible = True
                End If

                If Not bOKPhoto Then
                    lblCameraStart.Text = "To big to preview"
                    lblCameraStart.Refresh()
                End If

                If _bMultiYumaPhoto Then
                    DoAcceptProcess(False)
                End If


                Call ShowAddOption()


            Catch
            End Try

        End If
    End Sub

    Private Sub Add1Day_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AddDayToCurrent(1)


    End Sub

    Private Sub Sub1Day_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        AddDayToCurrent(-1)

    End Sub

    ''' <summary>
    ''' On PC the drawn keyboard is doubled in size and some labels get click handlers. The Lanvivan
    ''' workflow writes 'DEFAULT' to CameraRes.txt at the root and turns on the review option, and a
    ''' COMPANY value with one prefix removes the Enter, Select and Take prefixes.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        If pelritoUtils.isPC Then
            picKeyboard.Size = New Drawing.Size(picKeyboard.Width * 2, picKeyboard.Height * 2)
            txtText.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)

            gridList.Font = New Font("Tahoma", pelritoUtils.FixedFontSize(12), FontStyle.Regular)

            AddHandler lblCameraStart.Click, AddressOf panelCamera_Click

            AddHandler Label1.Click, AddressOf Sub1Day_Click
            AddHandler Label2.Click, AddressOf Add1Day_Click
            AddHandler Label3.Click, AddressOf panelAnother_Click

        End If

        If pelritoUtils.GetConfigSetting("WORKFLOW") = "Lanvivan" Then
            _bLanviVan = True
            pelritoUtils.WriteCompleteFile("\CameraRes.txt", "DEFAULT")

        End If

        If pelritoUtils.GetConfigSetting("COMPANY").ToUpper.StartsWith("BRIRERA") Then
            _bUseTypeDescriptors = False

        End If

    End Sub

    Private Sub mButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mButtonCancel.Click

    End Sub

    ''' <summary>
    ''' Stops polling, closes the serial port, hides the control and reports bAccepted False with an
    ''' empty value. No photo is moved, so a preview file stays in temp until the next capture
    ''' clears it.
    ''' </summary>
    Private Sub mButtonCancel_eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles mButtonCancel.eClicked
        TimerNewPhoto.Enabled = False

        picKeyboard.Image = Nothing

        If Not _Port Is Nothing Then
            DestroyPort()
        End If

        Me.Hide()
        RaiseEvent eSIPcomplete(False, _sField, "", False)

    End Sub

    Private Sub mButtonAccept_eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles mButtonAccept.eClicked
        DoAcceptProcess(False)


    End Sub

    Private Sub mButtonNext_eClicked(ByVal sFuction As String, ByVal bScrollOut As Boolean, ByVal sSenderName As String) Handles mButtonNext.eClicked
        DoAcceptProcess(True)
    End Sub

    Private Sub picKeyboard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picKeyboard.Click
    End Sub

#Region "Keyboard Coding"
    ''' <summary>
    ''' Characters allowed in numeric entry: digits, minus, dot and plus.
    ''' </summary>
    Private Function ValidDigit(ByVal k As String) As Boolean
        Dim strValid As String = "0123456789-.+"
        If strValid.IndexOf(k) = -1 Then
            Return False
        Else
            Return True
        End If
    End Function


    ''' <summary>
    ''' Shifted keys on the digit pad give a second symbol set, shown by SYM.png: '+' gives '@' and
    ''' '.' gives '/'. Digits and every other key come back unchanged.
    ''' </summary>
    Private Function ToSymbol(ByVal k As String) As String
        If k = "+" Then Return "@"
        If k = "*" Then Return "$"
        If k = "!" Then Return "£"
        If k = "=" Then Return "%"
        If k = "(" Then Return "&"
        If k = ")" Then Return ";"
        If k = "#" Then Return "~"
        If k = "-" Then Return "\"
        If k = "." Then Return "/"

        Return k
    End Function

    ''' <summary>
    ''' Mode 0 loads the letter layout. Any other mode loads the digit layout, or the symbol layout
    ''' when shift is on. Each image is read into memory from the resources file, and the previous
    ''' image is disposed first.
    ''' </summary>
    Private Sub SetKeyboardImage(ByVal iMode As Integer)
        If picKeyboard.Image IsNot Nothing Then picKeyboard.Image.Dispose()
        If iMode = 0 Then

            picKeyboard.Image = Nothing
            picKeyboard.Image = New Bitmap(New MemoryStream(File.ReadAllBytes(pelritoUtils.GetMyMobileResourcesFile("ABC.png"))))

        Else

            If _iShift = 0 Then
                picKeyboard.Image = Nothing
                picKeyboard.Image = New Bitmap(New MemoryStream(File.ReadAllBytes(pelritoUtils.GetMyMobileResourcesFile("123.png"))))

            Else
                picKeyboard.Image = Nothing
                picKeyboard.Image = New Bitmap(New MemoryStream(File.ReadAllBytes(pelritoUtils.GetMyMobileResourcesFile("SYM.png"))))
            End If

        End If
        picKeyboard.Refresh()

    End Sub

    ''' <summary>
    ''' Maps a tap onto a 10 by 4 key grid. Rows 1 and 2 of the letter layout, and the top three
    ''' digit rows, are offset half a key, so their column comes from X minus half a key width. With
    ''' 48-pixel keys, X 100 on letter row 1 gives floor(76 / 48) = 1, 's'. Repeated characters in
    ''' the strings make wide keys cover several columns.
    ''' </summary>
    Private Sub picKeyboard_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picKeyboard.MouseUp
        Dim Col As Integer
        Dim Row As Integer
        Try

            Dim RowSize As Integer = picKeyboard.Height / 4
            Dim ColSize As Integer = picKeyboard.Width / 10

            If _bReadOnly Then Exit Sub

            If _isABC Then
                Dim s1 As String = "qwertyuiop"
                Dim s2 As String = "asdfghjkll"
                Dim s3 As String = "^zxcvbnm##"
                ' The bottom row uses bands of X divided by key width: up to 2 is '1' (digits), up
                ' to 3.5 is a comma, up to 6.5 is space, up to 8 is a dot, and beyond that is
                ' backspace.
                Dim s4 As String = "1, .<<<<<<"
                Dim sChar As String = ""
                Dim dRat As Single
                Row = Math.Floor(e.Y / RowSize)
                If Row = 0 Then
                    Col = Math.Floor(e.X / ColSize)
                    sChar = s1
                ElseIf Row = 1 Then
                    Col = Math.Floor((e.X - (ColSize / 2)) / ColSize)
                    sChar = s2
                ElseIf Row = 2 Then
                    Col = Math.Floor((e.X - (ColSize / 2)) / ColSize)
                    sChar = s3

                ElseIf Row = 3 Then
                    dRat = e.X / ColSize
                    If dRat <= 2 Then
                        Col = 0
                    ElseIf dRat <= 3.5 Then
                        Col = 1
                    ElseIf dRat <= 6.5 Then
                        Col = 2
                    ElseIf dRat <= 8 Then
                        Col = 3
                    Else
                        Col = 4
                    End If
                    sChar = s4
                End If

                If Col > 9 Then Col = 9
                If Col < 0 Then Col = 0
                Dim s As String = sChar.Substring(Col, 1)
                If s = "<" Then
                    RemoveKey()
                ElseIf s = "^" Then
                    ' In CAPS mode shift stays locked, so ^ is ignored.
                    If _bCAPSonly Then
                        Exit Sub
                    End If
                    _iShift += 1
                    If _iShift > 2 Then _iShift = 0
                    picKeyboard.Refresh()

                ElseIf s = "#" Then
                    txtText.Text = ""
                ElseIf s = "1" Then
                    _isABC = False
                    SetKeyboardImage(1)
                Else
                    ' Shift 1 or 2 gives a capital. One-shot shift goes back to 0 after this key,
                    ' and the indicator dot is repainted.
                    If _iShift = 1 Or _iShift = 2 Then s = s.ToUpper
                    If _iShift = 1 Then
                        _iShift = 0
                        picKeyboard.Refresh()
                    End If

                    InsertKey(s)
                End If
            Else
                Dim s1 As String = "+112233*!!"
                Dim s2 As String = "=445566())"
                Dim s3 As String = "^778899#\\"
                ' The bottom row uses the same bands as the letter layout: 'A' (letters), minus,
                ' zero, dot, backspace.
                Dim s4 As String = "A-0.<<<<<<"
                Dim sChar As String = ""
                Dim dRat As Single

                Row = Math.Floor(e.Y / RowSize)
                If Row = 0 Then
                    Col = Math.Floor((e.X - (ColSize / 2)) / ColSize)
                    sChar = s1
                ElseIf Row = 1 Then
                    Col = Math.Floor((e.X - (ColSize / 2)) / ColSize)
                    sChar = s2
                ElseIf Row = 2 Then
                    Col = Math.Floor((e.X - (ColSize / 2)) / ColSize)
                    sChar = s3
                ElseIf Row = 3 Then
                    dRat = e.X / ColSize
                    If dRat <= 2 Then
                        Col = 0
                    ElseIf dRat <= 3.5 Then
                        Col = 1
                    ElseIf dRat <= 6.5 Then
                        Col = 2
                    ElseIf dRat <= 8 Then
                        Col = 3
                    Else
                        Col = 4
                    End If
                    sChar = s4
                End If
                If Col > 9 Then Col = 9
                If Col < 0 Then Col = 0
                Dim s As String = sChar.Substring(Col, 1)
                If s = "<" Then
                    RemoveKey()
                ElseIf s = "^" Then
                    If _bCAPSonly Then
                        Exit Sub
                    End If

                    _iShift += 1
                    If _iShift > 2 Then _iShift = 0
                    ' SetKeyboardImage reads _iShift, so this switches the image between the digit
                    ' and symbol layouts.
                    SetKeyboardImage(1)

                ElseIf s = "\" Then
                    txtText.Text = ""
                ElseIf s = "A" Then
                    If _bNumericOnly Then Exit Sub
                    _isABC = True
                    SetKeyboardImage(0)

                Else
                    ' Symbols are mapped before the numeric filter, so in numeric mode a shifted
                    ' '+' that becomes '@' is rejected, while shifted digits pass because ToSymbol
                    ' leaves them as they are.
                    If _iShift = 1 Or _iShift = 2 Then s = ToSymbol(s)
                    If _bNumericOnly And Not ValidDigit(s) Then Exit Sub

                    If _iShift = 1 Then
                        _iShift = 0
                        SetKeyboardImage(1)
                    End If

                    InsertKey(s)
                    ' Separators are typed automatically: a colon after the second character of a
                    ' time, a slash after the second and fifth of a date. Typing 0, 9, 3, 0 gives
                    ' '09:30', within the 6-character limit.
                    If _bIsTime Then
                        If txtText.Text.Length = 2 Then
                            InsertKey(":")

                        End If
                    End If

                    If _bIsDate Then
                        'dd/mm/yyyy, 0123456789
                        If txtText.Text.Length = 2 Or txtText.Text.Length = 5 Then
                            InsertKey("/")

                        End If
                    End If
                End If

            End If


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Draws the shift indicator at a fixed scaled position: blue for one-shot, yellow for locked,
    ''' nothing when off.
    ''' </summary>
    Private Sub picKeyboard_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picKeyboard.Paint
        Dim col As System.Drawing.Color = Color.Red
        If _iShift = 0 Then
            Exit Sub
        End If
        If _iShift = 1 Then col = Color.Blue
        If _iShift = 2 Then col = Color.Yellow

        Dim iSize As Integer = pelritoUtils.pixels(13)
        Dim iLeft As Integer = pelritoUtils.pixels(6)
        Dim iTop As Integer = pelritoUtils.pixels(186)

        Using br As New SolidBrush(col)
            e.Graphics.FillEllipse(br, iLeft, iTop, iSize, iSize)
        End Using

    End Sub
#End Region

    Private Sub lblCameraStart_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblCameraStart.ParentChanged

    End Sub

    Private Sub panelCamera_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelCamera.GotFocus

    End Sub

    ''' <summary>
    ''' ShowSIP does not reset this, so it carries over to later Show calls. Read-only disables the
    ''' grid, ignores keyboard taps and leaves the text unselected.
    ''' </summary>
    Public Sub SetReadOnly(ByVal bReadOnly As Boolean)
        _bReadOnly = bReadOnly

    End Sub

    Private Sub lblDesc_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblDesc.ParentChanged

    End Sub

    ''' <summary>
    ''' Opens the current preview (picPreview.Tag) in the sketch app for markup, then waits for the
    ''' marker and reloads the same path, as a sketch edit does. Nothing starts when the app or the
    ''' file is missing.
    ''' </summary>
    Private Sub lnkMarkup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkMarkup.Click
        Dim s As String = CStr(picPreview.Tag)
        RaiseEvent eDumpRequest()

        Dim sAppToStart = pelritoUtils.getAppPath + "\zalroRia.exe"

        If File.Exists(sAppToStart) And File.Exists(s) Then
            File.Delete(Me.GetUpdatedFileMarkerFileName)

            pelritoUtils.StartNewApp(sAppToStart, Chr(34) + s + Chr(34), True, False, False)
            TimerNewPhoto.Enabled = True
            _bWatchForFileUpdate = True
        End If

    End Sub

    Private Sub FilterList()

    End Sub


    Private Sub lnkFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkFilter.Click
        Me.FilterList()
        ' Opens the keyboard for up to 10 characters. The flag is set after ShowText because the
        ' ShowSIP call inside it clears the flag. On accept, FilterTheListNow applies the text.
        ShowText(_sField, "", "", 10)
        _bFilterKeyboardOn = True

    End Sub

    Private Sub mButtonAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mButtonAccept.Click

    End Sub

    Private Sub txtText_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtText.KeyPress
    End Sub



    Private Sub txtText_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtText.KeyUp
        ' Enter accepts and advances. In RFID mode each '|' from the reader plays a sound and
        ' restarts TimerRFIDClean, so the pipes are turned into line breaks only after input
        ' pauses.
        If e.KeyValue = Keys.Enter Then
            DoAcceptProcess(True)
        ElseIf _bIsRFID And e.KeyValue = Keys.OemPipe Then
            TimerRFIDClean.Enabled = False
            pelritoUtils.PlaySoundFile("Laser.WAV")
            TimerRFIDClean.Enabled = True


        End If
    End Sub

    Private Sub TimerRFIDClean_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerRFIDClean.Tick

        TimerRFIDClean.Enabled = False
        txtText.Text = txtText.Text.Replace("|", Environment.NewLine)
    End Sub

#End Region



#Region "Serial Com Port"
    ''' <summary>
    ''' Creates the port at 9600 baud with 8 data bits, no parity and one stop bit, but only when
    ''' none exists, then opens it. Each failure shows a message in txtText instead of throwing. The
    ''' buffer is cleared first, so every reading starts empty.
    ''' </summary>
    Private Sub OpenPort(ByVal sPort As String)
        _sComBuffer = ""

        If _Port Is Nothing Then
            Try
                _Port = New SerialPort(sPort, 9600, Parity.None, 8, StopBits.One)
            Catch
                _Port = Nothing
            End Try
        End If

        If _Port Is Nothing Then
            txtText.Text = "Port Creation Failure"
            Exit Sub
        End If


        Try
            _Port.Open()

        Catch
            If _Port.IsOpen = False Then
                txtText.Text = "Port Open Failed"
                Exit Sub

            End If

        End Try
        If _Port.IsOpen = False Then
            txtText.Text = "Port Not Open"
            Exit Sub
        End If

        txtText.Text = "Waiting..."


    End Sub

    ''' <summary>
    ''' Commas become semicolons. When there is an asterisk at index x greater than 0, the text is
    ''' cut to its first x - 1 characters, so 'AB1*CS' gives 'AB'.
    ''' </summary>
    Private Sub UpdateMainTextBox()
        txtText.Text = _sComBuffer.Replace(",", ";")
        Dim x As Integer
        x = txtText.Text.IndexOf("*")
        If x > 0 Then
            txtText.Text = txtText.Text.Substring(0, x - 1)
        End If

        pelritoUtils.PlaySoundFile("Laser.WAV")

    End Sub

    ''' <summary>
    ''' Carriage returns and line feeds are dropped, and every other byte is appended as a
    ''' character. The whole buffer is shown again each time.
    ''' </summary>
    Private Sub Port_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles _Port.DataReceived
        If e.EventType = SerialData.Chars Then
            Try
                While _Port.BytesToRead > 0
                    Dim i As Integer
                    i = _Port.ReadByte

                    If i <> 10 And i <> 13 Then
                        _sComBuffer &= Convert.ToChar(i)
                    End If
                End While
            Catch
            End Try

            ' DataReceived runs off the UI thread, so the text box is updated through BeginInvoke,
            ' which does not wait for a UI thread that may be closing the port.
            If txtText.InvokeRequired Then
                txtText.BeginInvoke(New MethodInvoker(AddressOf UpdateMainTextBox))
            Else
                Call UpdateMainTextBox()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes an open port, pauses a second, then drops the reference, so OpenPort creates a new
    ''' port next time.
    ''' </summary>
    Private Sub DestroyPort()
        If _Port Is Nothing Then Exit Sub
        If _Port.IsOpen Then
            _Port.Close()
            pelritoUtils.pauseForSecs(1)


        End If

        _Port = Nothing


    End Sub

    Public Sub OpenComPort(ByVal sPort As String)
        Me.OpenPort(sPort)
    End Sub


#End Region

    Private Sub panelEasyDate_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelEasyDate.GotFocus

    End Sub

    ''' <summary>
    ''' Parses txtText as a date, moves it by dInc days and writes it back in the standard format,
    ''' so adding a day to the last day of a month rolls into the next month.
    ''' </summary>
    Private Sub AddDayToCurrent(ByVal dInc As Double)
        Dim d As DateTime = pelritoUtils.ToDate(txtText.Text)
        d = d.AddDays(dInc)
        txtText.Text = pelritoUtils.StandardDate(d, False)

    End Sub

    Private Sub panelEasyDate_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles panelEasyDate.MouseUp
        If e.X < panelEasyDate.Width / 2 Then
            AddDayToCurrent(-1)
        Else
            AddDayToCurrent(1)
        End If


    End Sub

    Private Sub Label1_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label1.ParentChanged

    End Sub

    ''' <summary>
    ''' Adds the current capture to the set: the preview moves to a unique name made from the target
    ''' by pelritoUtils.MkUnique, is copied to the outbox, and is appended to txtText with ', '. The
    ''' next target is made unique again, and the camera restarts without clearing txtText. With no
    ''' preview the camera simply restarts.
    ''' </summary>
    Private Sub panelAnother_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles panelAnother.Click

        Dim sPreviewPhoto As String = GetPreviewFileName()

        If File.Exists(sPreviewPhoto) Then

            Dim sNewTargetPhotoName As String = pelritoUtils.MkUnique(_sTargetFileName)


            If Not NiceFileMove(sPreviewPhoto, sNewTargetPhotoName) Then
                Exit Sub
            End If


            If Not System.IO.File.Exists(sNewTargetPhotoName) Then
                Exit Sub
            End If
            CopyPhoto(sNewTargetPhotoName, GenPhotoOutboxFolder & "\" & System.IO.Path.GetFileName(sNewTargetPhotoName))


            txtText.Text = txtText.Text & System.IO.Path.GetFileName(sNewTargetPhotoName) & ", "
            _sTargetFileName = pelritoUtils.MkUnique(sNewTargetPhotoName)
            panelAnother.Visible = False
            picPreview.Image = Nothing
        End If
        PrepareStartCamera(False)

    End Sub

    Private Sub panelAnother_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles panelAnother.GotFocus

    End Sub

    Private Sub Label3_ParentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label3.ParentChanged

    End Sub


    Private Sub chkReview_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkReview.CheckStateChanged

    End Sub

    ''' <summary>
    ''' Reports the checkbox through eSIPAuxEvent as 'True' or 'False' under the name 'Review'.
    ''' </summary>
    Private Sub chkReview_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkReview.Click
        Dim s As String

        s = "False"
        If chkReview.CheckState = CheckState.Checked Then
            s = "True"
        End If

        RaiseEvent eSIPAuxEvent("Review", s)

    End Sub
End Class
